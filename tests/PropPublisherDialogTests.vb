Imports System.IO
Imports System.Windows.Forms
Imports SolidEdgeFramework_VALRETIA
Imports PropPublisher

''' <summary>One tool with the property dialog on for the class: its fields and the form are kept
''' for the whole session, as in the host.</summary>
Public Class PropDialogFixture
    ''' <summary>
    ''' Created once by xUnit and shared by all tests of the class, so the started tool, its options
    ''' and its forms carry over from one test to the next.
    ''' </summary>
    Friend ReadOnly App As New SolidEdgeFramework_VALRETIA.Application()
    Friend ReadOnly Folder As String = NewFolder()

    Public Sub New()
        ' Each entry is section, key, value for AdvProp.ini; PropertyName1 to 4 become dialog rows
        ' 0 to 3 (Title, Part number, Material, Project), which is how Field addresses them.
        For Each entry As String() In {
                New String() {"ToolOptions", "EnablePropertyDialog", "True"},
                New String() {"PropDialog", "TitleWidth", "150"}, New String() {"PropDialog", "FieldWidth", "250"},
                New String() {"PropDialog", "PropertyName1", "SummaryInformation|Title"}, New String() {"PropDialog", "PropertyAlias1", "Title"},
                New String() {"PropDialog", "PropertyMadatory1", "1"}, New String() {"PropDialog", "PropertyOption1", "NOASM"},
                New String() {"PropDialog", "PropertyName2", "Custom|Number"}, New String() {"PropDialog", "PropertyAlias2", "Part number"},
                New String() {"PropDialog", "PropertyOption2", "NOASM"},
                New String() {"PropDialog", "PropertyName3", "Custom|Material"}, New String() {"PropDialog", "PropertyAlias3", "Material"},
                New String() {"PropDialog", "PropertyOption3", "MATERIAL"},
                New String() {"PropDialog", "PropertyName4", "Custom|Project"}, New String() {"PropDialog", "PropertyAlias4", "Project"},
                New String() {"PropDialog", "PropertyDefault4", "P-100"}, New String() {"PropDialog", "PropertyOption4", "NOASM;NODFT"},
                New String() {"PropDialog", "PropertyName5", "NoCollection"}}
            ' All of these are written before StartPropPublisher runs at the end of the
            ' constructor, so the tool finds them when it starts.
            SetPreference(Folder, "AdvProp.ini", entry(0), entry(1), entry(2))
        Next
        App.MaterialsPath = Path.Combine(Folder, "Materials")
        Directory.CreateDirectory(App.MaterialsPath)
        ' File.Copy without overwrite throws on an existing target; the materials subfolder was
        ' only just created, so it starts empty.
        For Each file As String In Directory.GetFiles(Path.Combine(BinPath, "Materials"))
            IO.File.Copy(file, Path.Combine(App.MaterialsPath, Path.GetFileName(file)))
        Next
        StartPropPublisher(App, Folder)
    End Sub
End Class

