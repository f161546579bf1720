Imports System.IO
Imports System.Xml.Linq
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports LanreBex

''' <summary>What the tolerance table's tests share: the tool started as the host starts it, drawings
''' written from the XML of their active sheet, and modal dialogs answered from a timer.</summary>
Friend Module TolTableHost

    ''' <summary>
    ''' Starts the tool the way the host does, passing the application as an Object and the test
    ''' folder as the global path. The test fails at once if initialization returns False.
    ''' </summary>
    Friend Function StartLanreBex(app As Application, folder As String) As VALRETIATool
        Dim tool As New VALRETIATool
        Dim appObject As Object = app
        Assert.True(tool.InitializeToolEx("en-US", appObject, folder))
        Return tool
    End Function

    ''' <summary>Opens a drawing whose working sheet (A3, 420 x 297 mm) holds the given XML.</summary>
    Friend Function OpenDrawing(app As Application, folder As String, sheetXml As String, Optional more As String = "") As DraftDocument
        ' A fresh GUID file name lets several drawings share one folder without overwriting each
        ' other. The working sheet points at the background sheet BG, which receives the optional
        ' more XML.
        Dim file As String = WriteDocument(folder, Guid.NewGuid().ToString("N") & ".dft",
            "<Document type='Draft'><Section type='Working'><Sheet name='Sheet1' width='0.42' height='0.297' background='BG'>" &
            sheetXml & "</Sheet></Section><Section type='Background'><Sheet name='BG' width='0.42' height='0.297'>" & more & "</Sheet></Section></Document>")
        Return CType(app.Documents.Open(file), DraftDocument)
    End Function

    ''' <summary>The settings saved on a sheet, as XML.</summary>
    Friend Function SavedSettings(sheet As Sheet) As XElement
        ' Settings live in the TolTableAttr attribute of the PBUSETools set. If either is missing,
        ' the result is Nothing, which the tests use to assert that nothing was saved.
        Dim list As AttributeSet = sheet.AttributeSets.Item("PBUSETools")
        Return If(list Is Nothing OrElse list.Item("TolTableAttr") Is Nothing, Nothing, XElement.Parse(list.Item("TolTableAttr").Value))
    End Function

End Module

