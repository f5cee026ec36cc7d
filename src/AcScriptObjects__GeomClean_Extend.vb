Imports System.ComponentModel
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.CBox.CBoxToolsCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn


''' <summary>
''' Settings are kept in serializable fields. Any language code starting with "DE" selects German
''' text; every other code selects English.
''' </summary>
<Serializable()>
Public Class AcScriptObjects__GeomClean_Extend
    Inherits CBoxBase


    ''' <summary>
    ''' Tolerance is in drawing units. "*" filters match every layer. An empty layer name is only
    ''' valid when existing geometry is modified.
    ''' </summary>
    Private pTolerance As Double = 0.001
    Private pLayerFilter_ObjectsToExtend As String = "*"
    Private pLayerFilter_DestEdges As String = "*"
    Private pNumberOfPasses As Integer = 1
    Private pModifyExistingGeom As Boolean = False
    Private pLayerName_NewGeom As String = ""


    ''' <summary>
    ''' Returns the name of the AutoCAD Script Function
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Unterlängen verlängern"
            Else
                Return "Extend Undershoot"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns a short description of the AutoCAD Script Function
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Unterlängen verlängern"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Extend Undershoot"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the name of the AutoCAD Script Function Group
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is picked by the numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GEOMCLEANUP(LanguageCodeAsInt)
        End Get
    End Property


    ''' <summary>
    ''' Get value for Enabled
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Returns a shortend name for displaying the AcScriptItem
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Unterlängen verlängern"
            Else
                Return "Extend Undershoot"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns the long description of the function to be used for the application (e.g. in PAl or DOK)
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ret As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ret = "Diese Funktion verlängert kurvenartige Elemente (wie Linie, Polylinie), die weniger als der Toleranzwert von einer kreuzenden Grenze entfernt sind."
        Else
            ret = "This function extends curve-like objects (like Line, Polyline) if they are close to a crossing edge (more close than the tolerance value)."
        End If


        Return ret
    End Function


    ''' <summary>
    ''' Returns the introduction date of the function
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-06-21"
        End Get
    End Property


    ''' <summary>
    ''' Returns the last updatedate of the function
    ''' </summary>
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-06-21"
        End Get
    End Property


    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"


    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"


    ''' <summary>
    ''' CBox Function to initialize assemblies on CBox startup. Has to be overloaded to implement specific module assembly
    ''' initialization (required for activation via CBox-Ribbon).
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            'add here specific functions e.g. for connection to third-party systems, initialization of third party APIs, ... 
            '(typical this is needed if the customer has some special assemblies which needed to be initializd)

            ret = True
        Catch ex As Exception
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' CBox Function to EXECUTE the function. Has to be overloaded.
    ''' </summary>
    ''' <param name="AcadDoc">CAD Document</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim ret As Boolean = True

        ' Without activation nothing is locked or opened, and only an error message is added.
        If Me.IsActivated(Reflection.Assembly.GetExecutingAssembly) Then

            Dim ALock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing

            Try

                '--------------check inputs ----------------------
                If ret Then
                    ' The setter already rejects values ≤ 0. The field is also restored by
                    ' serialization, which bypasses the setter, so the range is checked again
                    ' before use.
                    If pTolerance <= 0.0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Ungültiger Toleranzwert, muss > 0.0 sein", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Invalid tolerance value, has to be > 0.0", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        ret = False
                    End If
                End If

                If ret Then
                    ' Without modifying existing geometry, the added pieces need a target layer,
                    ' so an empty name stops the run.
                    If pModifyExistingGeom = False Then
                        'new geometry is used (modification to existing geometry disabled)
                        If String.IsNullOrEmpty(pLayerName_NewGeom) Then
                            'first: check and create layer (if that is not successful --> exit function)
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Kein Layer für neue Geometrie ('Layername new geometry') angegeben, muss aber definiert sein, wenn 'Modify existing Geometry' deaktiviert ist.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("No layername for new geometry defined ('Layername new geometry'), needs to be defined in case 'Modify existing Geometry' is disabled.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                            ret = False
                        End If
                    End If
                End If

                Dim curveToExtend_ObjIDColl As ObjectIdCollection = Nothing
                ' The properties accept ';' between layer names. These are turned into ',', the
                ' separator in AutoCAD wildcard patterns, before selection.
                If ret Then
                    'finally objects to edit
                    curveToExtend_ObjIDColl = TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", pLayerFilter_ObjectsToExtend.Replace(";", ","), True, False, False, False, False, False)
                    ' Nothing and an empty result are treated alike. Each later step runs only
                    ' while ret is still True.
                    If curveToExtend_ObjIDColl Is Nothing OrElse curveToExtend_ObjIDColl.Count = 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine  Elemente zum Bearbeiten gefunden (Elemente lt. Layerfilter)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No objects found to edit (matching to the layerfilter)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        ret = False
                    End If
                End If


                Dim destEdges_objIDColl As ObjectIdCollection = Nothing
                If ret Then
                    destEdges_objIDColl = TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", pLayerFilter_DestEdges.Replace(";", ","), True, False, False, False, False, False)
                    If destEdges_objIDColl Is Nothing OrElse destEdges_objIDColl.Count = 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine  Elemente als Grenzen gefunden (Elemente lt. Layerfilter)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No border objects found (matching to the layerfilter)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        ret = False
                    End If
                End If


                'get curves to extend (exclude closed objects) from the collection of allowed layers (collection includes invisible/locked objects (filtered out when using select set))
                Dim curvesToExtend_DBObjCollection As DBObjectCollection = Nothing

                If ret Then
                    curvesToExtend_DBObjCollection = New DBObjectCollection
                    ' One transaction covers reading, extending and appending. It is committed
                    ' only if every step succeeded; otherwise disposing it in Finally discards all
                    ' changes. The Curve objects collected below are only usable while it is open.
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                    For Each tmpObjID As ObjectId In curveToExtend_ObjIDColl
                        If tmpObjID.IsValid AndAlso Not tmpObjID.IsErased Then
                            Dim tmpCurve As Curve = TryCast(TrAct.GetObject(tmpObjID, OpenMode.ForRead), Curve)
                            If tmpCurve IsNot Nothing Then
                                ' A closed curve has no free end to extend.
                                If tmpCurve.Closed Then
                                    'skip closed objects
                                Else
                                    'check if there is a length
                                    If tmpCurve.GetDistanceAtParameter(tmpCurve.EndParam) > 0.0 Then 'a line with zero length is also not closed -> double check required
                                        curvesToExtend_DBObjCollection.Add(tmpCurve)
                                    Else
                                        'skip objects with zero length
                                    End If
                                End If
                            End If
                        End If
                    Next

                    If curvesToExtend_DBObjCollection.Count = 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine  Elemente zum Bearbeiten gefunden (gefundene Objekte sind alle geschlossen)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No objects found to edit (matching objects are already closed curves)", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        ret = False
                    End If
                End If


                'get border curves from the collection of allowed layers (collection includes invisible/locked objects (filtered out when using select set))
                Dim borderCurves_DBObjCollection As DBObjectCollection = Nothing
                If ret Then
                    borderCurves_DBObjCollection = New DBObjectCollection
                    For Each tmpObjID As ObjectId In destEdges_objIDColl
                        If tmpObjID.IsValid AndAlso Not tmpObjID.IsErased Then
                            Dim tmpCurve As Curve = TryCast(TrAct.GetObject(tmpObjID, OpenMode.ForRead), Curve)
                            If tmpCurve IsNot Nothing Then
                                'keep also closed curves
                                'check if there is a length
                                If tmpCurve.GetDistanceAtParameter(tmpCurve.EndParam) > 0.0 AndAlso tmpCurve.StartPoint.DistanceTo(tmpCurve.EndPoint) > 0.0 Then
                                    borderCurves_DBObjCollection.Add(tmpCurve)
                                Else
                                    'skip objects with zero length
                                End If
                            End If
                        End If
                    Next

                    If borderCurves_DBObjCollection.Count = 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine  gültigen Elemente als Grenzen verwendbar.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No valid objects found to be used as borders.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        ret = False
                    End If
                End If


                Dim NumberOfPasses As Integer = 0
                Dim CntExtended As Integer = 0

                If ret Then

                    ' The document is locked before any write. In Finally the transaction is
                    ' disposed before the lock is released.
                    If ALock Is Nothing Then
                        'lock document for exclusive access
                        ALock = AcadDoc.LockDocument
                    End If

                    NumberOfPasses += 1
                    ' Model space is opened for write because new pieces are appended to it.
                    Dim ModSp As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

                    'nothing selected --> jump directly to (selected) layer for new objects
                    Dim NewLayerID As ObjectId = AcadDoc.Database.Clayer
                    ' In modify mode NewLayerID stays the current layer but is never used, because
                    ' no new entity is created.
                    If pModifyExistingGeom = False Then
                        NewLayerID = createLayer(TrAct, AcadDoc.Database, pLayerName_NewGeom, False)
                    End If

                    ' At most pNumberOfPasses passes run; the default of 1 gives a single pass. A
                    ' pass that changes nothing ends the loop early. Further passes matter because
                    ' extended ends and newly added pieces can create new targets for curves that
                    ' found none before.
                    While NumberOfPasses <= pNumberOfPasses

                        Dim SomethingModified As Boolean = False

                        ' Each curve is handled at its start and then at its end. In modify mode
                        ' the end is read after the start may already have been extended.
                        For Each curve_Modify As Curve In curvesToExtend_DBObjCollection
                            'startpoint
                            Dim SourcePnt As Point3d = curve_Modify.StartPoint
                            'find object to the closest startpoint
                            Dim NearestObject As Curve = findNearestObject(SourcePnt, curve_Modify, borderCurves_DBObjCollection, pTolerance)
                            If (Not NearestObject Is Nothing) Then
                                ' The counter is per extended end, so one curve can add 2.
                                If extendObject(True, curve_Modify, NearestObject, borderCurves_DBObjCollection, TrAct, ModSp, NewLayerID) Then
                                    CntExtended += 1
                                    SomethingModified = True
                                End If
                            End If

                            'endpoint
                            Dim SourcePointEnd As Point3d = curve_Modify.EndPoint
                            'find object to the closest endpoint
                            Dim NearestObjectEnd As Curve = findNearestObject(SourcePointEnd, curve_Modify, borderCurves_DBObjCollection, pTolerance)
                            If (Not NearestObjectEnd Is Nothing) Then
                                If extendObject(False, curve_Modify, NearestObjectEnd, borderCurves_DBObjCollection, TrAct, ModSp, NewLayerID) Then
                                    CntExtended += 1
                                    SomethingModified = True
                                End If
                            End If

                        Next

                        ' The count goes up only when another pass follows, so it tells the
                        ' passes that ran.
                        If SomethingModified = False OrElse NumberOfPasses >= pNumberOfPasses Then
                            Exit While
                        End If

                        NumberOfPasses += 1

                    End While


                End If


                If ret Then
                    TrAct.Commit()
                End If

                'info message
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' Sent even when validation failed; both counters are then 0.
                    TORTERIOAcConn.AcSendMessage("Punkte bereinigt/Durchläufe: " & CntExtended.ToString & "/" & NumberOfPasses.ToString, True, False, True)
                Else
                    TORTERIOAcConn.AcSendMessage("Points modified/passes: " & CntExtended.ToString & "/" & NumberOfPasses.ToString, True, False, True)
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Bereinigung: " & AcScriptItemName_DISPLAY, ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error while GeomCleanup: " & AcScriptItemName_DISPLAY, ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                ret = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If ALock IsNot Nothing Then
                    ALock.Dispose()
                    ALock = Nothing
                End If
            End Try

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            ret = False
        End If


        Return ret
    End Function


    ''' <summary>
    ''' Returns the border curve nearest to SourcePnt within Tol, ignoring SourceEnt itself. The
    ''' ByRef arguments are not reassigned.
    ''' </summary>
    Private Function findNearestObject(ByRef SourcePnt As Point3d, ByRef SourceEnt As Curve, ByRef BorderCurves As DBObjectCollection, ByVal Tol As Double) As Curve
        ' Starting at Tol means only a border closer than the tolerance (strictly less) can be
        ' returned. If none qualifies, Nothing is returned and that end is left alone.
        Dim MinDist As Double = Tol
        Dim NearestCurve As Curve = Nothing

        For Each tmpBound As Curve In BorderCurves
            ' The same curve can match both layer filters (both default to "*"), so the curve
            ' being extended is skipped as its own border by comparing handles.
            If tmpBound.Handle <> SourceEnt.Handle Then
                'get closest distance to Curves
                Dim tmpClosestPntToCurve As Point3d = tmpBound.GetClosestPointTo(SourcePnt, False)
                ' Extend is False, so this is the distance to the curve as drawn, not to its
                ' extension.
                Dim tmpDistance As Double = tmpClosestPntToCurve.DistanceTo(SourcePnt)
                If tmpDistance < MinDist Then
                    MinDist = tmpDistance
                    NearestCurve = tmpBound
                    ' A zero distance cannot be beaten, so the first touching border wins.
                    If tmpDistance = 0 Then
                        'can't be closer to a edge than 0 --> exit loop 
                        Exit For
                    End If
                End If
            End If
        Next

        Return NearestCurve
    End Function

    ''' <summary>
    ''' extension of a object to the given Edge (needs also the collection of possible Borders because a new object might be created -> those needs to be excluded from modification)
    ''' </summary>
    ''' <returns>true if the object has been extended</returns>
    ''' <remarks></remarks>
    Private Function extendObject(ByVal forStartPoint As Boolean, ByRef CurveToExtend As Curve, ByRef CurveDestEdge As Curve, ByRef CurveDestEdgeColl As DBObjectCollection, ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByRef NewLayID As ObjectId) As Boolean
        ' Returns True only when the end was actually extended or a piece was added. Returns False
        ' when there is no intersection, it lies beyond tolerance, or no extension is needed.
        Dim ret As Boolean = True

        ' Intersections are gathered on the extended geometry, so points beyond the current ends
        ' are found. Only the one nearest the chosen end is used below.
        Dim ColPnts As New Point3dCollection
        'intersection with selected edge
        If CurveDestEdgeColl.Contains(CurveDestEdge) Then
            'interescteWidth Extend --> the extension line will be calculated also for found intersection on the extension curve (here are no results, if the edge is the selected edge)
            CurveToExtend.IntersectWith(CurveDestEdge, Intersect.ExtendBoth, ColPnts, IntPtr.Zero, IntPtr.Zero)
        Else
            'regular object to be used as edge --> no intersectWidth extend of the edge
            CurveToExtend.IntersectWith(CurveDestEdge, Intersect.ExtendThis, ColPnts, IntPtr.Zero, IntPtr.Zero)
        End If

        If ColPnts Is Nothing OrElse ColPnts.Count = 0 Then
            'No intersection found (edge -> element lays finally offside
            ret = False
        Else

            'test all intersectins found (on extended edge lines) to find the closest point to the start/endpoint
            Dim MinDist As Double = Double.MaxValue
            Dim MinDistPnt As Point3d = New Point3d
            Dim ExtendPnt As Point3d = New Point3d
            If forStartPoint Then
                ExtendPnt = CurveToExtend.StartPoint
            Else
                ExtendPnt = CurveToExtend.EndPoint
            End If

            ' MinDist starts at Double.MaxValue, so the first point always replaces the default
            ' MinDistPnt.
            For Each tmpFoundPnt As Point3d In ColPnts
                Dim tmpDist As Double = ExtendPnt.DistanceTo(tmpFoundPnt) 'distance from start-/endpoint 
                If tmpDist < MinDist Then
                    MinDist = tmpDist
                    MinDistPnt = tmpFoundPnt
                    'optimal distance found
                    If MinDist = 0 Then
                        Exit For
                    End If
                End If
            Next

            ' The nearest intersection must lie within tolerance of the chosen end, measured along
            ' the extension. findNearestObject measured the shortest distance to the edge instead,
            ' so oblique approaches can fail here: an end 0.0008 from an edge, meeting it at 30°,
            ' needs 0.0008 / sin(30°) = 0.0016 of extension, which exceeds the default tolerance
            ' of 0.001.
            If MinDist <= pTolerance Then
                'extend obiect up to the found intersection point
                'find the nearest point on the curve itself (check if the point has already been reached (no extension required); if so abort)
                Dim PntOnObjToModify As Point3d = CurveToExtend.GetClosestPointTo(MinDistPnt, False)
                ' If the intersection already lies on the unextended curve (the end touches or
                ' crosses the edge), nothing is changed. Returning False here keeps such ends out
                ' of the count and out of SomethingModified, which is what lets the pass loop end.
                If PntOnObjToModify.DistanceTo(MinDistPnt) <= 0.0000001 Then
                    'no extension required
                    ret = False
                Else
                    If pModifyExistingGeom Then
                        'modify existing geometry
                        'need to modify
                        If CurveToExtend.IsWriteEnabled = False Then
                            ' Curves were opened ForRead during collection, so write access is
                            ' obtained before Extend.
                            CurveToExtend.UpgradeOpen()
                        End If

                        CurveToExtend.Extend(forStartPoint, MinDistPnt)

                    Else
                        'create new geometry (create new object with the extension only)
                        Dim tmpCurveDupl As Curve = CurveToExtend.Clone
                        ' Both original ends are saved before Extend moves one of them. The saved
                        ' point is where the duplicate is later split to isolate the added piece.
                        Dim tmpStartPnt As Point3d = tmpCurveDupl.StartPoint
                        Dim tmpEndPnt As Point3d = tmpCurveDupl.EndPoint

                        Try

                            tmpCurveDupl.Extend(forStartPoint, MinDistPnt)

                            'make a dummy split cut to take a snap (we just want the newly created part)
                            Dim PointColl As New Point3dCollection
                            Dim NewCurve As Curve = Nothing
                            If forStartPoint Then
                                PointColl.Add(tmpStartPnt)
                                ' Split at the old start point, piece 0 runs from the new start to
                                ' the old start, which is exactly the added segment.
                                Dim SplitCurves As DBObjectCollection = tmpCurveDupl.GetSplitCurves(PointColl)
                                NewCurve = SplitCurves(0)
                                SplitCurves(1).Dispose()
                            Else
                                PointColl.Add(tmpEndPnt)
                                ' Split at the old end point, piece 1 is the added part. For
                                ' example, a line (0,0)-(10,0) extended to (10.0005,0) and split
                                ' at (10,0) gives (0,0)-(10,0) and (10,0)-(10.0005,0).
                                Dim SplitCurves As DBObjectCollection = tmpCurveDupl.GetSplitCurves(PointColl)
                                NewCurve = SplitCurves(1)
                                SplitCurves(0).Dispose()
                            End If

                            If NewCurve IsNot Nothing Then
                                ' Without a valid layer id, the piece keeps the layer of the
                                ' cloned source curve.
                                If NewLayID.IsValid Then
                                    NewCurve.LayerId = NewLayID
                                End If

                                ' The new piece is stored in model space and registered with the
                                ' transaction, so it exists only if the transaction is committed.
                                ' It is then added to the border collection, so later curves in
                                ' this or a later pass can extend onto it.
                                ModSp.AppendEntity(NewCurve)
                                TrAct.AddNewlyCreatedDBObject(NewCurve, True)

                                'update/append also the CurveColl for random address until re-initialized
                                CurveDestEdgeColl.Add(NewCurve)
                            End If

                        Catch tmpEx As Exception
                            ' A failure is only reported with both handles in hex. The method
                            ' returns False and the remaining curves are still processed.
                            TORTERIOMessaging.MessageAdd2("Error extending object &h" & Hex(CurveToExtend.Handle.Value) & " to edge &h" & Hex(CurveDestEdge.Handle.Value), Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            ret = False
                        Finally
                            ' The duplicate never enters the database, so it is disposed here.
                            tmpCurveDupl.Dispose()
                        End Try

                    End If
                End If

            Else
                ret = False
            End If
        End If

        Return ret
    End Function

#Region "Public Parameters (for editing via PAL)"

    <Browsable(True)>
    <DisplayName("Layernames Objects to edit")>
    <Description("Layer to filter elements to be extended (wildchar allowed, multiple layers seperated by ';'). " & vbNewLine &
                 "Layername für Objekte wählen, die zu verlängern sind (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")>
    <Category("Function-Details")>
    Public Property BorderLayerFilter As String
        Get
            Return pLayerFilter_ObjectsToExtend
        End Get
        Set(ByVal value As String)
            ' This property sets the filter for the curves to extend. An empty value falls back to
            ' "*".
            If String.IsNullOrEmpty(value) Then
                pLayerFilter_ObjectsToExtend = "*"
            Else
                pLayerFilter_ObjectsToExtend = value.Trim()
            End If
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Layernames of Edges")>
    <Description("Layer to filter elements used as edges/to extend to (wildchar allowed, multiple layers seperated by ';'). " & vbNewLine &
                 "Layername für Objekte wählen, die als Kanten für die Verlängerung dienen sollen (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")>
    <Category("Function-Details")>
    Public Property EdgesLayerFilter As String
        Get
            Return pLayerFilter_DestEdges
        End Get
        Set(ByVal value As String)
            ' An empty value falls back to "*", so every layer supplies edges.
            If String.IsNullOrEmpty(value) Then
                pLayerFilter_DestEdges = "*"
            Else
                pLayerFilter_DestEdges = value.Trim()
            End If
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Modify existing Geometry")>
    <Description("Defines if the existing geometry should be modified/extended or a new object should be created on the layer 'Layername new geometry'. " & vbNewLine &
                 "Gibt an, ob die bestehende Geometrie modifiziert/gedehnt werden soll oder ein neues Objekt (mit der gesamtem Länge) auf dem Layer 'Layername new geometry' zu erstellen ist.")>
    <Category("Function-Details")>
    Public Property ModifyExistingGeom As Boolean
        Get
            Return pModifyExistingGeom
        End Get
        Set(ByVal value As Boolean)
            pModifyExistingGeom = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Layername new geometry")>
    <Description("Layer to be used for new geometry (if 'Modify existing Geometry' is set to false). " & vbNewLine &
                 "Layer auf welchem neue Geometrie zu erstellen ist (wenn 'Modify existing Geometry' auf False eingestellt ist).")>
    <Category("Function-Details")>
    Public Property LayerName_NewGeom As String
        Get
            Return pLayerName_NewGeom
        End Get
        Set(ByVal value As String)
            ' A name with disallowed characters is rejected with a message box, and the previous
            ' name is kept.
            If String.IsNullOrEmpty(value) Then
                pLayerName_NewGeom = ""
            Else
                If value.Trim.IndexOfAny(CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgBox("Layername 'Dest Layername' enthält ungültige Zeichen (unzulässig: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                    Else
                        MsgBox("Layername 'Dest Layername' contains invalid characters (not allowed: '" & CBoxConstants.DisallowedCharForNAMES & "').")
                    End If
                Else
                    pLayerName_NewGeom = value.Trim
                End If
            End If
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Tolerance")>
    <Description("Tolerance distance to find edge object. " & vbNewLine &
                 "Toleranz innerhalb derer zu verlängern ist.")>
    <Category("Function-Details")>
    Public Property ExtendTolerance As Double
        Get
            Return pTolerance
        End Get
        Set(ByVal value As Double)
            ' A value ≤ 0 is rejected with a message, and the previous tolerance stays in effect.
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Einstellung für Toleranz muss > 0.0 sein.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Value for tolerance has to be > 0.0", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
            Else
                pTolerance = value
            End If
        End Set
    End Property

#End Region



End Class
