' Stand-in for the CAD host's geometry type library: bodies, shells, faces and edges of a model,
' read from the document's XML file. Not the host: plain geometry queries on that data.
Imports System.Xml.Linq
Imports System.Globalization

Namespace SolidEdgeGeometry_VALRETIA

    Public Enum FeatureTopologyQueryTypeConstants
        igQueryAll = 1
        igQueryPlane = 2
    End Enum

    Public Enum GNTTypePropertyConstants
        igNtGnLine = 1
        igNtGnCircle = 2
        igNtGnTransCurve = 3
        igNtGnSpline = 4
    End Enum

    ''' <summary>A body: &lt;Body solid="true"&gt;&lt;Shell closed="true"&gt;&lt;Face id="1" type="Plane" area=".."&gt;..&lt;/Face&gt;&lt;/Shell&gt;&lt;/Body&gt;.</summary>
    Partial Public Class Body
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property Shells As IEnumerable
            Get
                Return Element.Elements("Shell").Select(Function(e) New Shell(e)).ToList()
            End Get
        End Property

        ''' <summary>The faces of all shells; igQueryPlane only the planar ones.</summary>
        Public ReadOnly Property Faces(QueryType As FeatureTopologyQueryTypeConstants) As Faces
            Get
                Dim all As IEnumerable(Of XElement) = Element.Elements("Shell").Elements("Face")
                If QueryType = FeatureTopologyQueryTypeConstants.igQueryPlane Then all = all.Where(Function(f) CStr(f.Attribute("type")) = "Plane")
                Return New Faces(all)
            End Get
        End Property

        Public ReadOnly Property IsSolid As Boolean
            Get
                Return CBool(If(Element.Attribute("solid"), New XAttribute("x", True)))
            End Get
        End Property
    End Class

    Partial Public Class Shell
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return CBool(If(Element.Attribute("closed"), New XAttribute("x", True)))
            End Get
        End Property

        Public ReadOnly Property Faces As Faces
            Get
                Return New Faces(Element.Elements("Face"))
            End Get
        End Property
    End Class

    Partial Public Class Faces
        Implements IEnumerable
        Private ReadOnly _Faces As List(Of Face)

        Friend Sub New(elements As IEnumerable(Of XElement))
            _Faces = elements.Select(Function(e) New Face(e)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Faces.Count
            End Get
        End Property

        Public Function Item(Index As Integer) As Face
            Return _Faces(Index - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Faces.GetEnumerator()
        End Function
    End Class

    Partial Public Class Face
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property ID As Integer
            Get
                Return CInt(Element.Attribute("id"))
            End Get
        End Property

        Public ReadOnly Property Area As Double
            Get
                Return Double.Parse(CStr(Element.Attribute("area")), CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property Edges As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub GetParamRange(ByRef MinParam As Array, ByRef MaxParam As Array)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetNormal(NumParams As Integer, Params As Array, ByRef Normals As Array)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetPointAtParam(NumParams As Integer, Params As Array, ByRef Points As Array)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class Edges
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class Edge
        Public ReadOnly Property ID As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Geometry As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property IsClosed As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property StartVertex As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property EndVertex As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub GetFaces(ByRef NumFaces As Integer, ByRef Faces As Array)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetEndPoints(ByRef StartPoint As Array, ByRef EndPoint As Array)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetParamExtents(ByRef MinParam As Double, ByRef MaxParam As Double)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetPointAtParam(NumParams As Integer, Params As Array, ByRef Points As Array)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetStrokeData(Tolerance As Double, ByRef NumPoints As Integer, ByRef Points As Array, ByRef Params As Array)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class Vertex
        Public ReadOnly Property ID As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class Circle
        Public Sub GetCircleData(ByRef Center As Array, ByRef Normal As Array, ByRef Radius As Double)
            Throw New NotImplementedException()
        End Sub
        Public Sub GetAxisVector(ByRef Axis As Array)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
