' Stand-in for the CAD host's API (the host program can't be had here and is not rebuilt):
' curves. All curves lie in planes parallel to XY; polylines have straight segments only.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' One straight piece (P0-P1) or circular arc (centre C, radius R, angles A0 to A1 > A0) of a
    ''' curve, running over the curve parameters T0 to T1. ExtB / ExtA: extended before its start /
    ''' beyond its end (an extended arc is a full circle).
    ''' </summary>
    Friend Class Seg
        Friend Const Eps As Double = 0.000000001
        Friend IsArc As Boolean
        Friend P0, P1, C As Point3d
        Friend R, A0, A1, T0, T1 As Double
        Friend ExtB, ExtA As Boolean

        Friend Shared Function Ln(p0 As Point3d, p1 As Point3d, t0 As Double, t1 As Double, Optional ext As Boolean = False) As Seg
            Return New Seg With {.P0 = p0, .P1 = p1, .T0 = t0, .T1 = t1, .ExtB = ext, .ExtA = ext}
        End Function

        Friend Shared Function Ar(c As Point3d, r As Double, a0 As Double, a1 As Double, Optional ext As Boolean = False) As Seg
            Return New Seg With {.IsArc = True, .C = c, .R = r, .A0 = a0, .A1 = a1, .T0 = a0, .T1 = a1, .ExtB = ext, .ExtA = ext}
        End Function

        Friend ReadOnly Property Len As Double
            Get
                Return If(IsArc, R * (A1 - A0), P0.DistanceTo(P1))
            End Get
        End Property

        Friend Function At(t As Double) As Point3d
            If Not IsArc Then Return P0 + (P1 - P0) * t
            Return OnCircle(A0 + t * (A1 - A0))
        End Function

        Friend Function OnCircle(a As Double) As Point3d
            Return New Point3d(C.X + R * Math.Cos(a), C.Y + R * Math.Sin(a), C.Z)
        End Function

        ''' <summary>Derivative of the point by the curve parameter.</summary>
        Friend Function Deriv(t As Double) As Vector3d
            If IsArc Then
                Dim a = A0 + t * (A1 - A0)
                Return New Vector3d(-R * Math.Sin(a), R * Math.Cos(a), 0)
            End If
            Return If(T1 = T0, P1 - P0, (P1 - P0) * (1 / (T1 - T0)))
        End Function

        ''' <summary>The piece's t (0..1 inside) of the point's projection on its line or circle.</summary>
        Friend Function RawT(p As Point3d) As Double
            If IsArc Then
                Dim d = Norm(Math.Atan2(p.Y - C.Y, p.X - C.X) - A0)
                If d > TwoPi - Eps Then d = 0
                Return If(A1 = A0, 0, d / (A1 - A0))
            End If
            Dim v = P1 - P0, l2 = v.X * v.X + v.Y * v.Y
            Return If(l2 = 0, 0, ((p.X - P0.X) * v.X + (p.Y - P0.Y) * v.Y) / l2)
        End Function

        Friend Function Inside(t As Double) As Boolean
            If IsArc Then Return ExtB OrElse ExtA OrElse t <= 1 + Eps
            Return (t >= -Eps OrElse ExtB) AndAlso (t <= 1 + Eps OrElse ExtA)
        End Function

        Friend Function ClosestT(p As Point3d) As Double
            Dim t = RawT(p)
            If Inside(t) Then Return t
            If IsArc Then Return If(p.DistanceTo(At(0)) <= p.DistanceTo(At(1)), 0, 1)
            Return If(t < 0, 0, 1)
        End Function

        ''' <summary>Where the two pieces (as far as each reaches) cross, in the XY plane.</summary>
        Friend Shared Function Cross(a As Seg, b As Seg) As List(Of Point3d)
            Dim cand As New List(Of Point3d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim d1 = a.P1 - a.P0, d2 = b.P1 - b.P0, w = b.P0 - a.P0
                Dim den = d1.X * d2.Y - d1.Y * d2.X
                If Math.Abs(den) > 0.000000000001 * d1.Length * d2.Length Then cand.Add(a.At((w.X * d2.Y - w.Y * d2.X) / den))
            ElseIf a.IsArc AndAlso b.IsArc Then
                Dim v = b.C - a.C, d = Math.Sqrt(v.X * v.X + v.Y * v.Y)
                If d > 0 AndAlso d <= a.R + b.R + Eps AndAlso d >= Math.Abs(a.R - b.R) - Eps Then
                    Dim m = (a.R * a.R - b.R * b.R + d * d) / (2 * d), h = Math.Sqrt(Math.Max(0, a.R * a.R - m * m))
                    Dim mx = a.C.X + v.X * m / d, my = a.C.Y + v.Y * m / d
                    cand.Add(New Point3d(mx - v.Y * h / d, my + v.X * h / d, a.C.Z))
                    If h > 0 Then cand.Add(New Point3d(mx + v.Y * h / d, my - v.X * h / d, a.C.Z))
                End If
            Else
                Dim l = If(a.IsArc, b, a), c = If(a.IsArc, a, b)
                Dim dx = l.P1.X - l.P0.X, dy = l.P1.Y - l.P0.Y, fx = l.P0.X - c.C.X, fy = l.P0.Y - c.C.Y
                Dim qa = dx * dx + dy * dy, qb = 2 * (fx * dx + fy * dy), qc = fx * fx + fy * fy - c.R * c.R
                Dim disc = qb * qb - 4 * qa * qc
                If disc < 0 AndAlso disc > -0.000000001 * qa * c.R * c.R Then disc = 0
                If qa > 0 AndAlso disc >= 0 Then
                    cand.Add(l.At((-qb - Math.Sqrt(disc)) / (2 * qa)))
                    If disc > 0 Then cand.Add(l.At((-qb + Math.Sqrt(disc)) / (2 * qa)))
                End If
            End If
            Return cand.Where(Function(p) a.Inside(a.RawT(p)) AndAlso b.Inside(b.RawT(p))).Select(Function(p) a.At(a.RawT(p))).ToList()
        End Function

        ''' <summary>Minimum distance between the two pieces.</summary>
        Friend Shared Function Dist(a As Seg, b As Seg) As Double
            If Cross(a, b).Count > 0 Then Return 0
            Dim best = Math.Min(ArcDist(a, b), ArcDist(b, a))
            For Each p In {a.At(0), a.At(1)}
                best = Math.Min(best, p.DistanceTo(b.At(b.ClosestT(p))))
            Next
            For Each p In {b.At(0), b.At(1)}
                best = Math.Min(best, p.DistanceTo(a.At(a.ClosestT(p))))
            Next
            Return best
        End Function

        ''' <summary>Distance to y from the points of arc x that face y (towards its centre or its line).</summary>
        Private Shared Function ArcDist(x As Seg, y As Seg) As Double
            Dim best = Double.MaxValue
            If Not x.IsArc Then Return best
            Dim tgt = If(y.IsArc, y.C, y.At(y.RawT(x.C)))
            Dim ang = Math.Atan2(tgt.Y - x.C.Y, tgt.X - x.C.X)
            For Each a In {ang, ang + Math.PI}
                Dim t = x.RawT(x.OnCircle(a))
                If x.Inside(t) Then
                    Dim p = x.At(t)
                    best = Math.Min(best, p.DistanceTo(y.At(y.ClosestT(p))))
                End If
            Next
            Return best
        End Function
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        ''' <summary>Vertices of a polyline (Nothing for other curves).</summary>
        Friend Verts As List(Of Point3d)
        Friend VClosed As Boolean

        ''' <summary>The curve's pieces; ext: extended as far as the host extends this kind of curve.</summary>
        Friend Overridable Function Segs(ext As Boolean) As List(Of Seg)
            ' A Spline has no vertices and overrides nothing, so every geometric call on it
            ' (parameters, points, lengths, extents, intersections) throws here, unlike the host,
            ' where splines support them.
            If Verts Is Nothing Then Throw New NotSupportedException()
            Dim r As New List(Of Seg), n = Verts.Count
            For i = 0 To If(VClosed, n, n - 1) - 1
                r.Add(Seg.Ln(Verts(i), Verts((i + 1) Mod n), i, i + 1))
            Next
            If ext AndAlso Not VClosed AndAlso r.Count > 0 Then r(0).ExtB = True : r(r.Count - 1).ExtA = True
            Return r
        End Function

        ''' <summary>The part of the curve between two parameters, as a new curve.</summary>
        Friend Overridable Function Piece(a As Double, b As Double) As Curve
            Dim pts As New List(Of Point3d) From {GetPointAtParameter(a)}
            For j = CInt(Math.Floor(a)) + 1 To CInt(Math.Ceiling(b)) - 1
                pts.Add(Verts(j Mod Verts.Count))
            Next
            pts.Add(GetPointAtParameter(b))
            Dim c = DirectCast(Clone(), Curve)
            c.Verts = pts : c.VClosed = False
            Return c
        End Function

        Public Overridable ReadOnly Property Closed As Boolean
            Get
                Return VClosed
            End Get
        End Property

        Public Overridable Property StartPoint As Point3d
            Get
                If Verts IsNot Nothing Then Return Verts(0)
                Return GetPointAtParameter(StartParam)
            End Get
            Set(value As Point3d)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overridable Property EndPoint As Point3d
            Get
                If Verts IsNot Nothing Then Return Verts(If(VClosed, 0, Verts.Count - 1))
                Return GetPointAtParameter(EndParam)
            End Get
            Set(value As Point3d)
                Throw New NotSupportedException()
            End Set
        End Property

        Public ReadOnly Property StartParam As Double
            Get
                Dim s = Segs(False)
                Return If(s.Count = 0, 0, s(0).T0)
            End Get
        End Property

        Public ReadOnly Property EndParam As Double
            Get
                Dim s = Segs(False)
                Return If(s.Count = 0, 0, s(s.Count - 1).T1)
            End Get
        End Property

        Private Function Locate(param As Double, ByRef t As Double) As Seg
            For Each s In Segs(False)
                If param >= s.T0 - Seg.Eps AndAlso param <= s.T1 + Seg.Eps Then
                    t = If(s.T1 = s.T0, 0, (param - s.T0) / (s.T1 - s.T0))
                    Return s
                End If
            Next
            Throw New ArgumentException("The parameter is off the curve.")
        End Function

        Private Function Nearest(p As Point3d, ext As Boolean, ByRef t As Double) As Seg
            Dim best As Seg = Nothing, bd = Double.MaxValue
            For Each s In Segs(ext)
                Dim u = s.ClosestT(p), d = s.At(u).DistanceTo(p)
                If d < bd Then bd = d : best = s : t = u
            Next
            Return best
        End Function

        Public Function GetPointAtParameter(value As Double) As Point3d
            Dim t As Double
            Return Locate(value, t).At(t)
        End Function

        Public Function GetDistanceAtParameter(value As Double) As Double
            Dim d = 0.0
            For Each s In Segs(False)
                If value <= s.T1 + Seg.Eps Then Return d + s.Len * If(s.T1 = s.T0, 0, (value - s.T0) / (s.T1 - s.T0))
                d += s.Len
            Next
            Throw New ArgumentException("The parameter is off the curve.")
        End Function

        Public Function GetParameterAtPoint(point As Point3d) As Double
            Dim t As Double, s = Nearest(point, False, t)
            If s.At(t).DistanceTo(point) > 0.000001 Then Throw New ArgumentException("The point is not on the curve.")
            Return s.T0 + t * (s.T1 - s.T0)
        End Function

        Public Function GetFirstDerivative(value As Double) As Vector3d
            Dim t As Double
            Return Locate(value, t).Deriv(t)
        End Function

        Public Function GetFirstDerivative(point As Point3d) As Vector3d
            Return GetFirstDerivative(GetParameterAtPoint(point))
        End Function

        ''' <summary>extend: a line infinite, an arc a full circle, a polyline's end segments extended.</summary>
        Public Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
            Dim t As Double
            Return Nearest(givenPoint, extend, t).At(t)
        End Function

        Public Sub IntersectWith(entity As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Dim other = TryCast(entity, Curve)
            ' An entity that isn't a curve gives no points, whereas the host also intersects
            ' curves with other entities such as block references or text.
            If other Is Nothing Then Return
            Dim extThis = intersectType = Intersect.ExtendThis OrElse intersectType = Intersect.ExtendBoth
            Dim extOther = intersectType = Intersect.ExtendArgument OrElse intersectType = Intersect.ExtendBoth
            ' Crossings are found in the XY plane and take this curve's elevation, so curves at
            ' different heights still meet here, while the host's IntersectWith without a
            ' projection plane finds only points the curves share in space.
            For Each a In Segs(extThis)
                For Each b In other.Segs(extOther)
                    For Each p In Seg.Cross(a, b)
                        If Not points.Any(Function(q) q.DistanceTo(p) < Seg.Eps) Then points.Add(p)
                    Next
                Next
            Next
        End Sub

        ''' <summary>Moves the start or end onto the point.</summary>
        Public Overridable Sub Extend(extendStart As Boolean, toPoint As Point3d)
            If Verts Is Nothing OrElse VClosed Then Throw New NotSupportedException()
            Dim i = If(extendStart, 0, Verts.Count - 1)
            Verts(i) = New Point3d(toPoint.X, toPoint.Y, Verts(i).Z)
        End Sub

        ''' <summary>The pieces between the given points (sorted by parameter), in curve order.</summary>
        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim s0 = StartParam, s1 = EndParam, isCircle = TypeOf Me Is Circle
            Dim ps As New List(Of Double)
            For Each p In points
                Dim t As Double, s = Nearest(p, False, t), q = s.T0 + t * (s.T1 - s.T0)
                If Math.Abs(q - Math.Round(q)) < Seg.Eps Then q = Math.Round(q)
                If isCircle AndAlso q >= s1 - Seg.Eps Then q = s0
                If isCircle OrElse (q > s0 + Seg.Eps AndAlso q < s1 - Seg.Eps) Then ps.Add(q)
            Next
            ps.Sort()
            ps = ps.Where(Function(q, i) i = 0 OrElse q - ps(i - 1) > Seg.Eps).ToList()
            Dim res As New DBObjectCollection
            If ps.Count = 0 Then
                res.Add(DirectCast(Clone(), DBObject))
                Return res
            End If
            If isCircle Then ps.Add(ps(0) + TwoPi) Else ps.Insert(0, s0) : ps.Add(s1)
            For i = 0 To ps.Count - 2
                Dim c = Piece(ps(i), ps(i + 1))
                ' Pieces of lines, arcs and circles are new objects with only the layer copied
                ' over, while the host's split curves keep the source curve's other properties
                ' too.
                c.LayerId = LayerId
                res.Add(c)
            Next
            Return res
        End Function

        Public Function GetGeCurve() As Curve3d
            Return New Curve3d(DirectCast(Clone(), Curve))
        End Function

        Friend Function DistanceToCurve(other As Curve) As Double
            Dim best = Double.MaxValue
            For Each a In Segs(False)
                For Each b In other.Segs(False)
                    best = Math.Min(best, Seg.Dist(a, b))
                Next
            Next
            Return best
        End Function

        Friend ReadOnly Property Len As Double
            Get
                Return GetDistanceAtParameter(EndParam)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As New List(Of Point3d)
                For Each s In Segs(False)
                    pts.Add(s.At(0)) : pts.Add(s.At(1))
                    For k = 0 To 7
                        Dim a = k * Math.PI / 2
                        If s.IsArc AndAlso a >= s.A0 AndAlso a <= s.A1 Then pts.Add(s.OnCircle(a))
                    Next
                Next
                Return New Extents3d(New Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                     New Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
            End Get
        End Property

        ''' <summary>Polylines: one line per segment, in no database.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            If Verts Is Nothing Then Throw New NotSupportedException()
            For Each s In Segs(False)
                entitySet.Add(New Line(s.P0, s.P1) With {.LayerId = LayerId})
            Next
        End Sub

        ''' <summary>Polylines: the vertices; lines and arcs: both ends.</summary>
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            If Verts IsNot Nothing Then
                For Each p In Verts
                    stretchPoints.Add(p)
                Next
            Else
                stretchPoints.Add(StartPoint)
                stretchPoints.Add(EndPoint)
            End If
        End Sub
    End Class

    Public Class Line
        Inherits Curve
        Private pStart, pEnd As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            pStart = pointer1 : pEnd = pointer2
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return pStart
            End Get
            Set(value As Point3d)
                pStart = value
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return pEnd
            End Get
            Set(value As Point3d)
                pEnd = value
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return pStart.DistanceTo(pEnd)
            End Get
        End Property

        Friend Overrides Function Segs(ext As Boolean) As List(Of Seg)
            Return New List(Of Seg) From {Seg.Ln(pStart, pEnd, 0, Length, ext)}
        End Function

        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Return New Line(GetPointAtParameter(a), GetPointAtParameter(b))
        End Function

        Public Overrides Sub Extend(extendStart As Boolean, toPoint As Point3d)
            If extendStart Then pStart = toPoint Else pEnd = toPoint
        End Sub
    End Class

    Public Class Arc
        Inherits Curve

        Public Property Center As Point3d
        Public Property Radius As Double
        ''' <summary>Radians in [0, 2π), counterclockwise from the X axis.</summary>
        Public Property StartAngle As Double
        Public Property EndAngle As Double
        ''' <summary>
        ''' Fixed to the Z axis: the constructor's normal argument is ignored, while the host's arc
        ''' keeps the normal it is given.
        ''' </summary>
        Public ReadOnly Property Normal As Vector3d = Vector3d.ZAxis

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.Radius = radius
            Me.StartAngle = Norm(startAngle) : Me.EndAngle = Norm(endAngle)
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Len
            End Get
        End Property

        Friend Overrides Function Segs(ext As Boolean) As List(Of Seg)
            Dim a0 = Norm(StartAngle), sweep = Norm(EndAngle) - a0
            If sweep <= 0 Then sweep += TwoPi
            Return New List(Of Seg) From {Seg.Ar(Center, Radius, a0, a0 + sweep, ext)}
        End Function

        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Return New Arc(Center, Normal, Radius, a, b)
        End Function

        Public Overrides Sub Extend(extendStart As Boolean, toPoint As Point3d)
            Dim a = Norm(Math.Atan2(toPoint.Y - Center.Y, toPoint.X - Center.X))
            If extendStart Then StartAngle = a Else EndAngle = a
        End Sub
    End Class

    Public Class Circle
        Inherits Curve

        Public Property Center As Point3d
        Public Property Radius As Double
        ''' <summary>
        ''' As for Arc, the normal argument is ignored here, unlike on the host.
        ''' </summary>
        Public ReadOnly Property Normal As Vector3d = Vector3d.ZAxis

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub

        Public Overrides ReadOnly Property Closed As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Overrides Function Segs(ext As Boolean) As List(Of Seg)
            Return New List(Of Seg) From {Seg.Ar(Center, Radius, 0, TwoPi, True)}
        End Function

        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Return New Arc(Center, Normal, Radius, a, b)
        End Function

        ''' <summary>The centre.</summary>
        Public Overrides Sub GetStretchPoints(stretchPoints As Point3dCollection)
            stretchPoints.Add(Center)
        End Sub
    End Class

    ''' <summary>Lightweight polyline with straight segments.</summary>
    Public Class Polyline
        Inherits Curve

        Public Sub New()
            Verts = New List(Of Point3d)
        End Sub

        ''' <summary>Moves the vertex in X and Y; its elevation stays.</summary>
        Public Sub SetPointAt(index As Integer, pt As Point2d)
            Verts(index) = New Point3d(pt.X, pt.Y, Verts(index).Z)
        End Sub

        Public Shadows Property Closed As Boolean
            Get
                Return VClosed
            End Get
            Set(value As Boolean)
                VClosed = value
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Len
            End Get
        End Property
    End Class

    ''' <summary>Old-style 2D polyline with straight segments.</summary>
    Public Class Polyline2d
        Inherits Curve

        ''' <summary>
        ''' Takes only the vertices and the closed flag, whereas the host's constructor also takes
        ''' the polyline type, elevation, start and end widths and bulges.
        ''' </summary>
        Public Sub New(vertices As Point3dCollection, closed As Boolean)
            Verts = New List(Of Point3d)(vertices)
            VClosed = closed
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Len
            End Get
        End Property
    End Class

    ''' <summary>Only the type: its geometry is not supported.</summary>
    Public Class Spline
        Inherits Curve
    End Class

End Namespace
