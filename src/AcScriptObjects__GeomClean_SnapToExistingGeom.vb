' Snaps polyline vertices onto nearby points of chosen destination geometry in model space, as one
' scripted drawing function. executeFunction checks activation, then takes a document lock and a
' single transaction. Within that transaction it selects the destination curves and the curves to
' modify by layer filter, and gathers the destination stretch points without repeats. It then
' tests every stretch point of each curve to modify against those points through getClosestPoints.
' A single match moves a lightweight polyline vertex, while several matches leave the curve
' unchanged and add a point marker through createMarker; the layer filter and tolerance properties
' supply the parameters read during that run.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports CBoxToolsCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Windows
Imports System.Reflection
Imports System.ComponentModel
Imports CBox_BASE
''' <summary>
''' Schiebt zu nah gelegenen Polylinien-Vertices Punkte zu ersten Punkt einer Geometrie/Polylinie
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class AcScriptObjects__GeomClean_SnapToExistingGeom
    Inherits CBoxToolsCAD.CBoxBase
    'Function-Execute-Parameters
    Private pDistTolerance As Double = 0.01
    ''' <summary>
    ''' Both layer filters start as "*", so with no user setting every layer is included; the
    ''' property setters below restore "*" whenever an empty value is assigned.
    ''' </summary>
    Private pLayerFilter_ObjectsToHandle As String = "*"
    Private pLayerFilter_DestGeom As String = "*"
    Private Shared myPlane As New Plane
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' German text is returned when the short language code starts with DE in any letter
            ' case, and English for every other code; the same test picks the language of every
            ' message in this class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Geometriepunkte zu bestehender Geometrie schieben"
            Else
                Return "Geompoints move to existing geometry"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description is the group name, a colon and a line break, followed by the
                ' same text as the item name.
                Return AcScriptItemGroupName & ": " & vbCrLf & "Geometriepunkte zu bestehender Geometrie schieben"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Geompoints move to existing geometry"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the integer form of the language code rather than by
            ' the DE prefix test used elsewhere.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GEOMCLEANUP(LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Geometriepunkte zu bestehender Geometrie schieben"
            Else
                Return "Geompoints move to existing geometry"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text from two lines joined by a line break, in German or English by the
    ''' same language test.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim _Description As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            _Description = "Diese Funktion schiebt Polylinienpunkt (oder Linienpunkte) zu Punkten bestehender Geometrie, wenn Toleranz unterschritten wird."
            _Description &= vbCrLf & "Wenn mehr als ein Punkt innerhalb des Toleranzbereichs gefunden wird, wird nicht geschoben, sondern markiert mit Kreis"
        Else
            _Description = "This function moves polyline-vertices (or line-endpoints) to points of existing geometry, if distance is closer than tolerance."
            _Description &= vbCrLf & "If more than one point is found inside the tolerance value than nothing will be modified, it will be marked with a circle"
        End If
        Return _Description
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2020-07-31"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-07-31"
        End Get
    End Property
    ''' <summary>
    ''' Only assigning True happens inside the Try, so the function returns True on every call.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try
            initAssembly = True
        Catch ex As Exception
        End Try
    End Function

#Region " Execution"
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' Returns False when activation fails, when any selection or point collection finds nothing,
    ''' or when an exception occurs. Each failure clears executeFunction, so the later blocks are
    ''' skipped and the transaction is never committed.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        executeFunction = True
        'check license, user registered etc
        Dim _assy As Assembly = Assembly.GetExecutingAssembly
        ' Without activation nothing is locked or opened; only the "not activated" message with
        ' the registered app name is posted.
        If IsActivated(_assy) Then
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Try
                AcadDocLock = AcadDoc.LockDocument
                ' All reads, vertex edits and marker creation happen in this one transaction, so a
                ' run is either kept whole or discarded whole.
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                '--- enviroment -----------------------------------------------
                Dim BTr As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                Dim _Ids_TargetGeom As ObjectIdCollection = Nothing
                If executeFunction Then
                    '-- Filterliste für Zielpunkte (gm-FaceIDs)
                    _Ids_TargetGeom = TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", pLayerFilter_DestGeom, True, False, False, False, False, False)
                    ' A null or empty destination selection stops the run before the objects to
                    ' modify are selected.
                    If _Ids_TargetGeom Is Nothing OrElse _Ids_TargetGeom.Count = 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Keine Objekte entsprechend Filter ('Layernames of Objects to snap to') gefunden.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("no objects found matching the filter ('Layernames of Objects to snap to').", True, False, True)
                        End If
                        executeFunction = False
                    End If
                End If
                Dim _Ids_ModGeom As ObjectIdCollection = Nothing
                If executeFunction Then
                    ' The type filter limits the selection to LINE and to any type whose name
                    ' contains POLY. Semicolons in the layer filter are turned into commas,
                    ' because that is how AutoCAD selection filters separate several layer
                    ' patterns.
                    Dim _SSet_ModGeom As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor,
                                                                                     "*POLY*,LINE",
                                                                                     pLayerFilter_ObjectsToHandle.Replace(";", ","),
                                                                                     True, False, "")
                    If _SSet_ModGeom IsNot Nothing AndAlso _SSet_ModGeom.GetObjectIds.Length > 0 Then
                        _Ids_ModGeom = New ObjectIdCollection(_SSet_ModGeom.GetObjectIds)
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Keine Objekte entsprechend Filter gefunden ('Layernames of Objects to modify').", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("no objects found matching the filter ('Layernames of Objects to modify').", True, False, True)
                        End If
                        executeFunction = False
                    End If
                End If
                '--- process function ------------------------------------------
                Dim _TargetGeomPnts As New Point3dCollection
                If executeFunction Then
                    'collect all points of the destination geometry
                    For Each Id_Crv As ObjectId In _Ids_TargetGeom
                        If Id_Crv.IsValid AndAlso Not Id_Crv.IsErased Then
                            Dim Crv As Curve = TryCast(TrAct.GetObject(Id_Crv, OpenMode.ForRead), Curve)
                            If Crv IsNot Nothing Then
                                Dim _StrPnts As New Point3dCollection
                                ' For a polyline the stretch points are its vertices in order,
                                ' which lets the later loop treat a stretch point's position as
                                ' the vertex index.
                                Crv.GetStretchPoints(_StrPnts)
                                If _StrPnts IsNot Nothing AndAlso _StrPnts.Count > 0 Then
                                    For Each PntSP As Point3d In _StrPnts
                                        'add point if not already present
                                        If Not _TargetGeomPnts.Contains(PntSP) Then
                                            _TargetGeomPnts.Add(PntSP)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                    ' Curves that yield no stretch points can leave the collection empty even when
                    ' curves were selected; that case also ends the run.
                    If _TargetGeomPnts Is Nothing OrElse Not _TargetGeomPnts.Count > 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcConn.AcSendMessage("Keine Zielpunkte gefunden.", True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("No destiation points found.", True, False, True)
                        End If
                        executeFunction = False
                    End If
                End If
                ' Handles are kept as a list of distinct values, so the final message reports how
                ' many objects changed, while the integer counts every vertex moved.
                Dim _ModObjHandles As New List(Of Long)
                Dim _ModPts_All As Integer = 0
                Dim _ModTypes As String = ""

                If executeFunction Then
                    For Each Id_Crv As ObjectId In _Ids_ModGeom
                        If Id_Crv.IsValid AndAlso Not Id_Crv.IsErased Then
                            Dim Crv As Curve = TryCast(TrAct.GetObject(Id_Crv, OpenMode.ForRead), Curve)
                            If Crv IsNot Nothing Then
                                Dim _StrPntsCrv As New Point3dCollection
                                Crv.GetStretchPoints(_StrPntsCrv)
                                If _StrPntsCrv IsNot Nothing AndAlso _StrPntsCrv.Count > 0 Then
                                    ' The index is raised after every stretch point, matched or
                                    ' not, so it stays equal to the position of the current vertex
                                    ' for SetPointAt.
                                    Dim _idxVtx As Integer = 0
                                    For Each PntSP As Point3d In _StrPntsCrv
                                        'search for first (closest) point in destination geometry
                                        Dim _MatchPntsDist As Point3dCollection = getClosestPoints(PntSP, _TargetGeomPnts, pDistTolerance)
                                        If _MatchPntsDist IsNot Nothing Then
                                            ' Exactly one target within range moves the vertex;
                                            ' two or more only mark it. With tolerance 0.01 and a
                                            ' vertex at (10,5,0), a single target at (10.004,5,0)
                                            ' is taken. If a second target at (10,5.006,0) also
                                            ' lies within range, the curve stays as it is and a
                                            ' marker is placed at (10,5,0). A curve that is also
                                            ' in the destination set matches its own vertex at
                                            ' distance 0.
                                            If _MatchPntsDist.Count = 1 Then
                                                'check if vertex, then set
                                                Dim Pt3d As Point3d = _MatchPntsDist.Item(0)
                                                ' Only X and Y are kept because a lightweight
                                                ' polyline stores 2D vertices; the Z of the target
                                                ' is dropped, while the match itself was tested by
                                                ' 3D distance.
                                                Dim Pnt As New Point2d(Pt3d.X, Pt3d.Y)
                                                ' The match is by exact class name, so Line,
                                                ' Polyline2d and Polyline3d all go to Case Else and
                                                ' are reported instead of changed.
                                                Select Case Crv.GetType.Name
                                                    Case GetType(Polyline).Name
                                                        '---- replace vertex-point
                                                        Dim PLine As Polyline = DirectCast(Crv, Polyline)
                                                        ' The polyline was opened for read, so it is
                                                        ' upgraded on its first edit; later vertices of the
                                                        ' same polyline skip the upgrade.
                                                        If Not PLine.IsWriteEnabled Then PLine.UpgradeOpen()
                                                        PLine.SetPointAt(_idxVtx, Pnt)
                                                        _ModPts_All += 1
                                                        ' Each vertex moved adds one to the point count, but
                                                        ' a polyline's handle is recorded only once.
                                                        If Not _ModObjHandles.Contains(PLine.Handle.Value) Then _ModObjHandles.Add(PLine.Handle.Value)
                                                    Case Else
                                                        Dim _CrvName As String = Crv.GetType.Name
                                                        ' Wrapping in semicolons prevents partial matches.
                                                        ' For example, with "Line;" stored, the check string
                                                        ' becomes ";Line;;". It contains ";Line;", so a
                                                        ' second Line is not added, but it does not contain
                                                        ' ";Polyline2d;", so Polyline2d is appended.
                                                        If Not (";" & _ModTypes & ";").Contains(";" & _CrvName & ";") Then
                                                            _ModTypes &= _CrvName & ";"
                                                        End If
                                                End Select
                                            Else
                                                'create marker
                                                createMarker(TrAct, BTr, PntSP)
                                            End If
                                        End If
                                        ' Advances the vertex index whether or not the point had a
                                        ' match.
                                        _idxVtx += 1
                                    Next
                                End If
                            End If
                        End If
                    Next
                    If _ModTypes.Length > 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            ' The stored list becomes comma-separated for display, so
                            ' "Line;Polyline2d;" is shown as "Line,Polyline2d,".
                            TORTERIOAcConn.AcSendMessage("Objekttypen nicht unterstützt: " & _ModTypes.Replace(";;", ";").Replace(";", ","), True, False, True)
                        Else
                            TORTERIOAcConn.AcSendMessage("Objects not supported: " & _ModTypes.Replace(";;", ";").Replace(";", ","), True, False, True)
                        End If

                    End If
                End If
                '--- End --- 
                If executeFunction Then TrAct.Commit()
                If executeFunction Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        ' Posted only after a commit, reporting distinct modified objects and
                        ' total moved vertices; markers are not counted here.
                        TORTERIOAcConn.AcSendMessage("Objekte geändert / Punkte geändert: " & _ModObjHandles.Count.ToString & " / " & _ModPts_All, True, False, True)
                    Else
                        TORTERIOAcConn.AcSendMessage("Objects modified / points modified: " & _ModObjHandles.Count.ToString & " / " & _ModPts_All, True, False, True)
                    End If

                End If

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex)
                End If
                ' Any exception clears the result, so no commit happens and all edits and markers
                ' of this run are discarded.
                executeFunction = False
            Finally
                'end transaction 2
                If TrAct IsNot Nothing Then
                    ' A transaction disposed without Commit is aborted, which is how every failure
                    ' path undoes its work.
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcadDocLock IsNot Nothing Then
                    ' The lock is released only after the transaction has been ended.
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            executeFunction = False
        End If
    End Function
    ''' <summary>
    ''' Tests every collected point with an inclusive 3D distance check, so a point exactly at the
    ''' tolerance counts as a match. A tolerance of 0 matches only coincident points.
    ''' </summary>
    Private Function getClosestPoints(ByRef Pnt As Point3d, ByRef PntColl As Point3dCollection, Tolerance As Double) As Point3dCollection
        'returns collection with all points closer than distance
        Dim PntCollRet As New Point3dCollection
        For Each PntComp As Point3d In PntColl
            If PntComp.DistanceTo(Pnt) <= Tolerance Then
                PntCollRet.Add(PntComp)
            End If
        Next
        ' An empty result is returned as Nothing rather than an empty collection, which is what
        ' the caller tests for.
        If PntCollRet IsNot Nothing AndAlso PntCollRet.Count = 0 Then
            PntCollRet = Nothing
        End If
        Return PntCollRet
    End Function
    ''' <summary>
    ''' Erstellt einen Marker als Punkt
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="ModSP"></param>
    ''' <param name="Pnt"></param>
    ''' <remarks></remarks>
    Private Sub createMarker(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, Pnt As Point3d)
        ' The DBPoint is appended to model space and registered with the run's transaction, so it
        ' survives only if that transaction is committed. Any failure is ignored and leaves the
        ' run going.
        Try
            Dim DBPt As New DBPoint(Pnt)
            ModSP.AppendEntity(DBPt)
            TrAct.AddNewlyCreatedDBObject(DBPt, True)
        Catch ex As Exception
        End Try
    End Sub
#End Region
    'Function Parameters -----------------------------------------------------------------------------------------------------------------------------------

    <Browsable(True),
    DisplayName("Layernames of Objects to modify"),
    Description("Layer of objects to be modified (wildchar allowed, multiple layers seperated by ';'). " &
                vbCrLf &
                "Layername für Objekte wählen, welche zu editieren sind (Wildchar zulässig, Mehrfachnamen per ';' getrennt)."),
    Category("Function-Details")>
    Public Property LayerFilter_ObjectsToHandle As String
        Get
            Return pLayerFilter_ObjectsToHandle
        End Get
        Set(value As String)
            ' Null or empty input resets the filter to "*"; other input is trimmed, and its
            ' semicolons are turned into commas only when the selection is made.
            If String.IsNullOrEmpty(value) Then
                pLayerFilter_ObjectsToHandle = "*"
            Else
                pLayerFilter_ObjectsToHandle = value.Trim
            End If
        End Set
    End Property
    <Browsable(True),
   DisplayName("Layernames of Objects to snap to"),
   Description("Layer to filter elements to be used to snap to (wildchar allowed, multiple layers seperated by ';'). " &
               vbCrLf &
               "Layername für Objekte wählen, auf welche hingeschoben werden soll (Wildchar zulässig, Mehrfachnamen per ';' getrennt)."),
    Category("Function-Details")>
    Public Property LayerFilter_DestGeom As String
        Get
            Return pLayerFilter_DestGeom
        End Get
        Set(value As String)
            ' Same rule as the other filter: empty becomes "*", anything else is trimmed. Unlike
            ' the other filter, this value is passed to the curve selection helper without the
            ' semicolon-to-comma replacement.
            If String.IsNullOrEmpty(value) Then
                pLayerFilter_DestGeom = "*"
            Else
                pLayerFilter_DestGeom = value.Trim
            End If
        End Set
    End Property
    <Browsable(True),
     DisplayName("Distance max"),
     Description("Vertices closer to points of the destination geometry than this distance will be moved." &
               vbCrLf &
               "Objekte mit Vertizes näher zur Zielgeometrie werden geschoben."),
     Category("Function-Details")>
    Public Property DistTolerancee As Double
        Get
            Return pDistTolerance
        End Get
        Set(value As Double)
            ' A negative value posts a message and keeps the previous tolerance; zero is accepted
            ' and then only exactly coincident points are snapped.
            If value < 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Einstellung für 'Distance max' muss >= 0.0 sein.")
                Else
                    TORTERIOMessaging.MessageAdd2("Value for 'Distance max' has to be >= 0.0")
                End If
            Else
                pDistTolerance = value
            End If
        End Set
    End Property


End Class
