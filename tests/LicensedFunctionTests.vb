Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' Extend, FindCloseParallels, FindSmallCurves and SnapToExistingGeom check a licence, which the
''' licence server stand-in always refuses; the tests of their work begin behind that check and
''' call the code that follows it.
''' </summary>
Public Class LicensedFunctionTests

    <Fact>
    Public Sub EachLicensedFunctionReportsNotActivatedAndLeavesTheDrawing()
        ' Each function has something to do here: the line on A stops 0.0005 short of edge E, and
        ' polyline P runs 0.005 above it.
        Dim Doc = OpenDrawing("BLOCK MARK TAG1 TAG2", "LINE A 0,0 10,0", "LINE E 10.0005,-5 10.0005,5", "LWPOLYLINE P OPEN 0,0.005 10,0.005")
        Dim Before = SavedText(Doc)
        For Each Fn As CBoxBase In {New AcScriptObjects__GeomClean_Extend With {.LayerName_NewGeom = "NEW"},
                                    New AcScriptObjects__GeomClean_FindCloseParallels With {.MarkerBlockName = "MARK"},
                                    New AcScriptObjects__GeomClean_FindSmallCurves With {.MarkerBlockName = "MARK"},
                                    New AcScriptObjects__GeomClean_SnapToExistingGeom}
            ' CommandLine returns what the function prints while it runs; each executeFunction
            ' must return False and print the not-activated message.
            Dim Output = CommandLine(Sub() Assert.False(Fn.executeFunction(Doc)))
            Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", Output)
        Next
        ' The saved text is the same before and after, which shows that none of the four refused
        ' calls changed anything the saved text records.
        Assert.Equal(Before, SavedText(Doc))
    End Sub

    ''' <summary>The end of line A stops 0.0005 short of the crossing edge E.</summary>
    Private Function ExtendLineEnd(ByVal Modify As Boolean) As Document
        ' A ends at x = 10 and E stands at x = 10.0005, a gap of 0.0005 that lies inside the 0.001
        ' tolerance passed to findNearestObject below.
        Dim Doc = OpenDrawing("LINE A 0,0 10,0", "LINE E 10.0005,-5 10.0005,5")
        Dim Fn As New AcScriptObjects__GeomClean_Extend With {.ModifyExistingGeom = Modify, .LayerName_NewGeom = "NEW"}
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            Dim ModSp = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database)
            ' Model-space order follows the records, so Curves(0) is A and Curves(1) is E.
            Dim Curves = ModSp.Cast(Of ObjectId).Select(Function(Id) CType(TrAct.GetObject(Id, OpenMode.ForRead), Curve)).ToArray
            ' The borders include A itself, so findNearestObject has to pass over the curve being
            ' extended in order to return E.
            Dim Borders As New DBObjectCollection From {Curves(0), Curves(1)}
            ' CallPrivate is given the private method's name and its arguments: the end point to
            ' extend from, the curve, the candidate borders and the tolerance.
            Dim Edge = CallPrivate(Fn, "findNearestObject", Curves(0).EndPoint, Curves(0), Borders, 0.001)
            Assert.Same(Curves(1), Edge)
            ' The NEW layer must exist before extendObject runs, because extendObject receives its
            ' id for any geometry it adds.
            Dim NewLayerId = createLayer(TrAct, Doc.Database, "NEW")
            Assert.True(CallPrivate(Fn, "extendObject", False, Curves(0), Edge, Borders, TrAct, ModSp, NewLayerId))
            ' Committing makes the changes visible to Entities in the tests that call this helper.
            TrAct.Commit()
        End Using
        Return Doc
    End Function

    <Fact>
    Public Sub ExtendModifiesTheLineEndOntoTheEdge()
        ' With ModifyExistingGeom set, no line is added and A's end moves onto E, at 10.0005,0,
        ' where A's direction meets E.
        Dim Lines = Entities(ExtendLineEnd(True)).OfType(Of Line).ToList
        Assert.Equal(2, Lines.Count)
        Assert.Equal(0.0, Lines(0).EndPoint.DistanceTo(New Point3d(10.0005, 0, 0)), 9)
    End Sub

    <Fact>
    Public Sub ExtendAddsTheMissingPieceOnTheNewGeometryLayer()
        ' Without that setting, A keeps its end at 10,0, and a third line bridges the 0.0005 gap
        ' on layer NEW; it is appended after the two, so it is at index 2.
        Dim Lines = Entities(ExtendLineEnd(False)).OfType(Of Line).ToList
        Assert.Equal(3, Lines.Count)
        Assert.Equal(New Point3d(10, 0, 0), Lines(0).EndPoint)
        Assert.Equal("NEW", Lines(2).Layer)
        Assert.Equal(0.0, Lines(2).StartPoint.DistanceTo(New Point3d(10, 0, 0)), 9)
        Assert.Equal(0.0, Lines(2).EndPoint.DistanceTo(New Point3d(10.0005, 0, 0)), 9)
    End Sub

    <Fact>
    Public Sub ExtendFindsNoEdgeInTheCurveItselfNorBeyondTolerance()
        ' Here the gap is 0.002, over the 0.001 tolerance, and A must not count as an edge even
        ' though it contains its own end point, so the result is Nothing.
        Dim Doc = OpenDrawing("LINE A 0,0 10,0", "LINE E 10.002,-5 10.002,5")
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            Dim Curves = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database).Cast(Of ObjectId).Select(Function(Id) CType(TrAct.GetObject(Id, OpenMode.ForRead), Curve)).ToArray
            Dim Borders As New DBObjectCollection From {Curves(0), Curves(1)}
            Assert.Null(CallPrivate(New AcScriptObjects__GeomClean_Extend, "findNearestObject", Curves(0).EndPoint, Curves(0), Borders, 0.001))
        End Using
    End Sub

    ''' <summary>
    ''' myGeomItem is a non-public nested type, so it is reached by reflection; GeomItem builds one
    ''' through its public instance constructor, which takes the entity.
    ''' </summary>
    Private ReadOnly ItemType As Type = GetType(AcScriptObjects__GeomClean_FindCloseParallels).GetNestedType("myGeomItem", BindingFlags.NonPublic)

    Private Function GeomItem(ByVal Curve As Entity) As Object
        Return Activator.CreateInstance(ItemType, BindingFlags.Public Or BindingFlags.Instance, Nothing, {Curve}, Nothing)
    End Function

    <Fact>
    Public Sub FindCloseParallelsSplitsAPolylineIntoSegmentsWithFoldedAngles()
        ' The polyline runs from 10,0 to 0,0 to 0,-10, giving two segments with midpoints 5,0 and
        ' 0,-5; their directions of 180 and 270 degrees fold into the half-turn as 0 and 90, which
        ' is what SegMidPntAngle180 must hold.
        Dim Doc = OpenDrawing("LWPOLYLINE P OPEN 10,0 0,0 0,-10")
        Dim Item = GeomItem(Entities(Doc)(0))
        Dim Segments = CType(ItemType.GetProperty("GeomObjSegments").GetValue(Item), IEnumerable).Cast(Of Object).ToList
        Dim Segment = Function(Name As String, I As Integer) Segments(I).GetType.GetProperty(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Segments(I))
        Assert.Equal(2, Segments.Count)
        Assert.Equal(New Point3d(5, 0, 0), Segment("SegMidPnt", 0))
        Assert.Equal(New Point3d(0, -5, 0), Segment("SegMidPnt", 1))
        Assert.Equal(0.0, CDbl(Segment("SegMidPntAngle180", 0)), 9)
        Assert.Equal(90.0, CDbl(Segment("SegMidPntAngle180", 1)), 9)
    End Sub

    <Fact>
    Public Sub FindCloseParallelsComparesExtentsWithinTolerance2SoHorizontalLinesOverlap()
        ' The lines are horizontal and 0.01 apart, so their extents have no height and only the
        ' tolerance can make them overlap: 0.02 does, and 0.005 does not.
        Dim Items = Entities(OpenDrawing("LINE A 0,0 10,0", "LINE B 0,0.01 10,0.01")).Select(AddressOf GeomItem).ToArray
        Dim Overlap = ItemType.GetMethod("objectExtentsOverlap")
        Assert.True(CBool(Overlap.Invoke(Items(1), {Items(0), 0.02})))
        Assert.False(CBool(Overlap.Invoke(Items(1), {Items(0), 0.005})))
    End Sub

    <Fact>
    Public Sub FindCloseParallelsMarksBothObjectsOnTheMarkerLayer()
        Dim Doc = OpenDrawing("BLOCK MARK TAG1 TAG2", "LINE A 0,0 10,0", "LINE B 0,0.01 10,0.01")
        ' The block is given as mark although it is defined as MARK, so the lookup must ignore
        ' case; MarkerLayerName and MarkerBlAtt1 reappear as the marker's layer and its first
        ' attribute text.
        Dim Fn As New AcScriptObjects__GeomClean_FindCloseParallels With {.MarkerBlockName = "mark", .MarkerLayerName = "MARKERS", .MarkerBlAtt1 = "close"}
        Dim Ids = Entities(Doc).Select(Function(E) E.ObjectId).ToArray
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            ' The marker goes midway between the two lines, at 5,0.005, and is given both object
            ' ids.
            CallPrivate(Fn, "createMarker", TrAct, TORTERIOAcTools.getModelSpace(TrAct, Doc.Database), New Point3d(5, 0.005, 0), Ids(0), Ids(1))
            TrAct.Commit()
        End Using
        Dim Texts = MarkerTexts(Doc)
        Assert.Equal("MARKERS", Texts(0))
        Assert.Equal("close", Texts(1))
        ' The third text must name each line by its handle in hexadecimal inside a handent call,
        ' so one marker refers to the pair.
        Assert.Contains("(handent """ & Hex(Ids(0).Handle.Value) & """)", Texts(2))
        Assert.Contains("(handent """ & Hex(Ids(1).Handle.Value) & """)", Texts(2))
    End Sub

    <Fact>
    Public Sub FindSmallCurvesMarksTheObjectWithItsHandleOnTheCurrentLayer()
        ' The line is 0.005 long, and its marker is placed at its midpoint, 0.0025,0.
        Dim Doc = OpenDrawing("BLOCK MARK TAG1 TAG2 TAG3", "LINE A 0,0 0.005,0")
        Dim Fn As New AcScriptObjects__GeomClean_FindSmallCurves With {.MarkerBlockName = "MARK"}
        Dim LineId = Entities(Doc)(0).ObjectId
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            CallPrivate(Fn, "createMarker", TrAct, TORTERIOAcTools.getModelSpace(TrAct, Doc.Database), New Point3d(0.0025, 0, 0), LineId)
            TrAct.Commit()
        End Using
        ' With no marker layer set, the marker lands on layer 0; its second attribute holds an
        ' AutoLISP expression that selects the line by its hexadecimal handle through handent,
        ' ssadd and sssetfirst, and the other two attribute texts stay empty.
        Assert.Equal({"0", "", "(defun ISHXX()(progn (setq ss nil)(setq ss (ssadd))(setq ss (ssadd (handent """ & Hex(LineId.Handle.Value) & """) ss))(sssetfirst ss ss)))(ISHXX)", ""}, MarkerTexts(Doc))
    End Sub

    <Fact>
    Public Sub SnapFindsTargetPointsWithinToleranceInclusiveElseNothing()
        Dim Fn As New AcScriptObjects__GeomClean_SnapToExistingGeom
        ' The targets lie 0.5, 0.6 and 3 from the origin: a tolerance of 0.5 keeps exactly the
        ' first, so the bound is inclusive, and 0.4 keeps none, which gives Nothing rather than an
        ' empty collection.
        Dim Targets As New Point3dCollection From {New Point3d(0.5, 0, 0), New Point3d(0.6, 0, 0), New Point3d(3, 0, 0)}
        Dim Found As Point3dCollection = CallPrivate(Fn, "getClosestPoints", New Point3d(0, 0, 0), Targets, 0.5)
        Assert.Equal({New Point3d(0.5, 0, 0)}, Found.Cast(Of Point3d))
        Assert.Null(CallPrivate(Fn, "getClosestPoints", New Point3d(0, 0, 0), Targets, 0.4))
    End Sub

    <Fact>
    Public Sub SnapMarksAnAmbiguousVertexWithAPoint()
        Dim Doc = OpenDrawing("LINE A 0,0 10,0")
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            ' Given only a point, createMarker adds a DBPoint there, and it is the only DBPoint in
            ' the drawing afterwards.
            CallPrivate(New AcScriptObjects__GeomClean_SnapToExistingGeom, "createMarker", TrAct, TORTERIOAcTools.getModelSpace(TrAct, Doc.Database), New Point3d(1, 2, 0))
            TrAct.Commit()
        End Using
        Assert.Equal(New Point3d(1, 2, 0), Entities(Doc).OfType(Of DBPoint).Single.Position)
    End Sub

End Class
