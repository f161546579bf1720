' Stand-in for the CAD host's data-management side: the application's data-management mode (none,
' built-in, Teamcenter), the built-in data management's where-used, and a document's status and
' summary information. Not the host: the mode and the Teamcenter data come from one plain XML file
' (DataManagement.xml, format in Teamcenter.vb), the status and summary from the document's file.
Imports System.IO
Imports System.Xml.Linq

Namespace SolidEdgeFramework_VALRETIA

    Public Enum DataManagementModeConstants
        None = 0
        BuiltIn = 1
        Teamcenter = 2
    End Enum

    ''' <summary>A document's data-management status; the values are small and consecutive.</summary>
    Public Enum DocumentStatus
        seDocumentUnknown = 0
        seDocumentAvailable = 1
        seDocumentInWork = 2
        seDocumentInReview = 3
        seDocumentReleased = 4
        seDocumentObsolete = 5
        seDocumentCheckedOut = 6
    End Enum

    Partial Public Class Application
        Private _SolidEdgeTCE As SolidEdgeTCE

        ''' <summary>The data-management file: the nearest DataManagement.xml in the active document's
        ''' folder or above. Without that file the application runs without data management.</summary>
        Friend Function DataManagementFileName() As String
            Dim doc As SolidEdgeDocument = TryCast(ActiveDocument, SolidEdgeDocument)
            Dim folder As DirectoryInfo = If(doc Is Nothing OrElse doc.Path = "", Nothing, New DirectoryInfo(doc.Path))
            Do While folder IsNot Nothing
                If File.Exists(System.IO.Path.Combine(folder.FullName, "DataManagement.xml")) Then Return System.IO.Path.Combine(folder.FullName, "DataManagement.xml")
                folder = folder.Parent
            Loop
            Return ""
        End Function

        ''' <summary>The data-management file's content, read anew on each call; Nothing without it.</summary>
        Friend Function DataManagementData() As XElement
            Dim fileName As String = DataManagementFileName()
            Return If(fileName <> "" AndAlso File.Exists(fileName), XElement.Load(fileName), Nothing)
        End Function

        ''' <summary>The root's mode attribute: None, BuiltIn or Teamcenter.</summary>
        Public ReadOnly Property DataManagementMode As DataManagementModeConstants
            Get
                Dim data As XElement = DataManagementData()
                If data Is Nothing Then Return DataManagementModeConstants.None
                Return CType([Enum].Parse(GetType(DataManagementModeConstants), If(CStr(data.Attribute("mode")), "None"), True), DataManagementModeConstants)
            End Get
        End Property

        ''' <summary>The Teamcenter connection (see Teamcenter.vb).</summary>
        Public ReadOnly Property SolidEdgeTCE As SolidEdgeTCE
            Get
                If _SolidEdgeTCE Is Nothing Then _SolidEdgeTCE = New SolidEdgeTCE(Me)
                Return _SolidEdgeTCE
            End Get
        End Property

        ''' <summary>The built-in data management's where-used: the drawings and assemblies of its library
        ''' (the data-management file's folder and below), as last saved, whose model links or occurrences
        ''' name the file. Empty in any other mode.</summary>
        Public Function FindWhereUsed(FileName As String) As String()
            If DataManagementMode <> DataManagementModeConstants.BuiltIn Then Return New String() {}
            Dim model As String = System.IO.Path.GetFullPath(FileName)
            Dim library As String = System.IO.Path.GetDirectoryName(DataManagementFileName())
            Return Directory.GetFiles(library, "*", SearchOption.AllDirectories).Where(
                Function(f) {".dft", ".asm"}.Contains(System.IO.Path.GetExtension(f).ToLowerInvariant()) AndAlso
                    XElement.Load(f).Elements().Where(Function(e) e.Name = "ModelLink" OrElse e.Name = "Occurrence").Any(
                        Function(e) String.Equals(SolidEdgeDocument.FileBeside(f, CStr(e.Attribute("file"))), model, StringComparison.OrdinalIgnoreCase))).ToArray()
        End Function
    End Class

    Partial Public Class SolidEdgeDocument
        ''' <summary>The root's status attribute without the seDocument prefix (e.g. status="CheckedOut");
        ''' Available when missing.</summary>
        Public ReadOnly Property Status As DocumentStatus
            Get
                Return CType([Enum].Parse(GetType(DocumentStatus), "seDocument" & If(CStr(Data.Attribute("status")), "Available"), True), DocumentStatus)
            End Get
        End Property

        Public ReadOnly Property SummaryInfo As Object
            Get
                Return New SummaryInfo(Me)
            End Get
        End Property
    End Class

    ''' <summary>Read from the SummaryInformation set: the properties LastSavedBy, DocumentNumber and
    ''' RevisionNumber ("" when missing).</summary>
    Public Class SummaryInfo
        Private ReadOnly _Doc As SolidEdgeDocument

        Friend Sub New(doc As SolidEdgeDocument)
            _Doc = doc
        End Sub

        Private Function Text(name As String) As String
            Dim prop As [Property] = _Doc.Properties.Item("SummaryInformation").Item(name)
            Return If(prop Is Nothing, "", CStr(prop.Value))
        End Function

        Public ReadOnly Property LastSavedBy As String
            Get
                Return Text("LastSavedBy")
            End Get
        End Property

        Public ReadOnly Property DocumentNumber As String
            Get
                Return Text("DocumentNumber")
            End Get
        End Property

        Public ReadOnly Property RevisionNumber As String
            Get
                Return Text("RevisionNumber")
            End Get
        End Property
    End Class

End Namespace
