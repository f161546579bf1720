''' <summary>
''' Builds the model-info object for a top-level document or an assembly occurrence, picking the
''' subclass by MgmMode. Unmanaged and built-in modes get file-system info, and the two Teamcenter
''' modes get Teamcenter info. SetL10NStrings must be called before any info is built, because the
''' file-system constructor reads those shared strings. In Teamcenter modes the connection object
''' and cache path are fetched only while building top-level info and are then reused for every
''' occurrence, so a top-level GetModelInfo call has to come first.
''' </summary>
Friend Class ModelInfoFactory

    ''' <summary>
    ''' Managed modes. The two Teamcenter modes differ only in the offline flag passed to the info
    ''' constructor.
    ''' </summary>
    Friend Enum EManagedMode
        Unmanaged = 0
        BuildIn = 1
        TeamcenterOffline = 2
        TeamcenterLoggedIn = 3
    End Enum

    Public Property MgmMode As EManagedMode
    Public Property SEMainVersion As Integer

    Private oTC As SolidEdgeFramework_VALRETIA.SolidEdgeTCE = Nothing
    Private CachePath As String = ""

    Public Sub SetL10NStrings(DefaultElementName As String, StatNames As List(Of String))
        BaseModelInfo.L10NDefaultElementName = DefaultElementName
        BaseModelInfo.L10NStatusNames = StatNames
    End Sub

    Public Function GetModelInfo(ByVal TopDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument) As BaseModelInfo
        ' The typed document is passed on as the generic document type, so one path serves
        ' assemblies, parts and sheet metal.
        Return GetTopModelInfo(TryCast(TopDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), New SolidEdge.Model.OccurrenceDocumentInfo(TopDoc))
    End Function

    Public Function GetModelInfo(ByVal TopDoc As SolidEdgePart_VALRETIA.PartDocument) As BaseModelInfo
        Return GetTopModelInfo(TryCast(TopDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), New SolidEdge.Model.OccurrenceDocumentInfo(TopDoc))
    End Function

    Public Function GetModelInfo(ByVal TopDoc As SolidEdgePart_VALRETIA.SheetMetalDocument) As BaseModelInfo
        Return GetTopModelInfo(TryCast(TopDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), New SolidEdge.Model.OccurrenceDocumentInfo(TopDoc))
    End Function

    Public Function GetModelInfo(ByVal Occ As SolidEdgeAssembly_VALRETIA.Occurrence, OccNodeInfo As SolidEdge.Model.OccurrenceNodeInfo, DoActivate As Boolean) As BaseModelInfo
        Dim SubDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        ' Without activation no document is fetched, so file-system info is built without one and
        ' gets "?" for number and revision.
        If DoActivate Then
            SubDoc = Occ.OccurrenceDocument
        End If
        Return GetSubModelInfo(SubDoc, OccNodeInfo.OccurrenceDocumentInfo)

    End Function

    Public Function GetModelInfo(ByVal SubOcc As SolidEdgeAssembly_VALRETIA.SubOccurrence, OccNodeInfo As SolidEdge.Model.OccurrenceNodeInfo, DoActivate As Boolean) As BaseModelInfo
        Dim SubDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        If DoActivate Then
            SubDoc = SubOcc.SubOccurrenceDocument
        End If
        Return GetSubModelInfo(SubDoc, OccNodeInfo.OccurrenceDocumentInfo)

    End Function

    Private Function GetTopModelInfo(TopDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, OccDocInfo As SolidEdge.Model.OccurrenceDocumentInfo) As BaseModelInfo
        Dim MI As BaseModelInfo
        Select Case MgmMode
            Case EManagedMode.Unmanaged, EManagedMode.BuildIn
                MI = New FileSystemModelInfo(OccDocInfo, MgmMode = ModelInfoFactory.EManagedMode.Unmanaged, TopDoc)
            Case EManagedMode.TeamcenterOffline, EManagedMode.TeamcenterLoggedIn
                InitTeamcenter(TopDoc.Application)
                MI = New TeamcenterModelInfo(OccDocInfo, MgmMode = ModelInfoFactory.EManagedMode.TeamcenterOffline, oTC, CachePath)
            ' Reached only for a value outside the enum.
            Case Else
                MI = Nothing
        End Select
        Return MI
    End Function

    Private Function GetSubModelInfo(SubDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, OccDocInfo As SolidEdge.Model.OccurrenceDocumentInfo) As BaseModelInfo

        ' Non-graphic occurrences get no info at all, so callers must expect Nothing.
        If OccDocInfo.IsNonGraphic Then
            Return Nothing
        End If

        Dim MI As BaseModelInfo
        Select Case MgmMode
            Case EManagedMode.Unmanaged, EManagedMode.BuildIn
                MI = New FileSystemModelInfo(OccDocInfo, MgmMode = ModelInfoFactory.EManagedMode.Unmanaged, SubDoc)
            Case EManagedMode.TeamcenterOffline, EManagedMode.TeamcenterLoggedIn
                MI = New TeamcenterModelInfo(OccDocInfo, MgmMode = ModelInfoFactory.EManagedMode.TeamcenterOffline, oTC, CachePath)
            Case Else
                MI = Nothing
        End Select
        Return MI

    End Function

    Private Sub InitTeamcenter(SEAppl As Object)
        Try
            ' SEAppl is typed as Object, so the property is resolved at run time. On any error
            ' both fields keep their previous values.
            oTC = SEAppl.SolidEdgeTCE
            CachePath = SE_Teamcenter.CachePath
        Catch ex As Exception

        End Try
    End Sub

End Class
