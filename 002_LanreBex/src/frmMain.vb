''' <summary>
''' The dialog of command 1: the displayed settings of the table in a property grid. OK draws the
''' table with them and saves them on the sheet; Cancel leaves both as they are.
''' </summary>
Friend Class frmMain
    Inherits Form

    Friend WithEvents PropertyGrid1 As New PropertyGrid With {.Dock = DockStyle.Fill}
    Friend WithEvents cmdOK As New Button With {.Dock = DockStyle.Right}
    Friend WithEvents cmdCancel As New Button With {.Dock = DockStyle.Right, .DialogResult = DialogResult.Cancel}

    Private _Command As Command1Steps

    Public Sub New()
        Dim Buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 32, .Padding = New Padding(4)}
        Buttons.Controls.Add(cmdOK)
        Buttons.Controls.Add(cmdCancel)
        Controls.Add(PropertyGrid1)
        Controls.Add(Buttons)
        Text = VALRETIATool.ToolNls.GetNLString("frmMain.Title")
        cmdOK.Text = VALRETIATool.ToolNls.GetNLString("frmMain.CommandOK")
        cmdCancel.Text = VALRETIATool.ToolNls.GetNLString("frmMain.CommandCancel")
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        StartPosition = FormStartPosition.Manual
        Size = New Size(420, 560)
    End Sub

    ''' <summary>Shows the displayed settings of the running command 1 at the user's last position.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        _Command = CType(VALRETIATool.MyCommands.ActiveCommand.Steps, Command1Steps)
        If _Command.DisplayedTabAttributes IsNot Nothing Then
            PropertyGrid1.SelectedObject = _Command.DisplayedTabAttributes.TablePreferences
        End If
        DialogPosition.SetFormMode(Me, VALRETIATool.SEApplication, False, True, VALRETIATool.ToolOptions.FormLeft, VALRETIATool.ToolOptions.FormTop)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        DialogPosition.GetCurrentLocation(Me, True, VALRETIATool.ToolOptions.FormLeft, VALRETIATool.ToolOptions.FormTop)
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' Draws the table with the displayed settings; changed position settings move it to the chosen
    ''' corner, else an existing table stays where it stands.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        With _Command
            If .DisplayedTabAttributes IsNot Nothing Then
                If PositionChanged(.StoredTabAttributes.TablePreferences, .DisplayedTabAttributes.TablePreferences) Then
                    TolTabelle.PositionOption = TolTableProperties.TablePositionOption.SelectedCornerPosition
                Else
                    TolTabelle.PositionOption = TolTableProperties.TablePositionOption.FindExistingTablePosition
                End If
                TolTabelle.PasTab_Zeichnen(.DisplayedTabAttributes, Nothing)
                TolTabelle.SavePassTabAttributes(.DisplayedTabAttributes.TablePreferences, False)
            End If
        End With
        DialogResult = DialogResult.OK
    End Sub

    Private Function PositionChanged(ByVal Stored As TolTablePreferences, ByVal Displayed As TolTablePreferences) As Boolean
        Return Stored.SelectPos <> Displayed.SelectPos OrElse
            Stored.BottomL <> Displayed.BottomL OrElse Stored.LeftB <> Displayed.LeftB OrElse
            Stored.LeftT <> Displayed.LeftT OrElse Stored.TopL <> Displayed.TopL OrElse
            Stored.TopR <> Displayed.TopR OrElse Stored.RightT <> Displayed.RightT OrElse
            Stored.RightB <> Displayed.RightB OrElse Stored.BottomR <> Displayed.BottomR
    End Function

End Class
