' Lets the user pick lightweight or 2D polylines one after another and adds a circle or arc that
' fits each one's vertices, placed in the same owner with the same entity properties, while
' leaving the polyline itself in place. executeFunction locks the document and runs a selection
' loop with one transaction per pick. It sends each polyline to convertToArcCircle, which
' estimates a center and radius, checks every vertex against the tolerance, and chooses between a
' circle and an arc. The field pTolerance, set through ExtendTolerance, is shared by the fit
' check, the closure test and the arc orientation test. The remaining members supply German or
' English names and descriptions.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports CBoxToolsCAD
Imports System.ComponentModel
Imports System.Reflection
<System.Serializable>
Public Class AcScriptObjects__GeomClean_SegmentedCurveToCurve
    Inherits CBoxBase







#Region "Base-Item-Properties"


    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' German text is returned when the short language code starts with DE, in any case;
            ' every other code gets English. The same test picks the message language throughout
            ' the class.
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return "Polyline segmentiert konvertieren zu Bogen/Kreis (manuell)"
            Else
                Return "Polyline segmented convert to arc/circle (manual)"
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return String.Concat(AcScriptItemGroupName, ": ", vbCrLf, "Polyline segmentiert konvertieren zu Bogen/Kreis (manuell)")
            Else
                Return String.Concat(AcScriptItemGroupName, ": ", vbCrLf, "Polyline segmented convert to arc/circle (manual)")
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxConstants.CBoxGroupName_GEOMCLEANUP(LanguageCodeAsInt)
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                Return "Polyline segmentiert konvertieren zu Bogen/Kreis (manuell)"
            Else
                Return "Polyline segmented convert to arc/circle (manual)"
            End If
        End Get
    End Property


    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim DescrTex As String = ""
        If LanguageCodeShort.ToUpper().StartsWith("DE") Then
            DescrTex = "Diese Funktion konvertiert segmentierte Polylinien zu Bogen oder Kreis."
            DescrTex &= vbCrLf & "Konvertierung findet nur dann statt, wenn die Punkte der Polylinie auch tatsächlich einen Bogen oder Kreis ergeben könne durch Prüfung, wie weit die einzelnen Polylinienvertizes vom Radius abweichen."
        Else
            DescrTex = "This function converts segmented polylines to arcs or circles."
            DescrTex &= vbCrLf & "The polyline will only be converted if the vertices of the polyline are convertible by a check, that the vertices are close enough to the radius."
        End If
        Return DescrTex
    End Function


    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2020-12-08"
        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-12-08"
        End Get
    End Property

#End Region ' Info-Properties

