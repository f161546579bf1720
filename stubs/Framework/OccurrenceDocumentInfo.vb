' Replacement of the maker's model helpers for an assembly's structure: what document a node stands
' for (its file, whether it is non-graphic), known from the occurrence without opening the document.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeAssembly_VALRETIA

Namespace VALRETIA.SolidEdge.Model

    Public Class OccurrenceDocumentInfo
        ''' <summary>The info of an opened document (assembly, part or sheet metal).</summary>
        Public Sub New(Document As SolidEdgeDocument)
            FullFileName = Document.FullName
        End Sub

        Friend Sub New(FileName As String, NonGraphic As Boolean)
            FullFileName = FileName
            IsNonGraphic = NonGraphic
        End Sub

        Public ReadOnly Property FullFileName As String
        Public ReadOnly Property IsNonGraphic As Boolean
    End Class

    ''' <summary>A node of the assembly structure: an occurrence or a sub-occurrence.</summary>
    Public Class OccurrenceNodeInfo
        Public Sub New(Occ As Occurrence)
            OccurrenceDocumentInfo = New OccurrenceDocumentInfo(Occ.OccurrenceFileName, Occ.IsNonGraphic)
        End Sub

        Public Sub New(SubOcc As SubOccurrence)
            OccurrenceDocumentInfo = New OccurrenceDocumentInfo(SubOcc.SubOccurrenceFileName, SubOcc.IsNonGraphic)
        End Sub

        Public ReadOnly Property OccurrenceDocumentInfo As OccurrenceDocumentInfo
    End Class

End Namespace
