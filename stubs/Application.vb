' Stand-in for the CAD host's API (the host program can't be had here and is not rebuilt):
' documents, the command line (standard input and output) and the runtime attributes.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Public ReadOnly Property Name As String

        Friend Sub New(db As Database, name As String)
            Database = db : Me.Name = name
            Editor = New Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As DatabaseServices.TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            ' The returned lock holds nothing and its Dispose does nothing, whereas the host's
            ' LockDocument locks the document until the lock is disposed.
            Return New DocumentLock()
        End Function
    End Class

    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class DocumentCollection
        Public Property MdiActiveDocument As Document

        Friend Sub New()
        End Sub

        ''' <summary>Reads the drawing file and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            MdiActiveDocument = New Document(DrawingFile.Read(fileName), fileName)
            Return MdiActiveDocument
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()

        Private Sub New()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        None
        OK
        Cancel
        [Error]
    End Enum

    ''' <summary>The command line: messages go to standard output, picks are read from standard input.</summary>
    Public NotInheritable Class Editor
        Private Const PickDistance As Double = 1.0
        Private ReadOnly pDoc As Document

        Friend Sub New(doc As Document)
            pDoc = doc
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter() As Object)
            Console.Out.Write(If(parameter Is Nothing OrElse parameter.Length = 0, message, String.Format(message, parameter)))
        End Sub

        ''' <summary>Model-space entities matching all values: 0 DXF name, 8 layer (wildcard lists), 67 space (0 = model).</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            ' Only model space is searched, whereas the host's SelectAll takes objects from every
            ' layout unless code 67 narrows it.
            Dim ids = pDoc.Database.ModelSpaceRecord().Where(Function(id) filter.Values.All(Function(v) Matches(id, v))).ToArray()
            If ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Private Shared Function Matches(id As ObjectId, v As TypedValue) As Boolean
            Select Case v.TypeCode
                Case DxfCode.Start : Return Wild(id.ObjectClass.DxfName, CStr(v.Value))
                Case DxfCode.LayerName : Return Wild(DirectCast(id.Obj, Entity).Layer, CStr(v.Value))
                ' The value is only compared with 0, not with the object's space, so a filter for
                ' 67 = 1 selects nothing here, unlike the host.
                Case 67 : Return CInt(v.Value) = 0
            End Select
            Throw New NotSupportedException("Filter code " & v.TypeCode & " is not supported.")
        End Function

        Private Shared Function Wild(text As String, patterns As String) As Boolean
            ' Like gives @, . and a leading ~ no special meaning, whereas the host's wildcards
            ' read them as any letter, any non-alphanumeric character and negation.
            Return patterns.Split(","c).Any(Function(p) text.ToUpperInvariant() Like p.ToUpperInvariant())
        End Function

        ''' <summary>
        ''' Writes the prompt and reads "x,y" from standard input: the model-space entity nearest that
        ''' point within the pick distance. An empty line or the end of input cancels.
        ''' </summary>
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Do
                Console.Out.Write(options.Message)
                Dim line = Console.In.ReadLine()
                Console.Out.WriteLine(line)
                If String.IsNullOrWhiteSpace(line) Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
                Dim c = line.Split(","c), x, y As Double
                If c.Length <> 2 OrElse Not Double.TryParse(c(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) OrElse
                        Not Double.TryParse(c(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                    Console.Out.WriteLine("Point x,y expected.")
                    Continue Do
                End If
                Dim pick As New Point3d(x, y, 0), best = ObjectId.Null, bestDist = Double.MaxValue
                For Each id In pDoc.Database.ModelSpaceRecord()
                    Dim d = DistanceTo(id.Obj, pick)
                    If d <= PickDistance AndAlso d < bestDist Then best = id : bestDist = d
                Next
                If best.IsValid Then Return New PromptEntityResult(PromptStatus.OK, best)
                Console.Out.WriteLine("Nothing found there.")
            Loop
        End Function

        Private Shared Function DistanceTo(o As DBObject, pick As Point3d) As Double
            Dim p As Point3d
            If TypeOf o Is Curve Then
                p = DirectCast(o, Curve).GetClosestPointTo(pick, False)
            ElseIf TypeOf o Is DBPoint Then
                p = DirectCast(o, DBPoint).Position
            ElseIf TypeOf o Is BlockReference Then
                ' A block reference is hit only near its insertion point, not along its drawn
                ' geometry as on the host; other entity types can never be picked.
                p = DirectCast(o, BlockReference).Position
            Else
                Return Double.MaxValue
            End If
            Return Math.Sqrt((p.X - pick.X) ^ 2 + (p.Y - pick.Y) ^ 2)
        End Function
    End Class

    Public NotInheritable Class SelectionFilter
        Friend ReadOnly Values() As TypedValue

        Public Sub New(values() As TypedValue)
            Me.Values = values
        End Sub
    End Class

    Public NotInheritable Class SelectionSet
        Private ReadOnly pIds() As ObjectId

        Friend Sub New(ids() As ObjectId)
            pIds = ids
        End Sub

        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
    End Class

    Public NotInheritable Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status : Me.Value = value
        End Sub
    End Class

    Public NotInheritable Class PromptEntityOptions
        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public NotInheritable Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status : ObjectId = id
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>Runtime class of a database object: class name (e.g. "AcDbPolyline") and DXF name.</summary>
    Public NotInheritable Class RXClass
        Private Shared ReadOnly Names() As String = (
            "Line AcDbLine LINE;Arc AcDbArc ARC;Circle AcDbCircle CIRCLE;Polyline AcDbPolyline LWPOLYLINE;" &
            "Polyline2d AcDb2dPolyline POLYLINE;Spline AcDbSpline SPLINE;DBPoint AcDbPoint POINT;" &
            "BlockReference AcDbBlockReference INSERT;AttributeReference AcDbAttribute ATTRIB;" &
            "AttributeDefinition AcDbAttributeDefinition ATTDEF;BlockTableRecord AcDbBlockTableRecord BLOCK_RECORD;" &
            "LayerTableRecord AcDbLayerTableRecord LAYER;BlockTable AcDbBlockTable TABLE;LayerTable AcDbLayerTable TABLE").Split(";"c)

        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String

        Private Sub New(name As String, dxfName As String)
            Me.Name = name : Me.DxfName = dxfName
        End Sub

        Friend Shared Function ForObject(o As Object) As RXClass
            ' A type missing from this table makes First throw, whereas every database object has
            ' a runtime class on the host.
            Dim f = Names.Select(Function(s) s.Split(" "c)).First(Function(x) x(0) = o.GetType().Name)
            Return New RXClass(f(1), f(2))
        End Function
    End Class

End Namespace
