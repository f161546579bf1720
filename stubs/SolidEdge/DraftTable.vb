' Stand-in for the parts of the CAD host's framework and draft type libraries that the tolerance
' table (002) reads and draws with: the active document's type, window and idle time, the add-in
' type, sheet windows, and named attribute sets on drawing sheets, all kept in the drawing's XML
' file. Not the host.
Imports System.Xml.Linq
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeFramework_VALRETIA

    Partial Public Class Application

        ''' <summary>The type of the active document, igUnknownDocument without one.</summary>
        Public ReadOnly Property ActiveDocumentType As DocumentTypeConstants
            Get
                Dim doc As SolidEdgeDocument = TryCast(ActiveDocument, SolidEdgeDocument)
                Return If(doc Is Nothing, DocumentTypeConstants.igUnknownDocument, doc.Type)
            End Get
        End Property

        ''' <summary>The window of the active document: a sheet window for a drawing, else Nothing.</summary>
        Public ReadOnly Property ActiveWindow As Object
            Get
                Dim doc As SolidEdgeDraft_VALRETIA.DraftDocument = TryCast(ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument)
                Return If(doc Is Nothing, Nothing, New SolidEdgeDraft_VALRETIA.SheetWindow())
            End Get
        End Property

        ''' <summary>Idle time for the application; the stand-in has nothing pending.</summary>
        Public Sub DoIdle()
        End Sub
    End Class

    ''' <summary>The add-in object the host hands to an add-in it loads.</summary>
    Public Class AddIn
    End Class

    ''' <summary>Named sets of text attributes on an object, stored in its element:
    ''' &lt;AttributeSet name=".."&gt;&lt;Attribute name=".."&gt;text&lt;/Attribute&gt;&lt;/AttributeSet&gt;; a value
    ''' set by a tool is written as CDATA.</summary>
    Public Class AttributeSets
        Private ReadOnly _Owner As XElement

        Friend Sub New(owner As XElement)
            _Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Owner.Elements("AttributeSet").Count
            End Get
        End Property

        ''' <summary>The set of that name, Nothing when the object has none.</summary>
        Public Function Item(Name As String) As AttributeSet
            Dim el As XElement = _Owner.Elements("AttributeSet").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = Name)
            Return If(el Is Nothing, Nothing, New AttributeSet(el))
        End Function

        Public Function Add(Name As String) As AttributeSet
            Dim el As New XElement("AttributeSet", New XAttribute("name", Name))
            _Owner.Add(el)
            Return New AttributeSet(el)
        End Function
    End Class

    Public Class AttributeSet
        Private ReadOnly _Set As XElement

        Friend Sub New(el As XElement)
            _Set = el
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(_Set.Attribute("name"))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _Set.Elements("Attribute").Count
            End Get
        End Property

        ''' <summary>An attribute by its position (1-based) or its name; Nothing when missing.</summary>
        Public Function Item(Index As Object) As Attribute
            Dim el As XElement
            If TypeOf Index Is Integer Then
                el = _Set.Elements("Attribute").ElementAtOrDefault(CInt(Index) - 1)
            Else
                el = _Set.Elements("Attribute").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = CStr(Index))
            End If
            Return If(el Is Nothing, Nothing, New Attribute(el))
        End Function

        Public Function Add(Name As String) As Attribute
            Dim el As New XElement("Attribute", New XAttribute("name", Name))
            _Set.Add(el)
            Return New Attribute(el)
        End Function

        Public Sub Remove(Name As String)
            _Set.Elements("Attribute").Where(Function(e) CStr(e.Attribute("name")) = Name).Remove()
        End Sub
    End Class

    Public Class Attribute
        Private ReadOnly _Element As XElement

        Friend Sub New(el As XElement)
            _Element = el
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(_Element.Attribute("name"))
            End Get
        End Property

        Public Property Value As String
            Get
                Return _Element.Value
            End Get
            Set(value As String)
                _Element.ReplaceNodes(New XCData(value))
            End Set
        End Property
    End Class

End Namespace

Namespace SolidEdgeDraft_VALRETIA

    ''' <summary>The window that shows a drawing's active sheet.</summary>
    Public Class SheetWindow

        ''' <summary>Redraws the sheet; everything is in the document already, so nothing is left to do.</summary>
        Public Sub Update()
        End Sub
    End Class

    ''' <summary>A working sheet names its background sheet: &lt;Sheet name="Sheet1" background="A3"&gt;.</summary>
    Partial Public Class Sheet

        ''' <summary>The background sheet of that name in a background section, else Nothing.</summary>
        Public ReadOnly Property Background As Sheet
            Get
                Dim name As String = CStr(Element.Attribute("background"))
                Dim el As XElement = Document.Data.Elements("Section").
                    Where(Function(s) DraftDocument.SectionType(s) = SheetSectionTypeConstants.igBackgroundSection).
                    Elements("Sheet").FirstOrDefault(Function(s) CStr(s.Attribute("name")) = name)
                Return If(el Is Nothing, Nothing, New Sheet(Document, el))
            End Get
        End Property

        Public ReadOnly Property AttributeSets As AttributeSets
            Get
                Return New AttributeSets(Element)
            End Get
        End Property
    End Class

End Namespace
