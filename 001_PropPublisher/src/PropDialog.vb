' Builds and runs a property-entry dialog with one row in InnerTableLayout for each entry of
' SE_AskProperties.PropFields: a label in column 0, a text box or the shared material combo box in
' column 1, and the filename button or material-table label in column 2. Load raises the OLE
' timeouts, builds the layout once through InitForm, then fills it through FillFormValues from
' SE_PropMapping.PropertiesIntern. OK stores the chosen material in SE_AskProperties.sNewMaterial,
' writes the field texts back through UpdatePropListFromForm, and closes only when every required
' field has text. Every lookup by GetControlFromPosition(1, n) assumes that row n holds field n,
' as InitForm lays them out. Closing saves the dialog position and lowers the timeouts to 10000.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports SolidEdgeFramework_VALRETIA

''' <summary>Main Dialog for the manipulation and collection of general properety values</summary>
Friend Class PropDialog

    ''' <summary>
    ''' Guards InitForm so the controls are created only on the first Load; later Loads only refill
    ''' the values.
    ''' </summary>
    Private IsFormInialized As Boolean = False
    ''' <summary>
    ''' MandColor paints fields whose ValueRequired is set, StdColor all other enabled fields;
    ''' InitForm sets both from DialogData strings.
    ''' </summary>
    Private MandColor As Color = New Color, StdColor As Color = New Color

    ''' <summary>the Combobox for the Materials</summary>
    Private CboMaterialList As ComboBox
    ''' <summary>the Combobox for the Materials</summary>
    Private CboMaterial As ComboBox
    Private MaterialButton As Button
    ''' <summary>
    ''' Font used by CboMaterial_DrawItem for every item, independent of the combo box's own Font.
    ''' </summary>
    Dim myFont As New Font("Arial", 10, FontStyle.Regular)
    ''' <summary>contains the Name of the Available Material Tables</summary>
    Private MatTableNames As List(Of String) = Nothing
    ''' <summary>The Handle to SolidEdge</summary>
    Public Property SEAppl() As SolidEdgeFramework_VALRETIA.Application
    ''' <summary>
    ''' Read by BtnGetFromFilename_Click to decide whether a mapping is calculated or the plain name
    ''' from the file is used.
    ''' </summary>
    Public Property GConfigMain As ToolGlobalPropertiesMain
    Public Property GConfigExt As ToolGlobalPropertiesExtended

