''' <summary>
''' The command's work: the models of an assembly with their drawings, in the application's
''' data-management mode, and the type filter set up for them.
''' </summary>
Friend Module DraftList

    ''' <summary>Teamcenter on or offline, the built-in data management, or neither.</summary>
    Friend Function GetManagedMode(SEAppl As SolidEdgeFramework_VALRETIA.Application) As ModelInfoFactory.EManagedMode
        Select Case SEAppl.DataManagementMode
            Case SolidEdgeFramework_VALRETIA.DataManagementModeConstants.Teamcenter
                If SEAppl.SolidEdgeTCE.LoggedIn Then Return ModelInfoFactory.EManagedMode.TeamcenterLoggedIn
                Return ModelInfoFactory.EManagedMode.TeamcenterOffline
            Case SolidEdgeFramework_VALRETIA.DataManagementModeConstants.BuiltIn
                Return ModelInfoFactory.EManagedMode.BuildIn
            Case Else
                Return ModelInfoFactory.EManagedMode.Unmanaged
        End Select
    End Function

    Friend Function BuildElementData(SEAppl As SolidEdgeFramework_VALRETIA.Application, TopDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument) As ElementData
        Dim Nls = VALRETIATool.ToolNls
        Dim Factory As New ModelInfoFactory
        Factory.MgmMode = GetManagedMode(SEAppl)
        Factory.SEMainVersion = CInt(SEAppl.Version.Split("."c)(0))
        Dim StatusNames As New List(Of String)
        For Each Status In [Enum].GetValues(GetType(SolidEdgeFramework_VALRETIA.DocumentStatus))
            StatusNames.Add(Nls.GetNLString("Status." & CInt(Status)))
        Next
        Factory.SetL10NStrings(Nls.GetNLString("Model.DefaultElementName"), StatusNames)
        InitModelFilter(Factory.MgmMode, SEAppl)

        Dim Elements As New ElementData(Factory, TopDoc)
        For Each MI In Elements.ElementDict.Values
            MI.FindDraftDocuments(SEAppl)
        Next
        AddFoundTypesInAssembly(Elements)
        Return Elements
    End Function

End Module
