' Stand-in for the CAD host's part type library: part and sheet-metal documents read from their
' XML file (models, flat patterns, bend table, physical data). Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgePart_VALRETIA

    Public Enum AddBodyTypeConstants
        igNormalBody = 0
        igSheetMetalBody = 1
        igSolidBody = 2
        igConstructionBody = 3
    End Enum

    Public Enum PartGlobalConstants
        igPartDensity = 1
        igPartAccuracy = 2
        seMaterial = 3
    End Enum

    Public Enum SheetMetalGlobalConstants
        igSheetMetalDensity = 1
        igSheetMetalAccuracy = 2
        sesmMaterial = 3
    End Enum

    Public Enum PhysicalPropertiesStatusConstants
        seComputed = 0
        seOutOfDate = 1
        seUserDefined = 2
    End Enum

    ''' <summary>What part and sheet-metal documents share: &lt;Global density=".." accuracy=".." material=".."/&gt;,
    ''' &lt;Model&gt; (design bodies), &lt;Construction&gt;, &lt;FlatPattern&gt;, &lt;BendTable count=".."/&gt;.</summary>
    Partial Public MustInherit Class ModelDocument
        Inherits SolidEdgeDocument
        Protected Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Public ReadOnly Property Models As Models
            Get
                Return New Models(Me)
            End Get
        End Property

        Public ReadOnly Property Constructions As Constructions
            Get
                Return New Constructions(Me)
            End Get
        End Property

        Public ReadOnly Property FlatPatternModels As FlatPatternModels
            Get
                Return New FlatPatternModels(Me)
            End Get
        End Property

        ''' <summary>The bend table; a document without one throws, as the host does.</summary>
        Public ReadOnly Property BendTable As BendTable
            Get
                Dim el As XElement = Data.Element("BendTable")
                If el Is Nothing Then Throw New InvalidOperationException("The document has no bend table.")
                Return New BendTable(el)
            End Get
        End Property

        Public ReadOnly Property GeometricVersion As Integer
            Get
                Return CInt(If(Data.Attribute("geometricVersion"), New XAttribute("x", 0)))
            End Get
        End Property

        Public ReadOnly Property PhysicalPropertiesStatus As PhysicalPropertiesStatusConstants
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub GetUserPhysicalProperties(ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array)
            Throw New NotImplementedException()
        End Sub

        Private Shared ReadOnly GlobalNames As String() = {"", "density", "accuracy", "material"}

        ''' <summary>Density (kg/m³), accuracy and material of the document; a missing density or
        ''' accuracy throws, a missing material is "".</summary>
        Public Sub GetGlobalParameter(Parameter As Integer, ByRef Value As Object)
            Dim att As XAttribute = Section("Global").Attribute(GlobalNames(Parameter))
            If att Is Nothing AndAlso Parameter = PartGlobalConstants.seMaterial Then att = New XAttribute("material", "")
            If att Is Nothing Then Throw New ArgumentException("Global parameter not set: " & GlobalNames(Parameter))
            If Parameter = PartGlobalConstants.seMaterial Then
                Value = att.Value
            Else
                Value = Double.Parse(att.Value, CultureInfo.InvariantCulture)
            End If
        End Sub

        Public Sub SetGlobalParameter(Parameter As Integer, Value As Object)
            Section("Global").SetAttributeValue(GlobalNames(Parameter), Convert.ToString(Value, CultureInfo.InvariantCulture))
        End Sub
    End Class

    Partial Public Class PartDocument
        Inherits ModelDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub
    End Class

    Partial Public Class SheetMetalDocument
        Inherits ModelDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub
    End Class

    ''' <summary>The design models: &lt;Model name=".." bodyType="Normal|SheetMetal|Solid" active="true"&gt;&lt;Body .../&gt;&lt;/Model&gt;.</summary>
    Partial Public Class Models
        Implements IEnumerable
        Private ReadOnly _Doc As ModelDocument

        Friend Sub New(doc As ModelDocument)
            _Doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Doc.Data.Elements("Model").Count
            End Get
        End Property

        Public Function Item(Index As Integer) As Model
            Return New Model(_Doc, _Doc.Data.Elements("Model")(Index - 1))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Doc.Data.Elements("Model").Select(Function(e) New Model(_Doc, e)).GetEnumerator()
        End Function
    End Class

    Partial Public Class Model
        Private ReadOnly _Doc As ModelDocument
        Friend ReadOnly Element As XElement

        Friend Sub New(doc As ModelDocument, el As XElement)
            _Doc = doc
            Element = el
        End Sub

        Public ReadOnly Property IsModelActive As Boolean
            Get
                Return CBool(If(Element.Attribute("active"), New XAttribute("x", True)))
            End Get
        End Property

        Public ReadOnly Property BodyType As AddBodyTypeConstants
            Get
                Return CType([Enum].Parse(GetType(AddBodyTypeConstants), "ig" & CStr(If(Element.Attribute("bodyType"), New XAttribute("x", "Normal"))) & "Body", True), AddBodyTypeConstants)
            End Get
        End Property

        Public ReadOnly Property BodyName As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        Public ReadOnly Property Body As Object
            Get
                Dim el As XElement = Element.Element("Body")
                Return If(el Is Nothing, Nothing, New SolidEdgeGeometry_VALRETIA.Body(el))
            End Get
        End Property

        Public Sub GetPhysicalProperties(ByRef Status As Integer, ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double)
            Throw New NotImplementedException()
        End Sub

        Public Sub ComputePhysicalProperties(ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double, ByRef Status As Integer)
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>Construction bodies: &lt;Construction name=".."/&gt;.</summary>
    Partial Public Class Constructions
        Private ReadOnly _Doc As ModelDocument

        Friend Sub New(doc As ModelDocument)
            _Doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Doc.Data.Elements("Construction").Count
            End Get
        End Property
    End Class

    ''' <summary>Flat patterns: &lt;FlatPattern features="1" cutX=".." cutY=".."&gt;&lt;Body .../&gt;&lt;/FlatPattern&gt;.</summary>
    Partial Public Class FlatPatternModels
        Private ReadOnly _Doc As ModelDocument

        Friend Sub New(doc As ModelDocument)
            _Doc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Doc.Data.Elements("FlatPattern").Count
            End Get
        End Property

        Public Function Item(Index As Integer) As FlatPatternModel
            Return New FlatPatternModel(_Doc.Data.Elements("FlatPattern")(Index - 1))
        End Function
    End Class

    Partial Public Class FlatPatternModel
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        ''' <summary>The flat pattern's features; only their count is read.</summary>
        Public ReadOnly Property Features As ICollection
            Get
                Return New Object(CInt(If(Element.Attribute("features"), New XAttribute("x", 1))) - 1) {}
            End Get
        End Property

        Public ReadOnly Property Body As Object
            Get
                Dim el As XElement = Element.Element("Body")
                Return If(el Is Nothing, Nothing, New SolidEdgeGeometry_VALRETIA.Body(el))
            End Get
        End Property

        Public Sub Update()
        End Sub

        Public Sub GetCutSize(ByRef CutSizeX As Double, ByRef CutSizeY As Double)
            CutSizeX = Double.Parse(CStr(Element.Attribute("cutX")), CultureInfo.InvariantCulture)
            CutSizeY = Double.Parse(CStr(Element.Attribute("cutY")), CultureInfo.InvariantCulture)
        End Sub
    End Class

    Partial Public Class BendTable
        Private ReadOnly _Element As XElement

        Friend Sub New(el As XElement)
            _Element = el
        End Sub

        Public ReadOnly Property BendCount As Integer
            Get
                Return CInt(_Element.Attribute("count"))
            End Get
        End Property
    End Class

End Namespace
