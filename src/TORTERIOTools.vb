Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>
    ''' Tells the user: on the command line of the active drawing, an error of type
    ''' Error_MessageBox in a message box as well.
    ''' </summary>
    Public NotInheritable Class TORTERIOMessaging

        Public Enum MsgTypes
            Err
            Heading
            Error_MessageBox
        End Enum

        Public Shared Sub MessageAdd2(ByVal Msg As String, Optional ByVal Ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.Err, Optional ByVal WriteLog As Boolean = False, Optional ByVal Owner As Object = Nothing)
            If Ex IsNot Nothing Then Msg &= vbLf & Ex.Message
            Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(Msg, True)
            If MsgType = MsgTypes.Error_MessageBox Then MsgBox(Msg, MsgBoxStyle.Critical)
        End Sub

    End Class

End Namespace


Namespace Global.TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcConn

        ''' <summary>
        ''' Writes the message on a new line of the active drawing's command line.
        ''' </summary>
        Public Shared Sub AcSendMessage(ByVal Msg As String, ByVal NewLine As Boolean, Optional ByVal AsPrompt As Boolean = False, Optional ByVal Show As Boolean = True)
            Acad.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & Msg)
        End Sub

    End Class


    ''' <summary>
    ''' Model space and selections. Filters are the host's wildcard lists: comma-separated patterns
    ''' with * and ?, without regard to case.
    ''' </summary>
    Public NotInheritable Class TORTERIOAcTools

        Public Shared Function getModelSpace(ByVal TrAct As Transaction, ByVal Db As Database, Optional ByVal Mode As OpenMode = OpenMode.ForWrite) As BlockTableRecord
            Dim BlkTbl As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Return TrAct.GetObject(BlkTbl(BlockTableRecord.ModelSpace), Mode)
        End Function

        ''' <summary>
        ''' The curves of model space on a layer matching LayerFilter, of a DXF type matching
        ''' TypeFilter ("" = any curve). They are read from the database, so hidden and locked
        ''' objects count too.
        ''' </summary>
        Public Shared Function selectMultipleCurves(ByVal Doc As Document, ByVal TypeFilter As String, ByVal LayerFilter As String, ByVal WithHiddenAndLocked As Boolean, ByVal WithPaperSpace As Boolean, ByVal WithBlockContents As Boolean, ByVal OpenCurvesOnly As Boolean, ByVal WithErased As Boolean, ByVal WithXrefs As Boolean) As ObjectIdCollection
            Dim ret As New ObjectIdCollection
            Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction()
                For Each EntId As ObjectId In getModelSpace(TrAct, Doc.Database, OpenMode.ForRead)
                    Dim Crv As Curve = TryCast(TrAct.GetObject(EntId, OpenMode.ForRead), Curve)
                    If Crv IsNot Nothing AndAlso matchesFilter(Crv.Layer, LayerFilter) AndAlso (TypeFilter = "" OrElse matchesFilter(EntId.ObjectClass.DxfName, TypeFilter)) Then
                        ret.Add(EntId)
                    End If
                Next
                TrAct.Commit()
            End Using
            Return ret
        End Function

        ''' <summary>
        ''' All objects of model space of a DXF type matching TypeFilter on a layer matching
        ''' LayerFilter; Nothing when none matches.
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(ByVal Ed As Editor, ByVal TypeFilter As String, ByVal LayerFilter As String, ByVal ModelSpaceOnly As Boolean, Optional ByVal Interactive As Boolean = False, Optional ByVal PromptMessage As String = "") As SelectionSet
            ' DXF code 67 is the space, 0 model space.
            Dim Res As PromptSelectionResult = Ed.SelectAll(New SelectionFilter({New TypedValue(DxfCode.Start, TypeFilter), New TypedValue(DxfCode.LayerName, LayerFilter), New TypedValue(67, 0)}))
            If Res.Status = PromptStatus.OK Then Return Res.Value
            Return Nothing
        End Function

        ''' <summary>
        ''' Asks the user to pick an object until its class name (e.g. "AcDbPolyline") is one of
        ''' AllowedClassNames, and returns it opened in TrAct; Nothing when the user cancels.
        ''' </summary>
        Public Shared Function selectSingle_byGeomName(ByVal TrAct As Transaction, ByVal Doc As Document, ByVal Prompt As String, ByVal AllowedClassNames() As String, ByVal Mode As OpenMode, ByVal RepeatOnWrongType As Boolean) As DBObject
            Do
                Dim Res As PromptEntityResult = Doc.Editor.GetEntity(New PromptEntityOptions(vbLf & Prompt))
                If Res.Status <> PromptStatus.OK Then Return Nothing
                Dim ClassName As String = Res.ObjectId.ObjectClass.Name
                If AllowedClassNames.Contains(ClassName) Then Return TrAct.GetObject(Res.ObjectId, Mode)
                If TORTERIO.CBox.CBoxToolsCAD.CBoxBase.LanguageCodeShort.StartsWith("DE") Then
                    Doc.Editor.WriteMessage(vbLf & "Objekttyp nicht zulässig: " & ClassName)
                Else
                    Doc.Editor.WriteMessage(vbLf & "Object type not allowed: " & ClassName)
                End If
            Loop
        End Function

        Private Shared Function matchesFilter(ByVal Value As String, ByVal Filter As String) As Boolean
            Return Filter.Split(","c).Any(Function(Pattern) Value.ToUpper Like Pattern.Trim.ToUpper)
        End Function

    End Class

End Namespace
