Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Picked polylines whose vertices lie on a circle become that circle or arc.</summary>
Public Class SegmentedCurveToCurveTests

    <Fact>
    Public Sub ClosedPolylinesBecomeCirclesAndAnOpenOneTheArcFromStartToEnd()
        ' P, Q and R each have eight vertices on circles of radius 2 around 5,5, 20,5 and 35,5; S
        ' has four vertices on a quarter circle of radius 2 around 50,5, from 52,5 at 0 degrees to
        ' 50,7 at 90 degrees.
        Dim Doc = OpenDrawing("LWPOLYLINE P CLOSED " & CirclePoints(5, 5, 2, 8),
                              "LWPOLYLINE Q OPEN " & CirclePoints(20, 5, 2, 8),
                              "POLYLINE R CLOSED " & CirclePoints(35, 5, 2, 8),
                              "LWPOLYLINE S OPEN 52,5 51.7320508,6 51,6.7320508 50,7")
        Dim Fn As New AcScriptObjects__GeomClean_SegmentedCurveToCurve
        ' Each answer picks one polyline at one of its vertices, and the final empty answer ends
        ' the picking, so the prompt appears five times for four picks.
        Dim Output = CommandLine(Sub() Assert.True(Fn.executeFunction(Doc)), "7,5" & vbLf & "22,5" & vbLf & "37,5" & vbLf & "51,6.7320508" & vbLf & vbLf)

        Assert.Equal(5, Output.Split({"Select Polyline: "}, StringSplitOptions.None).Length - 1)
        Dim Circles = Entities(Doc).OfType(Of Circle).ToList
        ' Only the closed P and R become circles, and each keeps its polyline's layer; the open Q
        ' and S give arcs instead.
        Assert.Equal(2, Circles.Count)
        Assert.Equal(0.0, New Point3d(5, 5, 0).DistanceTo(Circles(0).Center), 9)
        Assert.Equal(2.0, Circles(0).Radius, 9)
        Assert.Equal("P", Circles(0).Layer)
        Assert.Equal(0.0, New Point3d(35, 5, 0).DistanceTo(Circles(1).Center), 9)
        Assert.Equal("R", Circles(1).Layer)
        ' The open polyline Q is still present beside its new arc, whose ends must match the
        ' polyline's start and end.
        Dim NewArc = Entities(Doc).OfType(Of Arc).Single(Function(A) A.Layer = "Q")
        Dim Pl As Polyline = Entities(Doc).OfType(Of Polyline).Single(Function(P) P.Layer = "Q")
        Assert.Equal(0.0, NewArc.StartPoint.DistanceTo(Pl.StartPoint), 9)
        Assert.Equal(0.0, NewArc.EndPoint.DistanceTo(Pl.EndPoint), 9)
        ' 18,5 lies on Q's circle, and the arc must pass through it, so the arc follows the
        ' polyline's course rather than any other arc between the same end points.
        Assert.Equal(0.0, NewArc.GetClosestPointTo(New Point3d(18, 5, 0), False).DistanceTo(New Point3d(18, 5, 0)), 9)
        ' A quarter of a circle: its vertices' average is not the center.
        Dim QuarterArc = Entities(Doc).OfType(Of Arc).Single(Function(A) A.Layer = "S")
        ' The vertex average of S is about 51.18,6.18, not 50,5, so the center cannot come from
        ' averaging; six decimals suffice because the coordinates are given to seven.
        Assert.Equal(0.0, New Point3d(50, 5, 0).DistanceTo(QuarterArc.Center), 6)
        Assert.Equal(0.0, QuarterArc.StartPoint.DistanceTo(New Point3d(52, 5, 0)), 6)
        Assert.Equal(0.0, QuarterArc.EndPoint.DistanceTo(New Point3d(50, 7, 0)), 6)
    End Sub

    <Fact>
    Public Sub APickedLineIsRejectedAndAPolylineOffTheCircleIsLeftWithAMessage()
        ' The vertices of P, 20,0, 24,0, 24,1 and 20,3, do not lie on one circle.
        Dim Doc = OpenDrawing("LINE L 0,0 10,0", "LWPOLYLINE P CLOSED 20,0 24,0 24,1 20,3")
        Dim Fn As New AcScriptObjects__GeomClean_SegmentedCurveToCurve
        ' Picks the line first and then the polyline at its vertex 20,0; the result of
        ' executeFunction is not checked here.
        Dim Output = CommandLine(Sub() Fn.executeFunction(Doc), "5,0" & vbLf & "20,0" & vbLf)

        Assert.Contains("Object type not allowed: AcDbLine", Output)
        Assert.Contains("Vertizes of polyline not on arc/circle (outside tolerance)", Output)
        ' Neither pick adds an entity, so the drawing keeps its two.
        Assert.Equal(2, Entities(Doc).Count)
    End Sub

End Class
