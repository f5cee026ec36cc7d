Imports System.ComponentModel
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Acad = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace CBoxToolsCAD

    ''' <summary>
    ''' Base of every CBox function: it describes itself, offers its settings as public properties for
    ''' a property grid (the descriptive ones here are hidden from it) and does its work on the drawing
    ''' that is open.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CBoxBase

        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemDescription As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemGroupName As String
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionIntroduction As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
        Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
        Public MustOverride Function executeFunction(ByVal AcadDoc As Document) As Boolean

        ''' <summary>
        ''' Registration of the function at the licence server: application name and id.
        ''' </summary>
        <Browsable(False)> Public Overridable ReadOnly Property TORTERIORegAppName As String = ""

        <Browsable(False)> Public Overridable ReadOnly Property TORTERIORegAppID As String = ""

        ''' <summary>
        ''' Companies the function is limited to (comma separated list, * = all).
        ''' </summary>
        <Browsable(False)> Public Overridable ReadOnly Property ModuleLimitedToCompanies As String = "*"

        ''' <summary>
        ''' Two-letter code of the user interface language in upper case, e.g. "DE" or "EN".
        ''' </summary>
        Public Shared ReadOnly Property LanguageCodeShort As String
            Get
                Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper()
            End Get
        End Property

        ''' <summary>
        ''' Index of the language in the per-language names: 0 English, 1 German.
        ''' </summary>
        Public Shared ReadOnly Property LanguageCodeAsInt As Integer
            Get
                If LanguageCodeShort.StartsWith("DE") Then Return 1
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Asks the licence server whether this function is registered for the given assembly.
        ''' </summary>
        Public Function IsActivated(ByVal Assy As Assembly) As Boolean
            Return Global.LicenceServer.LicenceServerClient.IsRegistered(TORTERIORegAppName, TORTERIORegAppID, Assy.GetName.Name)
        End Function

    End Class


    Public NotInheritable Class CBoxConstants

        ''' <summary>
        ''' Name of the group of geometry-cleanup functions, by LanguageCodeAsInt.
        ''' </summary>
        Public Shared ReadOnly CBoxGroupName_GEOMCLEANUP() As String = {"Geometry cleanup", "Geometrie bereinigen"}

        ''' <summary>
        ''' Characters the CAD host does not allow in layer and block names.
        ''' </summary>
        Public Const DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"

    End Class


    ''' <summary>
    ''' Blocks and layers of the drawing.
    ''' </summary>
    Public Module CBoxCADTools

        ''' <summary>
        ''' Returns the name of the block definition as the active drawing holds it, matched without
        ''' regard to case; "" when there is none.
        ''' </summary>
        Public Function findBlockByName(ByVal BlockName As String, ByVal IgnoreCase As Boolean, ByVal ActiveDrawing As Boolean) As String
            Dim ret As String = ""
            If String.IsNullOrEmpty(BlockName) Then Return ret
            Dim Db As Database = Acad.DocumentManager.MdiActiveDocument.Database
            Using TrAct As Transaction = Db.TransactionManager.StartTransaction()
                Dim BlkTbl As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
                For Each BlkId As ObjectId In BlkTbl
                    Dim BlkRec As BlockTableRecord = TrAct.GetObject(BlkId, OpenMode.ForRead)
                    If String.Equals(BlkRec.Name, BlockName, StringComparison.OrdinalIgnoreCase) Then
                        ret = BlkRec.Name
                        Exit For
                    End If
                Next
                TrAct.Commit()
            End Using
            Return ret
        End Function

        ''' <summary>
        ''' Returns the id of the layer, which is created when the drawing doesn't hold it yet.
        ''' </summary>
        Public Function createLayer(ByVal TrAct As Transaction, ByVal Db As Database, ByVal LayerName As String, Optional ByVal SetCurrent As Boolean = False) As ObjectId
            Dim LayTbl As LayerTable = TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead)
            If LayTbl.Has(LayerName) Then Return LayTbl(LayerName)
            Dim LayRec As New LayerTableRecord
            LayRec.Name = LayerName
            LayTbl.UpgradeOpen()
            Dim LayId As ObjectId = LayTbl.Add(LayRec)
            TrAct.AddNewlyCreatedDBObject(LayRec, True)
            Return LayId
        End Function

        ''' <summary>
        ''' Inserts a reference of the block into Space, with one attribute reference (its default text)
        ''' per attribute definition of the block. Returns ObjectId.Null when the block is missing.
        ''' </summary>
        Public Function insertBlockRef(ByVal BlockName As String, ByVal Space As BlockTableRecord, ByVal Pnt As Point3d, ByVal Angle As Double, ByVal BlkScale As Scale3d, ByVal LayerId As ObjectId, ByVal WithAttributes As Boolean, ByVal AttributeDefaults As Boolean, ByVal Db As Database, ByVal TrAct As Transaction) As ObjectId
            Dim BlkTbl As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
            If String.IsNullOrEmpty(BlockName) OrElse Not BlkTbl.Has(BlockName) Then Return ObjectId.Null
            Dim BlkDef As BlockTableRecord = TrAct.GetObject(BlkTbl(BlockName), OpenMode.ForRead)
            Dim BlkRef As New BlockReference(Pnt, BlkDef.ObjectId)
            BlkRef.Rotation = Angle
            BlkRef.ScaleFactors = BlkScale
            BlkRef.LayerId = LayerId
            Dim BlkRefId As ObjectId = Space.AppendEntity(BlkRef)
            TrAct.AddNewlyCreatedDBObject(BlkRef, True)
            For Each EntId As ObjectId In BlkDef
                Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntId, OpenMode.ForRead), AttributeDefinition)
                If AttDef IsNot Nothing Then
                    Dim AttRef As New AttributeReference
                    AttRef.Tag = AttDef.Tag
                    AttRef.TextString = AttDef.TextString
                    AttRef.Position = Pnt
                    AttRef.LayerId = LayerId
                    BlkRef.AttributeCollection.AppendAttribute(AttRef)
                    TrAct.AddNewlyCreatedDBObject(AttRef, True)
                End If
            Next
            Return BlkRefId
        End Function

    End Module

End Namespace
