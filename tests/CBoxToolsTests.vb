Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.CBox.CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn

''' <summary>The rules of the selections, layers and blocks that the functions rest on.</summary>
Public Class CBoxToolsTests

    ''' <summary>
    ''' The records use the stub drawing file format: block MARK with one tag, then five model-space
    ''' entities on layers ABC, B1, C, ABC and b2, in that order; the expected arrays and the count
    ''' of five in the block test depend on this list.
    ''' </summary>
    Private Function Drawing() As Document
        Return OpenDrawing("BLOCK MARK TAG1", "LINE ABC 0,0 1,0", "ARC B1 0,0 1 0 90", "CIRCLE C 0,0 1", "POINT ABC 2,2", "LWPOLYLINE b2 OPEN 0,0 3,3")
    End Function

    Private Function Names(ByVal Doc As Document, ByVal Ids As IEnumerable) As String()
        Dim All = Entities(Doc)
        ' Each id becomes DxfName@Layer, with the layer taken from the entity in Entities(Doc)
        ' that has that id; Single throws if no entity or several entities match, so an id outside
        ' that list fails the test instead of being dropped.
        Return Ids.Cast(Of ObjectId).Select(Function(Id) Id.ObjectClass.DxfName & "@" & All.Single(Function(E) E.ObjectId = Id).Layer).ToArray
    End Function

    <Fact>
    Public Sub CurvesAreSelectedByWildcardLayerAndTypeListsWithoutCase()
        Dim Doc = Drawing()
        ' The layer list a*,B? matches ABC, B1 and b2 without regard to case, but not C, so the
        ' circle drops out; the point on ABC is absent as well, and the results keep drawing
        ' order.
        Assert.Equal({"LINE@ABC", "ARC@B1", "LWPOLYLINE@b2"}, Names(Doc, TORTERIOAcTools.selectMultipleCurves(Doc, "", "a*,B?", True, False, False, False, False, False)))
        ' The type arc matches ARC without regard to case and picks only the arc.
        Assert.Equal({"ARC@B1"}, Names(Doc, TORTERIOAcTools.selectMultipleCurves(Doc, "arc", "*", True, False, False, False, False, False)))
        ' *LINE* matches both LINE and LWPOLYLINE, and point matches the POINT; ARC and CIRCLE
        ' match neither pattern.
        Assert.Equal({"LINE@ABC", "POINT@ABC", "LWPOLYLINE@b2"}, Names(Doc, TORTERIOAcTools.getSelectionSet_ByObjectType(Doc.Editor, "*LINE*,point", "*", True).GetObjectIds))
        ' When no entity matches, the result is Nothing, not an empty selection set.
        Assert.Null(TORTERIOAcTools.getSelectionSet_ByObjectType(Doc.Editor, "SPLINE", "*", True))
    End Sub

    <Fact>
    Public Sub CreateLayerCreatesAMissingLayerOnce()
        Dim Doc = Drawing()
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            Dim NewId = createLayer(TrAct, Doc.Database, "NEW")
            ' A second call with the same name must return the first id rather than add a record;
            ' the count below shows the table holds NEW once, and an existing layer such as ABC
            ' yields its own, different id.
            Assert.Equal(NewId, createLayer(TrAct, Doc.Database, "NEW"))
            Dim LayTbl As LayerTable = TrAct.GetObject(Doc.Database.LayerTableId, OpenMode.ForRead)
            Assert.Equal(1, LayTbl.Cast(Of ObjectId).Count(Function(Id) CType(TrAct.GetObject(Id, OpenMode.ForRead), LayerTableRecord).Name = "NEW"))
            Assert.NotEqual(NewId, createLayer(TrAct, Doc.Database, "ABC"))
        End Using
    End Sub

    <Fact>
    Public Sub BlocksAreFoundByNameWithoutCaseAndAMissingOneIsNotInserted()
        Dim Doc = Drawing()
        ' The match ignores case but returns the name as stored; an unknown name gives an empty
        ' string.
        Assert.Equal("MARK", findBlockByName("mark", True, True))
        Assert.Equal("", findBlockByName("NONE", True, True))
        Using TrAct As Transaction = Doc.TransactionManager.StartTransaction()
            Dim ModSp = TORTERIOAcTools.getModelSpace(TrAct, Doc.Database)
            ' Inserting an undefined block yields ObjectId.Null, and after the commit model space
            ' still holds only the five entities of Drawing().
            Assert.Equal(ObjectId.Null, insertBlockRef("NONE", ModSp, New Point3d(0, 0, 0), 0.0, New Scale3d(1.0), Doc.Database.Clayer, True, True, Doc.Database, TrAct))
            TrAct.Commit()
        End Using
        Assert.Equal(5, Entities(Doc).Count)
    End Sub

End Class
