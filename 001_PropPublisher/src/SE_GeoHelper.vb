' Measures flat parts of a geometry body. It picks planar faces that lie in the z=0 plane and face
' upward, then splits their edges into fold edges shared by two such faces and outline edges. It
' then sums edge lengths or finds the longest one. Edge length depends on the geometry type: lines
' use endpoint distance, circles and arcs use radius times the sweep from GetArcData, and splines
' and transition curves add up stroke segments. Distances are taken in the XY plane only. Logged
' values are multiplied by 1000 and labelled mm, so model units are metres. Several methods pass
' COM objects they are finished with to ToolBase.ReleaseCOM.
Option Strict Off
Option Explicit On
Friend Module SE_GeoHelper
    ''' <summary>
    ''' Results of GetArcData, numbered from 1, so a zero value is never a valid result.
    ''' </summary>
    Enum ArcReturnConstants
        ArcSuccess = 1
        ArcInputIsCircle
        ArcInputIsNotCircular
        ArcUnkownFailure
    End Enum

    ''' <summary>
    ''' Returns Nothing for a null body and an empty list when no face qualifies. The normal and the
    ''' point come from the first parameter corner of each face, so only that one spot is tested.
    ''' </summary>
    Public Function GetPlanarFacesWithZNormal(ByVal theBody As SolidEdgeGeometry_VALRETIA.Body) As List(Of SolidEdgeGeometry_VALRETIA.Face)
        Dim theFaces As SolidEdgeGeometry_VALRETIA.Faces = Nothing
        Dim theFace As SolidEdgeGeometry_VALRETIA.Face = Nothing
        ' These arrays are filled in place by the face calls and reused for every face.
        Dim StartParamsArray As Array = Array.CreateInstance(GetType(Double), 2)
        Dim EndParamsArray As Array = Array.CreateInstance(GetType(Double), 2)
        Dim AtParamsArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim PointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim NormalArray As Double()
        Dim PointDoubleArray As Double()

        Dim FaceList As List(Of SolidEdgeGeometry_VALRETIA.Face)

        If theBody Is Nothing Then Return Nothing

        FaceList = New List(Of SolidEdgeGeometry_VALRETIA.Face)

        theFaces = theBody.Faces(SolidEdgeGeometry_VALRETIA.FeatureTopologyQueryTypeConstants.igQueryPlane)

        For Each theFace In theFaces

            theFace.GetParamRange(StartParamsArray, EndParamsArray)
            theFace.GetNormal(1, StartParamsArray, AtParamsArray)

            NormalArray = DirectCast(AtParamsArray, Double())

            ' A unit normal with z above 0.9 tilts less than about 26 degrees from +Z.
            If NormalArray(2) > 0.9 Then
                theFace.GetPointAtParam(1, StartParamsArray, PointArray)

                PointDoubleArray = DirectCast(PointArray, Double())

                ' Keeps only faces that touch z=0 within 1e-8. Planes that are parallel to it but
                ' raised are rejected.
                If Math.Abs(PointDoubleArray(2)) < 0.00000001 Then
                    FaceList.Add(theFace)
                End If
            Else
                ToolBase.ReleaseCOM(theFace)
            End If
        Next

        Return FaceList
    End Function

    ''' <summary>
    ''' Both output lists are always replaced with new lists, even when TopFaces is Nothing. An edge
    ''' bordering two listed faces is found once from each face, so FoldEdges is deduplicated by
    ''' edge ID while OutlineEdges is not.
    ''' </summary>
    Public Sub GetFoldAndOutlineEdges(ByVal TopFaces As List(Of SolidEdgeGeometry_VALRETIA.Face), _
                                      ByRef FoldEdges As List(Of SolidEdgeGeometry_VALRETIA.Edge), _
                                      ByRef OutlineEdges As List(Of SolidEdgeGeometry_VALRETIA.Edge))
        Dim theEdges As SolidEdgeGeometry_VALRETIA.Edges = Nothing
        Dim theEdge As SolidEdgeGeometry_VALRETIA.Edge = Nothing
        ' A two-slot array reused by every GetFaces call. Slot 1 stays Nothing for edges with only
        ' one face.
        Dim ArrayFaces As Array = Array.CreateInstance(GetType(Object), 2)
        Dim curFaceID As Integer
        Dim curFace As SolidEdgeGeometry_VALRETIA.Face
        Dim i As Integer
        Dim EdgeFaces() As Object
        Dim lFaceID As Integer
        Dim lFaceCount As Integer
        Dim bSkip As Boolean
        Dim LoopEdge As SolidEdgeGeometry_VALRETIA.Edge

        FoldEdges = New List(Of SolidEdgeGeometry_VALRETIA.Edge)
        OutlineEdges = New List(Of SolidEdgeGeometry_VALRETIA.Edge)

        If TopFaces Is Nothing Then Return

        For Each curFace In TopFaces
            curFaceID = curFace.ID
            theEdges = TryCast(curFace.Edges, SolidEdgeGeometry_VALRETIA.Edges)
            For i = 1 To theEdges.Count
                lFaceID = 0
                theEdge = TryCast(theEdges.Item(i), SolidEdgeGeometry_VALRETIA.Edge)
                lFaceCount = 0
                theEdge.GetFaces(lFaceCount, ArrayFaces)
                EdgeFaces = CType(ArrayFaces, Object())
                ' GetFaces gives the edge's faces in no set order. If the first one is the current
                ' face, the neighbour is the second, and ID 0 stands for no neighbour.
                lFaceID = TryCast(EdgeFaces(0), SolidEdgeGeometry_VALRETIA.Face).ID
                If lFaceID = curFaceID Then
                    If lFaceCount > 1 Then
                        lFaceID = TryCast(EdgeFaces(1), SolidEdgeGeometry_VALRETIA.Face).ID
                    Else
                        lFaceID = 0
                    End If
                End If
                ' A neighbour among the top faces makes this a fold between two top faces.
                ' Otherwise the edge bounds the top region and counts as outline.
                If IsFaceInList(TopFaces, lFaceID) Then
                    bSkip = False
                    For Each LoopEdge In FoldEdges
                        ' Linear scan by ID. The second visit of a shared edge finds the copy
                        ' stored from the first face and releases the new wrapper instead.
                        If theEdge.ID = LoopEdge.ID Then
                            bSkip = True
                            Exit For
                        End If
                    Next
                    If bSkip Then
                        ToolBase.ReleaseCOM(theEdge)
                    Else
                        FoldEdges.Add(theEdge)
                    End If
                Else
                    OutlineEdges.Add(theEdge)
                End If
                ToolBase.ReleaseCOM(EdgeFaces(0))
                ToolBase.ReleaseCOM(EdgeFaces(1))
                ' EdgeFaces is the same array as ArrayFaces. Clearing it stops a face of this edge
                ' from lingering in the slot for the next edge's GetFaces call.
                EdgeFaces(0) = Nothing
                EdgeFaces(1) = Nothing
            Next
            ToolBase.ReleaseCOM(theEdges)
        Next

    End Sub

    ''' <summary>
    ''' Matches by the face ID property, not by object identity, because separate COM wrappers for
    ''' the same face are different objects.
    ''' </summary>
    Private Function IsFaceInList(ByVal TopFaces As List(Of SolidEdgeGeometry_VALRETIA.Face), ByVal FaceID As Integer) As Boolean
        Dim loopFace As SolidEdgeGeometry_VALRETIA.Face

        For Each loopFace In TopFaces
            If loopFace.ID = FaceID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the longest straight endpoint-to-endpoint distance in XY, so an arc counts by its
    ''' chord and z is ignored. Squared lengths at or below 1e-6, that is lengths up to 1 mm, are
    ''' skipped. Example: endpoints (0,0) and (0.3,0.4) give a square of 0.25 and a result of 0.5.
    ''' An empty list returns 0.
    ''' </summary>
    Public Function GetMaximalLength(ByVal EdgeList As List(Of SolidEdgeGeometry_VALRETIA.Edge)) As Double
        Dim PointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim StartArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim StartPoint(2) As Double
        Dim EndPoint(2) As Double
        Dim theEdge As SolidEdgeGeometry_VALRETIA.Edge
        Dim DeltaX As Double
        Dim DeltaY As Double
        Dim LengthSquare As Double
        Dim MaximumSqare As Double

        MaximumSqare = 0.0

        For Each theEdge In EdgeList
            theEdge.GetEndPoints(StartArray, PointArray)
            StartPoint = CType(StartArray, Double())
            EndPoint = CType(PointArray, Double())

            DeltaX = EndPoint(0) - StartPoint(0)
            DeltaY = EndPoint(1) - StartPoint(1)
            LengthSquare = (DeltaX * DeltaX) + (DeltaY * DeltaY)
            If LengthSquare > 0.000001 Then
                If LengthSquare > MaximumSqare Then
                    MaximumSqare = LengthSquare
                End If
            End If
        Next

        Return Math.Sqrt(MaximumSqare)
    End Function

    ''' <summary>
    ''' Unlike GetMaximalLength, this sums true path lengths through EdgeLength, so arcs and splines
    ''' count along their curve.
    ''' </summary>
    Public Function GetTotalLength(ByVal OutlineEdges As List(Of SolidEdgeGeometry_VALRETIA.Edge)) As Double
        Dim theEdge As SolidEdgeGeometry_VALRETIA.Edge
        Dim TotalLength As Double

        TotalLength = 0.0
        For Each theEdge In OutlineEdges
            ' stattdessen durch meine Edge-Length ersetzen wg Bogen
            TotalLength += EdgeLength(theEdge)
        Next

        Return TotalLength
    End Function

    ''' <summary>
    ''' A null edge maps to 0. EdgeLength does not list 0, so it logs it as unsupported and returns
    ''' 0.
    ''' </summary>
    Public Function EdgeType(ByVal theEdge As SolidEdgeGeometry_VALRETIA.Edge) As SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants
        If theEdge Is Nothing Then Return 0

        Return ToolBase.GetSEObjectCOMType(theEdge.Geometry)
    End Function

    ''' <summary>
    ''' Transition curves and splines share the stroke approximation. Any other type is logged at
    ''' level 2 and contributes 0 to totals.
    ''' </summary>
    Public Function EdgeLength(ByVal theEdge As SolidEdgeGeometry_VALRETIA.Edge) As Double
        Select Case EdgeType(theEdge)
            Case SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants.igNtGnLine
                Return EdgeLineLength(theEdge)
            Case SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants.igNtGnCircle
                Return EdgeCircleLength(theEdge)
            Case SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants.igNtGnTransCurve
                Return EdgeLengthByStroke(theEdge)
            Case SolidEdgeGeometry_VALRETIA.GNTTypePropertyConstants.igNtGnSpline
                Return EdgeLengthByStroke(theEdge)
            Case Else
                Tool_Commons.g_Logging.WriteLog(2, "unsupported element " & EdgeType(theEdge).ToString & ", return 0")
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Length of a line edge is the XY distance between its endpoints. A line that rises in z is
    ''' therefore measured by its plan projection.
    ''' </summary>
    Public Function EdgeLineLength(ByVal theEdge As SolidEdgeGeometry_VALRETIA.Edge) As Double
        Dim StartPointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim EndPointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim StartPoint(2) As Double
        Dim EndPoint(2) As Double
        Dim LineLengthValue As Double = 0

        theEdge.GetEndPoints(StartPointArray, EndPointArray)
        StartPoint = CType(StartPointArray, Double())
        EndPoint = CType(EndPointArray, Double())

        LineLengthValue = DistPointPoint2D(StartPoint, EndPoint)

        Tool_Commons.g_Logging.WriteLog(5, String.Format("get line length = {0:0.000} mm", LineLengthValue * 1000))
        Return LineLengthValue
    End Function

    Public Function EdgeCircleLength(ByVal theEdge As SolidEdgeGeometry_VALRETIA.Edge) As Double
        Dim ArcCenter(2) As Double
        Dim ArcStart(2) As Double
        Dim ArcEnd(2) As Double
        Dim ArcNormal(2) As Double
        Dim StartAngle As Double
        Dim MajorAxis(2) As Double
        Dim ArcAngle As Double
        Dim CircleRadius As Double
        Dim rLength As Double = 0.0

        ' A closed edge is a full circle and its length is 2πr. Example: r = 0.01 gives 0.0628,
        ' logged as 62.832 mm.
        If theEdge.IsClosed Then

            Dim centerArray As Array = Array.CreateInstance(GetType(Double), 3)
            Dim normalArray As Array = Array.CreateInstance(GetType(Double), 3)

            CType(theEdge.Geometry, SolidEdgeGeometry_VALRETIA.Circle).GetCircleData(centerArray, normalArray, CircleRadius)
            rLength = CircleRadius * 2 * Math.PI

            Tool_Commons.g_Logging.WriteLog(5, String.Format("get circle length:  radius: {0:0.000} = {1:0.000} mm", CircleRadius * 1000, rLength * 1000))
        Else

            ' Any failure in GetArcData is swallowed, leaving rLength at 0. The log line below
            ' still runs with whatever radius and angle were reached.
            Try
                ' Asks GetArcData to orient the arc by the adjacent face normal, which fixes which
                ' way the sweep is measured. Example: r = 0.01 with a quarter sweep of π/2 gives
                ' 0.0157.
                Dim UseFaceNormal As Boolean = True
                GetArcData(theEdge, UseFaceNormal, ArcCenter, ArcNormal, ArcStart, ArcEnd, _
                           StartAngle, ArcAngle, MajorAxis, CircleRadius)
                rLength = CircleRadius * ArcAngle
            Catch ex As Exception
            End Try

            Tool_Commons.g_Logging.WriteLog(5, String.Format("get arc length:  radius: {0:0.000}, angle: {1:0.0} = {2:0.000} mm", CircleRadius * 1000, ArcAngle / Math.PI * 180, rLength * 1000))

        End If

        Return rLength
    End Function

    ''' <summary>
    ''' Errors from the stroke call are swallowed, so a failure returns 0 and writes no log line.
    ''' </summary>
    Public Function EdgeLengthByStroke(ByVal theEdge As SolidEdgeGeometry_VALRETIA.Edge) As Double
        Dim rRetLength As Double = 0

        Dim XArray As Array = Array.CreateInstance(GetType(Double), 0)
        Dim YArray As Array = Array.CreateInstance(GetType(Double), 0)
        Dim X() As Double = Nothing
        Dim Y() As Double = Nothing
        Dim pCount As Integer
        Dim posI As Integer
        Dim dX, dY As Double

        Try
            ' The stroked points come back in XArray as consecutive x,y,z triples. YArray is not
            ' read.
            theEdge.GetStrokeData(0.0001, pCount, XArray, YArray) ' tolerance in m: 0,1mm
            X = CType(XArray, Double())

            ' Point k starts at index 3(k−1). For posI = 2 the segment runs from (X(0),X(1)) to
            ' (X(3),X(4)), and z is skipped. Fewer than two points add nothing.
            For posI = 2 To pCount
                dX = X(posI * 3 - 3) - X(posI * 3 - 6)
                dY = X(posI * 3 - 2) - X(posI * 3 - 5)
                rRetLength += Math.Sqrt(dX * dX + dY * dY)
            Next

            Tool_Commons.g_Logging.WriteLog(5, String.Format("get length of {0} (calculate {1} stroke points) = {2:0.000} mm", EdgeType(theEdge).ToString, pCount, rRetLength * 1000))
        Catch ex As Exception
        End Try

        Return rRetLength
    End Function

    ''' <summary>
    ''' Describes a circular edge by centre, normal, start, end, sweep and major axis. After the
    ''' swap below, the sweep runs counterclockwise about the normal from start to end through the
    ''' arc's midpoint. rStartPoint, rEndPoint and MajorAxis are written element by element, so the
    ''' caller must pass arrays of at least three elements. rCenterPoint and rNormalVector are
    ''' replaced with new arrays.
    ''' </summary>
    Public Function GetArcData(ByRef ArcEdge As SolidEdgeGeometry_VALRETIA.Edge, ByRef UseFaceNormal As Boolean, _
                               ByRef rCenterPoint() As Double, ByRef rNormalVector() As Double, _
                               ByRef rStartPoint() As Double, ByRef rEndPoint() As Double, ByRef StartAngle As Double, ByRef SweepAngle As Double, _
                               ByRef MajorAxis() As Double, ByRef Radius As Double) As ArcReturnConstants


        Dim tmpCoord() As Double
        Dim tmpStartPoint() As Double
        Dim tmpEndPoint() As Double
        Dim SignedSine As Double
        Dim tmpUnitStartTangent() As Double
        Dim tmpUnitEndTangent() As Double
        Dim tmpCrossProduct() As Double
        Dim CenterPointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim NormalVectArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim StartPointArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim EndPointArray As Array = Array.CreateInstance(GetType(Double), 3)

        Dim theCircle As SolidEdgeGeometry_VALRETIA.Circle

        theCircle = TryCast(ArcEdge.Geometry, SolidEdgeGeometry_VALRETIA.Circle)
        ' Any non-circle geometry, such as a line or spline, leaves every output untouched.
        If theCircle Is Nothing Then
            GetArcData = ArcReturnConstants.ArcInputIsNotCircular
            ToolBase.ReleaseCOM(theCircle)
            theCircle = Nothing
            Exit Function
        End If

        ' Test if start and end vextex are same, then we have a circle
        Try
            ' Equal vertex IDs mean a full circle. Only centre, normal and radius are filled in,
            ' and the sweep and points are left as they were. An exception while reading the
            ' vertices falls through to the arc path.
            If CType(ArcEdge.StartVertex, SolidEdgeGeometry_VALRETIA.Vertex).ID = CType(ArcEdge.EndVertex, SolidEdgeGeometry_VALRETIA.Vertex).ID Then
                ' But that commend does not work when a vertex is on an edge.
                theCircle.GetCircleData(CenterPointArray, NormalVectArray, Radius)
                rCenterPoint = CType(CenterPointArray, Double())
                rNormalVector = CType(NormalVectArray, Double())

                If UseFaceNormal Then
                    GetParallelFaceNormal(ArcEdge, rNormalVector)
                End If

                GetArcData = ArcReturnConstants.ArcInputIsCircle
                Exit Function
            End If
        Catch ex As Exception
        End Try

        theCircle.GetCircleData(CenterPointArray, NormalVectArray, Radius)
        rCenterPoint = CType(CenterPointArray, Double())
        rNormalVector = CType(NormalVectArray, Double())

        ' With the face normal, the arc direction follows the face's orientation rather than the
        ' circle's own axis sign, which can flip the start/end swap below.
        If UseFaceNormal Then
            GetParallelFaceNormal(ArcEdge, rNormalVector)
        End If

        ArcEdge.GetEndPoints(StartPointArray, EndPointArray)

        'get the mid point of the arc
        Dim ParamRange(1) As Double
        Dim ParamValue As Array = Array.CreateInstance(GetType(Double), 1)
        Dim MidPoint As Array = Array.CreateInstance(GetType(Double), 3)

        ' The point at the middle of the parameter range lies on the arc itself. It tells which of
        ' the two arcs between the endpoints this edge is.
        ArcEdge.GetParamExtents(ParamRange(0), ParamRange(1))

        ParamValue(0) = (ParamRange(0) + ParamRange(1)) / 2

        ArcEdge.GetPointAtParam(1, ParamValue, MidPoint)

        ToolBase.ReleaseCOM(theCircle)
        theCircle = Nothing

        tmpStartPoint = CType(StartPointArray, Double())
        tmpEndPoint = CType(EndPointArray, Double())

        ReDim tmpCoord(2) : ReDim tmpUnitStartTangent(2) : ReDim tmpUnitEndTangent(2) : ReDim tmpCrossProduct(2)

        ' These hold radius vectors to the end point and the midpoint, not tangents, despite their
        ' names.
        tmpUnitStartTangent(0) = tmpEndPoint(0) - rCenterPoint(0)
        tmpUnitStartTangent(1) = tmpEndPoint(1) - rCenterPoint(1)
        tmpUnitStartTangent(2) = tmpEndPoint(2) - rCenterPoint(2)

        tmpUnitEndTangent(0) = MidPoint(0) - rCenterPoint(0)
        tmpUnitEndTangent(1) = MidPoint(1) - rCenterPoint(1)
        tmpUnitEndTangent(2) = MidPoint(2) - rCenterPoint(2)

        VectorCrossProduct(tmpUnitStartTangent, tmpUnitEndTangent, tmpCrossProduct)
        Normalize(tmpCrossProduct)

        ' A positive turn from end to midpoint about the normal means the arc runs the other way
        ' round. Swapping start and end makes the counterclockwise sweep from start pass through
        ' the midpoint.
        If VectorDotProduct(rNormalVector, tmpCrossProduct) > 0 Then
            tmpCoord(0) = tmpStartPoint(0)
            tmpCoord(1) = tmpStartPoint(1)
            tmpCoord(2) = tmpStartPoint(2)

            tmpStartPoint(0) = tmpEndPoint(0)
            tmpStartPoint(1) = tmpEndPoint(1)
            tmpStartPoint(2) = tmpEndPoint(2)

            tmpEndPoint(0) = tmpCoord(0)
            tmpEndPoint(1) = tmpCoord(1)
            tmpEndPoint(2) = tmpCoord(2)
        End If

        ' Compute the sweepAngle
        tmpUnitStartTangent(0) = tmpStartPoint(0) - rCenterPoint(0)
        tmpUnitStartTangent(1) = tmpStartPoint(1) - rCenterPoint(1)
        tmpUnitStartTangent(2) = tmpStartPoint(2) - rCenterPoint(2)

        Normalize(tmpUnitStartTangent)

        tmpUnitEndTangent(0) = tmpEndPoint(0) - rCenterPoint(0)
        tmpUnitEndTangent(1) = tmpEndPoint(1) - rCenterPoint(1)
        tmpUnitEndTangent(2) = tmpEndPoint(2) - rCenterPoint(2)

        Normalize(tmpUnitEndTangent)

        VectorCrossProduct(tmpUnitStartTangent, tmpUnitEndTangent, tmpCrossProduct)
        ' The cross product of two unit vectors has length |sin| of the angle between them. The
        ' normal projection then supplies the sign.
        SignedSine = VectorLength(tmpCrossProduct)

        If VectorDotProduct(rNormalVector, tmpCrossProduct) < 0 Then
            SignedSine = -SignedSine
        End If

        ' SignedSine is the sine of the turn from start to end about the normal. A
        ' non-negative cosine means a turn within 90 degrees either way. A positive turn gets 2π
        ' added here and removed again below. Example: start (r,0,0), end (0,r,0), normal +Z gives
        ' sine 1 and cosine 0, so 2π + π/2, reduced to π/2. An end at (0,-r,0) gives 2π - π/2 =
        ' 3π/2.
        If VectorDotProduct(tmpUnitStartTangent, tmpUnitEndTangent) >= 0 Then
            SweepAngle = 2 * Math.PI + Math.Asin(SignedSine)
        Else
            ' With a negative cosine the turn exceeds 90 degrees. Example: end at 135 degrees has
            ' sine 0.707 and gives π − π/4 = 3π/4.
            SweepAngle = Math.PI - Math.Asin(SignedSine)
        End If

        ' Brings the sweep back into the range up to 2π. A sweep of exactly 2π is kept.
        If SweepAngle > 2 * Math.PI Then
            SweepAngle = SweepAngle - 2 * Math.PI
        End If

        StartAngle = 0.0

        ' The major axis is the unnormalized radius vector to the start point, so its length
        ' equals the radius and StartAngle is measured from it as 0.
        MajorAxis(0) = tmpStartPoint(0) - rCenterPoint(0)
        MajorAxis(1) = tmpStartPoint(1) - rCenterPoint(1)
        MajorAxis(2) = tmpStartPoint(2) - rCenterPoint(2)

        rStartPoint(0) = tmpStartPoint(0)
        rStartPoint(1) = tmpStartPoint(1)
        rStartPoint(2) = tmpStartPoint(2)

        rEndPoint(0) = tmpEndPoint(0)
        rEndPoint(1) = tmpEndPoint(1)
        rEndPoint(2) = tmpEndPoint(2)

        Return ArcReturnConstants.ArcSuccess
    End Function

    ''' <summary>
    ''' Replaces the normal with the normal of whichever adjacent face is more parallel to the
    ''' edge's axis, judged by the larger absolute dot product. Ties go to the second face. The face
    ''' normal keeps its own sign. Any error, including an edge with a single face, leaves
    ''' NormalVector unchanged, and NormalVector must already hold at least three elements for
    ''' CopyTo.
    ''' </summary>
    Private Sub GetParallelFaceNormal(ByVal ArcEdge As SolidEdgeGeometry_VALRETIA.Edge, ByRef NormalVector() As Double)
        Dim FacesArray As Array = Array.CreateInstance(GetType(Object), 2)
        Dim NormalVectorArray As Array = Array.CreateInstance(GetType(Double), 3)
        Dim Face1Normal(2) As Double
        Dim Face2Normal(2) As Double
        Dim Face1Direction As Double
        Dim Face2Direction As Double
        Dim FacesCount As Integer

        Try
            ArcEdge.Geometry.GetAxisVector(NormalVectorArray)

            ArcEdge.GetFaces(FacesCount, FacesArray)

            Face1Normal = GetFaceMidNormal(CType(FacesArray.GetValue(0), SolidEdgeGeometry_VALRETIA.Face))
            Face2Normal = GetFaceMidNormal(CType(FacesArray.GetValue(1), SolidEdgeGeometry_VALRETIA.Face))

            Face1Direction = VectorDotProduct(CType(NormalVectorArray, Double()), Face1Normal)
            Face2Direction = VectorDotProduct(CType(NormalVectorArray, Double()), Face2Normal)

            If Math.Abs(Face1Direction) > Math.Abs(Face2Direction) Then
                Face1Normal.CopyTo(NormalVector, 0)
            Else
                Face2Normal.CopyTo(NormalVector, 0)
            End If

            ToolBase.ReleaseCOM(FacesArray.GetValue(0))
            ToolBase.ReleaseCOM(FacesArray.GetValue(1))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Evaluates the normal at the centre of the face's parameter box. Example: u from 0 to 2 and v
    ''' from 0 to 4 give (1,2). That point need not lie on a trimmed face.
    ''' </summary>
    Private Function GetFaceMidNormal(ByVal theFace As SolidEdgeGeometry_VALRETIA.Face) As Double()
        Dim StartParamsArray As Array = Array.CreateInstance(GetType(Double), 2)
        Dim EndParamsArray As Array = Array.CreateInstance(GetType(Double), 2)
        Dim AtParams(1) As Double
        Dim AtParamsArray As Array = Array.CreateInstance(GetType(Double), 3)

        theFace.GetParamRange(StartParamsArray, EndParamsArray)

        AtParams(0) = (StartParamsArray.GetValue(0) + EndParamsArray.GetValue(0)) / 2
        AtParams(1) = (StartParamsArray.GetValue(1) + EndParamsArray.GetValue(1)) / 2

        theFace.GetNormal(1, AtParams, AtParamsArray)

        Return CType(AtParamsArray, Double())
    End Function

    Private Function VectorLength(ByRef InVector() As Double) As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim x3 As Double

        x1 = InVector(0)
        x2 = InVector(1)
        x3 = InVector(2)

        VectorLength = Math.Sqrt(x1 * x1 + x2 * x2 + x3 * x3)
    End Function

    Private Function VectorDotProduct(ByRef Vector1() As Double, ByRef Vector2() As Double) As Double
        Return Vector1(0) * Vector2(0) + Vector1(1) * Vector2(1) + Vector1(2) * Vector2(2)
    End Function

    Private Sub VectorCrossProduct(ByRef Vector1() As Double, ByRef Vector2() As Double, ByRef OutVector() As Double)
        OutVector(0) = Vector1(1) * Vector2(2) - Vector1(2) * Vector2(1)
        OutVector(1) = Vector1(2) * Vector2(0) - Vector1(0) * Vector2(2)
        OutVector(2) = Vector1(0) * Vector2(1) - Vector1(1) * Vector2(0)
    End Sub

    ''' <summary>
    ''' A zero vector is left unchanged and the function returns False. GetArcData ignores this
    ''' return, so a degenerate cross product stays zero.
    ''' </summary>
    Private Function Normalize(ByRef Vector() As Double) As Boolean
        Dim x1, x2, x3 As Double
        Dim Length As Double

        x1 = Vector(0) : x2 = Vector(1) : x3 = Vector(2)
        Length = x1 * x1 + x2 * x2 + x3 * x3
        If Length > 0 Then
            Length = Math.Sqrt(Length)
            x1 = x1 / Length : x2 = x2 / Length : x3 = x3 / Length
            Vector(0) = x1 : Vector(1) = x2 : Vector(2) = x3
            Normalize = True
        Else
            Normalize = False
        End If
    End Function

    ''' <summary>
    ''' Returns the direction angle from OriginPoint to DirPoint in the XY plane, counterclockwise
    ''' from +X, in the range [0, 2π). Acos of |dx|/distance gives the angle to the X axis between 0
    ''' and π/2, and the branches place it in its quadrant. Example: from (0,0) to (−1,−1) the
    ''' reference angle is π/4, which becomes 5π/4. Coincident points give a zero distance and a NaN
    ''' result.
    ''' </summary>
    Public Function Bearing(ByRef OriginPoint() As Double, ByRef DirPoint() As Double) As Double
        Dim Dist As Double
        Dim rRetValue As Double

        Dist = DistPointPoint2D(OriginPoint, DirPoint)
        rRetValue = Math.Acos(Math.Abs(DirPoint(0) - OriginPoint(0)) / Dist)

        If DirPoint(0) > OriginPoint(0) And DirPoint(1) >= OriginPoint(1) Then
            ' do not change rRetValue
            rRetValue = rRetValue
        ElseIf DirPoint(0) <= OriginPoint(0) And DirPoint(1) >= OriginPoint(1) Then
            rRetValue = Math.PI - rRetValue
        ElseIf DirPoint(0) <= OriginPoint(0) And DirPoint(1) < OriginPoint(1) Then
            rRetValue = Math.PI + rRetValue
        ElseIf DirPoint(0) > OriginPoint(0) And DirPoint(1) < OriginPoint(1) Then
            ' A direction just below +X would come out as nearly 2π. It is snapped to 0 so the
            ' result stays below 2π.
            If Math.Abs(rRetValue) < 0.0000001 Then
                rRetValue = 0
            Else
                rRetValue = (2 * Math.PI) - rRetValue
            End If
        End If
        Return rRetValue
    End Function

    ''' <summary>
    ''' Ignores the z components, so points at different heights measure only their plan distance.
    ''' </summary>
    Private Function DistPointPoint2D(ByRef Point1() As Double, ByRef Point2() As Double) As Double
        Dim x, y As Double

        x = Point1(0) - Point2(0)
        y = Point1(1) - Point2(1)
        Return Math.Sqrt(x * x + y * y)
    End Function

End Module
