''' <summary>
''' Teamcenter: the session's local cache, the item types and the drawings of an item revision.
''' </summary>
Friend Module SE_Teamcenter

    ''' <summary>
    ''' The local cache of the Teamcenter session of the application the tool was started with. It
    ''' throws when the tool has no application.
    ''' </summary>
    Friend ReadOnly Property CachePath As String
        Get
            Return VALRETIATool.SEApplication.SolidEdgeTCE.CachePath
        End Get
    End Property

    ''' <summary>Item type name to display name.</summary>
    Friend Function GetTCTypeDictionary(TCE As SolidEdgeFramework_VALRETIA.SolidEdgeTCE) As Dictionary(Of String, String)
        Dim Names As String() = Nothing
        Dim DisplayNames As String() = Nothing
        TCE.GetItemTypes(Names, DisplayNames)
        Dim TypeDict As New Dictionary(Of String, String)
        For i = 0 To Names.Length - 1
            TypeDict(Names(i)) = DisplayNames(i)
        Next
        Return TypeDict
    End Function

    ''' <summary>The server's where-used of the item revision: its drawings, as files in the cache.</summary>
    Friend Function FindWhereUsedDFT(TCE As SolidEdgeFramework_VALRETIA.SolidEdgeTCE, ItemID As String, RevID As String, CachePath As String) As List(Of String)
        Return TCE.WhereUsedDrawings(ItemID, RevID).Select(Function(f) IO.Path.Combine(CachePath, f)).ToList()
    End Function

End Module
