' Measures planar parts of a Solid Edge body. It finds faces lying in the Z = 0 plane with upward
' normals, sorts their edges into edges shared by two such faces (fold edges) and the remaining
' outline edges, and sums or maximizes edge lengths. Callers chain GetPlanarFacesWithZNormal, then
' GetFoldAndOutlineEdges, then GetTotalLength or GetMaximalLength. Each edge's length depends on
' its curve type: lines use endpoint distance, circles and arcs use radius and sweep, and ellipses
' and B-splines add up stroked segments. Line and stroked lengths use only X and Y. Rejected COM
' wrappers are released through ToolBase.ReleaseCOM, and kept faces and edges pass to the caller.
Option Strict Off
Option Explicit On

Imports SolidEdgeGeometry_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports VALRETIA_SolidEdge


Module SE_GeoHelper
#Region "get face including geometry calculation"

    ''' <summary>
    ''' Result codes of GetArcData: not a Circle geometry gives ArcInputIsNotCircular, matching
    ''' start and end vertex IDs give ArcInputIsCircle, and a completed arc calculation gives
    ''' ArcSuccess.
    ''' </summary>
    Public Enum ArcReturnConstants
        ArcSuccess = 1
        ArcInputIsCircle = 2
        ArcInputIsNotCircular = 3
        ArcUnkownFailure = 4
    End Enum

    ''' <summary>
    ''' Returns the body's faces whose normal points mostly along +Z and that touch Z = 0. Faces
    ''' that are rejected are released, and the faces in the returned list stay live for the caller.
    ''' </summary>
    Public Function GetPlanarFacesWithZNormal(ByVal theBody As SolidEdgeGeometry_VALRETIA.Body) As Generic.List(Of Face)
        Dim bodyFaces As SolidEdgeGeometry_VALRETIA.Faces = Nothing
        Dim Face As SolidEdgeGeometry_VALRETIA.Face = Nothing
        Dim par_uv As Array = Array.CreateInstance(GetType(System.Double), 2)
        Dim inc_par_uv As Array = Array.CreateInstance(GetType(System.Double), 2)
        Dim NormalVec As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim PointVec As Array = Array.CreateInstance(GetType(System.Double), 3)

        If theBody Is Nothing Then Return Nothing

        Dim FaceList As New Generic.List(Of Face)

        bodyFaces = CType(theBody.Faces(FeatureTopologyQueryTypeConstants.igQueryAll), SolidEdgeGeometry_VALRETIA.Faces)

        For Each Face In bodyFaces
            'check if face has Z-normal direction
            Face.GetParamRange(par_uv, inc_par_uv)
            ' After GetParamRange, par_uv holds the lower parameter bounds, so the normal is taken
            ' at the face's minimum parameter corner and not at its centre.
            Face.GetNormal(1, par_uv, NormalVec)
            ' A Z component above 0.9 accepts normals within about 25.8 degrees of +Z.
            ' Downward-facing faces, which have negative Z, are rejected.
            If CType(NormalVec, System.Double())(2) > 0.9 Then
                'get a point at param
                Face.GetPointAtParam(1, par_uv, PointVec)
                ' The test point is evaluated at the same parameter corner, and it must lie within
                ' 1e-8 of Z = 0, so upward faces at other heights are dropped.
                If Math.Abs(CType(PointVec, System.Double())(2)) < 0.00000001 Then
                    FaceList.Add(Face)
                Else
                    ToolBase.ReleaseCOM(Face)
                End If
            Else
                ToolBase.ReleaseCOM(Face)
            End If
        Next

        ' A Nothing body returns Nothing, not an empty list, so callers must check for it.
        Return FaceList
    End Function

    ''' <summary>
    ''' Sorts every edge of the given faces into two lists. An edge whose other adjacent face is
    ''' also in TopFaces goes to FoldEdges, and all other edges go to OutlineEdges. Both output
    ''' lists are replaced with new lists on each call.
    ''' </summary>
    Public Sub GetFoldAndOutlineEdges(ByVal TopFaces As Generic.List(Of Face), ByRef FoldEdges As Generic.List(Of Edge), ByRef OutlineEdges As Generic.List(Of Edge))
        Dim incomingEdges As SolidEdgeGeometry_VALRETIA.Edges = Nothing
        Dim edge As SolidEdgeGeometry_VALRETIA.Edge = Nothing
        Dim incomingEdgeFaces As Array = Array.CreateInstance(GetType(System.Object), 2)

        ' The lists are created before the Nothing check, so a Nothing input still yields two
        ' empty lists rather than Nothing.
        FoldEdges = New Generic.List(Of Edge)
        OutlineEdges = New Generic.List(Of Edge)

        If TopFaces Is Nothing Then
            Exit Sub
        End If

        'loop in all top faces
        For Each topFace As Face In TopFaces
            Dim faceID As Integer = topFace.ID

            'check all edge's neighbors, if it is face or arc face, add the edge to board's list
            'get all top face's edges
            incomingEdges = topFace.Edges
            Dim EdgeCount = incomingEdges.Count
            Dim j As Integer
            For j = 1 To EdgeCount
                Dim incomingEdgeFaceID As Integer = 0
                edge = incomingEdges.Item(j)
                Dim incomingFaceInfo As Integer = 0
                ' GetFaces reports how many faces share the edge and fills up to two face objects
                ' into incomingEdgeFaces.
                edge.GetFaces(incomingFaceInfo, incomingEdgeFaces)
                Dim incomingFaceArray() As Object
                incomingFaceArray = incomingEdgeFaces
                incomingEdgeFaceID = CType(incomingFaceArray(0), Face).ID
                ' The face being walked may appear in either slot, so the other slot is taken as
                ' the neighbour. An edge with only one adjacent face gets neighbour ID 0.
                If incomingEdgeFaceID = faceID Then
                    If incomingFaceInfo > 1 Then
                        incomingEdgeFaceID = CType(incomingFaceArray(1), Face).ID
                    Else
                        incomingEdgeFaceID = 0
                    End If
                End If
                ' Matching is by face ID only, against the whole TopFaces list. Example: faces 5
                ' and 9 in the list share edge 12, so edge 12 becomes a fold edge, while edge 13
                ' bordering face 20 becomes an outline edge.
                If IsFaceInList(TopFaces, incomingEdgeFaceID) Then 'if in same face, check if already contained
                    'check already added
                    Dim bAlreadyAdded As Boolean = False
                    ' An edge shared by two top faces is reached once from each face. The first
                    ' wrapper is kept, and the duplicate found from the second face is released.
                    For Each existingFoldEdge In FoldEdges
                        If edge.ID = existingFoldEdge.ID Then
                            bAlreadyAdded = True
                            Exit For
                        End If
                    Next

                    If bAlreadyAdded Then 'already added to the list
                        ToolBase.ReleaseCOM(edge)
                    Else 'add if in same face
                        FoldEdges.Add(edge)
                    End If
                Else 'add if not in same face
                    OutlineEdges.Add(edge)
                End If

                ' The adjacent face wrappers are needed only for their IDs, so they are released
                ' on every iteration whatever the outcome.
                ToolBase.ReleaseCOM(incomingFaceArray(0))
                ToolBase.ReleaseCOM(incomingFaceArray(1))
                incomingFaceArray(0) = Nothing
                incomingFaceArray(1) = Nothing
            Next
            ToolBase.ReleaseCOM(incomingEdges)
        Next
    End Sub

    ''' <summary>
    ''' Linear search by face ID. An ID that matches no face, including the 0 used for single-sided
    ''' edges, gives False.
    ''' </summary>
    Private Function IsFaceInList(ByVal TopFaces As Generic.List(Of Face), ByVal FaceID As Integer) As Boolean
        For Each face In TopFaces
            If face.ID = FaceID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the longest straight XY distance between the endpoints of any edge in the list. It
    ''' works on squared distances and takes one square root at the end.
    ''' </summary>
    Public Function GetMaximalLength(ByVal EdgeList As Generic.List(Of SolidEdgeGeometry_VALRETIA.Edge)) As Double
        Dim arey As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim arez As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim pointA(2) As Double, pointB(2) As Double
        Dim MaxLenSqr As Double = 0
        Dim distanceSqr As Double
        Dim LenX As Double, LenY As Double

        For Each tempEdge As SolidEdgeGeometry_VALRETIA.Edge In EdgeList
            'determine stock dimension
            tempEdge.GetEndPoints(arey, arez)
            ' Assigning the Array results to Double() variables makes the endpoint coordinates
            ' indexable. Only indices 0 and 1 are read, so Z is ignored.
            pointA = arey
            pointB = arez
            LenX = pointB(0) - pointA(0)
            LenY = pointB(1) - pointA(1)
            distanceSqr = (LenX * LenX) + (LenY * LenY)

            ' Edges whose squared XY length is 1e-6 or less (length up to 0.001) are skipped.
            ' These include closed edges whose endpoints coincide. Example: endpoints (0,0) and
            ' (0.03,0.04) give 0.0025, so the edge is kept and yields 0.05.
            If distanceSqr > 0.000001 Then
                If distanceSqr > MaxLenSqr Then
                    MaxLenSqr = distanceSqr
                End If
            End If
        Next

        ' An empty list, or one holding only skipped edges, returns 0.
        Return Math.Sqrt(MaxLenSqr)
    End Function

    ''' <summary>
    ''' Adds EdgeLength over the outline edges. Unsupported curve types contribute 0 instead of
    ''' stopping the sum.
    ''' </summary>
    Public Function GetTotalLength(ByVal OutlineEdges As Generic.List(Of Edge)) As Double
        Dim totalLength As Double = 0

        For Each theEdge In OutlineEdges
            totalLength += EdgeLength(theEdge)
        Next

        Return totalLength
    End Function

    ''' <summary>
    ''' Returns the curve kind of an edge's geometry as a GNTTypePropertyConstants value. A Nothing
    ''' edge maps to value 0, which EdgeLength's Case Else handles.
    ''' </summary>
    Public Function EdgeType(ByVal theEdge As Edge) As GNTTypePropertyConstants
        If theEdge Is Nothing Then
            Return CType(0, GNTTypePropertyConstants)
        Else
            Dim edgeGeometry As Object = theEdge.Geometry
            Return CType(ToolBase.GetSEObjectCOMType(edgeGeometry), GNTTypePropertyConstants)
        End If
    End Function

    ''' <summary>
    ''' Chooses a length method by curve type. Ellipses and B-splines have no closed form here, so
    ''' both use the stroked approximation.
    ''' </summary>
    Public Function EdgeLength(ByVal theEdge As Edge) As Double
        Select Case EdgeType(theEdge)
            Case GNTTypePropertyConstants.igLine
                Return EdgeLineLength(theEdge)
            Case GNTTypePropertyConstants.igCircle
                Return EdgeCircleLength(theEdge)
            Case GNTTypePropertyConstants.igEllipse
                Return EdgeLengthByStroke(theEdge)
            Case GNTTypePropertyConstants.igBSplineCurve
                Return EdgeLengthByStroke(theEdge)
            Case Else
                g_Logging.WriteLog(2, "unsupported element " & EdgeType(theEdge).ToString & ", return 0")
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Treats the edge as a straight segment between its endpoints and measures it in XY only.
    ''' </summary>
    Public Function EdgeLineLength(ByVal theEdge As Edge) As Double
        Dim arey As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim arez As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim ptAin(2) As Double, ptAout(2) As Double
        Dim dfDistance As Double = 0

        theEdge.GetEndPoints(arey, arez)
        ptAin = arey
        ptAout = arez
        dfDistance = DistPointPoint2D(ptAin, ptAout)

        ' Logged values are multiplied by 1000 and labelled mm, so model lengths are read as
        ' metres.
        g_Logging.WriteLog(5, String.Format("get line length = {0:0.000} mm", dfDistance * 1000))
        Return dfDistance
    End Function

    ''' <summary>
    ''' Circle or arc length from radius. Closed edges use the full circumference, and open edges
    ''' use radius times the sweep angle from GetArcData.
    ''' </summary>
    Public Function EdgeCircleLength(ByVal theEdge As Edge) As Double
        'back up data     
        Dim centerpoint(2) As Double, normalvec(2) As Double, startpoint(2) As Double, endpoint(2) As Double, majoraxis(2) As Double
        Dim dfStartAngle As Double, dfSweepAngle As Double, dfRadius As Double

        Dim dfLength As Double = 0

        ' Example: a closed edge of radius 0.01 gives 2 * pi * 0.01, which is about 0.0628 and is
        ' logged as 62.832 mm.
        If theEdge.IsClosed Then
            'closed circle
            Dim circleCenter As Array = Array.CreateInstance(GetType(System.Double), 3)
            Dim circleNormal As Array = Array.CreateInstance(GetType(System.Double), 3)
            CType(theEdge.Geometry, Circle).GetCircleData( _
                                circleCenter, circleNormal, dfRadius)
            dfLength = dfRadius * 2 * Math.PI
            g_Logging.WriteLog(5, String.Format("get circle length: " & _
                        " radius: {0:0.000} = {1:0.000} mm", dfRadius * 1000, dfLength * 1000))
        Else
            'get arc data, using face normal
            Try
                Dim bUseFaceNormal As Boolean = True
                ' Passing True replaces the circle normal with the adjacent face's normal, so the
                ' sweep is measured around that face's direction.
                GetArcData(theEdge, bUseFaceNormal, centerpoint, normalvec, startpoint, endpoint, _
                    dfStartAngle, dfSweepAngle, majoraxis, dfRadius)
                ' Example: radius 0.01 with a sweep of pi/2 gives about 0.0157. If GetArcData
                ' throws, dfLength stays 0.
                dfLength = dfRadius * dfSweepAngle
            Catch ex As Exception
            End Try
            ' This log line also runs after a swallowed exception, and then it reports the values
            ' held at that point.
            g_Logging.WriteLog(5, String.Format("get arc length: " & _
                        " radius: {0:0.000}, angle: {1:0.0} = {2:0.000} mm", dfRadius * 1000, dfSweepAngle / Math.PI * 180, dfLength * 1000))

        End If


        Return dfLength

    End Function

    ''' <summary>
    ''' Approximates a curve by strokes with tolerance 0.0001 and sums the XY lengths of consecutive
    ''' segments. Any exception is swallowed and returns whatever distance had built up, often 0.
    ''' </summary>
    Public Function EdgeLengthByStroke(ByVal theEdge As Edge) As Double
        Dim stroke_count As Integer
        Dim stroke_array() As Double = Nothing
        Dim cornerPoints As Array = Array.CreateInstance(GetType(Double), 0)
        Dim vectors As Array = Array.CreateInstance(GetType(Double), 0)

        Dim x_offset As Double, y_offset As Double
        Dim distance As Double = 0

        Try
            ' cornerPoints comes back as a flat array of x, y, z triples, one triple per stroke
            ' point, and stroke_count gives the number of points.
            theEdge.GetStrokeData(0.0001, stroke_count, cornerPoints, vectors)
            stroke_array = cornerPoints
            ' Point i (1-based) starts at index (i - 1) * 3. Example: points (0,0,0) and
            ' (0.003,0.004,0) give one segment of 0.005.
            For i As Integer = 2 To stroke_count
                x_offset = stroke_array((i - 1) * 3) - stroke_array((i - 2) * 3)
                y_offset = stroke_array((i - 1) * 3 + 1) - stroke_array((i - 2) * 3 + 1)
                distance += Math.Sqrt(x_offset * x_offset + y_offset * y_offset)
            Next
            g_Logging.WriteLog(5, _
                    String.Format("get length of {0} (calculate {1} stroke points) = {2:0.000} mm", _
                     EdgeType(theEdge).ToString, stroke_count, distance * 1000))
        Catch ex As Exception
        End Try

        Return distance
    End Function

    ''' <summary>
    ''' Fills circle data for a circular edge. For an open arc it also orders the start and end
    ''' points so the arc runs counter-clockwise about rNormalVector, and it computes the sweep from
    ''' start to end. rStartPoint, rEndPoint and MajorAxis are written by index, so callers must
    ''' pass arrays with at least three elements.
    ''' </summary>
    Public Function GetArcData(ByRef ArcEdge As SolidEdgeGeometry_VALRETIA.Edge, ByRef UseFaceNormal As Boolean, ByRef rCenterPoint() As Double, _
        ByRef rNormalVector() As Double, ByRef rStartPoint() As Double, ByRef rEndPoint() As Double, _
        ByRef StartAngle As Double, ByRef SweepAngle As Double, ByRef MajorAxis() As Double, _
        ByRef Radius As Double) As ArcReturnConstants
        Dim NormalVec As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim StartPointVec As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim EndPointVec As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim PointVec As Array = Array.CreateInstance(GetType(System.Double), 3)
        ' TryCast gives Nothing for non-circular geometry such as lines, ellipses or splines. That
        ' case takes the ArcInputIsNotCircular exit.
        Dim arc As SolidEdgeGeometry_VALRETIA.Circle = TryCast(ArcEdge.Geometry, SolidEdgeGeometry_VALRETIA.Circle)

        'check if input is a circle
        If arc Is Nothing Then
            GetArcData = ArcReturnConstants.ArcInputIsNotCircular
            ToolBase.ReleaseCOM(arc)
            arc = Nothing
            Exit Function
        End If

        'Determine if the edge is an arc or circle. 
        Try
            ' Start and end vertices with the same ID mean a full circle. If reading the vertices
            ' throws, the edge is handled as an arc below.
            If CType(ArcEdge.StartVertex, SolidEdgeGeometry_VALRETIA.Vertex).ID = CType(ArcEdge.EndVertex, SolidEdgeGeometry_VALRETIA.Vertex).ID Then
                'edge is circle
                arc.GetCircleData(PointVec, NormalVec, Radius)
                rCenterPoint = CType(PointVec, Double())
                rNormalVector = CType(NormalVec, Double())
                ' Only the centre, normal and radius are set in this branch. Sweep, start angle,
                ' points and major axis keep their incoming values.
                If UseFaceNormal Then GetParallelFaceNormal(ArcEdge, rNormalVector)
                GetArcData = ArcReturnConstants.ArcInputIsCircle
                Exit Function
            End If
        Catch ex As Exception
            'it's a circular arc
        End Try

        'find our radius, center, and normal vector
        arc.GetCircleData(PointVec, NormalVec, Radius)
        rCenterPoint = CType(PointVec, Double())
        rNormalVector = CType(NormalVec, Double())
        If UseFaceNormal Then GetParallelFaceNormal(ArcEdge, rNormalVector)
        ArcEdge.GetEndPoints(StartPointVec, EndPointVec)

        'find the major axis and start angle
        Dim ParamRange(1) As Double
        Dim Params As Array = Array.CreateInstance(GetType(System.Double), 1)
        Dim Points As Array = Array.CreateInstance(GetType(System.Double), 3)
        ' The midpoint of the parameter extents gives a point inside the arc. That point shows
        ' which way the arc runs between its endpoints.
        ArcEdge.GetParamExtents(ParamRange(0), ParamRange(1))
        Params.SetValue((ParamRange(0) + ParamRange(1)) / 2, 0)
        ArcEdge.GetPointAtParam(1, Params, Points)

        ToolBase.ReleaseCOM(arc)
        arc = Nothing

        Dim StartPoint() As Double = CType(StartPointVec, Double())
        Dim EndPoint() As Double = CType(EndPointVec, Double())

        'Check if our selected edge points agrees with our normal vector 
        'if not reverse the normal and flip our direction
        Dim MiscVec1(2) As Double, MiscVec2(2) As Double, MiscVec3(2) As Double, MiscVec4(2) As Double
        ' The cross product of (end - centre) and (mid - centre) points opposite the normal when
        ' the arc runs counter-clockwise from start to end. Example: with normal +Z, start
        ' (1,0,0), mid (0,1,0) and end (-1,0,0), the cross product is (0,0,-1), so no swap
        ' happens.
        MiscVec2(0) = EndPoint(0) - rCenterPoint(0)
        MiscVec2(1) = EndPoint(1) - rCenterPoint(1)
        MiscVec2(2) = EndPoint(2) - rCenterPoint(2)
        MiscVec3(0) = Points(0) - rCenterPoint(0)
        MiscVec3(1) = Points(1) - rCenterPoint(1)
        MiscVec3(2) = Points(2) - rCenterPoint(2)
        VectorCrossProduct(MiscVec2, MiscVec3, MiscVec4)
        Normalize(MiscVec4)
        ' A positive dot product means the arc runs clockwise about the normal. Swapping the
        ' endpoints keeps the normal and makes the arc counter-clockwise.
        If VectorDotProduct(rNormalVector, MiscVec4) > 0 Then
            'we are pointing in the wrong direction, flip it
            MiscVec1(0) = StartPoint(0)
            MiscVec1(1) = StartPoint(1)
            MiscVec1(2) = StartPoint(2)
            StartPoint(0) = EndPoint(0)
            StartPoint(1) = EndPoint(1)
            StartPoint(2) = EndPoint(2)
            EndPoint(0) = MiscVec1(0)
            EndPoint(1) = MiscVec1(1)
            EndPoint(2) = MiscVec1(2)
        End If

        'find the sweep angle by making two unit vectors from the center point 
        'to the start and end of our arc.
        MiscVec2(0) = StartPoint(0) - rCenterPoint(0)
        MiscVec2(1) = StartPoint(1) - rCenterPoint(1)
        MiscVec2(2) = StartPoint(2) - rCenterPoint(2)
        Normalize(MiscVec2)
        MiscVec3(0) = EndPoint(0) - rCenterPoint(0)
        MiscVec3(1) = EndPoint(1) - rCenterPoint(1)
        MiscVec3(2) = EndPoint(2) - rCenterPoint(2)
        Normalize(MiscVec3)
        VectorCrossProduct(MiscVec2, MiscVec3, MiscVec4)
        ' The cross product of two unit vectors has length |sin|. Its sign comes from whether it
        ' lines up with the normal, so sin_theta is a signed sine about that normal.
        Dim sin_theta As Double = VectorLength(MiscVec4)
        If VectorDotProduct(rNormalVector, MiscVec4) < 0 Then sin_theta = -sin_theta
        ' asin alone only covers -90 to 90 degrees, so the cosine sign selects the half-plane.
        ' Example: start (1,0,0) and end (0,1,0) give 2pi + pi/2, which wraps to pi/2. End
        ' (0,-1,0) gives 3pi/2, and end (-1,0,0) gives pi.
        If VectorDotProduct(MiscVec2, MiscVec3) >= 0 Then
            'quadrants I, II
            SweepAngle = 2 * Math.PI + Math.Asin(sin_theta)
        Else
            'quadrants III, IV
            SweepAngle = Math.PI - Math.Asin(sin_theta)
        End If
        If SweepAngle > 2 * Math.PI Then SweepAngle = SweepAngle - 2 * Math.PI

        'load our return values
        StartAngle = 0.0#
        ' MajorAxis is left unnormalized, so its length equals the radius and it points at the
        ' start point, which matches StartAngle 0.
        MajorAxis(0) = StartPoint(0) - rCenterPoint(0)
        MajorAxis(1) = StartPoint(1) - rCenterPoint(1)
        MajorAxis(2) = StartPoint(2) - rCenterPoint(2)
        rStartPoint(0) = StartPoint(0)
        rStartPoint(1) = StartPoint(1)
        rStartPoint(2) = StartPoint(2)
        rEndPoint(0) = EndPoint(0)
        rEndPoint(1) = EndPoint(1)
        rEndPoint(2) = EndPoint(2)

        GetArcData = ArcReturnConstants.ArcSuccess

    End Function

    ''' <summary>
    ''' Replaces NormalVector with the mid-face normal of whichever adjacent face lines up best with
    ''' the circle's axis. If anything fails, including an edge with fewer than two faces,
    ''' NormalVector keeps its previous value.
    ''' </summary>
    Private Sub GetParallelFaceNormal(ByVal ArcEdge As SolidEdgeGeometry_VALRETIA.Edge, ByRef NormalVector() As Double)
        'find the two faces using this edge
        Dim CommonFaces As Array = Array.CreateInstance(GetType(System.Object), 2)
        Dim Circantricity As Array = Array.CreateInstance(GetType(System.Double), 3)
        Dim Dummy As Integer
        Dim NormalVector1(2) As Double, NormalVector2(2) As Double

        Try
            'cylindrical surfaces have unique axis vector
            ArcEdge.Geometry.GetAxisVector(Circantricity)
            ' Dummy only receives the face count. The code below expects both face slots to be
            ' filled.
            ArcEdge.GetFaces(Dummy, CommonFaces)
            'find a normal vector which is parallel to the vector directionx
            NormalVector1 = GetFaceMidNormal(CType(CommonFaces.GetValue(0), SolidEdgeGeometry_VALRETIA.Face))
            NormalVector2 = GetFaceMidNormal(CType(CommonFaces.GetValue(1), SolidEdgeGeometry_VALRETIA.Face))
            ' Absolute dot products compare alignment without regard to sign, so the chosen normal
            ' keeps the face's own direction. For an upward top face, that makes the normal +Z
            ' whichever way the circle is oriented.
            If Math.Abs(VectorDotProduct(CType(Circantricity, Double()), NormalVector1)) > Math.Abs(VectorDotProduct(CType(Circantricity, Double()), NormalVector2)) Then
                ' CopyTo writes into the caller's existing array, so in GetArcData it overwrites
                ' rNormalVector in place.
                NormalVector1.CopyTo(NormalVector, 0)
            Else
                NormalVector2.CopyTo(NormalVector, 0)
            End If

            ToolBase.ReleaseCOM(CommonFaces.GetValue(0))
            ToolBase.ReleaseCOM(CommonFaces.GetValue(1))

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the surface normal at the centre of the face's UV parameter box.
    ''' </summary>
    Private Function GetFaceMidNormal(ByVal theFace As SolidEdgeGeometry_VALRETIA.Face) As Double()
        'find a midpoint on face
        Dim MinPar As Array = Array.CreateInstance(GetType(System.Double), 2)
        Dim MaxPar As Array = Array.CreateInstance(GetType(System.Double), 2)
        Dim MidPar(1) As Double
        Dim FaceNormal As Array = Array.CreateInstance(GetType(System.Double), 3)
        theFace.GetParamRange(MinPar, MaxPar)
        MidPar(0) = (MinPar.GetValue(0) + MaxPar.GetValue(0)) / 2
        MidPar(1) = (MinPar.GetValue(1) + MaxPar.GetValue(1)) / 2
        theFace.GetNormal(1, MidPar, FaceNormal)

        Return CType(FaceNormal, Double())

    End Function

    Private Function VectorLength(ByRef InVector() As Double) As Double
        Dim xInVec As Double, yInVec As Double, zInVec As Double
        xInVec = InVector(0)
        yInVec = InVector(1)
        zInVec = InVector(2)

        'return vector length
        Return Math.Sqrt(xInVec * xInVec + yInVec * yInVec + zInVec * zInVec)
    End Function

    Private Function VectorDotProduct(ByRef Vector1() As Double, ByRef Vector2() As Double) As Double
        VectorDotProduct = Vector1(0) * Vector2(0) + Vector1(1) * Vector2(1) + Vector1(2) * Vector2(2)
    End Function

    Private Sub VectorCrossProduct(ByRef Vector1() As Double, ByRef Vector2() As Double, ByRef OutVector() As Double)
        OutVector(0) = Vector1(1) * Vector2(2) - Vector1(2) * Vector2(1)
        OutVector(1) = Vector1(2) * Vector2(0) - Vector1(0) * Vector2(2)
        OutVector(2) = Vector1(0) * Vector2(1) - Vector1(1) * Vector2(0)
    End Sub

    ''' <summary>
    ''' Scales a 3-vector to unit length in place. A zero vector is left unchanged and returns
    ''' False.
    ''' </summary>
    Private Function Normalize(ByRef Vector() As Double) As Boolean
        Dim xNorm As Double, yNorm As Double, zNorm As Double
        Dim SqLen As Double, Length As Double
        xNorm = Vector(0)
        yNorm = Vector(1)
        zNorm = Vector(2)
        SqLen = xNorm * xNorm + yNorm * yNorm + zNorm * zNorm
        If SqLen > 0.0# Then
            Length = Math.Sqrt(SqLen)
            xNorm = xNorm / Length
            yNorm = yNorm / Length
            zNorm = zNorm / Length
            Vector(0) = xNorm
            Vector(1) = yNorm
            Vector(2) = zNorm
            Normalize = True
        Else
            Normalize = False
        End If
    End Function

    ''' <summary>
    ''' Returns the XY direction from OriginPoint to DirPoint as an angle from 0 up to 2pi, measured
    ''' counter-clockwise from +X.
    ''' </summary>
    Public Function Bearing(ByRef OriginPoint() As Double, ByRef DirPoint() As Double) As Double
        'define a  - the absolute angle between origin and dirpoint
        'angle between point Origin and DirPoint
        'if |pyb-pyo|/dist is updown the y-axis, then anglea=0(or pi/2)
        'if |pxa-pxo|/dist is updownt the x-axis, then anglea=0 (or 0)

        Dim anglea As Double 'Angle between, relative to the X-axis
        Dim distance As Double = DistPointPoint2D(OriginPoint, DirPoint)
        ' acos of |dx| / distance gives the reference angle from 0 to pi/2, and the quadrant tests
        ' below turn it into a full-circle angle.
        anglea = Math.Acos(Math.Abs(DirPoint(0) - OriginPoint(0)) / distance)
        ' Example: origin (0,0) and direction (-1,-1) give a reference angle of pi/4, and the
        ' quadrant 3 branch returns 5pi/4. Direction (0,1) falls into the quadrant 2 branch and
        ' gives pi/2.
        If DirPoint(0) > OriginPoint(0) And DirPoint(1) >= OriginPoint(1) Then
            'for quadrant 1
            'no change
            anglea = anglea
        ElseIf DirPoint(0) <= OriginPoint(0) And DirPoint(1) >= OriginPoint(1) Then
            'for quadrant 2
            anglea = Math.PI - anglea
        ElseIf DirPoint(0) <= OriginPoint(0) And DirPoint(1) < OriginPoint(1) Then
            'for quadrant 3
            anglea = Math.PI + anglea
        ElseIf DirPoint(0) > OriginPoint(0) And DirPoint(1) < OriginPoint(1) Then
            'for quadrant 4
            If Math.Abs(anglea) < 0.0000001 Then
                ' In quadrant 4 a near-zero reference angle is snapped to 0 rather than returning
                ' a value just under 2pi.
                anglea = 0
            Else
                anglea = Math.PI * 2 - anglea
            End If
        End If

        Bearing = anglea

    End Function

    ''' <summary>
    ''' Planar distance using only the X and Y components. Any Z difference is ignored.
    ''' </summary>
    Private Function DistPointPoint2D(ByRef Point1() As Double, ByRef Point2() As Double) As Double
        Dim dx As Double, dy As Double
        dx = Point1(0) - Point2(0)
        dy = Point1(1) - Point2(1)

        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

#End Region

End Module
