Imports System.IO
Imports SolidEdgeFramework_VALRETIA
Imports PropPublisher

''' <summary>Assembly sums and drawing data (jobs 6 and 7 of the property publisher).</summary>
Public Class PropPublisherAssemblyTests

    ''' <summary>
    ''' Comment text the publisher gives the variables it writes; assertions compare against it to
    ''' tell published values from carried-over ones, such as a sub-assembly's own comment.
    ''' </summary>
    Private Const Published As String = "VALRETIA AdvPropPublisher, published this variable"

    ''' <summary>A steel part of one closed face; computed: with its physical properties already stored.</summary>
    Private Shared Function Part(volume As Double, area As Double, Optional computed As Boolean = False, Optional type As String = "Normal") As String
        ' InvariantCulture keeps a decimal point in the XML, so 0.016 is written as 0.016 and not
        ' 0,016 on a machine whose culture uses a comma.
        Dim v As String = volume.ToString(Globalization.CultureInfo.InvariantCulture), a As String = area.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Normal bodies become Part documents, while other types such as SheetMetal name both the
        ' document and the body type. computed adds stored physical properties with mass 7850 ×
        ' volume, e.g. 0.0001 m³ gives 0.785 kg.
        Return "<Document type='" & If(type = "Normal", "Part", type) & "' geometricVersion='1'><Global density='7850'/><Model bodyType='" & type & "' volume='" & v & "'>" &
            "<Body><Shell><Face id='1' area='" & a & "'/></Shell></Body>" &
            If(computed, "<PhysicalProperties density='7850' volume='" & v & "' area='" & a & "' mass='" & (7850 * volume).ToString(Globalization.CultureInfo.InvariantCulture) & "'/>", "") &
            "</Model></Document>"
    End Function

    ''' <summary>
    ''' Arguments that start with &lt; are inserted as written, for occurrences with extra
    ''' attributes or their own bodies; any other argument becomes a plain occurrence of that file.
    ''' version becomes the geometricVersion that later shows up as the stamp.
    ''' </summary>
    Private Shared Function Assembly(version As Integer, ParamArray occurrences As String()) As String
        Return "<Document type='Assembly' geometricVersion='" & version & "'>" & String.Concat(occurrences.Select(Function(o) If(o.StartsWith("<"), o, "<Occurrence file='" & o & "'/>"))) & "</Document>"
    End Function

    ''' <summary>
    ''' Writes the preferences into the new folder before StartPropPublisher, which receives that
    ''' folder; the enum modes are stored as their integer values. Assembly and drawing calculation
    ''' and volume summing are enabled for every caller.
    ''' </summary>
    Private Shared Function StartWithAssemblies(app As Application, surfaceMode As ToolOptionsValues.AsmSumSurfaceMode, errorMode As ToolOptionsValues.AsmSumErrorMode) As String
        Dim folder As String = NewFolder()
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "EnableAssemblyCalculation", "True")
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "EnableDraftCalculation", "True")
        SetPreference(folder, "AdvProp.ini", "AssemblyOptions", "SumVolumeMode", "True")
        SetPreference(folder, "AdvProp.ini", "AssemblyOptions", "SumSurfaceMode", CInt(surfaceMode))
        SetPreference(folder, "AdvProp.ini", "AssemblyOptions", "SumErrorMode", CInt(errorMode))
        StartPropPublisher(app, folder)
        Return folder
    End Function

    ''' <summary>Opens and saves each document in turn; returns the last.</summary>
    Private Shared Function SaveInTurn(app As Application, folder As String, ParamArray names As String()) As SolidEdgeDocument
        Dim doc As SolidEdgeDocument = Nothing
        For Each name As String In names
            doc = CType(app.Documents.Open(Path.Combine(folder, name)), SolidEdgeDocument)
            app.ApplicationEvents.RaiseBeforeDocumentSave(doc)
            app.ApplicationEvents.RaiseAfterDocumentSave(doc)
        Next
        Return doc
    End Function

    <Fact>
    Public Sub SaveOfAssemblySumsItsPartsAndTheSurfaceOfItsSubAssembly()
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll, ToolOptionsValues.AsmSumErrorMode.OnlyFirstError)
        WriteDocument(folder, "p.par", Part(0.0001, 0.016))
        WriteDocument(folder, "s.psm", Part(0.00004, 0.04, type:="SheetMetal"))
        WriteDocument(folder, "q.par", Part(0.00001, 0.002))
        WriteDocument(folder, "sub.asm", Assembly(2, "q.par"))
        ' The second q.par occurrence has include='false' and adds nothing, so q.par counts only
        ' through sub.asm.
        WriteDocument(folder, "top.asm", Assembly(5, "p.par", "s.psm", "sub.asm", "<Occurrence file='q.par' include='false'/>"))

        ' Parts first, then sub.asm, then top.asm, so each sum is built from documents already
        ' calculated.
        Dim top As SolidEdgeDocument = SaveInTurn(app, folder, "p.par", "s.psm", "q.par", "sub.asm", "top.asm")

        ' 7850 kg/m³ x (0.0001 + 0.00004 + 0.00001) m³; surfaces 0.016 + 0.04 + the sub-assembly's 0.002 m²
        Assert.Equal(1.1775, PropPublisherPhysicalTests.Variable(top, "Mass").Value, 9)
        ' Lengths are in mm: 0.00015 m³ is 150000 mm³, and 0.058 m² is 58000 mm².
        Assert.Equal(150000.0, CDbl(CustomProperty(top, "VolumeNumber")), 6)
        Assert.Equal(58000.0, CDbl(CustomProperty(top, "SurfaceNumber")), 6)
        Assert.Equal(Published, PropPublisherPhysicalTests.Variable(top, "Surface_Area").GetComment())
        ' The stamp equals top.asm's geometricVersion of 5.
        Assert.Equal("5", CustomProperty(top, "__PAP_Phys_Version"))
    End Sub

    <Fact>
    Public Sub SheetMetalSurfaceModeSumsSheetMetalBodiesAndSolidBodyOverrides()
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPSM, ToolOptionsValues.AsmSumErrorMode.OnlyFirstError)
        ' Both parts already carry their physical properties, so only top.asm is saved.
        WriteDocument(folder, "p.par", Part(0.0001, 0.016, True))
        WriteDocument(folder, "s.psm", Part(0.00004, 0.04, True, "SheetMetal"))
        WriteDocument(folder, "top.asm", Assembly(1, "p.par", "s.psm", "<Occurrence file='p.par'><Body><Shell><Face id='1' area='0.005'/></Shell></Body></Occurrence>"))

        Dim top As SolidEdgeDocument = SaveInTurn(app, folder, "top.asm")

        ' In this mode s.psm's 0.04 m² and the 0.005 m² body of the overriding p.par occurrence
        ' count, while the plain p.par's 0.016 does not: 0.045 m², i.e. 45000 mm².
        Assert.Equal(45000.0, CDbl(CustomProperty(top, "SurfaceNumber")), 6)
    End Sub

    <Fact>
    Public Sub PhysicalPropertiesCommandRecalculatesSubPartsDepthFirstAndReportsWriteProtectedOnes()
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll, ToolOptionsValues.AsmSumErrorMode.OnlyFirstError)
        WriteDocument(folder, "p.par", Part(0.0001, 0.016))
        WriteDocument(folder, "q.par", Part(0.00001, 0.002))
        ' r.par is write-protected and has no marker, so it must appear in the report. t.par below
        ' is also write-protected but carries Teamcenter-Elementtyp Standard and must not.
        File.SetAttributes(WriteDocument(folder, "r.par", Part(0.00002, 0.003)), FileAttributes.ReadOnly)
        File.SetAttributes(WriteDocument(folder, "t.par", Part(0.00002, 0.003).Replace("<Model", "<Properties set='Custom'><Property name='Teamcenter-Elementtyp'>Standard</Property></Properties><Model")), FileAttributes.ReadOnly)
        WriteDocument(folder, "sub.asm", Assembly(2, "q.par", "p.par", "r.par", "t.par"))
        ' top.asm is only opened, not saved; the recalculation comes from the command event.
        Dim top As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "top.asm", Assembly(5, "sub.asm", "p.par"))), SolidEdgeDocument)

        ' Raising AfterCommandRun with 25038 starts the recalculation; every message box is
        ' answered Yes and its text collected.
        Dim messages As List(Of String) = PropPublisherPhysicalTests.AnswerMessageBoxes(Sub() app.ApplicationEvents.RaiseAfterCommandRun(25038), Windows.Forms.DialogResult.Yes)

        Assert.StartsWith("Recalculate the physical properties of all parts of top.asm", messages(0))
        Assert.Contains("r.par (no write access)", messages(1))
        Assert.DoesNotContain("t.par", messages(1))
        ' Exactly two messages: the question and the report.
        Assert.Equal(2, messages.Count)
        ' q.par, recalculated inside sub.asm: 7850 × 0.00001 m³ = 0.0785 kg.
        Assert.Equal(0.0785, CDbl(CustomProperty(app.Documents.Open(Path.Combine(folder, "q.par"), 8), "MassNumber")), 9)
        Assert.Equal(Published, PropPublisherPhysicalTests.Variable(app.Documents.Open(Path.Combine(folder, "sub.asm"), 8), "Surface_Area").GetComment())
        ' the sub-assembly (0.002 + 0.016 + 0.003 + 0.003 m²) and the part again
        Assert.Equal(40000.0, CDbl(CustomProperty(top, "SurfaceNumber")), 6)
        ' The volumes of sub.asm's parts, 0.00001 + 0.0001 + 0.00002 + 0.00002 = 0.00015 m³, plus
        ' 0.0001 for p.par give 0.00025 m³, i.e. 1.9625 kg; the write-protected parts still count.
        Assert.Equal(7850 * 0.00025, PropPublisherPhysicalTests.Variable(top, "Mass").Value, 9)
    End Sub

    <Fact>
    Public Sub OutOfDateAssemblyIsReportedByErrorModeAndLosesItsVersionStamp()
        ' Each mode gets a fresh Application and folder, so nothing from the first pass carries
        ' over.
        For Each mode As ToolOptionsValues.AsmSumErrorMode In {ToolOptionsValues.AsmSumErrorMode.OnlyFirstError, ToolOptionsValues.AsmSumErrorMode.NoErrors}
            Dim app As New Application()
            Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll, mode)
            WriteDocument(folder, "p.par", Part(0.0001, 0.016))
            Dim top As SolidEdgeDocument = Nothing

            ' p.par is never saved and has no stored properties, so top.asm cannot be summed.
            ' WriteDocument returns a full path, and Path.Combine inside SaveInTurn keeps a rooted
            ' second part as it is.
            Dim messages As List(Of String) = PropPublisherPhysicalTests.AnswerMessageBoxes(Sub() top = SaveInTurn(app, folder, WriteDocument(folder, "top.asm", Assembly(3, "p.par"))))

            ' OnlyFirstError shows one message; NoErrors shows none.
            Assert.Equal(If(mode = ToolOptionsValues.AsmSumErrorMode.NoErrors, 0, 1), messages.Count)
            ' After the failed sum the stamp is empty and no MassNumber exists.
            Assert.Equal("", CustomProperty(top, "__PAP_Phys_Version"))
            Assert.Null(CustomProperty(top, "MassNumber"))
        Next
    End Sub

    ''' <summary>Saves an assembly of a calculated sub-assembly (one computed part, stamped, with the
    ''' given variables), answering the messages with No; returns their texts.</summary>
    Private Shared Function SaveAboveCalculatedSubAssembly(errorMode As ToolOptionsValues.AsmSumErrorMode, subVariables As String, ByRef top As SolidEdgeDocument) As List(Of String)
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll, errorMode)
        WriteDocument(folder, "q.par", Part(0.00001, 0.002, True))
        WriteDocument(folder, "sub.asm", "<Document type='Assembly' geometricVersion='2'><Occurrence file='q.par'/>" &
            "<Properties set='Custom'><Property name='__PAP_Phys_Version'>2</Property></Properties><Variables>" & subVariables & "</Variables></Document>")
        Dim topFile As String = WriteDocument(folder, "top.asm", Assembly(3, "sub.asm"))
        Dim saved As SolidEdgeDocument = Nothing
        Dim messages As List(Of String) = PropPublisherPhysicalTests.AnswerMessageBoxes(Sub() saved = SaveInTurn(app, folder, topFile), Windows.Forms.DialogResult.No)
        top = saved
        Return messages
    End Function

    <Fact>
    Public Sub MissingSubAssemblySurfaceIsReportedOnceAndInvalidatesTheSum()
        Dim top As SolidEdgeDocument = Nothing

        Dim messages As List(Of String) = SaveAboveCalculatedSubAssembly(ToolOptionsValues.AsmSumErrorMode.OnlyFirstError, "", top)

        ' With no variables in sub.asm, the missing Surface_Area is reported together with the
        ' note that further errors of this kind are suppressed.
        Assert.Equal("Variable ""Surface_Area"" is not defined in top.asm." & vbNewLine & "No further errors of this kind are shown.", messages(0))
        ' the failed sum of the active document offers a recalculation
        Assert.StartsWith("The surface sum of top.asm", messages(1))
        Assert.Equal(2, messages.Count)
        Assert.Equal("", CustomProperty(top, "__PAP_Phys_Version"))
    End Sub

    <Fact>
    Public Sub InvalidSubAssemblySurfaceGivesItsCommentToTheSurfaceVariable()
        Dim top As SolidEdgeDocument = Nothing

        ' A surface of -1 with a comment is taken as invalid; with NoErrors only the question
        ' about the failed sum remains.
        Dim messages As List(Of String) = SaveAboveCalculatedSubAssembly(ToolOptionsValues.AsmSumErrorMode.NoErrors,
            "<Variable name='Surface_Area' value='-1' unit='13' comment='stale: '/>", top)

        Assert.StartsWith("The surface sum of top.asm", messages.Single())
        ' The sub-assembly's comment is carried over to top.asm's Surface_Area, while Mass keeps
        ' the publisher's comment.
        Assert.Equal("stale: ", PropPublisherPhysicalTests.Variable(top, "Surface_Area").GetComment())
        Assert.Equal(Published, PropPublisherPhysicalTests.Variable(top, "Mass").GetComment())
        Assert.Equal("", CustomProperty(top, "__PAP_Phys_Version"))
    End Sub

    ''' <summary>Starts the tool with drawing data on and saves a drawing of one working section.</summary>
    Private Shared Function SaveDrawing(sheets As String) As SolidEdgeDocument
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum, ToolOptionsValues.AsmSumErrorMode.OnlyFirstError)
        Return SaveInTurn(app, folder, WriteDocument(folder, "d.dft", "<Document type='Draft'><Section type='Working'>" & sheets & "</Section>" &
            "<Section type='Background'><Sheet name='A3' sizeOption='30'/></Section></Document>"))
    End Function

    <Fact>
    Public Sub SaveOfDrawingWritesSheetSizeSheetCountAndScales()
        Dim drawing As SolidEdgeDocument = SaveDrawing("<Sheet name='1' sizeOption='30'><DrawingView scale='0.5'/><DrawingView scale='0.1'/>" &
            "<DrawingView scale='2.5' viewType='3'/></Sheet><Sheet name='2' sizeOption='28'/>")

        ' SheetCount counts the two working sheets, not the background one.
        Assert.Equal("A3", CustomProperty(drawing, "SheetSize"))
        Assert.Equal(2, CustomProperty(drawing, "SheetCount"))
        Assert.Equal(0.5, PropPublisherPhysicalTests.Variable(drawing, "MainScale").Value)
        ' Main scale 0.5 becomes 1:2. ScaleList puts it first and the other views in brackets, in
        ' document order: 0.1 as 1:10 and 2.5 as 2.5:1.
        Assert.Equal("1:2", CustomProperty(drawing, "MainScale"))
        Assert.Equal("1:2 ( 1:10 ; 2.5:1 )", CustomProperty(drawing, "ScaleList"))
    End Sub

    <Fact>
    Public Sub MainViewSkipsDetailAndScaledViewsAndUnknownSheetSizesGiveAQuestionMark()
        ' The 0.2 view with its viewType and the 0.25 view with displayScale are passed over, so
        ' 2.5 is the main scale; both still appear in the bracketed list in document order.
        Dim drawing As SolidEdgeDocument = SaveDrawing("<Sheet name='1' sizeOption='31'><DrawingView scale='0.2' viewType='5'/>" &
            "<DrawingView scale='0.25' displayScale='true'/><DrawingView scale='2.5'/></Sheet><Sheet name='2' sizeOption='99'/>")
        Assert.Equal("A3", CustomProperty(drawing, "SheetSize"))
        Assert.Equal("2.5:1 ( 1:5 ; 1:4 )", CustomProperty(drawing, "ScaleList"))

        ' Making sheet 2 active and raising only the before-save event recomputes from that sheet.
        ' An unknown size option gives ?, and with no views the main scale is n.a.
        drawing.Data.SetAttributeValue("activeSheet", "2")
        drawing.Application.ApplicationEvents.RaiseBeforeDocumentSave(drawing)
        Assert.Equal("?", CustomProperty(drawing, "SheetSize"))
        Assert.Equal("n.a.", CustomProperty(drawing, "MainScale"))
    End Sub

    <Fact>
    Public Sub PartSavedWhileItsDrawingIsSavedIsSkippedUntilTheDrawingsSaveEnds()
        Dim app As New Application()
        Dim folder As String = StartWithAssemblies(app, ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum, ToolOptionsValues.AsmSumErrorMode.OnlyFirstError)
        ' p.par has no stored properties, so saving it computes them.
        Dim partDoc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "p.par", Part(0.0001, 0.016))), SolidEdgeDocument)
        Dim drawing As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "d.dft", "<Document type='Draft'><ModelLink file='p.par'/><Section><Sheet name='1'/></Section></Document>")), SolidEdgeDocument)

        ' While the drawing that links p.par is between its before and after save events, p.par's
        ' own save is skipped.
        app.ApplicationEvents.RaiseBeforeDocumentSave(drawing)
        app.ApplicationEvents.RaiseBeforeDocumentSave(partDoc)
        Assert.Null(CustomProperty(partDoc, "MassNumber"))

        app.ApplicationEvents.RaiseAfterDocumentSave(drawing)
        app.ApplicationEvents.RaiseBeforeDocumentSave(partDoc)
        ' Once the drawing's save ends, the part is calculated: 7850 × 0.0001 m³ = 0.785 kg.
        Assert.Equal(0.785, CDbl(CustomProperty(partDoc, "MassNumber")), 9)
    End Sub

End Class