''' <summary>
''' Each test plays the modal property dialog through a simulated BeforeDocumentSave; because the
''' fixture is shared, any state a test needs is set by that test itself, such as the form position
''' and material table index in the first test.
''' </summary>
Public Class PropPublisherDialogTests
    Implements IClassFixture(Of PropDialogFixture)

    Private ReadOnly App As SolidEdgeFramework_VALRETIA.Application
    Private ReadOnly Folder As String

    Public Sub New(fixture As PropDialogFixture)
        App = fixture.App
        Folder = fixture.Folder
    End Sub

    ''' <summary>
    ''' Column 1 holds the edit control of a row; row 2 is the Material ComboBox.
    ''' </summary>
    Private Shared Function Field(dialog As PropDialog, row As Integer) As Control
        Return dialog.InnerTableLayout.GetControlFromPosition(1, row)
    End Function

    ''' <summary>Saves the document while a timer plays the user: each step on the open dialog, one
    ''' per tick. A second timer closes and counts message boxes, and after 30 s every form.</summary>
    Private Function SaveWithDialog(doc As SolidEdgeDocument, ParamArray steps As Action(Of PropDialog)()) As Integer
        ' messages counts every form the closer closes: message boxes, any other form that is not
        ' a PropDialog, and the dialog itself after the timeout.
        Dim messages As Integer = 0, nextStep As Integer = 0, ticks As Integer = 0
        ' Windows Forms timers tick only while this thread pumps messages, which it does inside
        ' the modal loop that the save opens.
        Dim player As New System.Windows.Forms.Timer With {.Interval = 300}
        Dim closer As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler player.Tick,
            Sub()
                ' Only a visible PropDialog counts, so no step runs before the dialog has
                ' appeared.
                Dim dialog As PropDialog = System.Windows.Forms.Application.OpenForms.OfType(Of PropDialog)().FirstOrDefault(Function(f) f.Visible)
                If dialog Is Nothing OrElse nextStep >= steps.Length Then Return
                ' The counter moves before the step runs: a step that opens a message box starts a
                ' nested message loop, and a tick inside it then runs the next step rather than
                ' repeating this one.
                nextStep += 1
                steps(nextStep - 1)(dialog)
            End Sub
        AddHandler closer.Tick,
            Sub()
                ' More than 100 ticks of 300 ms is about 30 s; from then on the PropDialog is
                ' closed too, so a stuck dialog cannot hang the run.
                ticks += 1
                ' ToList takes a snapshot, because closing a form removes it from the collection
                ' being enumerated.
                For Each other As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().Where(Function(f) ticks > 100 OrElse Not TypeOf f Is PropDialog).ToList()
                    messages += 1
                    other.Close()
                Next
            End Sub
        player.Start()
        closer.Start()
        App.ApplicationEvents.RaiseBeforeDocumentSave(doc)
        player.Stop()
        closer.Stop()
        ' Fails if the dialog closed, or never showed, before all the steps had run.
        Assert.Equal(steps.Length, nextStep)
        Return messages
    End Function

    <Fact>
    Public Sub OkWritesTheFieldsAndTheChosenMaterialAtTheKeptPosition()
        ' The document has no Project property, so row 3 must show the configured default P-100.
        Dim doc As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "bracket.par",
            "<Document type='Part'><Properties set='SummaryInformation'><Property name='Title'>Bracket</Property></Properties>" &
            "<Global material='Steel' density='7850'/></Document>")), SolidEdgeDocument)
        ' The first assertion expects the dialog at exactly this stored position.
        VALRETIATool.ToolOptions.PrivateConfig.Form1Left = 300
        VALRETIATool.ToolOptions.PrivateConfig.Form1Top = 200
        ' the material table last chosen: recently used and favourite materials
        SE_AskProperties.MatTablesCurrentIndex = 0
        Dim shown As String = "", lists As String = ""

        SaveWithDialog(doc,
            Sub(dialog)
                ' The texts are joined without separators, so the expected string reads location,
                ' Bracket, Steel, P-100.
                shown = dialog.Location.ToString() & Field(dialog, 0).Text & Field(dialog, 2).Text & Field(dialog, 3).Text
                ' The ComboBox of the chosen table lists header lines such as "--- Recently used
                ' materials ---" as items next to the materials.
                lists = String.Join(",", dialog.ContextMenuMaterialTables.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text)) & "|" &
                        String.Join(",", CType(Field(dialog, 2), ComboBox).Items.Cast(Of Object)())
                Field(dialog, 0).Text = "Bracket left"
                ' Choosing POM also changes the density written to the document (1410), a value
                ' that neither the document nor the test supplies.
                CType(Field(dialog, 2), ComboBox).SelectedItem = "POM"
                dialog.BtnOK.PerformClick()
            End Sub)

        Assert.Equal("{X=300,Y=200}BracketSteelP-100", shown)
        Assert.Equal("Recently used and favorites,Metals,Plastics|--- Recently used materials ---,Aluminium,--- Favorite materials ---,Steel,POM", lists)
        Assert.Equal("Bracket left", doc.Properties.Item("SummaryInformation").Item("Title").Value)
        Assert.Equal("P-100", CustomProperty(doc, "Project"))
        Assert.Equal("POM", CustomProperty(doc, "Material"))
        ' XAttribute.ToString gives name="value"; the join checks the material, the density and
        ' that no other attribute exists.
        Assert.Equal("material=""POM"" density=""1410""", String.Join(" ", doc.Data.Element("Global").Attributes()))
    End Sub

    <Fact>
    Public Sub CancelKeepsTheMaterialAfterAnotherDocumentsOkChangedIt()
        Dim first As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "a.par", "<Document type='Part'><Global material='Steel'/></Document>")), SolidEdgeDocument)
        SaveWithDialog(first, Sub(dialog)
                                  Field(dialog, 0).Text = "A"
                                  CType(Field(dialog, 2), ComboBox).SelectedItem = "Aluminium"
                                  dialog.BtnOK.PerformClick()
                              End Sub)
        ' The density is given so the assertion can show that Cancel left it unchanged after the
        ' first document's OK chose Aluminium.
        Dim second As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "b.par", "<Document type='Part'><Global material='Steel' density='7850'/></Document>")), SolidEdgeDocument)

        SaveWithDialog(second, Sub(dialog) dialog.BtnCancel.PerformClick())

        Assert.Equal("Aluminium", CStr(first.Data.Element("Global").Attribute("material")))
        Assert.Equal("material=""Steel"" density=""7850""", String.Join(" ", second.Data.Element("Global").Attributes()))
    End Sub

    <Fact>
    Public Sub OkWithAnEmptyMandatoryFieldIsRefusedUntilItIsFilled()
        Dim doc As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "plate.par",
            "<Document type='Part'><Properties set='SummaryInformation'><Property name='Title'>Plate</Property></Properties></Document>")), SolidEdgeDocument)
        ' Set only by the second step, which runs only on a visible dialog, so True proves that
        ' the refused OK kept the dialog open.
        Dim stillOpen As Boolean

        Dim messages As Integer = SaveWithDialog(doc,
            Sub(dialog)
                ' Title is mandatory (PropertyMadatory1=1), so emptying it makes the OK below fail
                ' with a message box, which the closer then closes and counts.
                Field(dialog, 0).Text = ""
                Field(dialog, 1).Text = "P-7"
                dialog.BtnOK.PerformClick()
            End Sub,
            Sub(dialog)
                stillOpen = True
                Field(dialog, 0).Text = "Plate 2"
                dialog.BtnOK.PerformClick()
            End Sub)

        Assert.Equal(1, messages)
        Assert.True(stillOpen)
        Assert.Equal("Plate 2", doc.Properties.Item("SummaryInformation").Item("Title").Value)
        ' The Part number typed before the refused OK survives and is saved by the second OK.
        Assert.Equal("P-7", CustomProperty(doc, "Number"))
    End Sub

    <Fact>
    Public Sub DrawingTakesTheValuesOfItsModelFrom3D()
        ' Written but never opened: the drawing names it in ModelLink, and From3D reads the title,
        ' number and material from that file.
        WriteDocument(Folder, "shaft.par", "<Document type='Part'><Properties set='SummaryInformation'><Property name='Title'>Shaft</Property></Properties>" &
                      "<Properties set='Custom'><Property name='Number'>4711</Property></Properties><Global material='Copper'/></Document>")
        Dim doc As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "shaft.dft",
            "<Document type='Draft'><Properties set='SummaryInformation'><Property name='Title'>Old</Property></Properties>" &
            "<Properties set='Custom'><Property name='Number'>D-1</Property></Properties><ModelLink file='shaft.par'/></Document>")), SolidEdgeDocument)
        Dim shown As String = ""

        SaveWithDialog(doc,
            Sub(dialog)
                dialog.BtnFrom3D.PerformClick()
                ' In a drawing the Material and Project rows are disabled after From3D.
                shown = Field(dialog, 2).Text & Field(dialog, 2).Enabled.ToString() & Field(dialog, 3).Enabled.ToString()
                dialog.BtnOK.PerformClick()
            End Sub)

        Assert.Equal("CopperFalseFalse", shown)
        Assert.Equal("Shaft", doc.Properties.Item("SummaryInformation").Item("Title").Value)
        Assert.Equal("4711", CustomProperty(doc, "Number"))
        ' The material is shown in the dialog but is not written to the drawing's custom
        ' properties.
        Assert.Null(CustomProperty(doc, "Material"))

        ' in an assembly every field is disabled: the dialog still opens and closes with OK
        Dim asm As SolidEdgeDocument = CType(App.Documents.Open(WriteDocument(Folder, "shaft.asm", "<Document type='Assembly'/>")), SolidEdgeDocument)
        ' Starts True so the assertion below fails unless the step ran and read a disabled field.
        Dim enabled As Boolean = True
        ' No message box appears, although the assembly has no Title for the mandatory first row.
        Assert.Equal(0, SaveWithDialog(asm, Sub(dialog)
                                                 enabled = Field(dialog, 0).Enabled
                                                 dialog.BtnOK.PerformClick()
                                             End Sub))
        Assert.False(enabled)
    End Sub

End Class
