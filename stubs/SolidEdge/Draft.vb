' Stand-in for the CAD host's draft type library: drawings read from their XML file (sections,
' sheets, drawing views, model links). Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeDraft_VALRETIA

    ''' <summary>
    ''' The host's section types include more than these two, such as igDrawingViewSection; this
    ''' stub knows only a working and a background section, and SectionType counts every section not
    ''' marked "Background" as working.
    ''' </summary>
    Public Enum SheetSectionTypeConstants
        igWorkingSection = 0
        igBackgroundSection = 1
    End Enum

    ''' <summary>A drawing: &lt;ModelLink file="part.par"/&gt; for each model (relative to the drawing's
    ''' folder), &lt;Section type="Working|Background"&gt;&lt;Sheet name=".." sizeOption=".."&gt;&lt;DrawingView
    ''' scale="0.5" viewType="0" displayScale="false"/&gt;&lt;/Sheet&gt;&lt;/Section&gt;; the root's activeSheet
    ''' names the active sheet (else the first working sheet).</summary>
    Partial Public Class DraftDocument
        Inherits SolidEdgeDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Private ReadOnly Property ActiveSheetElement As XElement
            Get
                Dim sheets As IEnumerable(Of XElement) = Data.Elements("Section").Elements("Sheet")
                Dim name As String = CStr(Data.Attribute("activeSheet"))
                Return If(sheets.FirstOrDefault(Function(s) CStr(s.Attribute("name")) = name),
                          Data.Elements("Section").Where(Function(s) SectionType(s) = SheetSectionTypeConstants.igWorkingSection).Elements("Sheet").FirstOrDefault())
            End Get
        End Property

        Friend Shared Function SectionType(section As XElement) As SheetSectionTypeConstants
            Return If(CStr(section.Attribute("type")) = "Background", SheetSectionTypeConstants.igBackgroundSection, SheetSectionTypeConstants.igWorkingSection)
        End Function

        Public ReadOnly Property ActiveSectionType As SheetSectionTypeConstants
            Get
                Return SectionType(ActiveSheetElement.Parent)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Sheet
            Get
                Return New Sheet(Me, ActiveSheetElement)
            End Get
        End Property

        Public ReadOnly Property ModelLinks As ModelLinks
            Get
                Return New ModelLinks(Me)
            End Get
        End Property
    End Class

    Partial Public Class Sheet
        Friend ReadOnly Document As DraftDocument
        Friend ReadOnly Element As XElement

        Friend Sub New(doc As DraftDocument, el As XElement)
            Document = doc
            Element = el
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        Public ReadOnly Property SheetSetup As SheetSetup
            Get
                Return New SheetSetup(Element)
            End Get
        End Property

        Public ReadOnly Property Section As Section
            Get
                Return New Section(Document, Element.Parent)
            End Get
        End Property

        Public ReadOnly Property DrawingViews As DrawingViews
            Get
                Return New DrawingViews(Element)
            End Get
        End Property
    End Class

    Partial Public Class SheetSetup
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        Public ReadOnly Property SheetSizeOption As Integer
            Get
                Return CInt(If(_Sheet.Attribute("sizeOption"), New XAttribute("x", 0)))
            End Get
        End Property
    End Class

    Partial Public Class Section
        Friend ReadOnly Document As DraftDocument
        Friend ReadOnly Element As XElement

        Friend Sub New(doc As DraftDocument, el As XElement)
            Document = doc
            Element = el
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property
    End Class

    Partial Public Class Sheets
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of Sheet)

        Friend Sub New(section As Section)
            MyBase.New(Function() section.Element.Elements("Sheet").Select(Function(e) New Sheet(section.Document, e)))
        End Sub
    End Class

    Partial Public Class DrawingViews
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of DrawingView)

        Friend Sub New(sheet As XElement)
            MyBase.New(Function() sheet.Elements("DrawingView").Select(Function(e) New DrawingView(e)))
        End Sub
    End Class

    Partial Public Class DrawingView
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property ScaleFactor As Double
            Get
                Return Double.Parse(CStr(If(Element.Attribute("scale"), New XAttribute("x", "1"))), CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property DrawingViewType As Integer
            Get
                Return CInt(If(Element.Attribute("viewType"), New XAttribute("x", 0)))
            End Get
        End Property

        Public ReadOnly Property DisplayScale As Boolean
            Get
                Return CBool(If(Element.Attribute("displayScale"), New XAttribute("x", False)))
            End Get
        End Property
    End Class

    Partial Public Class ModelLinks
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of ModelLink)

        Friend Sub New(doc As DraftDocument)
            MyBase.New(Function() doc.Data.Elements("ModelLink").Select(Function(e) New ModelLink(doc, e)))
        End Sub
    End Class

    Partial Public Class ModelLink
        Private ReadOnly _Doc As DraftDocument
        Friend ReadOnly Element As XElement

        Friend Sub New(doc As DraftDocument, el As XElement)
            _Doc = doc
            Element = el
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return SolidEdgeDocument.FileBeside(_Doc.FullName, CStr(Element.Attribute("file")))
            End Get
        End Property

        ''' <summary>The linked model's document, read once by the application.</summary>
        Public ReadOnly Property ModelDocument As Object
            Get
                Return _Doc.Application.Documents.GetDocument(FileName)
            End Get
        End Property
    End Class

End Namespace
