' Finds pairs of curves in model space that run nearly parallel at a very small but non-zero
' distance, and marks each such spot with a block reference. executeFunction selects curves by
' type and layer filter and wraps each one in a myGeomItem. That item splits its curve into
' myGeomSegment pieces: the whole curve for lines, arcs, circles and splines, and exploded parts
' otherwise. Each pair of items whose XY extents come within the outer tolerance is compared
' segment by segment, testing both distance and tangent direction. Each hit inserts a marker
' through createMarker, and all inserts are committed in one transaction only if the whole run
' succeeds.
Imports System
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn


'////////////////////////////////////////////////////////////////////
'
'
#Region "F/////////////////////// msgEditingFunctions_Geometry //////////////////////////"
'
'
'////////////////////////////////////////////////////////////////////

'/****************************************************************/
'/* FindCloseParallels                                           */
'/*                                                              */
'/* Searches for parallel vectors (lines / linesegmennts) which  */
'/* are really close.                                            */
'/* Odd/even if they should frame the same element.              */
'/****************************************************************/
<Serializable()> _
Public Class AcScriptObjects__GeomClean_FindCloseParallels
    Inherits CBoxBase


    ''' <summary>
    ''' Lower bound of the distance window: a segment midpoint closer than this to the other curve
    ''' is treated as lying on it, not as a near double. executeFunction requires it to be no
    ''' greater than pToleranceAsCloseParallel.
    ''' </summary>
    Private pToleranceAsEqual As Double = 0.000001         ' use values equal/less than this to be the same
    ''' <summary>
    ''' Upper bound of the distance window, also used as the slack when comparing extents. With the
    ''' defaults, a midpoint 0.01 from the other curve is reported, while one 0.03 away is not.
    ''' </summary>
    Private pToleranceAsCloseParallel As Double = 0.02     ' use values greater than this to detect problem


    ''' <summary>
    ''' Maximum difference in degrees between two tangent directions, compared with a strict
    ''' less-than on a 0 to 90 scale that ignores direction, for the two curves to count as
    ''' parallel.
    ''' </summary>
    Private pToleranceAngDiffMax180 As Double = 20              ' use values greater than this to detect problem
    Private pLayerFilter As String = "*"                        ' Layer-Filter, allowed 'as is' for bricscad and autocad
    ''' <summary>
    ''' Comma- or semicolon-separated object type names with wildcards. Semicolons are turned into
    ''' commas before the selection is made.
    ''' </summary>
    Private pObjectFilter As String = "*LINE*,ARC,CIRCLE"       ' important for custom entities like dimension-blocks/items.
    Private pLispFilter As String = ""

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Private pMarkerBlockName As String = ""
    Private pMarkerLayerName As String = ""
    Private pMarkerBlScale As Double = 1.0
    Private pMarkerBlAtt1 As String = ""
    ''' <summary>
    ''' Template for the second marker attribute. createMarker replaces %HANDLE1% and %HANDLE2% with
    ''' the hex handles of the two curves. The text is an AutoLISP expression that builds a
    ''' selection set from both handles and makes it the pick-first selection.
    ''' </summary>
    Private pMarkerBlAtt2 As String = "(defun ISHXX()(progn (setq ss nil)(setq ss (ssadd))(setq ss (ssadd (handent ""%HANDLE1%"") ss))(setq ss (ssadd (handent ""%HANDLE2%"") ss))(sssetfirst ss ss)))(ISHXX)"


    ''' <summary>
    ''' Shared plane on which every tangent angle is measured, so that angles from different curves
    ''' and segments are comparable.
    ''' </summary>
    Private Shared myPlane As New Plane

    ''' <summary>
    ''' One piece of a source curve: it keeps the owning item, the piece's midpoint and a lazily
    ''' computed direction angle folded into [0, 180) degrees.
    ''' </summary>
    Private Class myGeomSegment

        Private pSourceItem As myGeomItem = Nothing
        Private pSegGeCurve As Curve3d = Nothing
        Private pSegMidPnt As Point3d = Nothing
        Private pSegMidPntAngle180 As Double
        Private pSegMidPntAngleCalculated As Boolean = False

        ''' <summary>
        ''' Captures the midpoint while Seg is still alive. getSegments disposes exploded pieces
        ''' right after constructing their segments.
        ''' </summary>
        Public Sub New(ByRef SourceItem As myGeomItem, ByRef Seg As Curve)
            pSourceItem = SourceItem
            ' If GetGeCurve throws, pSegGeCurve stays Nothing and construction carries on.
            Try
                pSegGeCurve = Seg.GetGeCurve
            Catch ex As Exception
            End Try

            ' Midpoint in parameter space, not by arc length. For a line it is the geometric
            ' middle. For a circle with parameters 0 to 2π it is the point at π, opposite the
            ' start point.
            pSegMidPnt = Seg.GetPointAtParameter(Seg.StartParam + (Seg.EndParam - Seg.StartParam) * 0.5)

        End Sub


        Friend ReadOnly Property SegMidPnt() As Point3d
            Get
                Return pSegMidPnt
            End Get
        End Property


        ''' <summary>
        ''' Computed once on first access and cached. The derivative is taken from the whole source
        ''' curve at the segment midpoint, not from the segment itself.
        ''' </summary>
        Friend ReadOnly Property SegMidPntAngle180() As Double
            Get
                If pSegMidPntAngleCalculated = False Then
                    pSegMidPntAngle180 = convertAngTo180(pSourceItem.GeomObjDB.GetFirstDerivative(pSegMidPnt).AngleOnPlane(myPlane))
                    pSegMidPntAngleCalculated = True
                End If
                Return pSegMidPntAngle180
            End Get
        End Property

        ''' <summary>
        ''' Returns the pieces used for distance and angle tests. Matching is on the exact runtime
        ''' class name, so a subclass of Line, Arc, Circle or Spline falls through to the explode
        ''' branch.
        ''' </summary>
        Friend Shared Function getSegments(ByRef SourceItem As myGeomItem) As List(Of myGeomSegment)

            ' Assigning the function name gives an empty list that the branches below fill and
            ' that is returned at the end.
            getSegments = New List(Of myGeomSegment)

            Dim myClassName As String = SourceItem.GeomObjDB.GetType.Name

            If myClassName = GetType(Line).Name Then
                'simple simple
                getSegments.Add(New myGeomSegment(SourceItem, SourceItem.GeomObjDB))
                'curve is the same as the segment. no need to create a new Segement. just reference
            ElseIf myClassName = GetType(Arc).Name Then
                'simple, standard, arc
                getSegments.Add(New myGeomSegment(SourceItem, SourceItem.GeomObjDB))
                'curve is the same as the segment. no need to create a new Segement. just reference
            ElseIf myClassName = GetType(Circle).Name Then
                'simple shape
                getSegments.Add(New myGeomSegment(SourceItem, SourceItem.GeomObjDB))
                'curve is the same as the segment. no need to create a new Segement. just reference
            ElseIf myClassName = GetType(Spline).Name Then
                'simple shape
                getSegments.Add(New myGeomSegment(SourceItem, SourceItem.GeomObjDB))
                'curve is the same as the segment. no need to create a new Segement. just reference
            Else
                'all the rest
                'everything else!
                'get cureve of each item
                'possible segments are:-
                '    - polyline              YES split into segments
                '    - polylight             YES split into segments
                '    - rectange              YES split into segments
                '    - 2dPolyline            YES split into segments
                '    - lightweight           YES split into sub curves
                '    - polygon               YES split into segments
                '    - regular polygon       YES split into segments
                '    - trace                 YES split into segments
                '    - q2dPolygon            YES split into segments
                '    - all the rest          YES split into sub curves
                'get all the odd bits

                Dim myCollection As New DBObjectCollection
                ' Explode writes new, non-database entities into the collection; the source curve
                ' is not changed.
                SourceItem.GeomObjDB.Explode(myCollection)
                For Each DbElm As Curve In myCollection
                    ' Skips zero-length pieces, whose midpoint and tangent would carry no
                    ' direction.
                    If DbElm.GetDistanceAtParameter(DbElm.EndParam) > 0 Then
                        getSegments.Add(New myGeomSegment(SourceItem, DbElm))
                    End If
                    'reduce reference to zero
                    DbElm.Dispose()
                Next


            End If

        End Function

        ''' <summary>
        ''' Converts radians to degrees and folds the result into [0, 180), so opposite directions
        ''' give the same value. For example, -π/6 becomes -30 and then 150, and 3π/2 becomes 270
        ''' and then 90.
        ''' </summary>
        Friend Shared Function convertAngTo180(ByVal AngRad As Double) As Double
            'to [0 - PI[
            Dim myAng As Double = ((AngRad / Math.PI) * 180.0)
            Do While myAng < 0.0
                myAng += 180.0
            Loop
            Do While myAng >= 180.0
                myAng -= 180.0
            Loop
            Return myAng
        End Function
    End Class

    ''' <summary>
    ''' Wraps one selected database curve together with its geometry curve, its segment list and its
    ''' XY extents. The extents are read on first use and cached.
    ''' </summary>
    Private Class myGeomItem

        Private pGeomObjDB As Curve = Nothing
        Private pGeomObjGE As Curve3d = Nothing
        Private pGeomExtentsEvaluated As Boolean = False
        ''' <summary>
        ''' Index 0 holds the minimum corner and index 1 the maximum corner of the geometric
        ''' extents.
        ''' </summary>
        Private pGeomExtents(1) As Point3d
        Private pGeomExtentsMinX As Double
        Private pGeomExtentsMinY As Double
        Private pGeomExtentsMaxX As Double
        Private pGeomExtentsMaxY As Double
        Private pGeomSegments As New List(Of myGeomSegment)


        ''' <summary>
        ''' The segments are built in the constructor, so every item has its pieces ready before the
        ''' pairwise loop starts.
        ''' </summary>
        Public Sub New(ByRef Curve As Curve)

            pGeomObjDB = Curve
            ' If the conversion fails, GeomObjGE stays Nothing.
            Try
                pGeomObjGE = Curve.GetGeCurve
            Catch ex As Exception
            End Try

            ' Passes Me so that each segment can later ask this item's curve for its tangent.
            pGeomSegments = myGeomSegment.getSegments(Me)

        End Sub

        Public ReadOnly Property GeomObjDB() As Curve
            Get
                Return pGeomObjDB
            End Get
        End Property

        Public ReadOnly Property GeomObjGE() As Curve3d
            Get
                Return pGeomObjGE
            End Get
        End Property


        Public ReadOnly Property GeomObjSegments() As List(Of myGeomSegment)
            Get
                Return pGeomSegments
            End Get
        End Property


        ''' <summary>
        ''' Each extents getter triggers calcGeomExtents on first use, so the database curve is
        ''' queried at most once per item.
        ''' </summary>
        Public ReadOnly Property GeomExtents() As Point3d()
            Get
                If pGeomExtentsEvaluated = False Then
                    calcGeomExtents()
                End If
                Return pGeomExtents
            End Get
        End Property

        Public ReadOnly Property GeomExtentsMinX() As Double
            Get
                If pGeomExtentsEvaluated = False Then
                    calcGeomExtents()
                End If
                Return pGeomExtentsMinX
            End Get
        End Property

        Public ReadOnly Property GeomExtentsMinY() As Double
            Get
                If pGeomExtentsEvaluated = False Then
                    calcGeomExtents()
                End If
                Return pGeomExtentsMinY
            End Get
        End Property

        Public ReadOnly Property GeomExtentsMaxX() As Double
            Get
                If pGeomExtentsEvaluated = False Then
                    calcGeomExtents()
                End If
                Return pGeomExtentsMaxX
            End Get
        End Property

        Public ReadOnly Property GeomExtentsMaxY() As Double
            Get
                If pGeomExtentsEvaluated = False Then
                    calcGeomExtents()
                End If
                Return pGeomExtentsMaxY
            End Get
        End Property

        ''' <summary>
        ''' Copies the min and max corners and splits out their X and Y values. The flag makes any
        ''' later call a no-op.
        ''' </summary>
        Private Sub calcGeomExtents()
            If pGeomExtentsEvaluated = False Then
                Dim myExtents As Extents3d = pGeomObjDB.GeometricExtents
                pGeomExtents(0) = New Point3d(myExtents.MinPoint.X, myExtents.MinPoint.Y, myExtents.MinPoint.Z)
                pGeomExtents(1) = New Point3d(myExtents.MaxPoint.X, myExtents.MaxPoint.Y, myExtents.MaxPoint.Z)
                pGeomExtentsMinX = pGeomExtents(0).X
                pGeomExtentsMinY = pGeomExtents(0).Y
                pGeomExtentsMaxX = pGeomExtents(1).X
                pGeomExtentsMaxY = pGeomExtents(1).Y
                pGeomExtentsEvaluated = True
            End If
        End Sub

        ''' <summary>
        ''' Symmetric test on the XY bounding boxes grown by Tol. It is a cheap pre-filter: True
        ''' does not mean the curves actually touch.
        ''' </summary>
        Public Function objectExtentsOverlap(ByRef Item2 As myGeomItem, ByVal Tol As Double) As Boolean
            'returns true if objects overlap reaonably (real objects possible not really touching than)

            objectExtentsOverlap = False

            ' Only X and Y are compared, so Z is ignored. The extents count as overlapping when
            ' their gap is at most Tol, so two horizontal lines Tol apart, whose extents have no
            ' height, still overlap.
            If Item2.GeomExtentsMinX <= Me.GeomExtentsMaxX + Tol Then
                'Item 2 starts before me ends
                If Item2.GeomExtentsMaxX >= Me.GeomExtentsMinX - Tol Then
                    'item2 does end after I start
                    'item 2 has overlapping extents in X
                    If Item2.GeomExtentsMinY <= Me.GeomExtentsMaxY + Tol Then
                        'Item 2 starts before me ends
                        If Item2.GeomExtentsMaxY >= Me.GeomExtentsMinY - Tol Then
                            'item2 does end after I start
                            'item 2 has overlapping extents in y
                            objectExtentsOverlap = True
                        End If
                    End If
                End If
            End If

        End Function
    End Class


    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Every user-facing text in this class switches to German when the short language code
            ' starts with "DE"; otherwise it is English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Sprache deutsch
                Return "Suchen/Markieren von Objekten nahe beieinander (nahezu doppelt)"
            Else
                ' Sprache english
                Return "Find/Mark parallel objects close together (close to doubles)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Sprache deutsch
                Return AcScriptItemGroupName & ": " & vbCrLf &
                       "Suchen/Markieren von Objekten nahe beieinander (nahezu doppelt)"
            Else
                ' Sprache english
                Return AcScriptItemGroupName & ": " & vbCrLf &
                       "Find/Mark parallel objects close together (close to doubles)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name is looked up by the numeric language code, and
            ' AcScriptItemDescription prefixes its text with it.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GEOMCLEANUP(LanguageCodeAsInt)
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Sprache deutsch
                Return "Suchen/Markieren von Objekten nahe beieinander (nahezu doppelt)"
            Else
                ' Sprache english
                Return "Find/Mark parallel objects close together (close to doubles)"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myResult As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ' Sprache deutsch
            myResult = "Diese Funktion sucht Elemente gegeben durch Filter (Layer, Objektnamen) und sucht im Modellbereich nach parallel liegenden Objekten mit Mini-Abstand."
            myResult &= vbCrLf & "Diese Objekte werden mittels Block markiert."
        Else
            ' Sprache english
            myResult = "This function searches for objects in model-space which are very close together, objects are defined by object-type as well as layer."
            myResult &= vbCrLf & "These objects are marked with a block."
        End If


        Return myResult

    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get

    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2020-07-06"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-07-06"
        End Get
    End Property


    ''' <summary>
    ''' Nothing here can throw, so it always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        'This is the Function to initialize anything regarding an Assembly and not only an AutoCAD(TM) Document
        Dim myResult As Boolean = False
        Try

            myResult = True
        Catch ex As Exception
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' Returns False when the module is not activated, when a precondition fails, when nothing
    ''' matches the filters, or on any exception. Marker inserts persist only when it returns True.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim myResult As Boolean = True

        ' Without activation, nothing is locked or opened, and only the "not activated" message is
        ' sent.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then

            Dim myDocumentLock As DocumentLock = Nothing
            Dim myTrans As Transaction = Nothing
            Try

                ' The document lock and the transaction are both held for the whole run and
                ' released in Finally, with the transaction disposed before the lock.
                myDocumentLock = AcadDoc.LockDocument
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction
                Dim myModSp As BlockTableRecord = TORTERIOAcTools.getModelSpace(myTrans, AcadDoc.Database)
                ' The marker block is resolved before any geometry work, so a missing block
                ' cancels the run early.
                Dim myBlockNameFull As String = CBoxToolsCAD.findBlockByName(pMarkerBlockName, True, True)
                Dim myObjFilter_check As String
                Dim myLayFilter_check As String

                If String.IsNullOrEmpty(myBlockNameFull) = True Then
                    'block not found
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        'deutsch
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block mit diesem Namen '" & pMarkerBlockName & "' nicht gefunden, Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Block with that name '" & pMarkerBlockName & "' not found, function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                    End If
                    myResult = False
                End If

                'filter condtions
                If myResult = True Then
                    ' Equal tolerances are accepted; an empty window arises only when Tolerance 1
                    ' is larger than Tolerance 2.
                    If pToleranceAsEqual > pToleranceAsCloseParallel Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            'deutsch
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Wert für 'Tolerance 2' muss größer sein als 'Tolerance 1'.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Value for 'Tolerance 2' has to be greater than 'Tolerance 1'.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                        End If
                        myResult = False
                    End If
                End If


                If myResult = True Then

                    'check object filter
                    myObjFilter_check = pObjectFilter.Replace(";", ",")
                    ' The setter already turns an empty value into "*", but a value of only spaces
                    ' is trimmed to "" there, and this line then falls back to "*".
                    If String.IsNullOrWhiteSpace(myObjFilter_check) Then myObjFilter_check = "*"

                    'check layer filter
                    myLayFilter_check = pLayerFilter.Replace(";", ",")
                    If String.IsNullOrWhiteSpace(myLayFilter_check) Then myLayFilter_check = "*"
                End If
                Dim myCurves As New List(Of Curve)
                If myResult = True Then


                    ' 2nd get slection set for the elements
                    Dim myObjSS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, myObjFilter_check, myLayFilter_check, True, False)
                    If myObjSS IsNot Nothing Then
                        If myObjSS.GetObjectIds.Length > 0 Then
                            For Each myObjid As ObjectId In myObjSS.GetObjectIds
                                If myObjid.IsValid = True Then
                                    If myObjid.IsErased = False Then
                                        Dim myEntityTest As Curve = TryCast(myTrans.GetObject(myObjid, OpenMode.ForRead), Curve)
                                        ' A curve whose end parameter is not positive is dropped
                                        ' before it is wrapped.
                                        If myEntityTest IsNot Nothing AndAlso myEntityTest.EndParam > 0.0 Then
                                            myCurves.Add(myEntityTest)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                End If

                'check if more than 1 object is to be checked...
                If myResult = True AndAlso (myCurves Is Nothing OrElse myCurves.Count = 0) Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        'deutsch
                        TORTERIOAcConn.AcSendMessage("Keine Objekte entsprechend Filter gefunden.", True, False)
                    Else
                        TORTERIOAcConn.AcSendMessage("no objects found matching the filter.", True, False)
                    End If
                    myResult = False
                End If

                Dim myItems As New List(Of myGeomItem)
                If myResult = True Then
                    For Each myDbCurve As Curve In myCurves
                        ' Each constructor call computes that curve's segments, exploding
                        ' non-basic types into temporary pieces.
                        myItems.Add(New myGeomItem(myDbCurve))
                    Next
                    If myItems.Count <= 0 Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            'deutsch
                            TORTERIOAcConn.AcSendMessage("Keine Objekte entsprechend Filter gefunden (3).", True, False)
                        Else
                            TORTERIOAcConn.AcSendMessage("no objects found matching the filter (3).", True, False)
                        End If
                        myResult = False
                    End If
                End If

                Dim myAddCount As Integer = 0
                'main function
                If myResult = True Then


                    ' Visits each unordered pair once, with i less than j. Four items give six
                    ' pairs. Only the segments of the later item are measured against the whole
                    ' earlier curve.
                    For myIt01 As Integer = 0 To myItems.Count - 2
                        Dim myItem01 As myGeomItem = myItems(myIt01)
                        For myIt02 As Integer = myIt01 + 1 To myItems.Count - 1
                            Dim myItem02 As myGeomItem = myItems(myIt02)
                            ' The extents test uses the outer tolerance as slack, so curves whose
                            ' boxes are up to that distance apart still go on to the detailed
                            ' check.
                            If myItem02.objectExtentsOverlap(myItem01, pToleranceAsCloseParallel) = True Then
                                If myItem02.GeomObjGE.GetDistanceTo(myItem02.GeomObjGE) <= pToleranceAsCloseParallel Then
                                    'item2 is pretty close to item 1, so go for details of all segements of item2
                                    For Each myItem02segment In myItem02.GeomObjSegments
                                        'search for the min distance of the segment to item 1

                                        'see if the min distance is so close, that it requires a detailed check

                                        'this is step 1 for Item 2
                                        Dim myPnt1stRefItem02 As Point3d = myItem01.GeomObjGE.GetClosestPointTo(myItem02segment.SegMidPnt).Point
                                        Dim myDstItm01Itm02 As Double = myPnt1stRefItem02.DistanceTo(myItem02segment.SegMidPnt)

                                        ' The distance window is inclusive at both ends. With the
                                        ' defaults, 0.0 is skipped as an exact overlap, 0.01
                                        ' passes, and 0.03 is skipped as genuinely separate.
                                        If myDstItm01Itm02 >= pToleranceAsEqual AndAlso myDstItm01Itm02 <= pToleranceAsCloseParallel Then
                                            'this condition makes sure, that the
                                            'point is not exactly at the same place, 
                                            'but somewhere in between, besides the tolerance-level

                                            'now check twice:-

                                            'the order of the point is important
                                            '1 see if the angles of item 1 and 2 are "the same"


                                            'get the angle of item 1 a the position of the point of close-geometry relative to item 1
                                            Dim myAngItm01Ref01 As Double = myGeomSegment.convertAngTo180(myItem01.GeomObjDB.GetFirstDerivative(myPnt1stRefItem02).AngleOnPlane(myPlane))

                                            'get the angles of item 2 in the segment-mid-point
                                            Dim myAngItm02Ref02 As Double = myItem02segment.SegMidPntAngle180

                                            'get the difference of angles
                                            Dim myAngDiffRef01Ref02 As Double = 90.0 - Math.Abs(90.0 - Math.Abs(myAngItm01Ref01 - myAngItm02Ref02))

                                            ' Angles are in degrees in the range [0, 180), so
                                            ' direction does not matter, and the difference wraps
                                            ' around: 1 and 179 are 2 apart. The test is strict:
                                            ' with the default of 20, a difference of exactly 20
                                            ' does not count as parallel.
                                            If myAngDiffRef01Ref02 < pToleranceAngDiffMax180 Then
                                                'angles ok, go to detail check
                                                '2 see if the sides of the "line"-segment is inside of second one between 0 and 1
                                                'if not, its just a question of the segment-endpoint
                                                '("line"/vector are normaly infinte, so always the same...)

                                                'only do the test with the 2nd point, as the 1st one is identical
                                                Dim myTestSegmentSideOk As Boolean = False
                                                ' The parameter of the reference point lets the
                                                ' tangent be sampled just before and just after it.
                                                Dim myParamPnt1stRefItem02 As Double = myItem01.GeomObjDB.GetParameterAtPoint(myPnt1stRefItem02)

                                                ' The side check runs only when the reference point
                                                ' lies more than 0.0001 from both ends of the first
                                                ' curve. A point at an end is accepted directly.
                                                If myPnt1stRefItem02.DistanceTo(myItem01.GeomObjGE.StartPoint) > 0.0001 AndAlso
                                                    myPnt1stRefItem02.DistanceTo(myItem01.GeomObjGE.EndPoint) > 0.0001 Then
                                                    'the found closest point on the object is not identical with the startpoint or endpoint, so do further checks 
                                                    'test if close point is on the "end" of a "segment"-part of an arc/curve...

                                                    'all other cases...
                                                    Dim myAngItm01Ref03a As Double = myGeomSegment.convertAngTo180(myItem01.GeomObjDB.GetFirstDerivative(myItem01.GeomObjDB.GetPointAtParameter(myParamPnt1stRefItem02 - 0.00000002)).AngleOnPlane(myPlane))
                                                    Dim myAngItm01Ref03b As Double = myGeomSegment.convertAngTo180(myItem01.GeomObjDB.GetFirstDerivative(myItem01.GeomObjDB.GetPointAtParameter(myParamPnt1stRefItem02 + 0.00000002)).AngleOnPlane(myPlane))
                                                    Dim myAngItm01Ref03 As Double = (myAngItm01Ref03a + myAngItm01Ref03b) / 2
                                                    ' Averaged and compared with wrap-around, as above:
                                                    ' 1 and 179 average to 0, not 90.
                                                    If Math.Abs(myAngItm01Ref03a - myAngItm01Ref03b) > 90.0 Then myAngItm01Ref03 = (myAngItm01Ref03 + 90.0) Mod 180.0
                                                    ' Same 0 to 90 degree folding as above, now between
                                                    ' the averaged direction of the first curve and the
                                                    ' segment angle.
                                                    Dim myAngDiffRef02Ref03 As Double = 90.0 - Math.Abs(90.0 - Math.Abs(myAngItm01Ref03 - myAngItm02Ref02))
                                                    If myAngDiffRef02Ref03 < pToleranceAngDiffMax180 Then
                                                        'ok, spec point on Item 1 is not beteween the special part of the geometry
                                                        'which means the correct...
                                                        myTestSegmentSideOk = True
                                                    End If

                                                Else
                                                    myTestSegmentSideOk = True
                                                End If

                                                If myTestSegmentSideOk = True Then
                                                    'we now have two test positive for angle and for position

                                                    'create a point in the middle, just to be safe in the end (might not be identical...)
                                                    Dim myMidPnt As New Point3d(((myPnt1stRefItem02.X + myItem02segment.SegMidPnt.X) / 2),
                                                                ((myPnt1stRefItem02.Y + myItem02segment.SegMidPnt.Y) / 2),
                                                                ((myPnt1stRefItem02.Z + myItem02segment.SegMidPnt.Z) / 2))
                                                    ' Object ids of both curves are passed so that their
                                                    ' handles can be written into the marker attributes.
                                                    createMarker(myTrans, myModSp, myMidPnt, myItem01.GeomObjDB.ObjectId, myItem02.GeomObjDB.ObjectId)
                                                    ' Counts each call to createMarker. That method
                                                    ' swallows its own errors, so the count is the
                                                    ' number of attempts.
                                                    myAddCount += 1
                                                End If
                                            End If

                                        End If
                                    Next


                                End If
                            End If
                        Next
                    Next

                End If


                If myResult = True Then
                    ' Committing only on success means that disposing the uncommitted transaction
                    ' in Finally aborts it, which drops any marker inserted during a failed run.
                    myTrans.Commit()
                End If

                If myResult = True Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        'deutsch
                        TORTERIOAcConn.AcSendMessage("Punkte markiert: " & myAddCount.ToString, True, False)
                    Else
                        ' The reported number is the hit count of the pairwise loop, sent to the
                        ' command line.
                        TORTERIOAcConn.AcSendMessage("Points created: " & myAddCount.ToString, True, False)
                    End If
                End If


            Catch ex As Exception
                ' Any exception in the run is reported with its details, and the method then
                ' returns False.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    'deutsch
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
                End If
                myResult = False
            Finally
                If myTrans IsNot Nothing Then myTrans.Dispose()
                If myDocumentLock IsNot Nothing Then myDocumentLock.Dispose()
            End Try
        Else
            'CBOX Mode not activated
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                'deutsch
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading)
            End If
            myResult = False
        End If

        Return myResult
    End Function

    ''' <summary>
    ''' Inserts the marker block at Pnt with rotation 0 and uniform scale pMarkerBlScale, then fills
    ''' up to two attributes. Every exception is caught here, so one failed marker does not stop the
    ''' caller.
    ''' </summary>
    Private Sub createMarker(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByVal Pnt As Point3d, ByRef ObjID1 As ObjectId, ByVal ObjID2 As ObjectId)
        Try
            Dim myBlockAngle As Double = 0
            Dim myBlockScale As New Scale3d(pMarkerBlScale)

            'layer 
            Dim myBlockInsLayerId As ObjectId = ModSP.Database.Clayer
            If String.IsNullOrEmpty(pMarkerLayerName) = False Then
                myBlockInsLayerId = CBoxToolsCAD.createLayer(TrAct, ModSP.Database, pMarkerLayerName)
            End If

            Dim myBlockRefId As ObjectId = CBoxToolsCAD.insertBlockRef(pMarkerBlockName, ModSP, Pnt, myBlockAngle, myBlockScale, myBlockInsLayerId, True, True, ModSP.Database, TrAct)
            If myBlockRefId.IsValid = True Then
                'block inserted positive
                Dim myObjResult As BlockReference = TrAct.GetObject(myBlockRefId, OpenMode.ForRead)
                ' Attributes are filled in collection order. Erased or invalid entries are skipped
                ' without using up a slot.
                If myObjResult.AttributeCollection IsNot Nothing AndAlso myObjResult.AttributeCollection.Count > 0 Then
                    Dim myAttCount As Integer = 0
                    For Each Att As ObjectId In myObjResult.AttributeCollection
                        If Att.IsValid = True AndAlso Att.IsErased = False Then
                            Dim myAttRef As AttributeReference = TrAct.GetObject(Att, OpenMode.ForWrite)
                            Select Case myAttCount
                                Case 0
                                    ' A blank Att1 setting leaves the attribute's existing text
                                    ' unchanged.
                                    If String.IsNullOrWhiteSpace(pMarkerBlAtt1) = False Then
                                        myAttRef.TextString = pMarkerBlAtt1
                                    End If
                                Case 1
                                    If String.IsNullOrWhiteSpace(pMarkerBlAtt2) = False Then
                                        'modify input:-
                                        Dim myHandleString1 As String = Hex(ObjID1.Handle.Value)
                                        Dim myHandleString2 As String = Hex(ObjID2.Handle.Value)
                                        Dim myAtt2Text As String = pMarkerBlAtt2
                                        ' Three spellings of each placeholder are replaced; other
                                        ' mixes of upper and lower case stay as typed.
                                        myAtt2Text = myAtt2Text.Replace("%HANDLE1%", myHandleString1)
                                        myAtt2Text = myAtt2Text.Replace("%Handle1%", myHandleString1)
                                        myAtt2Text = myAtt2Text.Replace("%handle1%", myHandleString1)
                                        myAtt2Text = myAtt2Text.Replace("%HANDLE2%", myHandleString2)
                                        myAtt2Text = myAtt2Text.Replace("%Handle2%", myHandleString2)
                                        myAtt2Text = myAtt2Text.Replace("%handle2%", myHandleString2)
                                        myAttRef.TextString = myAtt2Text
                                    End If
                            End Select
                            myAttCount += 1
                            ' Stops after two filled attributes, so any further attributes keep
                            ' their block defaults.
                            If myAttCount >= 2 Then Exit For
                        End If
                    Next
                End If

            Else
                'block NOT inserted
            End If


        Catch ex As Exception
        End Try
    End Sub

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Layernames of Objects")> _
        <System.ComponentModel.Description("Layer to filter elements to be evalutated (wildchar allowed, multiple layers seperated by ';'). " & vbCrLf & "Layername für Objekte wählen, die zu prüfen sind (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property LayerFilter() As String
        Get
            Return pLayerFilter
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                pLayerFilter = "*"
            Else
                pLayerFilter = Value.Trim
            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Types of Objects")> _
        <System.ComponentModel.Description("Types of elements to be evalutated (DXF-Name) (wildchar allowed, multiple layers seperated by ';'). " & vbCrLf & "Objektarten, die zu prüfen sind (DXF-Name) (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property ObjectFilter() As String
        Get
            Return pObjectFilter
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                pObjectFilter = "*"
            Else
                pObjectFilter = Value.Trim
            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Tolerance 1")> _
        <System.ComponentModel.Description("Objects closer than this distance are seen as equal and not evaluated further. " & vbCrLf & "Objekte mit Abständen kleiner als diese Distanz werden als gleich angesehen und nicht weiter evaluiert.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property ToleranceAsEqual() As Double
        Get
            Return pToleranceAsEqual
        End Get
        Set(ByVal Value As Double)
            If Value < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    'deutsch
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Einstellung für 'Tolerance 1' muss >= 0.0 sein.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Value for 'Tolerance 1' has to be >= 0.0", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading, False, Nothing)
                End If
            Else
                pToleranceAsEqual = Value
            End If

        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Tolerance 2")> _
        <System.ComponentModel.Description("Objects further away than this distance are seen as 'really different' not evaluated further. " & vbCrLf & "Objekte mit Abständen größer als diese Distanz werden als 'wirklich unterschiedlich' angesehen und nicht weiter evaluiert.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property ToleranceAsCloseParallel() As Double
        Get
            Return pToleranceAsCloseParallel
        End Get
        Set(ByVal Value As Double)
            If Value < 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    'deutsch
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Einstellung für 'Tolerance 2' muss >= 0.0 sein.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Value for 'Tolerance 2' has to be >= 0.0", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading, False, Nothing)
                End If
            Else
                pToleranceAsCloseParallel = Value
            End If

        End Set
    End Property


    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Marker Blockname")> _
        <System.ComponentModel.Description("Blockname of block to insert at error position. " & vbCrLf & "Blockname des Blocks, der an Fehlerposition zu setzen ist.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property MarkerBlockName() As String
        Get
            Return pMarkerBlockName
        End Get
        Set(ByVal Value As String)
            pMarkerBlockName = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Marker Layername")> _
        <System.ComponentModel.Description("Name of layer to insert the block at error position. " & vbCrLf & "Layername für den Block, der an Fehlerposition zu setzen ist.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property MarkerLayerName() As String
        Get
            Return pMarkerLayerName
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                pMarkerLayerName = ""
            ElseIf Value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    'deutsch
                    MsgBox("Marker Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Marker Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
                End If
            Else
                pMarkerLayerName = Value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Marker BlockScale")> _
        <System.ComponentModel.Description("Scalefactor for the block. " & vbCrLf & "Skalierungsfaktor für den Block, der an Fehlerposition zu setzen ist.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property MarkerBlScale() As Double
        Get
            Return pMarkerBlScale
        End Get
        Set(ByVal Value As Double)
            If Value <= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    'deutsch
                    MsgBox("Einstellung für 'Marker BlockScale' muss > 0.0 sein.", MsgBoxStyle.OkOnly)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Value for 'Marker BlockScale' has to be > 0.0", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Heading, False, Nothing)
                End If
            Else
                pMarkerBlScale = Value
            End If
        End Set
    End Property


    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Marker Att 1")> _
        <System.ComponentModel.Description("Content Attribute 1. " & vbCrLf & "Inhalt Attribut 1.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property MarkerBlAtt1() As String
        Get
            Return pMarkerBlAtt1
        End Get
        Set(ByVal Value As String)
            pMarkerBlAtt1 = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.DisplayName("Marker Att 2")> _
        <System.ComponentModel.Description("Content Attribute 2. " & vbCrLf & "Inhalt Attribut 2.")> _
        <System.ComponentModel.Category("Function-Details")> _
    Public Property MarkerBlAtt2() As String
        Get
            Return pMarkerBlAtt2
        End Get
        Set(ByVal Value As String)
            pMarkerBlAtt2 = Value.Trim
        End Set
    End Property

End Class

#End Region
