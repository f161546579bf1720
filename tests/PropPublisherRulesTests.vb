Imports System.IO
Imports PropPublisher

Public Class PropPublisherRulesTests

    <Fact>
    Public Sub SplitElementParsesCollectionNameDecimalsAndDelete()
        ' A leading "!" marks deletion, the part before "|" is the collection, and ":2" gives the
        ' rounding decimals.
        Dim e As New SplitElement With {.PropValName = "!SummaryInformation|Title:2"}
        Assert.True(e.PropertyValueDelete)
        Assert.Equal("Title", e.PropValRealName)
        Assert.Equal(2, e.ValueRoundDecimals)
        Assert.True(e.Valid)

        ' Reassigning reparses everything: a non-numeric decimal part falls back to 6, and without
        ' "!" the delete flag clears.
        e.PropValName = "Other:x"
        Assert.Equal(6, e.ValueRoundDecimals)
        Assert.False(e.PropertyValueDelete)

        ' Collection names are matched with case, so lowercase "custom" is rejected.
        e.PropValName = "custom|Title"
        Assert.False(e.Valid)
        Assert.Contains("Wrong property Collection", e.ErrorMessage)
    End Sub

    <Fact>
    Public Sub VarSplitElementSplitsVariablePropertyAndUnit()
        ' Three parts: the variable, the property with its decimals, and the unit property.
        Dim e As New VarSplitElement("Len;Custom|Length:3;LenUnit", ";"c)
        Assert.True(e.Valid)
        Assert.Equal("Len", e.VariableRealName)
        Assert.Equal("Length", e.PropValRealName)
        Assert.Equal(3, e.ValueRoundDecimals)
        Assert.Equal("LenUnit", e.PropUOMRealName)

        ' More than three parts, or an empty variable part, make the element invalid.
        Assert.False(New VarSplitElement("a;b;c;d", ";"c).Valid)
        Assert.False(New VarSplitElement(";Length", ";"c).Valid)

        ' With two parts, the "!" on the second part sets PropertyUOMDelete.
        Dim deleted As New VarSplitElement("!Len;!Length", ";"c)
        Assert.True(deleted.VariableDelete)
        Assert.True(deleted.PropertyUOMDelete)
        ' Assigning the name without "!" clears the flag again.
        deleted.VariableName = "Len"
        Assert.False(deleted.VariableDelete)
    End Sub

    <Fact>
    Public Sub ProgramOptionsReadIniKeysIntoTheThreeConfigObjects()
        Dim folder As String = NewFolder()
        File.WriteAllLines(Path.Combine(folder, "AdvProp.ini"), {
            "[ToolOptions]", "EnableLogging=3", "EnableSheetMetalCalculation=True", "MassUnit=g",
            "[AssemblyOptions]", "SumSurfaceMode=2",
            "[DraftOptions]", "DraftMainScaleFactor=ScaleNumber",
            "[UserVarOptions]", "UserVariable0=Len;Length:2;LengthUnit",
            "[PropDialog]", "ShowFavoriteMaterials=True", "PropertyName1=SummaryInformation|Title", "PropertyAlias1=Title", "PropertyMadatory1=1",
            "[UserTable]", "User1=jdoe;John Doe"})

        Dim options As New MyProgramOptions(folder)

        Assert.True(options.HasGlobalPrefs)
        Assert.Equal(3, options.GlobalConfigMain.LoggingLevel)
        Assert.True(options.GlobalConfigMain.EnableSheetMetal)
        Assert.Equal("g", options.GlobalConfigMain.MassUnit)
        ' SumSurfaceMode=2 is read as SurfaceSumPAR.
        Assert.Equal(ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPAR, options.GlobalConfigModel.SumSurfaceMode)
        Assert.Equal("ScaleNumber", options.GlobalConfigModel.DraftMainScalePropertyNumName)
        Assert.True(options.GlobalConfigExtended.ShowFavoriteMaterials)
        ' User variables are numbered from 0, dialog properties from 1.
        Assert.Equal("Length", options.GlobalConfigExtended.UserVariableSplit.Single().PropValRealName)
        Dim field As DialogField = options.GlobalConfigExtended.DialogFields.Single()
        Assert.True(field.Mandatory)
        Assert.Equal("Title", field.PropertyTitle)
        ' The user lookup ignores case: "JDoe" finds the row keyed "jdoe".
        Assert.Equal("John Doe", options.GlobalConfigExtended.GetUserByName("JDoe"))
        ' With no Mappings section the list is empty rather than Nothing.
        Assert.Empty(options.GlobalConfigExtended.PropertyMappings)
    End Sub

    <Fact>
    Public Sub ProgramOptionsWithoutIniReportTheMissingFile()
        ' The folder does not exist, so no AdvProp.ini can be found; the error names the file.
        Dim options As New MyProgramOptions(Path.Combine(Path.GetTempPath(), "no-such-folder"))
        Assert.False(options.HasGlobalPrefs)
        Assert.EndsWith("AdvProp.ini", options.GlobalPrefsError)
    End Sub

End Class
