Imports SolidEdgeFramework_VALRETIA

Public Class PropPublisherUserVariableTests

    ''' <summary>
    ''' Writes the preference files first, before the tool starts. Publishing is turned on, and each
    ''' entry is stored as UserVariable0, UserVariable1 and so on, in the order given. The tool is
    ''' then started on that folder and the document is opened. Raising the before-save event then
    ''' lets the tool publish into the custom properties that the assertions read.
    ''' </summary>
    Private Shared Function SaveWithUserVariables(docName As String, documentXml As String, ParamArray entries As String()) As SolidEdgeDocument
        Dim folder As String = NewFolder()
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "EnableVariablePublish", True)
        For i As Integer = 0 To entries.Length - 1
            SetPreference(folder, "AdvProp.ini", "UserVarOptions", "UserVariable" & i, entries(i))
        Next
        Dim app As New Application()
        StartPropPublisher(app, folder)
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, docName, documentXml)), SolidEdgeDocument)
        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)
        Return doc
    End Function

    <Fact>
    Public Sub SaveSplitsVariablesAndDimensionsIntoNumberAndUnitAndRemovesMissingOnes()
        ' Each entry reads "variable;value property;unit property". Len is 0.25 and comes out as
        ' 250 with unit mm. The entry Gone names no variable in the document, so the test expects
        ' its two existing custom properties to be removed.
        Dim doc As SolidEdgeDocument = SaveWithUserVariables("a.par",
            "<Document type='Part'><Properties set='Custom'><Property name='GoneValue'>5</Property><Property name='GoneUnit'>mm</Property></Properties>" &
            "<Variables><Variable name='Len' value='0.25' unit='1'/><Dimension name='D1' value='0.05' dimensionType='1' publish='D1'/>" &
            "<Dimension name='A1' value='0.785398163' dimensionType='3'/></Variables></Document>",
            "Len;Length:1;LengthUnit", "D1;Diameter;DiameterUnit", "A1;Angle:0;AngleUnit", "Gone;GoneValue;GoneUnit")

        Assert.Equal(250.0, CustomProperty(doc, "Length"))
        Assert.Equal("mm", CustomProperty(doc, "LengthUnit"))
        Assert.Equal(50.0, CustomProperty(doc, "Diameter"))
        ' After publishing, the dimension's Expose flag is expected to be 0, even though its XML
        ' carries a publish attribute.
        Assert.Equal(0, CType(doc.Variables.Translate("D1"), SolidEdgeFrameworkSupport_VALRETIA.Dimension).Expose)
        ' an angular dimension is published in the document's angle unit
        Assert.Equal(45.0, CustomProperty(doc, "Angle"))
        Assert.Equal("deg", CustomProperty(doc, "AngleUnit"))
        Assert.Null(CustomProperty(doc, "GoneValue"))
        Assert.Null(CustomProperty(doc, "GoneUnit"))
    End Sub

    <Fact>
    Public Sub VariableOfAnUnlistedUnitTypeUsesTheDocumentUnitsInADrawing()
        ' The value 0.5235987756 rad is 30°, and the drawing's Units element gives deg as the
        ' angle unit, so the test expects 30 with unit deg.
        Dim doc As SolidEdgeDocument = SaveWithUserVariables("a.dft",
            "<Document type='Draft'><Variables><Variable name='Tilt' value='0.5235987756' unit='2'/></Variables><Units angle='deg' precision='1'/></Document>",
            "Tilt;TiltValue;TiltUnit")

        Assert.Equal(30.0, CustomProperty(doc, "TiltValue"))
        Assert.Equal("deg", CustomProperty(doc, "TiltUnit"))
    End Sub

End Class