Public Class TolTableStartTests

    <Fact>
    Public Sub ToolStartsWithShippedFilesAndEnablesItsCommandsOnDrawingsOnly()
        Dim folder As String = NewFolder()
        Dim app As New Application()
        Dim tool As VALRETIATool = StartLanreBex(app, folder)

        ' On a part document GetUpdatedUICommand(0) is expected to be 0, and once a drawing is
        ' open it is expected to be 1.
        app.Documents.Open(WriteDocument(folder, "a.par", "<Document type='Part'/>"))
        Assert.Equal(0, tool.GetUpdatedUICommand(0))
        OpenDrawing(app, folder, "")
        Assert.Equal(1, tool.GetUpdatedUICommand(0))

        ' After TerminateTool the command count is expected to be 0.
        tool.TerminateTool()
        Assert.Equal(0, tool.GetCommandCount())
    End Sub

    <Fact>
    Public Sub WithoutGlobalPreferencesTheToolSaysSoAndLocksItsCommands()
        Dim folder As String = NewFolder()
        ' Removing ClsTab.xml from the copied global preferences is what makes initialization
        ' fail.
        File.Delete(Path.Combine(folder, "ClsTab.xml"))
        Dim app As New Application()
        Dim tool As New VALRETIATool
        Dim appObject As Object = app
        Dim started As Boolean = True
        Dim caption As String = ""

        ' The timer in AnswerDialog finds the modal dialog opened inside InitializeToolEx, records
        ' its caption and closes it, so the call can return with its result.
        AnswerDialog(Sub(f)
                         caption = f.Text
                         f.Close()
                     End Sub, Sub() started = tool.InitializeToolEx("en-US", appObject, folder))

        Assert.False(started)
        Assert.Equal("ClsTab", caption)
        Dim doc As DraftDocument = OpenDrawing(app, folder, "")
        Assert.Equal(0, tool.GetUpdatedUICommand(0))
        Dim docObject As Object = doc
        ' Command 0 is still started on a drawing, but the failed start must leave no settings on
        ' the sheet.
        tool.StartCommand(0, docObject)
        Assert.Null(SavedSettings(doc.ActiveSheet))

        ' a start without an application has no global path: with no options from an earlier start
        ' in the process, it fails
        GetType(VALRETIATool).GetField("_ToolOptions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Assert.False(New VALRETIATool().InitializeTool("en-US", Nothing))
    End Sub

    <Fact>
    Public Sub ToolAndCommandTextsComeFromTheLanguageFile()
        Dim tool As VALRETIATool = StartLanreBex(New Application(), NewFolder())
        ' The three commands have indices 0 to 2. Their texts, descriptions, status bar texts and
        ' icon file names are expected as the en-US language file gives them.
        Assert.Equal(3, tool.GetCommandCount())
        Assert.Equal("Delete tolerance table", tool.GetCommandText(2))
        Assert.Equal("Set up the table of dimension tolerances in a dialog and draw it", tool.GetCommandDescription(1))
        Assert.Equal("Drawing the tolerance table", tool.GetCommandStatusBar(0))
        Assert.Equal("ClsTab_Cmd2.bmp", tool.GetCommandIconFile(1))

        ' The tool description comes from a separate VALRETIAToolInfo object, whose language must
        ' be set before it is read.
        Dim info As New VALRETIAToolInfo
        info.SetLanguage("en-US")
        Assert.Equal("Draws the table of the dimension tolerances of a drawing sheet", info.GetToolDescription())
    End Sub

    <Fact>
    Public Sub CommandsBelongToTheDraftEnvironment()
        Dim tool As VALRETIATool = StartLanreBex(New Application(), NewFolder())
        ' The given environment identifier returns commands 0, 1 and 2, and any other identifier
        ' returns Nothing.
        Assert.Equal({0, 1, 2}, tool.GetEnvironmentCommands("{08244193-B78D-11D2-9216-00C04F79BE98}"))
        Assert.Null(tool.GetEnvironmentCommands("{00000000-0000-0000-0000-000000000001}"))
    End Sub

    <Fact>
    Public Sub OldFormatSettingsOnTheSheetAreUpgradedWhenTheTableIsDrawn()
        Dim folder As String = NewFolder()
        Dim app As New Application()
        Dim tool As VALRETIATool = StartLanreBex(app, folder)
        ' Old format: the root is TolTableProperties and the row height is stored as LineHeight.
        ' Drawing the table saves TolTableProperties1, moves 0.007 to CellHeight, keeps SelectPos
        ' and TabellenForm, and adds FilePrefsVersion 1.
        Dim old As String = "<TolTableProperties><SelectPos>BottomRight</SelectPos><TabellenForm>Limits</TabellenForm>" &
                            "<BreiteMass>0.03</BreiteMass><LineHeight>0.007</LineHeight></TolTableProperties>"
        Dim doc As DraftDocument = OpenDrawing(app, folder, "<AttributeSet name='PBUSETools'><Attribute name='TolTableAttr'><![CDATA[" & old & "]]></Attribute></AttributeSet>")

        Dim docObject As Object = doc
        tool.StartCommand(0, docObject)

        Dim saved As XElement = SavedSettings(doc.ActiveSheet)
        Assert.Equal("TolTableProperties1", saved.Name.LocalName)
        Assert.Equal("0.007", saved.Element("CellHeight").Value)
        Assert.Equal("BottomRight", saved.Element("SelectPos").Value)
        Assert.Equal("Limits", saved.Element("TabellenForm").Value)
        Assert.Equal("1", saved.Element("FilePrefsVersion").Value)
    End Sub

End Class
