' Stand-in for the CAD host's API (the host program can't be had here and is not rebuilt):
' geometry values.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Friend Module GeoMath
        Friend Const TwoPi As Double = 2 * Math.PI

        ''' <summary>The angle brought into [0, 2π).</summary>
        Friend Function Norm(a As Double) As Double
            Dim r = a Mod TwoPi
            If r < 0 Then r += TwoPi
            If r >= TwoPi Then r = 0
            Return r
        End Function
    End Module

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function DistanceTo(point As Point3d) As Double
            Return GetVectorTo(point).Length
        End Function

        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return New Vector3d(point.X - X, point.Y - Y, point.Z - Z)
        End Function

        Public Function Add(vector As Vector3d) As Point3d
            Return New Point3d(X + vector.X, Y + vector.Y, Z + vector.Z)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return p.Add(v.Negate())
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.Equals(b)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Point3d Then Return False
            Dim p = DirectCast(obj, Point3d)
            Return p.X = X AndAlso p.Y = Y AndAlso p.Z = Z
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (X + 0.0).GetHashCode() Xor ((Y + 0.0).GetHashCode() * 31) Xor ((Z + 0.0).GetHashCode() * 961)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3d
        Public Shared ReadOnly XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function

        Public Function Negate() As Vector3d
            Return New Vector3d(-X, -Y, -Z)
        End Function

        ''' <summary>Angle of the vector projected on the plane, from the plane's X axis, counterclockwise around its normal.</summary>
        Public Function AngleOnPlane(plane As Plane) As Double
            Dim v = Convert2d(plane)
            Return v.Angle
        End Function

        Public Function Convert2d(plane As Plane) As Vector2d
            Return New Vector2d(DotProduct(plane.XAxisV), DotProduct(plane.YAxisV))
        End Function

        Public Shared Operator *(v As Vector3d, f As Double) As Vector3d
            Return New Vector3d(v.X * f, v.Y * f, v.Z * f)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        ''' <summary>Angle from the X axis in [0, 2π).</summary>
        Public ReadOnly Property Angle As Double
            Get
                Return Norm(Math.Atan2(Y, X))
            End Get
        End Property
    End Structure

    Public Class Plane
        Friend ReadOnly XAxisV As Vector3d = Vector3d.XAxis
        Friend ReadOnly YAxisV As Vector3d = Vector3d.YAxis

        ''' <summary>The XY plane through the origin.</summary>
        Public Sub New()
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
    End Class

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
    End Structure

    ''' <summary>The geometry of a database curve (a copy of it, in no database).</summary>
    Public Class Curve3d
        ''' <summary>
        ''' In AutoCAD, Curve.GetGeCurve gives an independent geometric copy. This class instead
        ''' holds the database curve itself, so any later edit to that curve shows through its
        ''' StartPoint, EndPoint and distance results.
        ''' </summary>
        Friend ReadOnly Src As DatabaseServices.Curve

        Friend Sub New(src As DatabaseServices.Curve)
            Me.Src = src
        End Sub

        Public Function GetClosestPointTo(point As Point3d) As PointOnCurve3d
            Return New PointOnCurve3d(Src.GetClosestPointTo(point, False))
        End Function

        ''' <summary>Minimum distance between the two curves, 0 when they meet.</summary>
        Public Function GetDistanceTo(entity As Curve3d) As Double
            Return Src.DistanceToCurve(entity.Src)
        End Function

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return Src.StartPoint
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3d
            Get
                Return Src.EndPoint
            End Get
        End Property
    End Class

    Public Class PointOnCurve3d
        Public ReadOnly Property Point As Point3d

        Friend Sub New(point As Point3d)
            Me.Point = point
        End Sub
    End Class

End Namespace
