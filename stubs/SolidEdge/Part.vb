' Stand-in for the CAD host's part type library: part and sheet-metal documents read from their
' XML file (models, flat patterns, bend table, physical data). Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgePart_VALRETIA

    ''' <summary>A part's design body is its solid body: the code counts it as igNormalBody (Multibody)
    ''' and sums its surface as igSolidBody (assembly PAR surface mode).</summary>
    Public Enum AddBodyTypeConstants
        igNormalBody = 0
        igSheetMetalBody = 1
        igSolidBody = igNormalBody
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

        ''' <summary>seUserDefined when the document has &lt;UserPhysicalProperties/&gt;, seComputed when the
        ''' first model's properties were computed with the current density, else seOutOfDate.</summary>
        Public ReadOnly Property PhysicalPropertiesStatus As PhysicalPropertiesStatusConstants
            Get
                If Data.Element("UserPhysicalProperties") IsNot Nothing Then Return PhysicalPropertiesStatusConstants.seUserDefined
                If Models.Count > 0 AndAlso Models.Item(1).IsUpToDate Then Return PhysicalPropertiesStatusConstants.seComputed
                Return PhysicalPropertiesStatusConstants.seOutOfDate
            End Get
        End Property

        ''' <summary>The user's values: &lt;UserPhysicalProperties volume="m³" area="m²" mass="kg"/&gt;.</summary>
        Public Sub GetUserPhysicalProperties(ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array)
            Dim el As XElement = Data.Element("UserPhysicalProperties")
            Volume = Number(el, "volume") : Area = Number(el, "area") : Mass = Number(el, "mass")
        End Sub

        ''' <summary>What the variables Mass, Volume and Surface_Area show: the user's values, else the
        ''' first model's last computed ones (0 before any computation).</summary>
        Friend Function PhysicalData() As Double()
            If PhysicalPropertiesStatus = PhysicalPropertiesStatusConstants.seUserDefined Then
                Dim el As XElement = Data.Element("UserPhysicalProperties")
                Return {Number(el, "mass"), Number(el, "volume"), Number(el, "area")}
            End If
            Dim computed As XElement = If(Models.Count > 0, Models.Item(1).Element.Element("PhysicalProperties"), Nothing)
            Return {Number(computed, "mass"), Number(computed, "volume"), Number(computed, "area")}
        End Function

        ''' <summary>Computes the first model's physical properties with the document's density and
        ''' accuracy when they are out of date.</summary>
        Friend Sub UpdatePhysicalProperties()
            If PhysicalPropertiesStatus <> PhysicalPropertiesStatusConstants.seOutOfDate OrElse Models.Count = 0 Then Return
            Dim globals As XElement = Section("Global", False)
            Dim density As Double = Number(globals, "density"), accuracy As Double = Number(globals, "accuracy")
            Dim volume, area, mass, achieved As Double
            Dim status As Integer
            Dim unused As Array = Nothing
            Models.Item(1).ComputePhysicalProperties(density, accuracy, volume, area, mass, unused, unused, unused, unused, unused, unused, achieved, status)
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
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of Model)

        Friend Sub New(doc As ModelDocument)
            MyBase.New(Function() doc.Data.Elements("Model").Select(Function(e) New Model(doc, e)))
        End Sub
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
                Return SolidEdgeGeometry_VALRETIA.Body.OfElement(Element)
            End Get
        End Property

        ''' <summary>True when the last computed properties (&lt;PhysicalProperties/&gt;) used the document's current density.</summary>
        Friend ReadOnly Property IsUpToDate As Boolean
            Get
                Dim computed As XElement = Element.Element("PhysicalProperties")
                Return computed IsNot Nothing AndAlso SolidEdgeDocument.Number(computed, "density") = SolidEdgeDocument.Number(_Doc.Section("Global", False), "density")
            End Get
        End Property

        ''' <summary>The document's density and accuracy and the last computed values; Status 1 when
        ''' they are up to date, else 0.</summary>
        Public Sub GetPhysicalProperties(ByRef Status As Integer, ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double)
            Dim computed As XElement = Element.Element("PhysicalProperties")
            Status = If(IsUpToDate, 1, 0)
            Density = SolidEdgeDocument.Number(_Doc.Section("Global", False), "density")
            Accuracy = SolidEdgeDocument.Number(_Doc.Section("Global", False), "accuracy")
            RelativeAccuracyAchieved = SolidEdgeDocument.Number(computed, "accuracy")
            Volume = SolidEdgeDocument.Number(computed, "volume")
            Area = SolidEdgeDocument.Number(computed, "area")
            Mass = SolidEdgeDocument.Number(computed, "mass")
        End Sub

        ''' <summary>Computes mass = density (kg/m³) x the model's volume (m³); the area is the model's
        ''' (m², else the sum of its body's face areas). The result is kept in the model as
        ''' &lt;PhysicalProperties density accuracy volume area mass/&gt;.</summary>
        Public Sub ComputePhysicalProperties(ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double, ByRef Status As Integer)
            Volume = SolidEdgeDocument.Number(Element, "volume")
            Area = If(Element.Attribute("area") IsNot Nothing, SolidEdgeDocument.Number(Element, "area"),
                      Element.Elements("Body").Descendants("Face").Sum(Function(f) SolidEdgeDocument.Number(f, "area")))
            Mass = Density * Volume
            RelativeAccuracyAchieved = Accuracy
            Element.SetElementValue("PhysicalProperties", Nothing)
            Element.Add(New XElement("PhysicalProperties", New XAttribute("density", Density), New XAttribute("accuracy", Accuracy),
                                     New XAttribute("volume", Volume), New XAttribute("area", Area), New XAttribute("mass", Mass)))
            Status = 1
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
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of FlatPatternModel)

        Friend Sub New(doc As ModelDocument)
            MyBase.New(Function() doc.Data.Elements("FlatPattern").Select(Function(e) New FlatPatternModel(e)))
        End Sub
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
                Return SolidEdgeGeometry_VALRETIA.Body.OfElement(Element)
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
