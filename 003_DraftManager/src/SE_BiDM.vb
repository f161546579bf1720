''' <summary>
''' Drawings of a model under the built-in data management: its where-used, drawings only.
''' </summary>
Friend Module SE_BiDM

    Friend Function FindWhereUsedDFT(SEAppl As SolidEdgeFramework_VALRETIA.Application, ModelPath As String) As List(Of String)
        Return SEAppl.FindWhereUsed(ModelPath).Where(Function(f) IO.Path.GetExtension(f).Equals(".dft", StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

End Module
