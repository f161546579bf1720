''' <summary>
''' The models of the assembly, one row each: item id, revision, name, file, type, status, checkout
''' and drawings. While the filter is on, the models of the checked types are hidden.
''' </summary>
Friend Class DraftManagerDialog
    Inherits Form

    ''' <summary>
    ''' FillList reads ElementDict again on every rebuild, so the rows always follow the current
    ''' filter state.
    ''' </summary>
    Private ReadOnly Elements As ElementData
    Private ReadOnly ModelList As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}
    Private ReadOnly TypeList As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
    Private ReadOnly FilterBox As New CheckBox With {.Dock = DockStyle.Top, .Height = 40}

    Public Sub New(Elements As ElementData, Title As String)
        Me.Elements = Elements
        Dim Nls = VALRETIATool.ToolNls
        Text = Title
        Size = New Size(1150, 400)
        StartPosition = FormStartPosition.CenterScreen
        ' Cols and Widths pair by index and must stay the same length. Their order must match the
        ' order of the sub-items that FillList adds to each row.
        Dim Cols = {"ItemID", "RevID", "Name", "File", "Type", "Status", "Checkout", "Drawings"}
        Dim Widths = {90, 65, 110, 110, 80, 90, 100, 280}
        For i = 0 To Cols.Length - 1
            ModelList.Columns.Add(Nls.GetNLString("Dialog.Col" & Cols(i)), Widths(i))
        Next
        FilterBox.Text = Nls.GetNLString("Dialog.FilterOn")
        ' The box starts from the shared FilterOn value, and its handler writes changes back to
        ' it.
        FilterBox.Checked = FilterOn
        TypeList.Items.AddRange(DisplayTypes.ToArray())
        AddHandler FilterBox.CheckedChanged, Sub()
                                                 FilterOn = FilterBox.Checked
                                                 FillList()
                                             End Sub
        ' ItemCheck fires before the item's check state changes. The handler ignores e.NewValue
        ' and toggles the type by its text, so one click means one toggle.
        AddHandler TypeList.ItemCheck, Sub(sender, e)
                                           ToggleFilterType(CStr(TypeList.Items(e.Index)))
                                           FillList()
                                       End Sub
        Dim FilterPanel As New Panel With {.Dock = DockStyle.Right, .Width = 200}
        ' The Fill controls are added before the docked ones (TypeList before FilterBox, ModelList
        ' before FilterPanel). Docking then takes the top and right edges first, and the Fill
        ' control gets the rest.
        FilterPanel.Controls.Add(TypeList)
        FilterPanel.Controls.Add(FilterBox)
        Controls.Add(ModelList)
        Controls.Add(FilterPanel)
        ' This first fill is needed because neither handler has fired yet.
        FillList()
    End Sub

    Private Sub FillList()
        Dim Nls = VALRETIATool.ToolNls
        ' Each change to the filter clears and rebuilds every row, not just the rows it affects.
        ModelList.Items.Clear()
        For Each MI As BaseModelInfo In Elements.ElementDict.Values
            If FilterThisElement(MI) Then Continue For
            Dim Checkout = ""
            ' The user's own checkout wins. A model checked out by nobody keeps an empty Checkout
            ' column.
            If MI.ModelFile.IsCheckedOut Then
                Checkout = Nls.GetNLString("Dialog.CheckedOutByMe")
            ElseIf MI.ModelFile.IsCheckedOutOther Then
                ' The other user's name is passed along with the text.
                Checkout = Nls.GetNLString("Dialog.CheckedOutByOther", 0, MI.ModelFile.CheckedOutByUser)
            End If
            ' The last column joins the drawing file names with ", " and stays empty for a model
            ' without drawings.
            ModelList.Items.Add(New ListViewItem({MI.ItemID, MI.RevID, MI.ItemName, MI.ModelFile.FileName, MI.ElementTypeDisplayName, MI.ModelFile.Status, Checkout,
                                                  String.Join(", ", MI.DependentFiles.Select(Function(f) f.FileName))}))
        Next
    End Sub

End Class
