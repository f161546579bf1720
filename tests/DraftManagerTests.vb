Imports System.IO
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
Imports DraftManager
Imports WinForms = System.Windows.Forms

''' <summary>
''' Tests the DraftManager tool against an Application built from XML document files written into a
''' fresh folder by NewFolder and WriteDocument. The expected ids, status and drawings all follow
''' from the attributes written by WriteAssembly and WriteTeamcenter.
''' </summary>
Public Class DraftManagerTests

    ''' <summary>
    ''' Creates the tool directly and fails the test unless InitializeToolEx reports success with an
    ''' empty global path. Tests that only use BuildElementData still call it and drop the returned
    ''' tool.
    ''' </summary>
    Private Shared Function StartDraftManager(app As Application) As VALRETIATool
        Dim tool As New VALRETIATool
        Assert.True(tool.InitializeToolEx("en-US", CObj(app), ""))
        Return tool
    End Function

    ''' <summary>top.asm in the folder: a.par (100-001 B, checked out by the current user) with a
    ''' drawing in a subfolder, b.psm (100-002 A, checked out by someone), the non-graphic grease.par
    ''' with a drawing, and the sub-assembly sub/sub.asm with c.par.</summary>
    Private Shared Function WriteAssembly(folder As String) As String
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        Directory.CreateDirectory(Path.Combine(folder, "drawings"))
        ' Placeholders are {0} document type, {1} LastSavedBy, {2} DocumentNumber and {3}
        ' RevisionNumber; every file written from this template has status CheckedOut.
        Dim summary = "<Document type='{0}' status='CheckedOut'><Properties set='SummaryInformation'><Property name='LastSavedBy'>{1}</Property>" &
                      "<Property name='DocumentNumber'>{2}</Property><Property name='RevisionNumber'>{3}</Property></Properties></Document>"
        ' LastSavedBy is the current Windows account name without its domain part, so DOMAIN\name
        ' becomes name. The listing expects by me for a.par only because this matches the running
        ' user.
        WriteDocument(folder, "a.par", String.Format(summary, "Part", Security.Principal.WindowsIdentity.GetCurrent().Name.Split("\"c).Last(), "100-001", "B"))
        WriteDocument(folder, "b.psm", String.Format(summary, "SheetMetal", "someone", "100-002", "A"))
        WriteDocument(folder, "grease.par", "<Document type='Part'/>")
        WriteDocument(folder, "sub/c.par", "<Document type='Part' status='Released'/>")
        WriteDocument(folder, "sub/sub.asm", "<Document type='Assembly'><Occurrence file='c.par'/></Document>")
        ' The link is relative to the drawings subfolder, and the listing still pairs a.dft with
        ' a.par, so it must be resolved from the drawing's own folder.
        WriteDocument(folder, "drawings/a.dft", "<Document type='Draft'><ModelLink file='../a.par'/></Document>")
        ' grease.par has this drawing yet never appears in the listing, since its occurrence in
        ' top.asm is non-graphic.
        WriteDocument(folder, "grease.dft", "<Document type='Draft'><ModelLink file='grease.par'/></Document>")
        Return WriteDocument(folder, "top.asm", "<Document type='Assembly'><Occurrence file='a.par'/><Occurrence file='b.psm'/>" &
                             "<Occurrence file='grease.par' nonGraphic='true'/><Occurrence file='sub/sub.asm'/></Document>")
    End Function

    ''' <summary>The Teamcenter session of the folder: a.par is item 000816 B of type Part, checked out by
    ''' someone, with a drawing on the server that no cached drawing's link tells of.</summary>
    Private Shared Sub WriteTeamcenter(folder As String, loggedIn As Boolean)
        ' Boolean.ToString gives True or False, hence ToLower for the XML attribute. The item type
        ' A2Part is displayed as Part, and the item's Released status and checkout by someone
        ' differ from what a.par's own file says.
        WriteDocument(folder, "DataManagement.xml", "<DataManagement mode='Teamcenter' loggedIn='" & loggedIn.ToString().ToLower() & "'><Type name='A2Part' display='Part'/>" &
                      "<Item id='000816' revision='B' name='Bracket' type='A2Part' status='Released' checkedOutBy='someone' file='a.par'><Drawing file='a_server.dft'/></Item></DataManagement>")
    End Sub

    <Fact>
    Public Sub CommandListsEachModelWithItsIdsStatusAndDrawings()
        Dim app As New Application()
        Dim tool = StartDraftManager(app)
        Dim doc As Object = app.Documents.Open(WriteAssembly(NewFolder()))
        Dim rows As String() = Nothing
        ' The callback reads every row of the dialog's single ListView, joining each row's
        ' sub-item texts with |, then closes the dialog; command 0 is started on the open top.asm.
        AnswerDialog(Sub(dlg)
                         rows = dlg.Controls.OfType(Of WinForms.ListView).Single().Items.Cast(Of WinForms.ListViewItem).Select(
                             Function(i) String.Join("|", i.SubItems.Cast(Of WinForms.ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
                         dlg.Close()
                     End Sub, Sub() tool.StartCommand(0, doc))

        ' item id, revision, name, file, type, status, checkout, drawings; grease.par is non-graphic
        Assert.Equal({"||top.asm|top.asm|Model|Available||",
                      "100-001|B|a.par|a.par|Model|Checked out|by me|a.dft",
                      "100-002|A|b.psm|b.psm|Model|Checked out|by someone|",
                      "||sub.asm|sub.asm|Model|Available||",
                      "||c.par|c.par|Model|Released||"}, rows)
        tool.TerminateTool()
    End Sub

    <Fact>
    Public Sub OccurrenceNotActivatedHasNoIdsAndUnknownStatus()
        Dim app As New Application()
        Dim top = CType(app.Documents.Open(WriteAssembly(NewFolder())), AssemblyDocument)
        ' Unmanaged mode with seven dummy localized strings S0 to S6, so the status text in the
        ' result shows which entry the factory picked: S0.
        Dim factory As New ModelInfoFactory With {.MgmMode = ModelInfoFactory.EManagedMode.Unmanaged}
        factory.SetL10NStrings("Model", Enumerable.Range(0, 7).Select(Function(i) "S" & i).ToList())
        ' Item is 1-based here: item 1 is a.par, the first occurrence written by WriteAssembly.
        Dim occ = top.Occurrences.Item(1)

        Dim info = factory.GetModelInfo(occ, New VALRETIA.SolidEdge.Model.OccurrenceNodeInfo(occ), False)

        ' Although a.par's file carries number 100-001, revision B and a checkout, an occurrence
        ' that was never activated yields ? for both ids and is not counted as checked out.
        Assert.Equal({"?", "?", "a.par", "S0"}, {info.ItemID, info.RevID, info.ItemName, info.ModelFile.Status})
        Assert.False(info.ModelFile.IsCheckedOut)
    End Sub

    <Fact>
    Public Sub BuiltInManagementFindsDrawingsAnywhereInItsLibrary()
        Dim library = NewFolder()
        Dim app As New Application()
        StartDraftManager(app)
        ' The models go into a models subfolder of the library while b.dft sits in the library
        ' root, above the model's folder.
        Dim top = CType(app.Documents.Open(WriteAssembly(Path.Combine(library, "models"))), AssemblyDocument)
        WriteDocument(library, "b.dft", "<Document type='Draft'><ModelLink file='models/b.psm'/></Document>")
        Dim b = Path.Combine(library, "models", "b.psm")

        ' without data management only the model's folder and below are searched
        Assert.False(BuildElementData(app, top).ElementDict(b).HasDraft)
        ' BuildElementData runs again after the data management file appears, and this time, in
        ' BuiltIn mode, the root drawing is found through its models/b.psm link.
        WriteDocument(library, "DataManagement.xml", "<DataManagement mode='BuiltIn'/>")
        Assert.Equal("b.dft", BuildElementData(app, top).ElementDict(b).DependentFiles.Single().FileName)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub TeamcenterModelsComeFromTheirItems(loggedIn As Boolean)
        Dim folder = NewFolder()
        Dim app As New Application()
        StartDraftManager(app)
        Dim top = CType(app.Documents.Open(WriteAssembly(folder)), AssemblyDocument)
        ' The session file is written after top.asm is opened, yet the Teamcenter values asserted
        ' below still come from it.
        WriteTeamcenter(folder, loggedIn)

        Dim models = BuildElementData(app, top).ElementDict

        Dim a = models(Path.Combine(folder, "a.par"))
        ' Id, revision, name and status come from the item, not from a.par's own summary (100-001,
        ' B, CheckedOut), and A2Part is shown by its display name.
        Assert.Equal({"000816", "B", "Bracket", "Part", "Released"}, {a.ItemID, a.RevID, a.ItemName, a.ElementTypeDisplayName, a.ModelFile.Status})
        ' checkedOutBy someone makes it checked out by another user even though a.par's
        ' LastSavedBy is the current user.
        Assert.True(a.ModelFile.IsCheckedOutOther)
        Assert.False(a.ModelFile.IsCheckedOut)
        ' logged in the server's where-used answers; offline the cached drawings that link the model
        Assert.Equal(If(loggedIn, "a_server.dft", "a.dft"), a.DependentFiles.Single().FileName)
        Dim c = models(Path.Combine(folder, "sub", "c.par"))
        ' c.par has no item in the session, so it gets ? ids, the generic Model type and Unknown
        ' status, not the Released of its file.
        Assert.Equal({"?", "?", "Model", "Unknown"}, {c.ItemID, c.RevID, c.ElementTypeDisplayName, c.ModelFile.Status})
    End Sub

    <Fact>
    Public Sub FilterHidesTheToggledTypesOnlyWhileOn()
        Dim folder = NewFolder()
        Dim app As New Application()
        StartDraftManager(app)
        Dim top = CType(app.Documents.Open(WriteAssembly(folder)), AssemblyDocument)
        WriteTeamcenter(folder, True)
        Dim models = BuildElementData(app, top)
        Dim a = models.ElementDict(Path.Combine(folder, "a.par"))
        Dim c = models.ElementDict(Path.Combine(folder, "sub", "c.par"))
        ' One entry per display name: Part from a.par's item and Model from the elements without
        ' an item; sorted because the order is not asserted.
        Assert.Equal({"Model", "Part"}, DisplayTypes.OrderBy(Function(t) t))

        ' ToggleFilterType returns the new state of the type: True when Part becomes hidden, False
        ' when it is shown again.
        Assert.True(ToggleFilterType("Part"))
        ' While FilterOn is False nothing is filtered, not even a hidden type.
        Assert.False(FilterThisElement(a))
        FilterOn = True
        Try
            Assert.True(FilterThisElement(a))
            ' c is of type Model, which is not hidden.
            Assert.False(FilterThisElement(c))
            Assert.False(ToggleFilterType("Part"))
            Assert.False(FilterThisElement(a))

            ' a new assembly starts with no type hidden
            ToggleFilterType("Part")
            ' Part is hidden again before AddFoundTypesInAssembly, which empties FilterTypes for
            ' the new assembly.
            AddFoundTypesInAssembly(models)
            Assert.Empty(FilterTypes)
        Finally
            ' FilterOn and FilterTypes are shared state, so FilterOn is turned off even when an
            ' assertion fails, keeping it from leaking into other tests.
            FilterOn = False
        End Try
    End Sub

End Class
