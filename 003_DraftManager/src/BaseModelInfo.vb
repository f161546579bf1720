''' <summary>
''' What the draft manager shows of one model: its file, item id, revision, name and type, and the
''' drawings that use it, which FindDraftDocuments finds the way the data-management mode asks for.
''' </summary>
Friend MustInherit Class BaseModelInfo

    ''' <summary>
    ''' Texts of the current language, set by ModelInfoFactory.SetL10NStrings: the type name of a
    ''' model without a type of its own, and the status names indexed by DocumentStatus.
    ''' </summary>
    Friend Shared L10NDefaultElementName As String = ""
    Friend Shared L10NStatusNames As New List(Of String)

    Public Sub New(OccDocInfo As SolidEdge.Model.OccurrenceDocumentInfo)
        ModelFile = New BaseFileInfo(OccDocInfo.FullFileName)
    End Sub

    Public Property ModelFile As BaseFileInfo
    Public Property ItemID As String = ""
    Public Property RevID As String = ""
    Public Property ItemName As String = ""
    Public Property ElementTypeDisplayName As String = ""
    ''' <summary>The drawings that use the model.</summary>
    Public ReadOnly Property DependentFiles As New List(Of BaseFileInfo)
    Public Property HasDraft As Boolean

    Friend MustOverride Sub FindDraftDocuments(SEAppl As SolidEdgeFramework_VALRETIA.Application)

    Protected Sub AddDraftFiles(DraftFiles As IEnumerable(Of String))
        For Each DftFile In DraftFiles
            Dim BFI As New BaseFileInfo(DftFile)
            BFI.DatasetName = BFI.Name
            DependentFiles.Add(BFI)
            HasDraft = True
        Next
    End Sub

End Class
