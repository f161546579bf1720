' Stand-in for the CAD host's material table: material libraries, recently used and favourite
' materials, and applying a material to a document. Not the host. Its data are plain files in the
' application's material folder (MaterialsPath, by default "Materials" beside this assembly):
' each library is one file NAME.mtl, <MaterialLibrary><Material name="Steel" density="7850"/>..,
' and Materials.xml holds the user's lists, <Materials><Recent library="Metals" name="Steel"/>
' <Favorite library="Metals" name="Steel"/></Materials>, the most recent first.
Imports System.IO
Imports System.Xml.Linq

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class Application
        Public Property MaterialsPath As String = Path.Combine(Path.GetDirectoryName(GetType(Application).Assembly.Location), "Materials")

        Public Function GetMaterialTable() As MatTable
            Return New MatTable(MaterialsPath)
        End Function
    End Class

    Partial Public Class MatTable
        Private ReadOnly _Folder As String

        Friend Sub New(folder As String)
            _Folder = folder
        End Sub

        Private ReadOnly Property UserFile As String
            Get
                Return Path.Combine(_Folder, "Materials.xml")
            End Get
        End Property

        Private Function Libraries() As String()
            If Not Directory.Exists(_Folder) Then Return New String() {}
            Dim files As String() = Directory.GetFiles(_Folder, "*.mtl")
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            Return files
        End Function

        Private Function LibraryMaterials(LibraryName As String) As IEnumerable(Of XElement)
            Dim file As String = Libraries().FirstOrDefault(Function(f) String.Equals(Path.GetFileNameWithoutExtension(f), Path.GetFileNameWithoutExtension(LibraryName), StringComparison.OrdinalIgnoreCase))
            If file Is Nothing Then Throw New ArgumentException("No material library " & LibraryName)
            Return XDocument.Load(file).Root.Elements("Material")
        End Function

        Private Function UserLists() As XElement
            Return If(File.Exists(UserFile), XDocument.Load(UserFile).Root, New XElement("Materials"))
        End Function

        ''' <summary>The full file names of the libraries.</summary>
        Public Sub GetMaterialLibraryFileList(ByRef LibraryList As Object, ByRef NumLibraries As Integer)
            Dim files As String() = Libraries()
            LibraryList = files
            NumLibraries = files.Length
        End Sub

        ''' <summary>The material names of a library, given by its name with or without extension.</summary>
        Public Sub GetMaterialListFromLibrary(LibraryName As String, ByRef NumMaterials As Integer, ByRef MaterialList As Object)
            Dim names As String() = LibraryMaterials(LibraryName).Select(Function(m) CStr(m.Attribute("name"))).ToArray()
            MaterialList = names
            NumMaterials = names.Length
        End Sub

        Public Sub GetMRUMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            GetUserList("Recent", LibraryList, MaterialList, NumMaterials)
        End Sub

        Public Sub GetFavoriteMaterialList(ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            GetUserList("Favorite", LibraryList, MaterialList, NumMaterials)
        End Sub

        ''' <summary>One user list as pairs: the library of each entry and its material name.</summary>
        Private Sub GetUserList(kind As String, ByRef LibraryList As Object, ByRef MaterialList As Object, ByRef NumMaterials As Integer)
            Dim entries As List(Of XElement) = UserLists().Elements(kind).ToList()
            LibraryList = entries.Select(Function(e) CStr(e.Attribute("library"))).ToArray()
            MaterialList = entries.Select(Function(e) CStr(e.Attribute("name"))).ToArray()
            NumMaterials = entries.Count
        End Sub

        ''' <summary>Gives a part or sheet-metal document the material of the first library that
        ''' holds it (name and density) and puts it first in the recently used list; an unknown
        ''' material throws.</summary>
        Public Sub ApplyMaterial(Document As Object, MaterialName As String)
            For Each library As String In Libraries()
                Dim material As XElement = LibraryMaterials(library).FirstOrDefault(Function(m) CStr(m.Attribute("name")) = MaterialName)
                If material Is Nothing Then Continue For

                Dim doc As SolidEdgePart_VALRETIA.ModelDocument = CType(Document, SolidEdgePart_VALRETIA.ModelDocument)
                doc.SetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.seMaterial, MaterialName)
                If material.Attribute("density") IsNot Nothing Then doc.SetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igPartDensity, CStr(material.Attribute("density")))

                Dim lists As XElement = UserLists()
                Dim libraryName As String = Path.GetFileNameWithoutExtension(library)
                lists.Elements("Recent").Where(Function(e) CStr(e.Attribute("name")) = MaterialName AndAlso CStr(e.Attribute("library")) = libraryName).Remove()
                lists.AddFirst(New XElement("Recent", New XAttribute("library", libraryName), New XAttribute("name", MaterialName)))
                Directory.CreateDirectory(_Folder)
                lists.Save(UserFile)
                Return
            Next
            Throw New ArgumentException("Material not in a library: " & MaterialName)
        End Sub
    End Class

End Namespace
