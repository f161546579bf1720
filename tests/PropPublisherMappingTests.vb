Imports SolidEdgeFramework_VALRETIA

''' <summary>
''' Each test makes its own Application and preferences folder, so the tools started here share
''' nothing through files.
''' </summary>
Public Class PropPublisherMappingTests

    ''' <summary>A tool with mapping on, the rules as (key, mapping) pairs and one user-table row.</summary>
    Private Shared Function StartWithMappings(app As Application, userRow As String, ParamArray rules As String()) As String
        ' A new folder for each call keeps the preferences of one start out of the next.
        Dim folder As String = NewFolder()
        SetPreference(folder, "AdvProp.ini", "ToolOptions", "EnablePropertyMapping", True)
        ' Rules come as flat pairs, key then mapping, numbered from 1; an odd last element is
        ' ignored: five elements give 5 \ 2 - 1 = 1, so only pairs 1 and 2 are written.
        For i As Integer = 0 To rules.Length \ 2 - 1
            SetPreference(folder, "AdvProp.ini", "Mappings", "KeyProperty" & i + 1, rules(2 * i))
            SetPreference(folder, "AdvProp.ini", "Mappings", "Mapping" & i + 1, rules(2 * i + 1))
        Next
        ' Fallback name; the user row is the login, then the display name, separated by ';'.
        SetPreference(folder, "AdvProp.ini", "UserTable", "StandardUsername", "N.N.")
        SetPreference(folder, "AdvProp.ini", "UserTable", "User1", userRow)
        StartPropPublisher(app, folder)
        Return folder
    End Function

    <Fact>
    Public Sub FirstSaveSetsTheAuthorFromTheUserTableAndWritesTheMappedProperties()
        Dim app As New Application()
        ' The user row is keyed by the uppercased login, so the lookup must ignore case; the empty
        ' key makes the Short rule apply to every document.
        StartWithMappings(app, PropPublisher.Tool_Commons.GetUserName().ToUpper() & ";John Doe",
                          "Custom|Status|Released", "Custom|Drawing:<Custom|Number>-<SummaryInformation|Title>",
                          "", "Short:<(STDP1)Custom|Size>/<(STDP2)Custom|Size>/<(STDP1)Custom|Number>")
        Dim doc As SolidEdgeDocument = CType(app.Documents.Add("Part"), SolidEdgeDocument)
        ' Makes the new document the active one before it gets its properties and is saved.
        app.ApplicationEvents.RaiseAfterActiveDocumentChange(doc)
        doc.Properties.Item("SummaryInformation").Add("Title", "Bracket")
        doc.Properties.Item("SummaryInformation").Add("Author", "Someone")
        doc.Properties.Item("Custom").Add("Status", "Released")
        doc.Properties.Item("Custom").Add("Number", "4711")
        doc.Properties.Item("Custom").Add("Size", "AB - 12")

        app.ApplicationEvents.RaiseBeforeDocumentSave(doc)

        ' The author from the user table replaces the one that was already set.
        Assert.Equal("John Doe", doc.Properties.Item("SummaryInformation").Item("Author").Value)
        Assert.Equal("4711-Bracket", CustomProperty(doc, "Drawing"))
        ' "AB - 12" gives AB for (STDP1) and 12 for (STDP2), while (STDP1) of "4711" keeps the
        ' whole value.
        Assert.Equal("AB/12/4711", CustomProperty(doc, "Short"))

        ' mapping on without rules: the author is still set, and the rules of the last start are gone
        Dim bare As New Application()
        ' No rules are passed: the loop runs from 0 to -1, so only the user table is written.
        StartWithMappings(bare, PropPublisher.Tool_Commons.GetUserName().ToUpper() & ";John Doe")
        Dim plain As SolidEdgeDocument = CType(bare.Documents.Add("Part"), SolidEdgeDocument)
        bare.ApplicationEvents.RaiseAfterActiveDocumentChange(plain)
        plain.Properties.Item("Custom").Add("Number", "4711")
        plain.Properties.Item("Custom").Add("Size", "AB - 12")
        bare.ApplicationEvents.RaiseBeforeDocumentSave(plain)
        Assert.Equal("John Doe", plain.Properties.Item("SummaryInformation").Item("Author").Value)
        Assert.Null(CustomProperty(plain, "Short"))
    End Sub

    <Fact>
    Public Sub FilePropertiesCommandAppliesOnlyRulesWhoseKeyMatches()
        Dim app As New Application()
        ' Only AnyStatus is expected: Released and the empty value differ from Draft, Missing does
        ' not exist, the unkeyed rule's source is missing, and the first rule names no target.
        Dim folder As String = StartWithMappings(app, "someone-else;Other Name",
                          "Status", ":<Number>",
                          "Custom|Status|Released", "Custom|Released:<Number>",
                          "Status", "Custom|AnyStatus:<Number>/<Status>",
                          "Custom|Status|", "Custom|EmptyStatus:<Number>",
                          "Custom|Missing", "Custom|NoKey:<Number>",
                          "", "Custom|NoSource:<Custom|Missing>")
        Dim doc As SolidEdgeDocument = CType(app.Documents.Open(WriteDocument(folder, "a.par",
            "<Document type='Part'><Properties set='Custom'><Property name='Status'>Draft</Property><Property name='Number'>7</Property></Properties></Document>")), SolidEdgeDocument)
        app.ApplicationEvents.RaiseAfterActiveDocumentChange(doc)

        ' The command event alone, without a save, applies both the rules and the author.
        app.ApplicationEvents.RaiseBeforeCommandRun(40001)

        Assert.Equal("7/Draft", CustomProperty(doc, "AnyStatus"))
        Assert.Null(CustomProperty(doc, "Released"))
        Assert.Null(CustomProperty(doc, "EmptyStatus"))
        Assert.Null(CustomProperty(doc, "NoKey"))
        Assert.Null(CustomProperty(doc, "NoSource"))
        ' an empty author is replaced, by the standard name when the user is not in the table
        Assert.Equal("N.N.", doc.Properties.Item("SummaryInformation").Item("Author").Value)
    End Sub

End Class
