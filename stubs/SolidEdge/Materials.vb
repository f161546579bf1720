' Stand-in for the CAD host's material table: material libraries, recently used and favourite
' materials, and applying a material to a document. Not the host.
Imports System.Xml.Linq

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class Application
        Public Function GetMaterialTable() As MatTable
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class MatTable
        Public Sub GetMaterialLibraryFileList(ByRef LibraryList As Object, ByRef NumLibraries As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetMaterialListFromLibrary(LibraryName As String, ByRef NumMaterials As Integer, ByRef MaterialList As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetMRUMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetFavoriteMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Sub ApplyMaterial(Document As Object, MaterialName As String)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