#Region "Form Events"

    ''' <summary>
    ''' Stores the current position in PrivateConfig before saving, so the next Load can restore it
    ''' through SetFormMode.
    ''' </summary>
    Private Sub PropDialog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        With VALRETIATool.ToolOptions
            DialogPosition.GetCurrentLocation(Me, True, .PrivateConfig.Form1Left, .PrivateConfig.Form1Top)
        End With
        VALRETIATool.ToolOptions.SaveMyUserChanges()

        ' Declared as Object because, with Option Strict On, the timeout setters must accept an
        ' Object argument; this undoes the 600000 set on Load.
        Dim numTimeOut As Object = 10000
        g_SEApp.SetOLERequestPendingTimeout(numTimeOut)
        g_SEApp.SetOLEServerBusyTimeout(numTimeOut)
    End Sub

    ''' <summary>Manipulate the dialog before showing it</summary>
    ''' <param name="sender">sending Object</param>
    ''' <param name="e">eventargs</param>
    ''' <remarks>Here the basic setzp of the dialog is done.</remarks>
    Private Sub PropDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' IndentLog here is paired with UnindentLog at the end of Load, so log lines in between
        ' are nested.
        g_Logging.IndentLog() : g_Logging.WriteLog("DIAL", 3, "Form load begin")
        ' Keeps the dialog above the Solid Edge window while it is open.
        TopMost = True

        'move to the top
        If g_SEApp IsNot Nothing Then
            ' A failure to set the timeouts is swallowed so the dialog still loads.
            Try
                Dim numTimeOut As Object = 600000
                g_SEApp.SetOLERequestPendingTimeout(numTimeOut)
                g_SEApp.SetOLEServerBusyTimeout(numTimeOut)
            Catch ex As Exception
            End Try
        End If
        If IsFormInialized = False Then InitForm()
        IsFormInialized = True
        With VALRETIATool.ToolOptions
            ' Restores the position saved in FormClosing; Form1Left and Form1Top come from the
            ' stored user options.
            DialogPosition.SetFormMode(Me, g_SEApp, False, True, .PrivateConfig.Form1Left, .PrivateConfig.Form1Top)
        End With
        ' Runs on every Load, not only the first, so the values always reflect the current
        ' document data.
        FillFormValues()
        g_Logging.WriteLog("DIAL", 3, "Form load end") : g_Logging.UnindentLog()
    End Sub

    Private Sub PropDialog_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        g_Logging.WriteLog("DIAL", 3, "Form Activated")

        ' Saves the user options each time the dialog gets activated, not only when it closes.
        VALRETIATool.ToolOptions.SaveMyUserChanges()

    End Sub

    Private Sub PropDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Focus()
        g_Logging.WriteLog("DIAL", 3, "Form shown")
        ' The last row holds no field.
        For rowindex As Integer = 0 To InnerTableLayout.RowCount - 2
            ' Upper bound RowCount - 2 equals PropFields.Count - 1, so every field row is visited;
            ' the first focusable control gets focus and, if it is a text box, all its text is
            ' selected.
            Dim ctr As Control = InnerTableLayout.GetControlFromPosition(1, rowindex)
            If ctr.CanFocus Then
                ctr.Focus()
                Dim txtBox As TextBox = TryCast(ctr, TextBox)
                If txtBox IsNot Nothing Then txtBox.SelectionStart = 0 : txtBox.SelectionLength = txtBox.Text.Length
                Exit For
            End If
        Next

    End Sub
#End Region

