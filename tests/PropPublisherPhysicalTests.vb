Imports SolidEdgeFramework_VALRETIA
Imports PropPublisher

''' <summary>Physical properties and sheet-metal data of parts (jobs 4 and 5 of the property publisher).</summary>
Public Class PropPublisherPhysicalTests

    ''' <summary>
    ''' Mass is density times volume: 7850 × 0.0001234 = 0.96869 kg; geometricVersion 4 becomes the
    ''' version stamp that the save writes.
    ''' </summary>
    Private Const Block As String = "<Document type='Part' geometricVersion='4'><Global density='7850' accuracy='0.99'/>" &
        "<Model name='Block' bodyType='Normal' volume='0.0001234' area='0.016'/></Document>"

    ''' <summary>A flat of faces 1 (flange), 2 (bend zone), 3 (flange) on z = 0; fold edges 3 and 5
    ''' (100 mm); a quarter arc of radius 10 mm at one corner and a hole of radius 5 mm.</summary>
    Private Const Flat As String = "<FlatPattern features='1' cutX='0.13' cutY='0.1'><Body><Shell>" &
        "<Face id='1' type='Plane' normal='0 0 1'/><Face id='2' type='Plane' normal='0 0 1'/><Face id='3' type='Plane' normal='0 0 1'/>" &
        "<Face id='4' type='Plane' normal='0 0 -1' point='0 0 -0.002'/>" &
        "<Edge id='1' type='Line' start='0 0 0' end='0.06 0 0' faces='1'/><Edge id='2' type='Line' start='0 0 0' end='0 0.1 0' faces='1'/>" &
        "<Edge id='3' type='Line' start='0.06 0 0' end='0.06 0.1 0' faces='1 2'/><Edge id='4' type='Line' start='0 0.1 0' end='0.06 0.1 0' faces='1'/>" &
        "<Edge id='5' type='Line' start='0.064 0 0' end='0.064 0.1 0' faces='2 3'/><Edge id='6' type='Line' start='0.06 0 0' end='0.064 0 0' faces='2'/>" &
        "<Edge id='7' type='Line' start='0.06 0.1 0' end='0.064 0.1 0' faces='2'/><Edge id='8' type='Line' start='0.064 0 0' end='0.13 0 0' faces='3'/>" &
        "<Edge id='9' type='Line' start='0.13 0 0' end='0.13 0.09 0' faces='3'/>" &
        "<Edge id='10' type='Arc' center='0.12 0.09 0' normal='0 0 1' start='0.13 0.09 0' end='0.12 0.1 0' faces='3'/>" &
        "<Edge id='11' type='Line' start='0.12 0.1 0' end='0.064 0.1 0' faces='3'/>" &
        "<Edge id='12' type='Circle' center='0.1 0.05 0' normal='0 0 1' radius='0.005' faces='3'/>" &
        "<Edge id='13' type='Line' start='0 0 -0.002' end='0.13 0 -0.002' faces='4'/></Shell></Body></FlatPattern>"

    ''' <summary>Outline of Flat: 130 + 100 + 120 + 90 mm of lines, a quarter of 2π·10 mm and 2π·5 mm.</summary>
    Private Shared ReadOnly FlatCutLength As Double = 0.44 + Math.PI * 0.01 / 2 + 2 * Math.PI * 0.005

    ''' <summary>
    ''' Sheet metal with a 2 mm thickness and bend radius, and a mass of 7850 × 0.00002506 =
    ''' 0.196721 kg; the bend table count and the flat pattern vary per test.
    ''' </summary>
    Private Shared Function SheetMetal(bendTableCount As Integer, Optional flatPattern As String = Flat) As String
        Return "<Document type='SheetMetal' geometricVersion='7'><Global density='7850' accuracy='0.99'/>" &
            "<Variables><Variable name='MaterialThickness' value='0.002' unit='1'/><Variable name='BendRadius' value='0.002' unit='1'/></Variables>" &
            "<Model name='Plate' bodyType='SheetMetal' volume='0.00002506' area='0.0258'/><BendTable count='" & bendTableCount & "'/>" & flatPattern & "</Document>"
    End Function

    ''' <summary>Starts the tool with sheet-metal calculation on, opens the document and saves it.</summary>
    Private Shared Function SaveWithSheetMetalOn(name As String, xml As String, ParamArray emptySheetMetalOptions As String()) As SolidEdgeDocument
        ' Each call gets its own folder and Application, so options set in one call do not reach
        ' another.
        Dim folder As String = NewFolder()
        ' The options named here are written empty; emptying the variable and number names of
        ' bends, maximum bend length and cut length stops CutLength from being published.
        For Each entry As String In emptySheetMetalOptions
            SetPreference(folder, "AdvProp.ini", "SheetMetalOptions", entry, "")
        Next
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "EnableSheetMetalCalculation", "True")
        ' Units of the split numbers: 0.0116 m/s becomes 696 mm/min, and the cut time in seconds
        ' is divided by 60.
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "VelocityUnit", "mm/min")
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "TimeUnit", "min")
        ' Velocity from thickness: 0.002 × 5.8 = 0.0116.
        SetPreference(folder, "AdvProp.ini", "SheetMetalOptions", "CutVelocityFormula", "MaterialThickness * 5.8")
        ' The formula works on the CutLength and CutVelocity variables that the tool publishes.
        SetPreference(folder, "AdvProp.ini", "SheetMetalOptions", "CutTimeFormula", "CutLength / CutVelocity")
        SetPreference(folder, "AdvProp.ini", "SheetMetalOptions", "EnableSheetMetalPublishFlatDimension", "True")
        Dim app As New Application()
        StartPropPublisher(app, folder)
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, name, xml)), SolidEdgeDocument)
        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)
        Return doc
    End Function

    ''' <summary>
    ''' Casts the result of Translate; for a name the document lacks, Translate returns Nothing, as
    ''' the Null assertions below expect.
    ''' </summary>
    Friend Shared Function Variable(doc As SolidEdgeDocument, name As String) As variable
        Return CType(doc.Variables.Translate(name), variable)
    End Function

    ''' <summary>Runs the action and answers each message box it opens; returns their texts.</summary>
    Friend Shared Function AnswerMessageBoxes(action As Action, Optional answer As Windows.Forms.DialogResult = Windows.Forms.DialogResult.OK) As List(Of String)
        ' One text is recorded for each form found open at a tick.
        Dim texts As New List(Of String)
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       ' Every open form is answered, not only message boxes; the
                                       ' list is a snapshot, since answering closes the form.
                                       For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
                                           ' the message text is a field of the runtime's message box form
                                           Dim field As Reflection.FieldInfo = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                           ' The private text field is looked up by name; a form
                                           ' type without it has its caption recorded instead.
                                           texts.Add(If(field Is Nothing, box.Text, CStr(field.GetValue(box))))
                                           ' Setting DialogResult on a modally shown form ends its
                                           ' modal loop, and the call that showed the form
                                           ' receives this answer.
                                           box.DialogResult = answer
                                       Next
                                   End Sub
            timer.Start()
            ' The timer ticks only while the action pumps messages, as a shown message box does;
            ' leaving the Using block disposes the timer.
            action()
        End Using
        Return texts
    End Function

    <Fact>
    Public Sub SaveWritesMassVolumeSurfaceAsVariablesAndSplitPropertiesInTheConfiguredUnits()
        Dim folder As String = NewFolder()
        ' Mass in grams: 0.96869 kg × 1000 = 968.69.
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "MassUnit", "g")
        ' 0.0001234 m³ × 1,000,000 = 123.4 cm³.
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "VolumeUnit", "cm^3")
        ' The ":1" keeps one decimal: 0.01612347 m² is 16123.47 mm², rounded to 16123.5.
        SetPreference(folder, "AdvProp.ini", "PhysicalOptions", "SurfacePropertyNumberName", "SurfaceNumber:1")
        Dim app As New Application()
        StartPropPublisher(app, folder)
        ' The longer area value makes that rounding visible.
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "block.par", Block.Replace("0.016", "0.01612347"))), SolidEdgeDocument)

        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)

        ' mass = density x volume: 7850 kg/m³ x 0.0001234 m³ = 0.96869 kg
        Assert.Equal(0.96869, Variable(doc, "Mass").Value, 9)
        Assert.Equal("Mass", Variable(doc, "Mass").ExposeName)
        Assert.Contains("published this variable", Variable(doc, "Volume").GetComment())
        Assert.Equal(0.01612347, Variable(doc, "Surface_Area").Value, 9)
        Assert.Equal(968.69, CDbl(CustomProperty(doc, "MassNumber")), 9)
        Assert.Equal("g", CustomProperty(doc, "MassUnit"))
        Assert.Equal(123.4, CDbl(CustomProperty(doc, "VolumeNumber")), 9)
        Assert.Equal(16123.5, CDbl(CustomProperty(doc, "SurfaceNumber")), 9)
        ' Taken from the document's geometricVersion.
        Assert.Equal("4", CustomProperty(doc, "__PAP_Phys_Version"))

        ' a material lighter than water: 900 kg/m³ x 0.0001234 m³
        Dim plastic As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "plastic.par", Block.Replace("7850", "900"))), SolidEdgeDocument)
        app.ApplicationEvents.RaiseBeforeDocumentSave(plastic)
        ' 900 × 0.0001234 = 0.11106 kg.
        Assert.Equal(0.11106, Variable(plastic, "Mass").Value, 9)
    End Sub

    <Fact>
    Public Sub PhysicalPropertiesCommandTakesTheUsersValues()
        Dim folder As String = NewFolder()
        Dim app As New Application()
        StartPropPublisher(app, folder)
        ' The model volume and density would give 0.54 kg; the user's own values are a volume of
        ' 0.00025, an area of 0.03 and a mass of 0.6.
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "user.par",
            "<Document type='Part'><Global density='2700'/><Model volume='0.0002'/><UserPhysicalProperties volume='0.00025' area='0.03' mass='0.6'/></Document>")), SolidEdgeDocument)

        ' Only the command event runs; there is no save.
        app.ApplicationEvents.RaiseAfterCommandRun(25038)

        Assert.Equal(0.6, CDbl(CustomProperty(doc, "MassNumber")), 9)
        ' 0.00025 m³ in the shipped volume unit reads 250000, which is mm³.
        Assert.Equal(250000.0, CDbl(CustomProperty(doc, "VolumeNumber")), 6)
        Assert.Equal(0.03, Variable(doc, "Surface_Area").Value, 9)
    End Sub

    <Fact>
    Public Sub NonActiveDocumentIsCalculatedOnlyWhenItsGeometryChangedOrWhenForced()
        Dim folder As String = NewFolder()
        Dim app As New Application()
        StartPropPublisher(app, folder)
        ' The stored version 4 equals the document's geometricVersion, so the geometry counts as
        ' unchanged.
        Dim stamped As String = Block.Replace("<Model", "<Properties set='Custom'><Property name='__PAP_Phys_Version'>4</Property></Properties><Model")
        Dim unchanged As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "unchanged.par", stamped)), SolidEdgeDocument)
        ' Replacing '4' changes only geometricVersion, to 5, because the stored property is
        ' written as >4< without quotes.
        Dim changed As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "changed.par", stamped.Replace("'4'", "'5'"))), SolidEdgeDocument)
        ' Opened last, so the two documents above are not the active one when they are saved.
        app.Documents.Open(WriteDocument(folder, "active.par", "<Document type='Part'/>"))

        app.ApplicationEvents.RaiseBeforeDocumentSave(unchanged)
        app.ApplicationEvents.RaiseBeforeDocumentSave(changed)
        ' A matching version on a non-active document means nothing is calculated.
        Assert.Null(CustomProperty(unchanged, "MassNumber"))
        Assert.Equal(0.96869, CDbl(CustomProperty(changed, "MassNumber")), 9)
        ' The stamp follows the new geometricVersion.
        Assert.Equal("5", CustomProperty(changed, "__PAP_Phys_Version"))

        ' The open event forces the calculation despite the matching stamp.
        app.ApplicationEvents.RaiseAfterNewDocumentOpen(unchanged)
        Assert.Equal(0.96869, CDbl(CustomProperty(unchanged, "MassNumber")), 9)
    End Sub

    <Fact>
    Public Sub SaveOfSheetMetalWritesBendsLengthsFlatSizeAndCutFormulas()
        Dim doc As SolidEdgeDocument = SaveWithSheetMetalOn("plate.psm", SheetMetal(1))

        Assert.Equal(1.0, Variable(doc, "Bends").Value)
        ' Fold edges 3 and 5 each run 100 mm.
        Assert.Equal(0.1, Variable(doc, "MaxBendLength").Value, 9)
        ' Edges on the back face 4 and the fold edges 3 and 5, each on two faces, are left out of
        ' the outline: the lines give 60+100+60+4+4+66+90+56 = 440 mm.
        Assert.Equal(FlatCutLength, Variable(doc, "CutLength").Value, 9)
        Assert.Equal("MaterialThickness * 5.8", Variable(doc, "CutVelocity").Formula)
        ' The cut time in seconds is the cut length divided by 0.0116 m/s.
        Assert.Equal(FlatCutLength / 0.0116, Variable(doc, "CutTime").Value, 9)
        ' 0.0116 m/s = 696 mm/min; the cut time in minutes, rounded to 6 places
        Assert.Equal(696.0, CDbl(CustomProperty(doc, "CutVelocityNumber")), 9)
        Assert.Equal(Math.Round(FlatCutLength / 0.0116 / 60, 6), CDbl(CustomProperty(doc, "CutTimeNumber")), 9)
        ' Metres to millimetres; only 5 decimals are compared.
        Assert.Equal(FlatCutLength * 1000, CDbl(CustomProperty(doc, "CutLengthNumber")), 5)
        ' cutX of 0.13 m is 130 mm; the thickness of 0.002 m is 2 mm.
        Assert.Equal(130.0, CDbl(CustomProperty(doc, "Abwicklung_x_SchnittgrößeNumber")), 9)
        Assert.Equal(2.0, CDbl(CustomProperty(doc, "MaterialstärkeNumber")), 9)
        Assert.Equal(0.196721, Variable(doc, "Mass").Value, 9)
        Assert.Equal("7", CustomProperty(doc, "__PAP_Phys_Version"))

        ' the flat size alone is still measured
        Dim sizeOnly As SolidEdgeDocument = SaveWithSheetMetalOn("size.psm", SheetMetal(1), "BendsVariableName", "BendsPropertyNumberName",
            "MaxBendLengthVariableName", "MaxBendLengthPropertyNumberName", "CutLengthVariableName", "CutLengthPropertyNumberName")
        ' There is no CutLength, although the flat is still measured, as the size below shows.
        Assert.Null(sizeOnly.Variables.Translate("CutLength"))
        Assert.Equal(130.0, CDbl(CustomProperty(sizeOnly, "Abwicklung_x_SchnittgrößeNumber")), 9)

        ' a flat without a body cannot be measured: no cut length is published
        Dim noBody As SolidEdgeDocument = SaveWithSheetMetalOn("nobody.psm", SheetMetal(1, "<FlatPattern features='1' cutX='0.13' cutY='0.1'/>"))
        Assert.Null(noBody.Variables.Translate("CutLength"))
    End Sub

    <Fact>
    Public Sub BendTableCountAboveTheFlatsFoldsIsLoweredAfterAMessage()
        Dim doc As SolidEdgeDocument = Nothing

        ' Single requires exactly one opened form: the notice that the bend table count of 3
        ' exceeds the flat's 1.
        Assert.Contains("The flat pattern has 1 bends, the bend table 3", AnswerMessageBoxes(Sub() doc = SaveWithSheetMetalOn("plate.psm", SheetMetal(3))).Single())

        ' The published count falls to the flat's one fold.
        Assert.Equal(1.0, Variable(doc, "Bends").Value)
    End Sub

    <Fact>
    Public Sub PartInTheFlatEnvironmentGetsCutLengthButNoBends()
        ' A plain part whose Model is not active but which carries a flat pattern.
        Dim doc As SolidEdgeDocument = SaveWithSheetMetalOn("flat.par",
            "<Document type='Part'><Global density='7850'/><Model bodyType='Normal' active='false' volume='0.00002506'/><BendTable count='1'/>" & Flat & "</Document>")

        Assert.Equal(FlatCutLength, Variable(doc, "CutLength").Value, 9)
        ' There is no Bends variable for this part, although a bend table is present.
        Assert.Null(doc.Variables.Translate("Bends"))
    End Sub

    <Fact>
    Public Sub CutLengthFollowsArcsOverTheirMidpointAndStrokesSplines()
        ' a three-quarter arc about +Z, the same quarter run clockwise about -Z, a spline of 3 + 4 mm
        Dim outline As String = "<FlatPattern cutX='0.1' cutY='0.1'><Body><Shell><Face id='1' type='Plane' normal='0 0 1'/>" &
            "<Edge id='1' type='Arc' center='0 0 0' normal='0 0 1' start='0.01 0 0' end='0 -0.01 0' faces='1'/>" &
            "<Edge id='2' type='Arc' center='0 0 0' normal='0 0 -1' start='0 0.01 0' end='0.01 0 0' faces='1'/>" &
            "<Edge id='3' type='Spline' points='0 0 0 0.003 0 0 0.003 0.004 0' faces='1'/></Shell></Body></FlatPattern>"

        Dim doc As SolidEdgeDocument = SaveWithSheetMetalOn("arcs.psm", SheetMetal(0, outline))

        ' Arc 1 turns counterclockwise about +Z from 0° to 270°, three quarters; arc 2 runs about
        ' -Z from 90° to 0°, a quarter; the spline's points give 3 + 4 mm, not the 5 mm chord.
        Assert.Equal(2 * Math.PI * 0.01 * 0.75 + 2 * Math.PI * 0.01 * 0.25 + 0.007, Variable(doc, "CutLength").Value, 9)
    End Sub

End Class
