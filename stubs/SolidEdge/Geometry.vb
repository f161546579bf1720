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

        ''' <summary>The body held by an element (a model, flat pattern or occurrence), or Nothing.</summary>
        Friend Shared Function OfElement(owner As XElement) As Body
            Dim el As XElement = owner.Element("Body")
            Return If(el Is Nothing, Nothing, New Body(el))
        End Function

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
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of Face)

        Friend Sub New(elements As IEnumerable(Of XElement))
            MyBase.New(Function() elements.Select(Function(e) New Face(e)))
        End Sub
    End Class

    ''' <summary>A face: &lt;Face id="1" type="Plane" area="m²" normal="0 0 1" point="0 0 0"/&gt;; a plane's
    ''' point defaults to the start of its first edge. Its edges are the body's edges that name it.</summary>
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
                Return New Edges(Element.Ancestors("Body").First().Descendants("Edge").Where(Function(e) Edge.FaceIds(e).Contains(ID)))
            End Get
        End Property

        ''' <summary>The plane's point and its unit normal n, with axes u, v: point(u, v) = origin + u·U + v·V.</summary>
        Private Sub GetPlane(ByRef origin As Double(), ByRef u As Double(), ByRef v As Double(), ByRef n As Double())
            ' Only planar faces are evaluated in this stub: any other face type throws, whereas
            ' the host's Face gives normals, points and parameter ranges on curved surfaces too.
            If CStr(Element.Attribute("type")) <> "Plane" Then Throw New NotSupportedException("Only a planar face has a stored surface: face " & ID)
            n = Vec.Unit(Vec.Parse(CStr(Element.Attribute("normal"))))
            Dim firstEdge As Edge = CType(Edges, Edges).Cast(Of Edge)().FirstOrDefault()
            origin = If(Element.Attribute("point") IsNot Nothing, Vec.Parse(CStr(Element.Attribute("point"))), If(firstEdge Is Nothing, New Double(2) {}, firstEdge.StartPoint()))
            Vec.Axes(n, u, v)
        End Sub

        ''' <summary>The parameters (u, v) of the face's edge end points span its range.</summary>
        Public Sub GetParamRange(ByRef MinParam As Array, ByRef MaxParam As Array)
            Dim origin As Double() = Nothing, u As Double() = Nothing, v As Double() = Nothing, n As Double() = Nothing
            GetPlane(origin, u, v, n)
            Dim points As List(Of Double()) = CType(Edges, Edges).Cast(Of Edge)().SelectMany(Function(e) {e.StartPoint(), e.EndPoint()}).DefaultIfEmpty(origin).ToList()
            Dim us As Double() = points.Select(Function(p) Vec.Dot(Vec.Minus(p, origin), u)).ToArray()
            Dim vs As Double() = points.Select(Function(p) Vec.Dot(Vec.Minus(p, origin), v)).ToArray()
            MinParam = New Double() {us.Min(), vs.Min()}
            MaxParam = New Double() {us.Max(), vs.Max()}
        End Sub

        Public Sub GetNormal(NumParams As Integer, Params As Array, ByRef Normals As Array)
            Dim origin As Double() = Nothing, u As Double() = Nothing, v As Double() = Nothing, n As Double() = Nothing
            GetPlane(origin, u, v, n)
            Normals = Enumerable.Range(0, NumParams).SelectMany(Function(i) n).ToArray()
        End Sub

        Public Sub GetPointAtParam(NumParams As Integer, Params As Array, ByRef Points As Array)
            Dim origin As Double() = Nothing, u As Double() = Nothing, v As Double() = Nothing, n As Double() = Nothing
            GetPlane(origin, u, v, n)
            Points = Enumerable.Range(0, NumParams).SelectMany(Function(i) Vec.Plus(origin, Vec.Plus(Vec.Times(u, CDbl(Params.GetValue(2 * i))), Vec.Times(v, CDbl(Params.GetValue(2 * i + 1)))))).ToArray()
        End Sub
    End Class

    Partial Public Class Edges
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of Edge)

        Friend Sub New(elements As IEnumerable(Of XElement))
            MyBase.New(Function() elements.Select(Function(e) New Edge(e)))
        End Sub
    End Class

    ''' <summary>An edge of a body, naming the faces it bounds (faces="1 2"; a face not written is left
    ''' out): &lt;Edge id="1" type="Line" start="x y z" end="x y z"/&gt;, type="Arc" center=".." normal=".."
    ''' start=".." end=".." (counterclockwise about the normal from start to end), type="Circle"
    ''' center=".." normal=".." radius="..", type="Spline" or "TransCurve" points="x y z x y z ..".
    ''' Coordinates in m.</summary>
    Partial Public Class Edge
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Friend Shared Function FaceIds(el As XElement) As Integer()
            Return CStr(If(el.Attribute("faces"), New XAttribute("x", ""))).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToArray()
        End Function

        Private ReadOnly Property Kind As String
            Get
                Return CStr(Element.Attribute("type"))
            End Get
        End Property

        Private ReadOnly Property BodyElement As XElement
            Get
                Return Element.Ancestors("Body").First()
            End Get
        End Property

        Private Function Point(name As String) As Double()
            Return Vec.Parse(CStr(Element.Attribute(name)))
        End Function

        ''' <summary>The points of a spline or transition curve.</summary>
        Private Function Polyline() As List(Of Double())
            Dim values As Double() = Vec.Parse(CStr(Element.Attribute("points")))
            Return Enumerable.Range(0, values.Length \ 3).Select(Function(i) New Double() {values(3 * i), values(3 * i + 1), values(3 * i + 2)}).ToList()
        End Function

        Public ReadOnly Property ID As Integer
            Get
                Return CInt(Element.Attribute("id"))
            End Get
        End Property

        Public ReadOnly Property Geometry As Object
            Get
                If Kind = "Arc" OrElse Kind = "Circle" Then Return New Circle(Me)
                Return New Curve(CType([Enum].Parse(GetType(GNTTypePropertyConstants), "igNtGn" & Kind), GNTTypePropertyConstants))
            End Get
        End Property

        ''' <summary>A circle's center, unit normal, radius and the unit axes X (to its start) and Y = normal x X.</summary>
        Friend Sub GetCircle(ByRef center As Double(), ByRef normal As Double(), ByRef radius As Double, ByRef x As Double(), ByRef y As Double())
            center = Point("center")
            normal = Vec.Unit(Point("normal"))
            If Kind = "Circle" Then
                radius = Double.Parse(CStr(Element.Attribute("radius")), CultureInfo.InvariantCulture)
                Vec.Axes(normal, x, y)
            Else
                Dim toStart As Double() = Vec.Minus(Point("start"), center)
                radius = Vec.Length(toStart)
                x = Vec.Unit(toStart)
                y = Vec.Cross(normal, x)
            End If
        End Sub

        Friend Function StartPoint() As Double()
            If Kind = "Circle" Then Return PointAt(0)
            If Kind = "Line" OrElse Kind = "Arc" Then Return Point("start")
            Return Polyline().First()
        End Function

        Friend Function EndPoint() As Double()
            If Kind = "Circle" Then Return PointAt(0)
            If Kind = "Line" OrElse Kind = "Arc" Then Return Point("end")
            Return Polyline().Last()
        End Function

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Kind = "Circle" OrElse Vec.Length(Vec.Minus(StartPoint(), EndPoint())) < 0.000000001
            End Get
        End Property

        ''' <summary>A vertex is a distinct end point of the body's edges, numbered in the order met.</summary>
        Private Function VertexAt(p As Double()) As Vertex
            Dim keys As List(Of String) = BodyElement.Descendants("Edge").Select(Function(e) New Edge(e)).SelectMany(Function(e) {Vec.Key(e.StartPoint()), Vec.Key(e.EndPoint())}).Distinct().ToList()
            Return New Vertex(keys.IndexOf(Vec.Key(p)) + 1)
        End Function

        Public ReadOnly Property StartVertex As Object
            Get
                Return VertexAt(StartPoint())
            End Get
        End Property

        Public ReadOnly Property EndVertex As Object
            Get
                Return VertexAt(EndPoint())
            End Get
        End Property

        ''' <summary>The faces the edge bounds; the array has at least two slots.</summary>
        Public Sub GetFaces(ByRef NumFaces As Integer, ByRef Faces As Array)
            Dim ids As Integer() = FaceIds(Element)
            Dim found As List(Of Face) = BodyElement.Descendants("Face").Select(Function(f) New Face(f)).Where(Function(f) ids.Contains(f.ID)).ToList()
            Dim result(Math.Max(2, found.Count) - 1) As Object
            found.ToArray().CopyTo(result, 0)
            NumFaces = found.Count
            Faces = result
        End Sub

        Public Sub GetEndPoints(ByRef StartPoint As Array, ByRef EndPoint As Array)
            StartPoint = Me.StartPoint()
            EndPoint = Me.EndPoint()
        End Sub

        ''' <summary>Parameters: the angle (rad) from the start on circles and arcs, else the length from the start.</summary>
        Public Sub GetParamExtents(ByRef MinParam As Double, ByRef MaxParam As Double)
            MinParam = 0
            If Kind = "Circle" Then
                MaxParam = 2 * Math.PI
            ElseIf Kind = "Arc" Then
                Dim center As Double() = Nothing, normal As Double() = Nothing, radius As Double, x As Double() = Nothing, y As Double() = Nothing
                GetCircle(center, normal, radius, x, y)
                Dim toEnd As Double() = Vec.Minus(EndPoint(), center)
                MaxParam = Math.Atan2(Vec.Dot(toEnd, y), Vec.Dot(toEnd, x))
                If MaxParam <= 0 Then MaxParam += 2 * Math.PI
            ElseIf Kind = "Line" Then
                MaxParam = Vec.Length(Vec.Minus(EndPoint(), StartPoint()))
            Else
                Dim points As List(Of Double()) = Polyline()
                MaxParam = Enumerable.Range(1, points.Count - 1).Sum(Function(i) Vec.Length(Vec.Minus(points(i), points(i - 1))))
            End If
        End Sub

        Private Function PointAt(t As Double) As Double()
            If Kind = "Circle" OrElse Kind = "Arc" Then
                Dim center As Double() = Nothing, normal As Double() = Nothing, radius As Double, x As Double() = Nothing, y As Double() = Nothing
                GetCircle(center, normal, radius, x, y)
                Return Vec.Plus(center, Vec.Plus(Vec.Times(x, radius * Math.Cos(t)), Vec.Times(y, radius * Math.Sin(t))))
            End If
            Dim points As List(Of Double()) = If(Kind = "Line", New List(Of Double()) From {StartPoint(), EndPoint()}, Polyline())
            For i As Integer = 1 To points.Count - 1
                Dim segment As Double() = Vec.Minus(points(i), points(i - 1))
                If t <= Vec.Length(segment) OrElse i = points.Count - 1 Then Return Vec.Plus(points(i - 1), Vec.Times(Vec.Unit(segment), t))
                t -= Vec.Length(segment)
            Next
            Return points(0)
        End Function

        Public Sub GetPointAtParam(NumParams As Integer, Params As Array, ByRef Points As Array)
            Points = Enumerable.Range(0, NumParams).SelectMany(Function(i) PointAt(CDbl(Params.GetValue(i)))).ToArray()
        End Sub

        ''' <summary>A spline's or transition curve's stroke: its points (x, y, z triples) and their
        ''' parameters.</summary>
        Public Sub GetStrokeData(Tolerance As Double, ByRef NumPoints As Integer, ByRef Points As Array, ByRef Params As Array)
            ' The tolerance is ignored in this stub, and the stroke is just the stored "points"
            ' list, so a line, arc or circle, which has no such attribute, fails here. The host
            ' strokes any edge and spaces its points by the tolerance.
            Dim stroke As List(Of Double()) = Polyline()
            NumPoints = stroke.Count
            Points = stroke.SelectMany(Function(p) p).ToArray()
            Params = Enumerable.Range(0, stroke.Count).Select(Function(i) Enumerable.Range(1, i).Sum(Function(k) Vec.Length(Vec.Minus(stroke(k), stroke(k - 1))))).ToArray()
        End Sub
    End Class

    Partial Public Class Vertex
        Public ReadOnly Property ID As Integer

        Friend Sub New(id As Integer)
            Me.ID = id
        End Sub
    End Class

    ''' <summary>The geometry of a line, spline or transition curve: only its type.</summary>
    Public Class Curve
        Public ReadOnly Property Type As GNTTypePropertyConstants

        Friend Sub New(type As GNTTypePropertyConstants)
            Me.Type = type
        End Sub
    End Class

    ''' <summary>The geometry of a circle or an arc.</summary>
    Partial Public Class Circle
        Private ReadOnly _Edge As Edge

        Friend Sub New(edge As Edge)
            _Edge = edge
        End Sub

        Public ReadOnly Property Type As GNTTypePropertyConstants
            Get
                Return GNTTypePropertyConstants.igNtGnCircle
            End Get
        End Property

        Public Sub GetCircleData(ByRef Center As Array, ByRef Normal As Array, ByRef Radius As Double)
            Dim c As Double() = Nothing, n As Double() = Nothing, x As Double() = Nothing, y As Double() = Nothing
            _Edge.GetCircle(c, n, Radius, x, y)
            Center = c
            Normal = n
        End Sub

        Public Sub GetAxisVector(ByRef Axis As Array)
            Dim c As Double() = Nothing, n As Double() = Nothing, r As Double, x As Double() = Nothing, y As Double() = Nothing
            _Edge.GetCircle(c, n, r, x, y)
            Axis = n
        End Sub
    End Class

    ''' <summary>Vectors of three coordinates.</summary>
    Friend Module Vec
        Function Parse(text As String) As Double()
            Return text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
        End Function
        Function Key(p As Double()) As String
            Return String.Join(" ", p.Select(Function(c) Math.Round(c, 9).ToString(CultureInfo.InvariantCulture)))
        End Function
        Function Plus(a As Double(), b As Double()) As Double()
            Return {a(0) + b(0), a(1) + b(1), a(2) + b(2)}
        End Function
        Function Minus(a As Double(), b As Double()) As Double()
            Return {a(0) - b(0), a(1) - b(1), a(2) - b(2)}
        End Function
        Function Times(a As Double(), f As Double) As Double()
            Return {a(0) * f, a(1) * f, a(2) * f}
        End Function
        Function Dot(a As Double(), b As Double()) As Double
            Return a(0) * b(0) + a(1) * b(1) + a(2) * b(2)
        End Function
        Function Cross(a As Double(), b As Double()) As Double()
            Return {a(1) * b(2) - a(2) * b(1), a(2) * b(0) - a(0) * b(2), a(0) * b(1) - a(1) * b(0)}
        End Function
        Function Length(a As Double()) As Double
            Return Math.Sqrt(Dot(a, a))
        End Function
        Function Unit(a As Double()) As Double()
            Return Times(a, 1 / Length(a))
        End Function
        ''' <summary>Unit axes u, v of the plane with unit normal n, so that u x v = n.</summary>
        Sub Axes(n As Double(), ByRef u As Double(), ByRef v As Double())
            Dim helper As Double() = If(Math.Abs(n(0)) < 0.9, New Double() {1, 0, 0}, New Double() {0, 1, 0})
            u = Unit(Minus(helper, Times(n, Dot(helper, n))))
            v = Cross(n, u)
        End Sub
    End Module

End Namespace