#Region "Form Init and Fill methods"

    ''' <summary>create all subcontrols and set them in the properties list</summary>
    ''' <remarks>
    ''' Here the calculation of the TableLayoutPanel is done and the subcontrols are layed out and initialized
    ''' </remarks>
    Private Sub InitForm()

        g_Logging.IndentLog() : g_Logging.WriteLog("DIAL", 3, "InitForm")

        'init Colors
        If SE_AskProperties.DialogData.MandColor.StartsWith("&H") Then
            ' A hex string is masked to its low 24 bits and given full alpha: "&H00FF00" converts
            ' to 65280, plus &HFF000000 (-16777216) gives -16711936, which is opaque 0xFF00FF00.
            MandColor = Color.FromArgb((CType(SE_AskProperties.DialogData.MandColor, Integer) And &HFFFFFF) + &HFF000000)
        Else
            ' Any string without the "&H" prefix is taken as a known color name.
            MandColor = Color.FromName(SE_AskProperties.DialogData.MandColor)
        End If

        If SE_AskProperties.DialogData.StdColor.StartsWith("&H") Then
            StdColor = Color.FromArgb((CType(SE_AskProperties.DialogData.StdColor, Integer) And &HFFFFFF) + &HFF000000)
        Else
            StdColor = Color.FromName(SE_AskProperties.DialogData.StdColor)
        End If

        'Init Controls
        BtnGetFromFilename.Visible = False
        Me.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.Title")
        ' The two configured column widths plus 70 for the third column and margins; for example
        ' 150 + 250 + 70 gives a width of 470.
        Me.Width = SE_AskProperties.DialogData.nFieldWidth1 + SE_AskProperties.DialogData.nFieldWidth2 + 70
        Me.BtnOK.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandOK")
        Me.BtnCancel.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandCancel")
        Me.BtnFrom3D.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.CommandFrom3D")
        ToolTip1.SetToolTip(BtnFrom3D, VALRETIATool.MyNls.GetNLString("PropertyDialog.CmdGetFrom3D_TTip"))
        ToolTip1.SetToolTip(BtnGetFromFilename, VALRETIATool.MyNls.GetNLString("PropertyDialog.CmdGetFromFilename_TTip"))

        'Init TableLayout
        InnerTableLayout.RowCount = SE_AskProperties.PropFields.Count + 1
        InnerTableLayout.ColumnCount = 3

        ' Columns 0 and 1 get fixed widths from DialogData; column 2 keeps its style from the
        ' designer.
        InnerTableLayout.ColumnStyles.Item(0).SizeType = SizeType.Absolute
        InnerTableLayout.ColumnStyles.Item(0).Width = SE_AskProperties.DialogData.nFieldWidth1
        InnerTableLayout.ColumnStyles.Item(1).SizeType = SizeType.Absolute
        InnerTableLayout.ColumnStyles.Item(1).Width = SE_AskProperties.DialogData.nFieldWidth2

        'do stuff with the fields
        Dim numRow As Integer
        Dim TablLocation As New TableLayoutPanelCellPosition
        Dim ctrlToAdd As Control
        Dim newLabel As Label
        Dim newTextBox As TextBox

        ' Row height starts at the button height plus 2 and grows to the tallest text box seen so
        ' far; with a 23 px button and 20 px text boxes every row is 25 px high.
        Dim MaxHeight As Integer = BtnGetFromFilename.Height + 2
        numRow = 0
        For indField As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            newLabel = New Label
            newLabel.Text = SE_AskProperties.PropFields(indField).DisplayName

            'we have a material
            If SE_AskProperties.PropFields(indField).IsMaterial Then
                ' The material-table label sits in column 2 of the material row; its context menu
                ' switches tables.
                TablLocation.Row = numRow : TablLocation.Column = 2
                InnerTableLayout.SetCellPosition(LblMatTabs, TablLocation)
                ' A single combo box is shared by all material fields and is created, owner-drawn
                ' and wired up on the first one.
                If CboMaterial Is Nothing Then
                    CboMaterial = New ComboBox
                    CboMaterial.DrawMode = DrawMode.OwnerDrawFixed
                    AddHandler CboMaterial.SelectedIndexChanged, AddressOf Me.CboMaterial_SelectedIndexChanged
                    AddHandler CboMaterial.DrawItem, AddressOf Me.CboMaterial_DrawItem
                End If
                ' Both branches place the combo box; for drafts and assemblies it is emptied and
                ' disabled together with its label.
                If Not (SE_AskProperties.DialogData.bIsDraft Or SE_AskProperties.DialogData.bIsASM) Then
                    ctrlToAdd = CboMaterial
                    CboMaterial.Enabled = True
                    LblMatTabs.Enabled = True
                Else
                    ctrlToAdd = CboMaterial
                    CboMaterial.Text = "" : CboMaterial.Enabled = False
                    LblMatTabs.Enabled = False
                End If
            Else
                newTextBox = New TextBox
                ctrlToAdd = newTextBox
                If MaxHeight < newTextBox.Height Then MaxHeight = newTextBox.Height
            End If

            ' TabIndex 10 + row makes the tab order follow the rows from top to bottom.
            ctrlToAdd.TabIndex = 10 + numRow
            'We need to create a new row
            If numRow >= Me.InnerTableLayout.RowStyles.Count Then
                If numRow < Me.InnerTableLayout.RowCount - 1 Then
                    Me.InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, MaxHeight))
                Else
                    Me.InnerTableLayout.RowStyles.Add(New RowStyle(SizeType.Percent))
                End If
            Else
                Me.InnerTableLayout.RowStyles.Item(numRow).Height = MaxHeight
                Me.InnerTableLayout.RowStyles.Item(numRow).SizeType = SizeType.Absolute
            End If

            Me.InnerTableLayout.Controls.Add(newLabel, 0, numRow)
            Me.InnerTableLayout.Controls.Add(ctrlToAdd, 1, numRow)

            newLabel.Dock = DockStyle.Fill
            newLabel.TextAlign = ContentAlignment.MiddleLeft
            ' Stretches the input control over the column width while it keeps its own height.
            ctrlToAdd.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

            ' The single filename button moves to this row; if several fields have
            ' FilenameConnect, the last one keeps it, and its click handler reads the button's row
            ' to find the field.
            If SE_AskProperties.PropFields(indField).FilenameConnect Then
                TablLocation.Row = numRow : TablLocation.Column = 2
                InnerTableLayout.SetCellPosition(BtnGetFromFilename, TablLocation)
                BtnGetFromFilename.Visible = True
            End If

            numRow += 1
        Next

        'resize form

        Me.Height = CType(TableLayoutPanel1.RowStyles.Item(1).Height + TableLayoutPanel1.RowStyles.Item(2).Height + TableLayoutPanel1.RowStyles.Item(2).Height +
                          (InnerTableLayout.RowCount + 1) * (InnerTableLayout.RowStyles.Item(0).Height + InnerTableLayout.Padding.Top + InnerTableLayout.Padding.Bottom),
                          Integer)

        ' Fixes the computed size as the minimum, so the dialog cannot shrink below the layout.
        MinimumSize = New Size(Width, Height)

        g_Logging.WriteLog("DIAL", 3, "Init Form done") : g_Logging.UnindentLog()
    End Sub 'InitForm

    ''' <summary>Fill the Form with property Values</summary>
    Private Sub FillFormValues()

        ' Stays -1 until the first enabled field is found; the final focus step depends on it.
        Dim FirstEnabled As Integer = -1
        Dim ctrlFromTable As Control
        Dim currProp As SE_AskProperties.PropertyField
        Dim nlsRef As Integer
        ' The From3D button appears only for drafts and is usable only when the draft has a
        ' drawing view.
        BtnFrom3D.Visible = SE_AskProperties.DialogData.bIsDraft
        BtnFrom3D.Enabled = SE_AskProperties.DialogData.HasDrawingView

        'first fill also materials, but set it to current material
        For numField As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            currProp = SE_AskProperties.PropFields(numField)
            ' Relies on InitForm having put field numField into row numField, column 1.
            ctrlFromTable = InnerTableLayout.GetControlFromPosition(1, numField)

            ' NoAsm and NoDft disable a field for that document type and paint it in the form
            ' background colour.
            If currProp.NoAsm And SE_AskProperties.DialogData.bIsASM Then
                ctrlFromTable.Enabled = False : ctrlFromTable.BackColor = BackColor
            ElseIf currProp.NoDft And SE_AskProperties.DialogData.bIsDraft Then
                ctrlFromTable.Enabled = False : ctrlFromTable.BackColor = BackColor
            Else
                'enable the field, first try to read Content of the Properties if not Drawing
                ctrlFromTable.Enabled = True
                If FirstEnabled < 0 Then FirstEnabled = numField

                If currProp.ValueRequired Then
                    ctrlFromTable.BackColor = MandColor
                Else
                    ctrlFromTable.BackColor = StdColor
                End If
            End If
            If currProp.IsMaterial Then
                ' The material controls start disabled and are enabled again only for documents
                ' that are neither assembly nor draft.
                LblMatTabs.Enabled = False : CboMaterial.Enabled = False
                If SE_AskProperties.DialogData.bIsASM Then
                    CboMaterial.SelectedIndex = -1
                    CboMaterial.Text = ""
                ElseIf SE_AskProperties.DialogData.bIsDraft Then
                    CboMaterial.SelectedIndex = -1
                    ' A draft shows the model's material as plain text with no selection.
                    CboMaterial.Text = currProp.DVModelValue
                Else
                    CboMaterial.Enabled = True
                    LblMatTabs.Enabled = True

                    ' The index is passed ByRef, so a value out of range is set back to 0 before
                    ' the tooltip uses it to index MatTableNames.
                    FillMaterialTableNames(ContextMenuMaterialTables, SE_AskProperties.MatTablesCurrentIndex)
                    ContextMenuMaterialTables.ShowCheckMargin = True
                    If MatTableNames.Count > 0 Then
                        ToolTip1.SetToolTip(LblMatTabs, VALRETIATool.MyNls.GetNLString("PropertyDialog.MatTable_TTip", nlsRef, MatTableNames(SE_AskProperties.MatTablesCurrentIndex)))
                    Else
                        ToolTip1.SetToolTip(LblMatTabs, VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials"))
                    End If
                    FillMaterialNames(CboMaterial)
                End If
                ' The right-click menu for switching material tables is offered only while the
                ' material label is enabled.
                If LblMatTabs.Enabled Then
                    InnerTableLayout.ContextMenuStrip = ContextMenuMaterialTables
                Else
                    InnerTableLayout.ContextMenuStrip = Nothing
                End If


            Else
                If ctrlFromTable.Enabled Then
                    'better set the value to the found value
                    ctrlFromTable.Text = SE_PropMapping.PropertiesIntern.GetProperty(Nothing, currProp.PropCol, currProp.PropName)

                    'now check, if we se a Drawing, If yes, set a new Value
                    If SE_AskProperties.DialogData.bIsDraft Then
                        ' Drafts fall back to the model value when no stored value exists; other
                        ' documents fall back to DefaultValue.
                        If ctrlFromTable.Text = "" Then ctrlFromTable.Text = currProp.DVModelValue
                    Else
                        'only if the retrieved text is empty
                        If ctrlFromTable.Text = "" And Not (currProp.DefaultValue = "") Then ctrlFromTable.Text = currProp.DefaultValue
                    End If
                Else
                    ' A disabled field still shows the model value, read-only.
                    ctrlFromTable.Text = currProp.DVModelValue
                End If
            End If
            currProp = Nothing
        Next

        LblFileInfo.Text = SE_AskProperties.DialogData.sCurrentFile
        ' nlsRef is passed as the reference argument of GetNLString; the two author names fill the
        ' message's placeholders.
        LblUserInfo.Text = VALRETIATool.MyNls.GetNLString("PropertyDialog.UserInfo", nlsRef, SE_AskProperties.DialogData.sFileAutorName, SE_AskProperties.DialogData.sCalculatedAutorName)

        ' With every field disabled for this document type, no field takes the focus.
        If FirstEnabled >= 0 Then
            ctrlFromTable = InnerTableLayout.GetControlFromPosition(1, FirstEnabled)
            ctrlFromTable.Focus()
        End If

    End Sub

    ''' <summary>Update the control values from the pròperty list</summary>
    Private Sub UpdateFormValues()
        Dim currProp As SE_AskProperties.PropertyField, currVal As String
        Dim ctrlFromTable As Control
        Dim IsChanged As Boolean
        Dim IsMapTarget As Boolean

        ' Refreshes the text boxes after the mapping has been recalculated; the material row is
        ' skipped, so the combo box keeps the user's choice.
        For numField As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            currProp = SE_AskProperties.PropFields(numField)
            ctrlFromTable = InnerTableLayout.GetControlFromPosition(1, numField)

            If currProp.IsMaterial Then
            Else
                currVal = SE_PropMapping.PropertiesIntern.GetProperty(Nothing, currProp.PropCol, currProp.PropName, IsChanged, IsMapTarget)
                ' The control is overwritten only when GetProperty returns a value and sets IsChanged.
                If Not currVal Is Nothing And IsChanged Then ctrlFromTable.Text = currVal
            End If
            currProp = Nothing
        Next
    End Sub

    ''' <summary>Take Values From Form and Transfer them to Models</summary>
    Private Function UpdatePropListFromForm(DoMessageBox As Boolean) As Boolean
        Dim currProp As SE_AskProperties.PropertyField
        Dim ctrlFromTable As Control

        Dim result As Boolean = True
        Dim MessageBoxText As String
        Dim nlsRef As Integer
        ' Only fields with FieldEnabled are written; an empty required field sets the result to
        ' False but the loop goes on, so the other fields are still stored and each empty required
        ' field gets its own message.
        For numField As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            currProp = SE_AskProperties.PropFields(numField)
            If currProp.FieldEnabled Then
                If currProp.IsMaterial Then
                    ' The material is written only for documents that are neither assembly nor
                    ' draft, and only after BtnOK_Click has set sNewMaterial.
                    If Not (SE_AskProperties.DialogData.bIsASM Or SE_AskProperties.DialogData.bIsDraft) _
                    And Not SE_AskProperties.sNewMaterial Is Nothing Then
                        SE_PropMapping.PropertiesIntern.SetPropertyValue(currProp.PropCol, currProp.PropName, SE_AskProperties.sNewMaterial)
                    End If
                Else
                    ctrlFromTable = InnerTableLayout.GetControlFromPosition(1, numField)
                    If ctrlFromTable.Text IsNot Nothing Then
                        If ctrlFromTable.Text = "" And currProp.ValueRequired Then
                            result = False
                            If DoMessageBox Then
                                MessageBoxText = VALRETIATool.MyNls.GetNLString("PropertyDialog.MandatoryNotFilled", nlsRef, currProp.DisplayName)
                                MsgBox(MessageBoxText, CType(MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, MsgBoxStyle), Me.Text)
                            End If
                        Else
                            ' Non-empty text, and empty text of optional fields, is stored as the
                            ' property value.
                            SE_PropMapping.PropertiesIntern.SetPropertyValue(currProp.PropCol, currProp.PropName, ctrlFromTable.Text)
                        End If
                    End If
                End If
            End If
            currProp = Nothing
        Next
        Return result
    End Function

#End Region

#Region "Material Handling"

    ''' <summary>Fill the Material Tables Names</summary>
    ''' <param name="CtxMenu">CTX Menu</param>
    ''' <param name="CurrentIndex">index of the current material table</param>
    Sub FillMaterialTableNames(ByVal CtxMenu As ContextMenuStrip, ByRef CurrentIndex As Integer)
        Dim numMat As Integer
        ' The menu is rebuilt on each call; each item's Tag holds its table index, which
        ' ContextMenuStrip1_ItemClicked reads back.
        CtxMenu.Items.Clear()
        MatTableNames = SE_AskProperties.GetMaterialTables(SEAppl)

        If MatTableNames.Count > 0 Then
            ' An index past the end of the list falls back to the first table, which is checked.
            If CurrentIndex >= MatTableNames.Count Then CurrentIndex = 0
            For numMat = 0 To MatTableNames.Count - 1
                CtxMenu.Items.Add(MatTableNames(numMat))
                With CType(CtxMenu.Items.Item(numMat), ToolStripMenuItem)
                    .Checked = (numMat = CurrentIndex)
                    .RightToLeft = Windows.Forms.RightToLeft.Inherit
                    .Tag = numMat
                End With
            Next
        Else
            If CurrentIndex >= MatTableNames.Count Then CurrentIndex = 0
            ' With no tables, a single placeholder item is shown instead.
            CtxMenu.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials"))
        End If
    End Sub

    ''' <summary>Fill the Material Names of this Tabel</summary>
    ''' <param name="cboList">the listbox to fill</param>
    Sub FillMaterialNames(ByVal cboList As ComboBox)
        Dim numMat As Integer, ComboSel As Integer
        cboList.Items.Clear()
        ' With no material tables the combo shows only the placeholder, selected and disabled.
        If MatTableNames.Count = 0 Then
            cboList.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials"))
            cboList.SelectedIndex = 0 : cboList.Enabled = False
        Else
            ' Material names come from the table at MatTablesCurrentIndex; a Nothing result gives
            ' the placeholder item.
            Dim MatListNames As List(Of String) = SE_AskProperties.GetMaterialNames(SEAppl, MatTableNames, SE_AskProperties.MatTablesCurrentIndex)
            cboList.BeginUpdate()

            If MatListNames Is Nothing Then
                cboList.Items.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials"))
            Else
                cboList.Items.AddRange(MatListNames.ToArray)
            End If

            ' The document's current material is preselected in black if it is in the list;
            ' otherwise it stays as free text in red.
            ComboSel = cboList.FindStringExact(SE_AskProperties.sOldMaterial)
            If ComboSel >= 0 Then
                cboList.SelectedIndex = ComboSel
                cboList.ForeColor = Color.Black
            Else
                cboList.SelectedIndex = -1 : cboList.Text = SE_AskProperties.sOldMaterial
                cboList.ForeColor = Color.Red
            End If

            ' Disabled when the first table offers at most two entries, or when the list is empty;
            ' for example index 0 with two items disables the combo.
            If (SE_AskProperties.MatTablesCurrentIndex = 0 And cboList.Items.Count <= 2) Or cboList.Items.Count = 0 Then cboList.Enabled = False
            cboList.EndUpdate()
        End If
    End Sub

    ''' <summary>The OK Button</summary>
    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        ' No selection means typed text or a material not found in the current table, so
        ' NewMatNotInTable is set; a selected item clears the flag.
        If Not CboMaterial Is Nothing Then
            If CboMaterial.SelectedIndex = -1 Then
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = True
            Else
                SE_AskProperties.sNewMaterial = CboMaterial.Text
                SE_AskProperties.NewMatNotInTable = False
            End If
        End If
        ' Shows a message for each empty required field and keeps the dialog open while any
        ' remains.
        Dim result As Boolean = UpdatePropListFromForm(True)
        'if the text was empty and it is not allowed to be that way, throw up a messagebox or cancel

        If result Then Me.Hide() : Me.Close()
        ' Solid Edge is activated whether the dialog closed or stayed open.
        g_SEApp.Activate()

    End Sub

    ''' <summary>The Cancel Button</summary>
    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        ' Nothing is written back; property values stay as they were last stored.
        Me.Hide() : Me.Close()
        g_SEApp.Activate()
    End Sub

    ''' <summary>Take the DVModelValue and place it in the Field Content</summary>
    Private Sub BtnFrom3D_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnFrom3D.Click
        Dim newText As TextBox
        Dim setProp As SE_AskProperties.PropertyField
        ' For each field without NoDft, the model value goes both into the property store and into
        ' the text box in its row.
        For numProp As Integer = 0 To SE_AskProperties.PropFields.Count - 1
            setProp = SE_AskProperties.PropFields(numProp)
            If Not setProp.NoDft Then
                SE_PropMapping.PropertiesIntern.SetPropertyValue(setProp.PropCol, setProp.PropName, setProp.DVModelValue)
                newText = CType(InnerTableLayout.GetControlFromPosition(1, numProp), TextBox)
                newText.Text = setProp.DVModelValue
            End If
            setProp = Nothing
        Next
    End Sub

    ''' <summary>Take the Filename and place Material either foirm filename or form material Table</summary>
    Private Sub BtnGetFromFilename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnGetFromFilename.Click
        Dim FilenameTextBox As TextBox, Pos As TableLayoutPanelCellPosition
        Dim NewString As String
        Dim MapIndex As Integer

        'backup Values
        UpdatePropListFromForm(False)

        ' The button's row identifies the field that is connected to the filename.
        Pos = InnerTableLayout.GetPositionFromControl(BtnGetFromFilename)
        FilenameTextBox = CType(InnerTableLayout.GetControlFromPosition(1, Pos.Row), TextBox)

        ' With mapping enabled, CalculateMapping gives the value; a Nothing result falls back to
        ' the name taken from the file.
        If GConfigMain.EnablePropertyMapping Then
            MapIndex = SE_AskProperties.PropFields(Pos.Row).MapIndex
            Dim mapDocument As SolidEdgeDocument = Nothing
            NewString = SE_PropMapping.CalculateMapping(MapIndex, mapDocument)
            If NewString Is Nothing Then
                FilenameTextBox.Text = SE_AskProperties.DialogData.sNameFromFile
            Else
                FilenameTextBox.Text = NewString
            End If
        Else
            FilenameTextBox.Text = SE_AskProperties.DialogData.sNameFromFile
        End If

        ' The new text is stored at once, before custom values are recalculated.
        SE_PropMapping.PropertiesIntern.SetPropertyValue(SE_AskProperties.PropFields(Pos.Row).PropCol,
                                                SE_AskProperties.PropFields(Pos.Row).PropName,
                                                FilenameTextBox.Text)

        ' Recalculates the customer-dependent values; UpdateFormValues then copies those that
        ' changed into their text boxes.
        SE_AskProperties.GetCustomValues(SE_AskProperties.DialogData.sCustomer)

        '..and distribute that to the controls
        UpdateFormValues()

    End Sub

