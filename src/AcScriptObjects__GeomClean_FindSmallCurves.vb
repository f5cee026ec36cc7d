' Finds curves in model space whose length, or for exploded objects any segment length, is at most
' a configured distance, and inserts a marker block at each hit. executeFunction checks
' activation, locks the document and opens a transaction. It builds a selection from the
' object-type and layer filters, keeps the Curve entities, measures each one by its exact type and
' calls createMarker for every short curve or segment. It commits only if every step succeeded.
' createMarker places the configured block on the marker layer and fills its first two attributes,
' the second with the source object's handle put into a template. The browsable properties supply
' filters, threshold and marker settings and validate them in their setters.
Imports System.ComponentModel
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Marked Serializable, so an instance, including the setting values held in its private fields,
''' can be serialized by the runtime formatters.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects__GeomClean_FindSmallCurves
    Inherits CBoxBase

#Region "Constructor/Destructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "INTERFACES"
    ''' <summary>
    ''' Each text property picks German when LanguageCodeShort starts with "DE" in any letter case,
    ''' such as "de" or "De", and English otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return ("Suchen/Markieren von Objekten kurzer Länge")
            Else
                Return ("Find/Mark objects with small length")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the group name, a colon, a line break and the short title.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return (Me.AcScriptItemGroupName & ": " & vbCrLf & "Suchen/Markieren von Objekten kurzer Länge")
            Else
                Return (Me.AcScriptItemGroupName & ": " & vbCrLf & "Find/Mark objects with small length")
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' Indexes a localized group-name table with the integer language code.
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
                Return ("Suchen/Markieren von Objekten kurzer Länge")
            Else
                Return ("Find/Mark objects with small length")
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Builds two lines joined by vbCrLf; the second states that hits are marked by a block.
        Dim tmpStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpStr = "Diese Funktion sucht Elemente im Modellbereich gegeben durch Filter (Layer, Objektnamen) welche selbst kurz sind oder im Zuge von Polylinien kurze Segmente enhalten."
            tmpStr &= vbCrLf & "Diese Objekte werden mittels Block markiert."
        Else
            tmpStr = "This function searches for objects in model-space small or in case of polylines contain small segments, objects are defined by object-type as well as layer."
            tmpStr &= vbCrLf & "These objects are marked with a block."
        End If
        Return tmpStr
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*" ' * = all, (comma separated list)
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2020-07-15"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-07-15"
        End Get
    End Property

    ''' <summary>
    ''' This name appears in the message that executeFunction shows when the module is not
    ''' activated.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return "CBox_Advanced"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return "5930"
        End Get
    End Property

    ''' <summary>
    ''' The Try body only sets the flag, so the result is always True and Path is not used.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim tmpBool As Boolean = False
        Try

            tmpBool = True
        Catch ex As Exception

        End Try
        Return tmpBool
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim tmpBool As Boolean = True
        ' Activation is checked against the executing assembly before anything is locked, so an
        ' inactive module returns False without touching the drawing.
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            ' continue
        Else
            ' function is NOT activated, get out
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            Return False
        End If

        ' Both resources start as Nothing and are assigned inside the Try, so a failure in
        ' LockDocument or StartTransaction is handled by the Catch below like any other error.
        ' Finally disposes the transaction before the lock.
        Dim AcadDocLock As DocumentLock = Nothing, AcTransaction As Transaction = Nothing
        Try

            ' The lock is taken before the transaction so that model space can be opened for write
            ' and modified while the document is locked.
            AcadDocLock = AcadDoc.LockDocument()
            AcTransaction = AcadDoc.Database.TransactionManager.StartTransaction()

            ' Model space is opened for write up front because createMarker appends block
            ' references to it.
            Dim modSP As BlockTableRecord = TORTERIOAcTools.getModelSpace(AcTransaction, AcadDoc.Database, OpenMode.ForWrite)
            ' An empty result means there is no marker block to insert. That sets tmpBool to
            ' False, which skips selection, measurement and commit but still reaches Finally.
            Dim tmpStr As String = CBoxToolsCAD.findBlockByName(pMarkerBlockName, True, True)
            If String.IsNullOrEmpty(tmpStr) Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Block mit diesem Namen '" & pMarkerBlockName & "' nicht gefunden, Funktion abgebrochen.")
                Else
                    TORTERIOMessaging.MessageAdd2("Block with that name '" & pMarkerBlockName & "' not found, function cancelled.")
                End If
                tmpBool = False
            End If
            ' Example: "LINE;ARC" becomes "LINE,ARC". A whitespace-only value, which the setters
            ' trim to "", becomes "*" just below so every type or layer matches.
            Dim tmpObjFilter As String = pObjectFilter.Replace(";", ",") ' do not allow both "," and ";" - will lead to problem when reading exported entries...
            If String.IsNullOrWhiteSpace(tmpObjFilter) Then tmpObjFilter = "*"
            Dim tmpLayFilter As String = pLayerFilter.Replace(";", ",") ' do not allow both "," and ";" - will lead to problem when reading exported entries...
            If String.IsNullOrWhiteSpace(tmpLayFilter) Then tmpLayFilter = "*"

            ' make a selection set of Polylines
            Dim curvesAll As New List(Of Curve)
            If tmpBool Then
                ' does not allow filer on the relevant components at this time
                Dim AcSelectionSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, tmpObjFilter, tmpLayFilter, True)
                ' get curve ids
                If AcSelectionSet IsNot Nothing AndAlso AcSelectionSet.GetObjectIds.Length > 0 Then
                    ' Each id is opened read-only inside the run's transaction; only valid,
                    ' non-erased ids are considered.
                    For Each objID As ObjectId In AcSelectionSet.GetObjectIds()
                        If objID.IsValid AndAlso Not objID.IsErased Then
                            Dim tmpC As Curve = TryCast(AcTransaction.GetObject(objID, OpenMode.ForRead), Curve)
                            ' TryCast drops anything that is not a Curve. Curves whose
                            ' parameter range ends below 0 are skipped as well; a zero-length
                            ' line ends at 0 and is kept, so it is marked below.
                            If tmpC IsNot Nothing AndAlso tmpC.EndParam >= 0 Then curvesAll.Add(tmpC)
                        End If
                    Next
                End If
            End If

            ' all curve ids in curvesAll
            If tmpBool AndAlso (curvesAll Is Nothing OrElse curvesAll.Count = 0) Then
                ' Reached only when the block exists but no Curve passed the checks. The message
                ' goes to the command line, and tmpBool set to False prevents the commit.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcConn.AcSendMessage("Keine Objekte entsprechend Filter gefunden.", True)
                Else
                    TORTERIOAcConn.AcSendMessage("no objects found matching the filter.", True)
                End If
                tmpBool = False
            End If

            ' Counts markers, not objects: an exploded polyline with three short segments adds
            ' three.
            Dim tmpNumMark As Integer = 0

            If tmpBool Then
                For Each tmpCurve As Curve In curvesAll
                    ' Dispatch compares exact runtime type names. Only entities whose class is
                    ' exactly Line, Arc, Circle or Spline use the first four branches; every other
                    ' Curve, such as a polyline, goes to the explode branch.
                    Dim sType As String = tmpCurve.GetType().Name
                    If sType = GetType(Line).Name Then
                        Dim tmpLen As Double = CType(tmpCurve, Line).Length
                        ' The test is inclusive. With the default pDist of 0.01, a line of length
                        ' 0.01 is marked and one of 0.0101 is not; with pDist 0, only zero-length
                        ' lines are marked.
                        If tmpLen <= pDist Then
                            Dim pntNew As Point3d = New Point3d()
                            ' A zero-length curve has no usable midpoint, so its start point is
                            ' used. Otherwise the marker goes at the middle of the parameter
                            ' range, which for a straight line is its midpoint.
                            If tmpLen = 0 Then
                                pntNew = tmpCurve.StartPoint
                            Else
                                pntNew = tmpCurve.GetPointAtParameter((tmpCurve.StartParam + tmpCurve.EndParam) / 2)
                            End If
                            createMarker(AcTransaction, modSP, pntNew, tmpCurve.ObjectId)
                            tmpNumMark += 1
                        End If

                    ElseIf sType = GetType(Arc).Name Then
                        ' The length comes straight from the Arc property; the marker goes at the
                        ' point halfway through the arc's parameter range.
                        Dim tmpLen As Double = CType(tmpCurve, Arc).Length
                        If tmpLen <= pDist Then
                            Dim pntNew As Point3d = New Point3d()
                            If tmpLen = 0 Then
                                pntNew = tmpCurve.StartPoint
                            Else
                                pntNew = tmpCurve.GetPointAtParameter((tmpCurve.StartParam + tmpCurve.EndParam) / 2)
                            End If
                            createMarker(AcTransaction, modSP, pntNew, tmpCurve.ObjectId)
                            tmpNumMark += 1
                        End If

                    ElseIf sType = GetType(Circle).Name Then
                        ' A circle's length is the distance from start to end parameter, i.e. its
                        ' full circumference. With the default 0.01, only circles whose radius is
                        ' at most about 0.0016 are marked, since 2πr must be at most 0.01.
                        Dim tmpLen As Double = tmpCurve.GetDistanceAtParameter(tmpCurve.EndParam) - tmpCurve.GetDistanceAtParameter(tmpCurve.StartParam)
                        If tmpLen <= pDist Then
                            Dim pntNew As Point3d = New Point3d()
                            If tmpLen = 0 Then
                                pntNew = tmpCurve.StartPoint
                            Else
                                ' A circle of nonzero length is marked at its center rather than
                                ' on the curve.
                                pntNew = CType(tmpCurve, Circle).Center
                            End If
                            createMarker(AcTransaction, modSP, pntNew, tmpCurve.ObjectId)
                            tmpNumMark += 1
                        End If

                    ElseIf sType = GetType(Spline).Name Then
                        ' Spline length is the distance between the end and start parameters. The
                        ' marker point is halfway through the parameter range, which need not be
                        ' halfway along the length.
                        Dim tmpLen As Double = tmpCurve.GetDistanceAtParameter(tmpCurve.EndParam) - tmpCurve.GetDistanceAtParameter(tmpCurve.StartParam)
                        If tmpLen <= pDist Then
                            Dim pntNew As Point3d = New Point3d()
                            If tmpLen = 0 Then
                                pntNew = tmpCurve.StartPoint
                            Else
                                pntNew = tmpCurve.GetPointAtParameter((tmpCurve.StartParam + tmpCurve.EndParam) / 2)
                            End If
                            createMarker(AcTransaction, modSP, pntNew, tmpCurve.ObjectId)
                            tmpNumMark += 1
                        End If

                    Else
                        Dim acDBObjectCollection As DBObjectCollection = New DBObjectCollection()
                        ' Explode fills the collection with new in-memory objects that are not
                        ' added to the drawing; each piece is disposed after it has been measured.
                        tmpCurve.Explode(acDBObjectCollection)
                        ' Each segment is tested on its own, so a polyline with one short segment
                        ' among long ones gets a marker at that segment alone.
                        For Each tmpObj As Curve In acDBObjectCollection
                            Dim tmpLen As Double = tmpObj.GetDistanceAtParameter(tmpObj.EndParam) - tmpObj.GetDistanceAtParameter(tmpObj.StartParam)
                            If tmpLen <= pDist Then
                                Dim pntNew As Point3d = New Point3d()
                                If tmpLen = 0 Then
                                    pntNew = tmpObj.StartPoint
                                Else
                                    pntNew = tmpObj.GetPointAtParameter((tmpObj.StartParam + tmpObj.EndParam) / 2)
                                End If
                                ' The marker receives the original entity's id, not the temporary
                                ' segment's, so the handle written into attribute 2 refers to the
                                ' object that exists in the drawing.
                                createMarker(AcTransaction, modSP, pntNew, tmpCurve.ObjectId)
                                tmpNumMark += 1
                            End If
                            tmpObj.Dispose()
                        Next
                    End If
                Next
            End If
            ' The transaction is committed only when every step succeeded. Disposing an
            ' uncommitted transaction in Finally discards it, so a cancelled or failed run leaves
            ' no markers.
            If tmpBool Then AcTransaction.Commit()

            If tmpBool Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcConn.AcSendMessage("Objekte/Segemente markiert: " & tmpNumMark.ToString(), True)
                Else
                    TORTERIOAcConn.AcSendMessage("Objects/segments marked: " & tmpNumMark.ToString(), True)
                End If
            End If
        Catch ex As Exception
            ' Any exception from locking, the transaction, selection or measurement lands here. It
            ' is reported with its details, the result becomes False, and the transaction is then
            ' disposed without being committed.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler bei CBox-Function-Execute.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error in Cboc-function-executre.", ex)
            End If
            tmpBool = False
        Finally
            If AcTransaction IsNot Nothing Then AcTransaction.Dispose()
            If AcadDocLock IsNot Nothing Then AcadDocLock.Dispose()
        End Try

        Return tmpBool
    End Function

    ' pass in the transaction manager and the Record of the space to model,
    ' pass in the point to mark with the marker-block. 
    Private Sub createMarker(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByVal Pnt As Point3d, ByRef ObjID As ObjectId)
        ' Exceptions from layer creation, insertion or attribute writing are caught here, so one
        ' failed marker does not end the loop in executeFunction.
        Try
            ' A Scale3d built from one Double applies the same factor to X, Y and Z; 2.0, for
            ' example, doubles the block in every direction.
            Dim BlkScale As New Scale3d(Me.pMarkerBlScale)
            ' Defaults to the drawing's current layer. A non-empty MarkerLayerName replaces it
            ' with the id that createLayer returns for that name.
            Dim MarkerLayerID As ObjectId = ModSP.Database.Clayer
            If Not String.IsNullOrEmpty(Me.pMarkerLayerName) Then
                MarkerLayerID = CBoxToolsCAD.createLayer(TrAct, ModSP.Database, Me.pMarkerLayerName)
            End If

            ' get insert the block .... at the position per tmpID...
            Dim tmpBlckRefID As ObjectId = CBoxToolsCAD.insertBlockRef(pMarkerBlockName, ModSP, Pnt, 0.0, BlkScale, MarkerLayerID, True, True, ModSP.Database, TrAct)
            ' An invalid id means nothing was inserted, and the attribute step is skipped.
            If tmpBlckRefID.IsValid Then
                Dim br As BlockReference = CType(TrAct.GetObject(tmpBlckRefID, OpenMode.ForRead), BlockReference)
                If br.AttributeCollection IsNot Nothing AndAlso br.AttributeCollection.Count > 0 Then
                    ' there are attributes, at least 1 att. in the block reference
                    ' insert the attributes (values)
                    Dim ind As Integer = 0
                    ' ind counts only valid, non-erased attribute references, so the first two
                    ' usable ones in collection order receive values.
                    For Each attID As ObjectId In br.AttributeCollection
                        If attID.IsValid AndAlso Not attID.IsErased Then
                            Dim tmpDbText As AttributeReference = CType(TrAct.GetObject(attID, OpenMode.ForWrite), AttributeReference)
                            Select Case ind

                                Case 0
                                    ' A blank setting leaves attribute 1 with the value it got at
                                    ' insertion.
                                    If Not String.IsNullOrWhiteSpace(Me.pMarkerBlAtt1) Then tmpDbText.TextString = Me.pMarkerBlAtt1

                                Case 1
                                    If Not String.IsNullOrWhiteSpace(pMarkerBlAtt2) Then
                                        ' The handle is written in hexadecimal; a handle value of
                                        ' 255, for example, becomes "FF", the form the handent
                                        ' call in the default template takes.
                                        Dim tmpHandleID As String = Hex(ObjID.Handle.Value)
                                        Dim tmpAttMarkerBlAtt2 As String = pMarkerBlAtt2
                                        ' Only three spellings of the placeholder are replaced:
                                        ' upper case, capitalized and lower case. A mixed form
                                        ' such as %hAndle% stays literal.
                                        tmpAttMarkerBlAtt2 = tmpAttMarkerBlAtt2.Replace("%HANDLE%", tmpHandleID)
                                        tmpAttMarkerBlAtt2 = tmpAttMarkerBlAtt2.Replace("%Handle%", tmpHandleID)
                                        tmpAttMarkerBlAtt2 = tmpAttMarkerBlAtt2.Replace("%handle%", tmpHandleID)
                                        tmpDbText.TextString = tmpAttMarkerBlAtt2
                                    End If

                            End Select
                            ind += 1
                            If ind >= 2 Then Exit For ' only set the first 2 (potential) attributes (remaining set to "empty")
                        End If
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
        Return
    End Sub

#End Region


#Region "PROPERTIES"
    ' properties
    Private pMarkerBlockName As String = "" ' (1)
    ''' <summary>
    ''' An empty layer name makes createMarker use the drawing's current layer.
    ''' </summary>
    Private pMarkerLayerName As String = "" ' (2)
    ''' <summary>
    ''' Uniform block scale; the setter keeps it above 0.
    ''' </summary>
    Private pMarkerBlScale As Double = 1.0 ' (3)
    ''' <summary>
    ''' Text for attribute 1; an empty value leaves the block's own value.
    ''' </summary>
    Private pMarkerBlAtt1 As String = "" ' (4)
    ''' <summary>
    ''' The default is an AutoLISP expression that defines and calls a function which selects and
    ''' grips the entity found by handent for the substituted handle. Each doubled quote is the VB
    ''' escape for one quote.
    ''' </summary>
    Private pMarkerBlAtt2 As String = "(defun ISHXX()(progn (setq ss nil)(setq ss (ssadd))(setq ss (ssadd (handent ""%HANDLE%"") ss))(sssetfirst ss ss)))(ISHXX)" ' (5)
    Private pLispFilter As String = ""

    <Browsable(True)>
    <DisplayName("Layernames of Objects")>
    <Description("Layer to filter elements to be evalutated (wildchar allowed, multiple layers seperated by ';'). " & vbCrLf & "Layername für Objekte wählen, die zu prüfen sind (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")>
    <Category("Function-Details")>
    Public Property LayerFilter As String
        Get
            Return Me.pLayerFilter
        End Get
        Set(value As String)
            ' Null or empty becomes the match-all "*"; anything else is trimmed, so " 0 " becomes
            ' "0".
            If String.IsNullOrEmpty(value) Then
                Me.pLayerFilter = "*"
            Else
                Me.pLayerFilter = value.Trim()
            End If
        End Set
    End Property
    ' current default value for Layer-Filter
    Private pLayerFilter As String = "*"

    <Browsable(True)>
    <DisplayName("Types of Objects")>
    <Description("Types of elements to be evalutated (DXF-Name) (wildchar allowed, multiple layers seperated by ';'). " & vbCrLf & "Objektarten, die zu prüfen sind (DXF-Name) (Wildchar zulässig, Mehrfachnamen per ';' getrennt).")>
    <Category("Function-Details")>
    Public Property ObjectFilter As String
        Get
            Return Me.pObjectFilter
        End Get
        Set(value As String)
            ' Same rule as LayerFilter: null or empty means "*", other values are trimmed.
            If String.IsNullOrEmpty(value) Then
                Me.pObjectFilter = "*"
            Else
                Me.pObjectFilter = value.Trim()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The default matches DXF type names containing LINE, such as LINE, LWPOLYLINE and SPLINE,
    ''' plus ARC and CIRCLE, separated by commas.
    ''' </summary>
    Private pObjectFilter As String = "*LINE*,ARC,CIRCLE"


    <Browsable(True)>
    <DisplayName("Distance")>
    <Description("Objects <= this value will be marked with the marker-block." & vbCrLf & "Objekte oder Segemente <= dieser Abstand werden markiert.")>
    <Category("Function-Details")>
    Public Property Distance As Double
        Get
            Return Me.pDist
        End Get
        Set(value As Double)
            ' A negative value is rejected with a message and the previous threshold stays. Zero
            ' is accepted, and then only zero-length curves or segments are marked.
            If value < 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Einstellung für 'Distance' muss >= 0.0 sein.")
                Else
                    TORTERIOMessaging.MessageAdd2("Value for 'Distance' has to be >= 0.0")
                End If
            Else
                Me.pDist = value
            End If
            Return
        End Set
    End Property
    ''' <summary>
    ''' Threshold in drawing units; every comparison in executeFunction is inclusive.
    ''' </summary>
    Private pDist As Double = 0.01


    <Browsable(True)>
    <DisplayName("Marker Blockname")>
    <Description("Blockname of block to insert at error position. " & vbCrLf & "Blockname des Blocks, der an Fehlerposition zu setzen ist.")>
    <Category("Function-Details")>
    Public Property MarkerBlockName As String
        Get
            Return pMarkerBlockName
        End Get
        Set(value As String)
            ' Stored trimmed; executeFunction cancels the run when no block of this name is found.
            Me.pMarkerBlockName = value.Trim
            Return
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Marker Layername")>
    <Description("Name of layer to insert the block at error position. " & vbCrLf & "Layername für den Block, der an Fehlerposition zu setzen ist.")>
    <Category("Function-Details")>
    Public Property MarkerLayerName As String
        Get
            Return pMarkerLayerName
        End Get
        Set(value As String)
            ' Empty clears the marker layer, so markers go on the current layer. A name containing
            ' any disallowed character is refused with a message box, and the previous value
            ' remains.
            If String.IsNullOrEmpty(value) Then
                Me.pMarkerLayerName = ""
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Marker Layername enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Marker Layername contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                Me.pMarkerLayerName = value.Trim
            End If

            Return
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Marker BlockScale")>
    <Description("Scalefactor for the block. " & vbCrLf & "Skalierungsfaktor für den Block, der an Fehlerposition zu setzen ist.")>
    <Category("Function-Details")>
    Public Property MarkerBlScale As Double
        Get
            Return pMarkerBlScale
        End Get
        Set(value As Double)
            ' Zero or a negative value is refused and the old scale stays; the German branch shows
            ' a message box, and the English branch queues a message.
            If value <= 0.0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Einstellung für 'Marker BlockScale' muss > 0.0 sein.")
                Else
                    TORTERIOMessaging.MessageAdd2("Value for 'Marker BlockScale' has to be > 0.0")
                End If
            Else
                Me.pMarkerBlScale = value
            End If
            Return
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Marker Att 1")>
    <Description("Content Attribute 1. " & vbCrLf & "Inhalt Attribut 1.")>
    <Category("Function-Details")>
    Public Property MarkerBlAtt1 As String
        Get
            Return pMarkerBlAtt1
        End Get
        Set(value As String)
            ' Trimmed, so a value of only spaces becomes empty and attribute 1 is left as
            ' inserted.
            Me.pMarkerBlAtt1 = value.Trim
            Return
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Marker Att 2")>
    <Description("Content Attribute 2. " & vbCrLf & "Inhalt Attribut 2.")>
    <Category("Function-Details")>
    Public Property MarkerBlAtt2 As String
        Get
            Return pMarkerBlAtt2
        End Get
        Set(value As String)
            ' The template is stored trimmed; when it is blank, attribute 2 is not written, and
            ' any handle placeholder in it is replaced separately for each marker.
            Me.pMarkerBlAtt2 = value.Trim
            Return
        End Set
    End Property

#End Region

#Region "Internal Datatypes, Enumerations"
    Private Shared myPlane As Plane = New Plane()
#End Region

End Class
