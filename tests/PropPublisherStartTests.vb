Imports System.IO
Imports SolidEdgeFramework_VALRETIA
Imports PropPublisher

Public Class PropPublisherStartTests

    <Fact>
    Public Sub ToolStartsWithShippedPreferencesAndSavesThroughItsEvents()
        Dim folder As String = NewFolder()
        Dim app As New Application()
        ' StartPropPublisher returns the started tool so it can be terminated at the end of the
        ' test.
        Dim tool As VALRETIATool = StartPropPublisher(app, folder)
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "a.par", "<Document type='Part'/>")), SolidEdgeDocument)

        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)

        ' the save reached the tool: the split unit properties of the shipped preferences are set
        Assert.Equal("kg", CustomProperty(doc, "MassUnit"))
        tool.TerminateTool()
    End Sub

    <Fact>
    Public Sub ToolRefusesAnotherMajorVersionAndGetsNoEvents()
        Dim folder As String = NewFolder()
        Dim app As New Application("111.0.0.0")
        Dim tool As New VALRETIATool
        Dim appObject As Object = app

        Assert.False(tool.InitializeToolEx("en-US", appObject, folder))

        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "a.par", "<Document type='Part'/>")), SolidEdgeDocument)
        ' The refused tool did not hook the save, so no unit property appears.
        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)
        Assert.Null(CustomProperty(doc, "MassUnit"))
    End Sub

    <Fact>
    Public Sub ToolWithoutGlobalPreferencesFailsToStart()
        Dim app As New Application()
        Dim tool As New VALRETIATool
        Dim appObject As Object = app
        Assert.False(tool.InitializeToolEx("en-US", appObject, ""))

        ' without an application either, once no earlier start left options behind
        tool.TerminateTool()
        Assert.False(tool.InitializeTool("en-US", Nothing))
    End Sub

    <Fact>
    Public Sub ToolInfoTextsComeFromTheLanguageFile()
        Dim info As New PBUToolInfo
        Assert.Equal("en-US", info.GetLanguage())
        ' The description is checked only by how it starts.
        Assert.StartsWith("Writes physical, sheet-metal", info.GetToolDescription())
    End Sub

End Class