#Region "Dropdown auslesen"

    ' Paint the disabled items of the combobox in coral

    Private Sub CboMaterial_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        ' Entries starting with "--" are drawn in coral without background or focus rectangle, so
        ' they do not look selectable. With no item selected there is nothing to draw.
        If e.Index < 0 Then Exit Sub
        ' The background and focus rectangle are drawn only for normal items.
        If IsItemDisabled(CboMaterial.Items(e.Index).ToString) Then
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Coral, e.Bounds)
        Else
            e.DrawBackground()
            e.Graphics.DrawString(CboMaterial.Items(e.Index).ToString, myFont, Brushes.Black, e.Bounds)
            e.DrawFocusRectangle()
        End If
    End Sub

    Private Sub CboMaterial_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' In the first table, choosing an entry that starts with "--" clears the selection, so
        ' such entries act as headings; for example picking "--Steel--" leaves SelectedIndex at
        ' -1.
        If SE_AskProperties.MatTablesCurrentIndex = 0 And IsItemDisabled(CboMaterial.SelectedItem) Then CboMaterial.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Nothing counts as a normal item; only text that starts with "--" is treated as disabled.
    ''' </summary>
    Private Function IsItemDisabled(CboItem As Object) As Boolean
        If CboItem Is Nothing Then
            Return False
        Else
            Return CboItem.ToString().StartsWith("--")
        End If

    End Function

#End Region

    Private Sub ContextMenuStrip1_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuMaterialTables.ItemClicked
        ' The Tag set in FillMaterialTableNames gives the table index; only the clicked item stays
        ' checked.
        Dim ClickedIndex = CType(CType(e.ClickedItem, ToolStripMenuItem).Tag, Integer)
        For numCtr As Integer = 0 To ContextMenuMaterialTables.Items.Count - 1
            CType(ContextMenuMaterialTables.Items(numCtr), ToolStripMenuItem).Checked = (numCtr = ClickedIndex)
        Next
        SE_AskProperties.MatTablesCurrentIndex = ClickedIndex
        ' Here the tooltip shows just the table name, and the combo box is refilled from the newly
        ' chosen table.
        If MatTableNames.Count > 0 Then
            ToolTip1.SetToolTip(LblMatTabs, MatTableNames(SE_AskProperties.MatTablesCurrentIndex))
            FillMaterialNames(CboMaterial)
        End If
    End Sub

#End Region

End Class
