''' <summary>
''' Holds shared, process-wide state for hiding elements by their type display name. InitModelFilter
''' reloads the Teamcenter type dictionary for the managed mode. AddFoundTypesInAssembly lists the
''' types found in a loaded assembly and clears any hidden types. ToggleFilterType adds or removes
''' one hidden type, and FilterThisElement tells whether a given element is hidden.
''' </summary>
Friend Module ModelFilter
    Friend FilterOn As Boolean
    Friend DisplayTypes As New List(Of String)
    Friend FilterTypes As New List(Of String)
    Friend TCTypeDictionary As New Dictionary(Of String, String)

    Friend Sub InitModelFilter(ManagedMode As ModelInfoFactory.EManagedMode, SEApplication As SolidEdgeFramework_VALRETIA.Application)
        ' Cleared first, so modes other than the two Teamcenter modes leave the dictionary empty.
        TCTypeDictionary.Clear()
        If ManagedMode = ModelInfoFactory.EManagedMode.TeamcenterLoggedIn Or ManagedMode = ModelInfoFactory.EManagedMode.TeamcenterOffline Then
            GetTeamcenterTypes(SEApplication)
        ElseIf ManagedMode = ModelInfoFactory.EManagedMode.BuildIn Then
            GetBiDMTypes(SEApplication)
        End If
    End Sub

    Friend Sub AddFoundTypesInAssembly(Elements As ElementData)
        ' The list is replaced rather than merged, so it only ever shows the types of the assembly
        ' loaded last.
        DisplayTypes = Elements.ElementDict.Values.Select(Function(o) o.ElementTypeDisplayName).Distinct.ToList
        FilterTypes.Clear()
    End Sub

    ''' <summary>
    ''' Returns True when the type is hidden after the call and False when it has been shown again.
    ''' </summary>
    Friend Function ToggleFilterType(TypeName As String) As Boolean
        Dim isTypeHidden As Boolean = False
        If FilterTypes.Contains(TypeName) Then
            isTypeHidden = False
            FilterTypes.Remove(TypeName)
        Else
            FilterTypes.Add(TypeName)
            isTypeHidden = True
        End If
        Return isTypeHidden
    End Function

    Friend Function FilterThisElement(ByRef ThisElement As BaseModelInfo) As Boolean
        ' An element is hidden only when filtering is on and its type is listed. Every other case
        ' yields False, which is the default when no Return runs.
        If FilterOn Then
            If FilterTypes.Contains(ThisElement.ElementTypeDisplayName) Then
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Private Sub GetBiDMTypes(SeAppl As SolidEdgeFramework_VALRETIA.Application)

    End Sub

    Private Sub GetTeamcenterTypes(SeAppl As SolidEdgeFramework_VALRETIA.Application)
        TCTypeDictionary = SE_Teamcenter.GetTCTypeDictionary(SeAppl.SolidEdgeTCE)
    End Sub
End Module
