''' <summary>
''' Drawings of a model without data management: the drawings in the model's folder and below whose
''' model links point at the model.
''' </summary>
Friend Module SE_NotManged

    Friend Function FindWhereUsedDFT(SEAppl As SolidEdgeFramework_VALRETIA.Application, ModelPath As String) As List(Of String)
        Return FindDraftsInFolder(SEAppl, IO.Path.GetDirectoryName(ModelPath), ModelPath)
    End Function

    ''' <summary>The drawings in the folder and below with a model link to the model.</summary>
    Friend Function FindDraftsInFolder(SEAppl As SolidEdgeFramework_VALRETIA.Application, Folder As String, ModelPath As String) As List(Of String)
        Dim Found As New List(Of String)
        For Each DftFile In IO.Directory.GetFiles(Folder, "*.dft", IO.SearchOption.AllDirectories)
            Dim Draft As SolidEdgeDraft_VALRETIA.DraftDocument = SEAppl.Documents.Open(DftFile, 8)
            For i = 1 To Draft.ModelLinks.Count
                If String.Equals(Draft.ModelLinks.Item(i).FileName, ModelPath, StringComparison.OrdinalIgnoreCase) Then
                    Found.Add(DftFile)
                    Exit For
                End If
            Next
        Next
        Return Found
    End Function

End Module
