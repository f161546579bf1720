''' <summary>
''' The models of an assembly: the top document and every occurrence and sub-occurrence, each file
''' once, keyed by its full file name. Non-graphic occurrences are left out.
''' </summary>
Friend Class ElementData

    Friend ReadOnly ElementDict As New Dictionary(Of String, BaseModelInfo)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(Factory As ModelInfoFactory, TopDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument)
        ' The top document first: in Teamcenter modes it connects the factory.
        AddModel(Factory.GetModelInfo(TopDoc))
        For Each Occ As SolidEdgeAssembly_VALRETIA.Occurrence In TopDoc.Occurrences
            AddModel(Factory.GetModelInfo(Occ, New SolidEdge.Model.OccurrenceNodeInfo(Occ), True))
            AddSubOccurrences(Factory, Occ.SubOccurrences)
        Next
    End Sub

    Private Sub AddSubOccurrences(Factory As ModelInfoFactory, SubOccs As SolidEdgeAssembly_VALRETIA.SubOccurrences)
        For Each SubOcc As SolidEdgeAssembly_VALRETIA.SubOccurrence In SubOccs
            AddModel(Factory.GetModelInfo(SubOcc, New SolidEdge.Model.OccurrenceNodeInfo(SubOcc), True))
            AddSubOccurrences(Factory, SubOcc.SubOccurrences)
        Next
    End Sub

    Private Sub AddModel(MI As BaseModelInfo)
        If MI IsNot Nothing AndAlso Not ElementDict.ContainsKey(MI.ModelFile.FullFileName) Then
            ElementDict.Add(MI.ModelFile.FullFileName, MI)
        End If
    End Sub

End Class