#Region "Init-Assembly"


    ''' <summary>
    ''' No setup is needed, so the function always reports success.
    ''' </summary>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = True
        Catch ex As Exception

        End Try
        Return bRet
    End Function

#End Region ' Init-Assembly

#Region "Execute-Function"


    Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim bRet As Boolean = True
        Dim docLock As DocumentLock = Nothing
        Dim trAct As Transaction = Nothing
        Try

            If bRet Then
                ' The setter already refuses values of zero or below, so this guards the field's
                ' value before any document lock or transaction is taken.
                If pTolerance <= 0.0 Then
                    If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                        Call MessageAdd2("Ungültiger Toleranzwert, muss > 0.0 sein", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                    Else
                        Call MessageAdd2("Invalid tolerance value, has to be > 0.0", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                    End If
                    bRet = False
                End If
            End If

            If bRet Then
                docLock = AcadDoc.LockDocument
                ' Each pass opens its own transaction, so every converted polyline is committed
                ' separately. An empty selection, an unsupported type or a failed fit ends the
                ' loop.
                While True
                    trAct = AcadDoc.TransactionManager.StartTransaction()
                    Dim MsgTex As String
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MsgTex = "Polylinie wählen: "
                    Else
                        MsgTex = "Select Polyline: "
                    End If

                    Dim allowedDBObjTyps() As String = {"AcDbPolyline", "AcDb2dPolyline"}
                    ' Only the two listed polyline classes are offered, and the object is opened
                    ' for read because the source is never modified.
                    Dim dbObj As DBObject = selectSingle_byGeomName(trAct, AcadDoc, MsgTex, allowedDBObjTyps, OpenMode.ForRead, True)
                    If dbObj Is Nothing Then
                        Exit While
                    End If

                    Dim newGeom As Entity = Nothing
                    Dim typName As String = dbObj.GetType.Name
                    ' Dispatch is by runtime type name. Polyline and Polyline2d both reach the
                    ' same Curve-based conversion.
                    Select Case typName
                        Case GetType(Polyline).Name
                            Dim pl As Polyline = dbObj
                            newGeom = convertToArcCircle(trAct, pl)
                        Case GetType(Polyline2d).Name
                            Dim pl2d As Polyline2d = dbObj
                            newGeom = convertToArcCircle(trAct, pl2d)
                        Case Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                Call MessageAdd2("Kein gültiges Élement für Konvertierung zu Bogen/Kreis: '" & newGeom.GetType.Name & "'", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                            Else
                                Call MessageAdd2("Not a valid object type to convert segmented polyline to arc/circle: '" & newGeom.GetType.Name & "'", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                            End If
                            bRet = False
                    End Select

                    ' A Nothing result means the polyline had too few vertices or failed the fit.
                    ' The loop then ends without committing, and the Finally block disposes the
                    ' open transaction.
                    If bRet AndAlso Not newGeom Is Nothing Then
                        Dim ocrSrc As Entity = dbObj
                        ' Copies layer, color and the other common entity settings from the
                        ' source. The new entity is then appended to the block table record that
                        ' owns the source, such as model space.
                        newGeom.SetPropertiesFrom(ocrSrc)
                        Dim blkRec As BlockTableRecord = trAct.GetObject(ocrSrc.OwnerId, OpenMode.ForWrite)
                        blkRec.AppendEntity(newGeom)
                        trAct.AddNewlyCreatedDBObject(newGeom, True)
                        trAct.Commit()
                        ' Clearing the reference after the commit means the Finally block only
                        ' disposes a transaction that was left open when the loop ended.
                        trAct = Nothing
                    Else
                        Exit While
                    End If
                End While
            End If

        Catch ex As System.Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call MessageAdd2("Fehler bei Konvertierung segmentierte Polylinie zu Bogen/Kreis: " & AcScriptItemName_DISPLAY, ex, MsgTypes.Error_MessageBox, False, Nothing)
            Else
                Call MessageAdd2("Error while converting segmented polyline to arc/circle: " & AcScriptItemName_DISPLAY, ex, MsgTypes.Error_MessageBox, False, Nothing)
            End If
            bRet = False
        Finally
            If Not trAct Is Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
            If Not docLock Is Nothing Then
                docLock.Dispose()
                docLock = Nothing
            End If
        End Try
        Return bRet
    End Function

#End Region ' Execute-Function



    ''' <summary>
    ''' Returns a new, not yet database-resident Circle or Arc, or Nothing when there are fewer than
    ''' three stretch points or any vertex lies off the fitted radius.
    ''' </summary>
    Private Function convertToArcCircle(ByRef TrAct As Transaction, ByRef PL As Curve) As Entity
        Dim Geom As Entity = Nothing
        ' The stretch points of these polylines are their vertices. The sums below give the
        ' average point, which is used as the fallback center.
        Dim coll As New Point3dCollection
        Call PL.GetStretchPoints(coll)
        If Not coll Is Nothing AndAlso coll.Count > 2 Then
            Dim X As Double = 0.0
            Dim Y As Double = 0.0
            Dim Z As Double = 0.0
            For Each pt As Point3d In coll
                X += pt.X
                Y += pt.Y
                Z += pt.Z
            Next
            ' The center is the circumcenter of the first vertex and the vertices a third and two
            ' thirds along, so it also holds for an open polyline along part of a circle, where
            ' the average of the vertices lies off the center. The radius is the mean distance to
            ' it. For example, (1,0), (0,1), (-1,0) and (0,-1) give center (0,0) and radius 1.
            ' Z is the average; so are X and Y where those three vertices lie on one line.
            Dim ptCenter As New Point3d(X / coll.Count, Y / coll.Count, Z / coll.Count)
            ' Integer division picks the vertices. With 4 points, indices 1 and 2 are used; with
            ' 10 points, indices 3 and 6.
            Dim vecB As Vector3d = coll(0).GetVectorTo(coll(coll.Count \ 3)), vecC As Vector3d = coll(0).GetVectorTo(coll((2 * coll.Count) \ 3))
            ' Det is zero when the two vectors are parallel. The center is solved in the XY plane
            ' only, relative to the first vertex. For (1,0), (0,1), (-1,0): vecB=(-1,1),
            ' vecC=(-2,0), Det=4, giving X=1+(0-4)/4=0 and Y=0+(-4+4)/4=0.
            Dim Det As Double = 2.0 * (vecB.X * vecC.Y - vecB.Y * vecC.X)
            If Det <> 0.0 Then ptCenter = New Point3d(coll(0).X + (vecC.Y * (vecB.X ^ 2 + vecB.Y ^ 2) - vecB.Y * (vecC.X ^ 2 + vecC.Y ^ 2)) / Det,
                                                      coll(0).Y + (vecB.X * (vecC.X ^ 2 + vecC.Y ^ 2) - vecC.X * (vecB.X ^ 2 + vecB.Y ^ 2)) / Det, ptCenter.Z)
            Dim avgRadius As Double = 0.0
            For Each pt As Point3d In coll
                avgRadius += ptCenter.DistanceTo(pt)
            Next
            avgRadius = avgRadius / coll.Count
            Dim bOK As Boolean = True
            For Each pt As Point3d In coll
                ' Every vertex must lie within the tolerance of the mean radius. The first vertex
                ' outside it stops the check and prints a message, and Geom stays Nothing.
                If Math.Abs(avgRadius - ptCenter.DistanceTo(pt)) > Me.pTolerance Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call AcSendMessage("Punkte der Polylinie nicht auf einem Bogen/Kreis (außer Toleranz)", True, False, True)
                    Else
                        Call AcSendMessage("Vertizes of polyline not on arc/circle (outside tolerance)", True, False, True)
                    End If
                    bOK = False
                    Exit For
                End If
            Next
            If bOK Then
                Dim bTotal As Boolean
                ' An open polyline whose start and end points lie closer than the tolerance is
                ' also treated as a full circle.
                If PL.Closed = False Then
                    bTotal = PL.StartPoint.DistanceTo(PL.EndPoint) < Me.pTolerance
                Else
                    bTotal = True
                End If
                If bTotal Then
                    ' The circle and arc are always built with the world Z axis as their normal.
                    Geom = New Circle(ptCenter, Vector3d.ZAxis, avgRadius)
                Else
                    ' A default Plane is the world XY plane, so each angle is the direction of
                    ' start or end seen from the center, from 0 up to 2π.
                    Dim Ang1 As Double = ptCenter.GetVectorTo(PL.StartPoint).Convert2d(New Plane).Angle
                    Dim Ang2 As Double = ptCenter.GetVectorTo(PL.EndPoint).Convert2d(New Plane).Angle
                    ' An arc runs counterclockwise from its start angle to its end angle. Center
                    ' (0,0), start (1,0) and end (0,1) give 0 to π/2, the short quarter.
                    Dim arcGeom As Arc = New Arc(ptCenter, Vector3d.ZAxis, avgRadius, Ang1, Ang2)
                    ' CInt rounds half to even, so 5 points give index 2 and 7 points give index
                    ' 4. The middle vertex shows which side of the circle the polyline actually
                    ' covers.
                    Dim ClosePt As Point3d = arcGeom.GetClosestPointTo(coll(CInt(coll.Count / 2)), False)
                    ' If the polyline ran from (1,0) through (0,-1) and (-1,0) to (0,1), its
                    ' middle vertex lies far from the quarter arc. Swapping the angles then gives
                    ' π/2 to 0, the three-quarter arc.
                    If coll(CInt(coll.Count / 2)).DistanceTo(ClosePt) > 2.0 * Me.pTolerance Then
                        'start- and end-angle have to be swapped to get startPoint and endPointCorrect
                        arcGeom.Dispose()
                        arcGeom = New Arc(ptCenter, Vector3d.ZAxis, avgRadius, Ang2, Ang1)
                    End If
                    Geom = arcGeom
                End If
            End If
        End If
        Return Geom
    End Function


#Region "needed function-properties"

#Region "Extend"
#End Region ' Extend

#Region "Tolerance"
    ''' <summary>
    ''' Default is 0.001 drawing units. It is used as the radius deviation limit, as the closure
    ''' gap, and doubled as the limit for the arc side test.
    ''' </summary>
    Private pTolerance As Double = 0.001

    ''' <summary>
    ''' The attributes expose the tolerance in a property grid under "Function-Details".
    ''' </summary>
    <Browsable(True),
     DisplayName("Tolerance"),
     Description("Tolerance/deviation to radius. " & vbCrLf &
                 "Toleranz/Abweichung zu Radius."),
     Category("Function-Details")>
    Public Property ExtendTolerance() As Double
        Get
            Return pTolerance
        End Get
        Set(value As Double)
            ' A value of zero or below only raises a message box and keeps the previous tolerance,
            ' so pTolerance stays positive through this setter.
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper().StartsWith("DE") Then
                    Call MessageAdd2("Einstellung für Toleranz muss > 0.0 sein.", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                Else
                    Call MessageAdd2("Value for tolerance has to be > 0.0", Nothing, MsgTypes.Error_MessageBox, False, Nothing)
                End If
            Else
                pTolerance = value
            End If
        End Set
    End Property
#End Region ' Tolerance

#End Region ' needed function-properties

End Class
