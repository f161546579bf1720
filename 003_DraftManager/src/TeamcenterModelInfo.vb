''' <summary>
''' A model in Teamcenter: item id, revision, name, type, release status and checkout come from the
''' item of the model's file in the local cache; a file of no item gets "?" IDs and the unknown
''' status.
''' </summary>
Friend Class TeamcenterModelInfo
    Inherits BaseModelInfo

    Private ReadOnly IsOffline As Boolean
    Private ReadOnly TCE As SolidEdgeFramework_VALRETIA.SolidEdgeTCE
    Private ReadOnly CachePath As String

    Public Sub New(OccDocInfo As SolidEdge.Model.OccurrenceDocumentInfo, ByVal Offline As Boolean, oTC As SolidEdgeFramework_VALRETIA.SolidEdgeTCE, CachePath As String)
        MyBase.New(OccDocInfo)
        IsOffline = Offline
        TCE = oTC
        Me.CachePath = CachePath
        ModelFile.DatasetName = ModelFile.Name
        ItemName = ModelFile.FileName

        Dim Item = oTC.GetItem(ModelFile.FullFileName)
        If Item Is Nothing Then
            ItemID = "?"
            RevID = "?"
            ModelFile.Status = L10NStatusNames(SolidEdgeFramework_VALRETIA.DocumentStatus.seDocumentUnknown)
            ElementTypeDisplayName = L10NDefaultElementName
            Return
        End If

        ItemID = Item.ItemID
        RevID = Item.Revision
        If Item.Name <> "" Then ItemName = Item.Name
        ModelFile.Status = Item.Status
        ' The display name of the type comes from the dictionary InitModelFilter loaded.
        If Not ModelFilter.TCTypeDictionary.TryGetValue(Item.Type, ElementTypeDisplayName) Then
            ElementTypeDisplayName = Item.Type
        End If
        If Item.CheckedOutBy <> "" Then
            ModelFile.CheckedOutByUser = Item.CheckedOutBy
            ModelFile.IsCheckedOutOther = Not FileSystemModelInfo.IsCurrentUser(Item.CheckedOutBy)
            ModelFile.IsCheckedOut = Not ModelFile.IsCheckedOutOther
        End If
    End Sub

    ''' <summary>
    ''' Logged in, the server's where-used gives the drawings of the item revision; offline the server
    ''' can't be asked, so the drawings in the cache whose model links point at the model are taken.
    ''' </summary>
    Friend Overrides Sub FindDraftDocuments(SEAppl As SolidEdgeFramework_VALRETIA.Application)
        If IsOffline Then
            AddDraftFiles(SE_NotManged.FindDraftsInFolder(SEAppl, CachePath, ModelFile.FullFileName))
        Else
            AddDraftFiles(SE_Teamcenter.FindWhereUsedDFT(TCE, ItemID, RevID, CachePath))
        End If
    End Sub

End Class
