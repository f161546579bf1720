' Stand-in for the parts of the CAD host's framework and draft type libraries that the tolerance
' table (002) reads and draws with: the active document's type, window and idle time, the add-in
' type, sheet windows, named attribute sets on drawing sheets, a sheet's size, background sheet and
' dimensions (value, displayed text, tolerances, fit class), and what is drawn on it (2D lines,
' text boxes, layers, groups), all kept in the drawing's XML file. Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA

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

    ''' <summary>Child elements known by their name attribute.</summary>
    Friend Module NamedElements
        Friend Function NamedChild(parent As XElement, tag As String, name As String) As XElement
            Return parent.Elements(tag).FirstOrDefault(Function(e) CStr(e.Attribute("name")) = name)
        End Function

        Friend Function AddNamedChild(parent As XElement, tag As String, name As String) As XElement
            Dim el As New XElement(tag, New XAttribute("name", name))
            parent.Add(el)
            Return el
        End Function
    End Module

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

        ''' <summary>The set of that name, Nothing when the object has none.</summary>
        Public Function Item(Name As String) As AttributeSet
            Dim el As XElement = NamedChild(_Owner, "AttributeSet", Name)
            Return If(el Is Nothing, Nothing, New AttributeSet(el))
        End Function

        Public Function Add(Name As String) As AttributeSet
            Return New AttributeSet(AddNamedChild(_Owner, "AttributeSet", Name))
        End Function
    End Class

    Public Class AttributeSet
        Private ReadOnly _Set As XElement

        Friend Sub New(el As XElement)
            _Set = el
        End Sub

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
                el = NamedChild(_Set, "Attribute", CStr(Index))
            End If
            Return If(el Is Nothing, Nothing, New Attribute(el))
        End Function

        Public Function Add(Name As String) As Attribute
            Return New Attribute(AddNamedChild(_Set, "Attribute", Name))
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

        Public ReadOnly Property Dimensions As Dimensions
            Get
                Return New Dimensions(Element)
            End Get
        End Property

        Public ReadOnly Property Lines2d As Lines2d
            Get
                Return New Lines2d(Element)
            End Get
        End Property

        Public ReadOnly Property TextBoxes As TextBoxes
            Get
                Return New TextBoxes(Element)
            End Get
        End Property

        Public ReadOnly Property Layers As Layers
            Get
                Return New Layers(Element)
            End Get
        End Property

        Public ReadOnly Property Groups As Groups
            Get
                Return New Groups(Element)
            End Get
        End Property
    End Class

    ''' <summary>The sheet's size in metres: &lt;Sheet width="0.42" height="0.297"&gt; (0 when not given).</summary>
    Partial Public Class SheetSetup

        Public ReadOnly Property SheetWidth As Double
            Get
                Return SolidEdgeDocument.Number(_Sheet, "width")
            End Get
        End Property

        Public ReadOnly Property SheetHeight As Double
            Get
                Return SolidEdgeDocument.Number(_Sheet, "height")
            End Get
        End Property
    End Class

End Namespace

Namespace SolidEdgeFrameworkSupport_VALRETIA

    ''' <summary>The dimensions placed on a sheet: its &lt;Dimension&gt; elements.</summary>
    Public Class Dimensions
        Implements IEnumerable
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Sheet.Elements("Dimension").Select(Function(e) New Dimension(e)).GetEnumerator()
        End Function
    End Class

    ''' <summary>A dimension on a sheet: &lt;Dimension name="D1" value="0.05" text="Ø50" fitClass="H7"
    ''' upperTolerance="0.000025" lowerTolerance="0"/&gt; (value and tolerances in metres).</summary>
    Partial Public Class Dimension

        ''' <summary>The value as the sheet shows it: the text given, else the value in mm.</summary>
        Public ReadOnly Property DisplayedText As String
            Get
                Return If(CStr(Element.Attribute("text")), Math.Round(Value * 1000, 6).ToString(CultureInfo.InvariantCulture))
            End Get
        End Property

        ''' <summary>True when the dimension shows a tolerance (an upper or a lower one is given).</summary>
        Public ReadOnly Property HasTolerance As Boolean
            Get
                Return Element.Attribute("upperTolerance") IsNot Nothing OrElse Element.Attribute("lowerTolerance") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property UpperTolerance As Double
            Get
                Return SolidEdgeDocument.Number(Element, "upperTolerance")
            End Get
        End Property

        Public ReadOnly Property LowerTolerance As Double
            Get
                Return SolidEdgeDocument.Number(Element, "lowerTolerance")
            End Get
        End Property

        ''' <summary>The fit class shown ("H7"), "" for none.</summary>
        Public ReadOnly Property FitClass As String
            Get
                Return If(CStr(Element.Attribute("fitClass")), "")
            End Get
        End Property
    End Class

    ''' <summary>Something drawn on a sheet: an element of the sheet (or of a group on it) with its
    ''' layer and colour.</summary>
    Public MustInherit Class SheetObject
        Friend ReadOnly Element As XElement

        Protected Sub New(el As XElement)
            Element = el
        End Sub


        Friend Shared Function NumberText(value As Double) As String
            Return value.ToString("0.#########", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The name of its layer; "Default" when none is given.</summary>
        Public Property Layer As String
            Get
                Return If(CStr(Element.Attribute("layer")), "Default")
            End Get
            Set(value As String)
                Element.SetAttributeValue("layer", value)
            End Set
        End Property

        Public Property Color As String
            Get
                Return If(CStr(Element.Attribute("color")), "")
            End Get
            Set(value As String)
                Element.SetAttributeValue("color", value)
            End Set
        End Property
    End Class

    ''' <summary>The 2D lines of a sheet, also those in groups: &lt;Line2d x1 y1 x2 y2 width color layer/&gt;.</summary>
    Public Class Lines2d
        Implements IEnumerable
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        Public Function AddBy2Points(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Line2d
            Dim el As New XElement("Line2d", New XAttribute("x1", SheetObject.NumberText(x1)), New XAttribute("y1", SheetObject.NumberText(y1)),
                                   New XAttribute("x2", SheetObject.NumberText(x2)), New XAttribute("y2", SheetObject.NumberText(y2)))
            _Sheet.Add(el)
            Return New Line2d(el)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Sheet.Descendants("Line2d").Select(Function(e) New Line2d(e)).GetEnumerator()
        End Function
    End Class

    Public Class Line2d
        Inherits SheetObject

        Friend Sub New(el As XElement)
            MyBase.New(el)
        End Sub

        ''' <summary>The line width in metres.</summary>
        Public Property Width As Double
            Get
                Return SolidEdgeDocument.Number(Element, "width")
            End Get
            Set(value As Double)
                Element.SetAttributeValue("width", NumberText(value))
            End Set
        End Property
    End Class

    ''' <summary>The text boxes of a sheet, also those in groups: &lt;TextBox x y alignment font size color
    ''' layer&gt;text&lt;/TextBox&gt;. The point x, y is where the line of text is aligned: its left end,
    ''' centre or right end (alignment 0, 1, 2) at the middle of its height.</summary>
    Public Class TextBoxes
        Implements IEnumerable
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        Public Function Add(x As Double, y As Double, Text As String) As TextBox
            Dim el As New XElement("TextBox", New XAttribute("x", SheetObject.NumberText(x)), New XAttribute("y", SheetObject.NumberText(y)), Text)
            _Sheet.Add(el)
            Return New TextBox(el)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Sheet.Descendants("TextBox").Select(Function(e) New TextBox(e)).GetEnumerator()
        End Function
    End Class

    Public Class TextBox
        Inherits SheetObject

        Friend Sub New(el As XElement)
            MyBase.New(el)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Element.Value
            End Get
        End Property

        Public Property HorizontalAlignment As Integer
            Get
                Return CInt(SolidEdgeDocument.Number(Element, "alignment"))
            End Get
            Set(value As Integer)
                Element.SetAttributeValue("alignment", value)
            End Set
        End Property

        Public Property Font As String
            Get
                Return If(CStr(Element.Attribute("font")), "")
            End Get
            Set(value As String)
                Element.SetAttributeValue("font", value)
            End Set
        End Property

        ''' <summary>The text height in metres.</summary>
        Public Property TextSize As Double
            Get
                Return SolidEdgeDocument.Number(Element, "size")
            End Get
            Set(value As Double)
                Element.SetAttributeValue("size", NumberText(value))
            End Set
        End Property
    End Class

    ''' <summary>The layers of a sheet: &lt;Layer name=".."/&gt;.</summary>
    Public Class Layers
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        ''' <summary>The layer of that name, Nothing when the sheet has none.</summary>
        Public Function Item(Name As String) As Layer
            Dim el As XElement = NamedChild(_Sheet, "Layer", Name)
            Return If(el Is Nothing, Nothing, New Layer(el))
        End Function

        Public Function Add(Name As String) As Layer
            Return New Layer(AddNamedChild(_Sheet, "Layer", Name))
        End Function
    End Class

    Public Class Layer
        Private ReadOnly _Layer As XElement

        Friend Sub New(el As XElement)
            _Layer = el
        End Sub

        ''' <summary>Deletes the layer with everything drawn on it; a group left empty goes too.</summary>
        Public Sub Delete()
            Dim sheet As XElement = _Layer.Parent
            Dim name As String = CStr(_Layer.Attribute("name"))
            sheet.Descendants().Where(Function(e) CStr(e.Attribute("layer")) = name).Remove()
            sheet.Elements("Group").Where(Function(g) Not g.HasElements).Remove()
            _Layer.Remove()
        End Sub
    End Class

    ''' <summary>The groups of a sheet: &lt;Group name=".."&gt; around the elements of its members.</summary>
    Public Class Groups
        Private ReadOnly _Sheet As XElement

        Friend Sub New(sheet As XElement)
            _Sheet = sheet
        End Sub

        ''' <summary>The first group of that name, Nothing when the sheet has none.</summary>
        Public Function Item(Name As String) As Group
            Dim el As XElement = NamedChild(_Sheet, "Group", Name)
            Return If(el Is Nothing, Nothing, New Group(el))
        End Function

        ''' <summary>Groups objects drawn on the sheet.</summary>
        Public Function Add(Members As SheetObject()) As Group
            Dim el As New XElement("Group")
            _Sheet.Add(el)
            For Each member As SheetObject In Members
                member.Element.Remove()
                el.Add(member.Element)
            Next
            Return New Group(el)
        End Function
    End Class

    Public Class Group
        Private ReadOnly _Group As XElement

        Friend Sub New(el As XElement)
            _Group = el
        End Sub

        Public Property Name As String
            Get
                Return If(CStr(_Group.Attribute("name")), "")
            End Get
            Set(value As String)
                _Group.SetAttributeValue("name", value)
            End Set
        End Property

        ''' <summary>The rectangle around its lines' end points and its texts' points.</summary>
        Public Sub Range(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
            Dim xs As New List(Of Double), ys As New List(Of Double)
            For Each a As XAttribute In _Group.Elements().Attributes()
                Select Case a.Name.LocalName
                    Case "x", "x1", "x2" : xs.Add(Double.Parse(a.Value, CultureInfo.InvariantCulture))
                    Case "y", "y1", "y2" : ys.Add(Double.Parse(a.Value, CultureInfo.InvariantCulture))
                End Select
            Next
            x1 = xs.Min() : y1 = ys.Min() : x2 = xs.Max() : y2 = ys.Max()
        End Sub

        ''' <summary>Deletes the group and its members.</summary>
        Public Sub Delete()
            _Group.Remove()
        End Sub
    End Class

End Namespace
