' Stand-in for the CAD host's API (the host program can't be had here and is not rebuilt):
' database, objects, tables and transactions.
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
        ForNotify
    End Enum

    Public Enum Intersect
        OnBothOperands
        ExtendThis
        ExtendArgument
        ExtendBoth
    End Enum

    Public Enum DxfCode
        Start = 0
        LayerName = 8
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.Value = b.Value
        End Operator

        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.Value <> b.Value
        End Operator

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub

        Public Shared ReadOnly Property Null As ObjectId

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return If(Obj Is Nothing, New Handle(0), Obj.Handle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Obj?.Database
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return If(Obj Is Nothing, Nothing, RXClass.ForObject(Obj))
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).Obj Is Me.Obj
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function

    End Structure

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend pId As ObjectId
        Friend pOwner As ObjectId
        Friend pDb As Database
        Friend pHandle As Long
        Friend pWrite As Boolean = True
        Friend pErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return pId
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwner
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pWrite
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property

        Public Sub UpgradeOpen()
            pDb?.Touch(Me)
            pWrite = True
        End Sub

        ''' <summary>A deep copy that is in no database.</summary>
        Public Function Clone() As Object
            Dim c = Snap()
            c.pId = ObjectId.Null : c.pOwner = ObjectId.Null : c.pDb = Nothing
            c.pHandle = 0 : c.pWrite = True : c.pErased = False
            Return c
        End Function

        ''' <summary>
        ''' Dispose is empty in this stub, so disposing an object that is in no database frees
        ''' nothing. In the real API, Dispose releases the object's native counterpart.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>A copy of the object's state, with its lists copied too.</summary>
        Friend Function Snap() As DBObject
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            For Each f In Fields(Me.GetType())
                Dim v = f.GetValue(c)
                If v IsNot Nothing AndAlso v.GetType().IsGenericType AndAlso v.GetType().GetGenericTypeDefinition() Is GetType(List(Of )) Then
                    f.SetValue(c, Activator.CreateInstance(v.GetType(), v))
                End If
            Next
            Return c
        End Function

        Friend Sub RestoreFrom(state As DBObject)
            For Each f In Fields(Me.GetType())
                f.SetValue(Me, f.GetValue(state))
            Next
        End Sub

        Private Shared Function Fields(t As Type) As List(Of FieldInfo)
            Dim r As New List(Of FieldInfo)
            While t IsNot Nothing
                r.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return r
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Public Property LayerId As ObjectId

        ''' <summary>The layer's name.</summary>
        Public ReadOnly Property Layer As String
            Get
                ' This property is read-only in this stub, while the real Layer property can also
                ' be set by layer name.
                Return If(LayerId.IsNull, "", DirectCast(LayerId.Obj, LayerTableRecord).Name)
            End Get
        End Property

        ''' <summary>
        ''' Only the layer is copied in this stub, while the real method also copies color,
        ''' linetype, lineweight and the other common entity properties.
        ''' </summary>
        Public Sub SetPropertiesFrom(entity As Entity)
            LayerId = entity.LayerId
        End Sub

        ''' <summary>
        ''' Every entity except DBPoint throws here, while real entities compute their extents from
        ''' their geometry.
        ''' </summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        ''' <summary>
        ''' This method always throws in this stub, unlike the real method, which breaks the entity
        ''' into simpler entities added to the collection.
        ''' </summary>
        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' This method always throws in this stub, unlike the real method, which fills the
        ''' collection with the entity's stretch points.
        ''' </summary>
        Public Overridable Sub GetStretchPoints(stretchPoints As Point3dCollection)
            Throw New NotSupportedException()
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity

        Public Property Position As Point3d

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(Position, Position)
            End Get
        End Property
    End Class

    Public Class AttributeDefinition
        Inherits Entity

        Public Property Tag As String = ""
        Public Property TextString As String = ""
    End Class

    Public Class AttributeReference
        Inherits Entity

        Public Property Tag As String = ""
        Public Property TextString As String = ""
        Public Property Position As Point3d
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend pAtts As New List(Of ObjectId)

        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1)
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : Me.BlockTableRecord = blockTableRecord
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(BlockTableRecord.Obj, SymbolTableRecord).Name
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
    End Class

    Public NotInheritable Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly pRef As BlockReference

        Friend Sub New(owner As BlockReference)
            pRef = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pRef.pAtts.Count
            End Get
        End Property

        ''' <summary>Makes the attribute database-resident, owned by the block reference.</summary>
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            Return Database.Append(pRef, pRef.pAtts, attributeToAppend)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pRef.pAtts.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    Public NotInheritable Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public NotInheritable Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Friend pItems As New List(Of ObjectId)

        Public Shared ReadOnly Property ModelSpace As String = "*Model_Space"

        ''' <summary>
        ''' The record is not required to be open for write in this stub, while the real
        ''' AppendEntity throws when it is not.
        ''' </summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Return Database.Append(Me, pItems, entity)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Database.Live(pItems)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend pItems As New List(Of ObjectId)

        ''' <summary>Whether a record of that name (without regard to case) is in the table.</summary>
        Public Function Has(name As String) As Boolean
            Return Find(name).IsValid
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = Find(name)
                ' A missing name throws KeyNotFoundException here, while the real indexer throws
                ' the API's own exception with a key-not-found status.
                If id.IsNull Then Throw New KeyNotFoundException("No record named '" & name & "'.")
                Return id
            End Get
        End Property

        ''' <summary>
        ''' A duplicate name gives ArgumentException here, and a table that is not open for write is
        ''' not refused. The real Add throws the API's own exception with a duplicate-record status
        ''' and needs the table open for write.
        ''' </summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Has(value.Name) Then Throw New ArgumentException("Duplicate record name '" & value.Name & "'.")
            Return Database.Append(Me, pItems, value)
        End Function

        Private Function Find(name As String) As ObjectId
            Return pItems.FirstOrDefault(Function(i) Not i.IsErased AndAlso
                String.Equals(DirectCast(i.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Database.Live(pItems)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class BlockTable
        Inherits SymbolTable
    End Class

    Public NotInheritable Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)

        Public Sub New()
        End Sub

        Public Sub New(values() As ObjectId)
            MyBase.New(values.ToList())
        End Sub
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode : Me.Value = value
        End Sub
    End Structure

    Public NotInheritable Class Database
        Private pNextHandle As Long = 1

        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public Property Clayer As ObjectId

        ''' <summary>A drawing with layer "0" (current) and a block table holding model space.</summary>
        Public Sub New()
            ' Only layer "0", the two tables and model space are created in this stub, while a
            ' real default drawing also holds paper space, the other symbol tables and named
            ' dictionaries.
            Dim lt As New LayerTable()
            Register(lt, ObjectId.Null)
            LayerTableId = lt.ObjectId
            Clayer = lt.Add(New LayerTableRecord With {.Name = "0"})
            Dim bt As New BlockTable()
            Register(bt, ObjectId.Null)
            BlockTableId = bt.ObjectId
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
        End Sub

        ''' <summary>Writes the drawing file.</summary>
        Public Sub SaveAs(fileName As String)
            DrawingFile.Write(Me, fileName)
        End Sub

        Friend Function Layers() As LayerTable
            Return DirectCast(LayerTableId.Obj, LayerTable)
        End Function

        Friend Function Blocks() As BlockTable
            Return DirectCast(BlockTableId.Obj, BlockTable)
        End Function

        Friend Function ModelSpaceRecord() As BlockTableRecord
            Return DirectCast(Blocks()(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
        End Function

        ''' <summary>Lets the top transaction keep the object's earlier state.</summary>
        Friend Sub Touch(o As DBObject)
            TransactionManager.TopTransaction?.Touch(o)
        End Sub

        ''' <summary>Makes the object database-resident in the owner's list of items; returns its id.</summary>
        Friend Shared Function Append(owner As DBObject, items As List(Of ObjectId), o As DBObject) As ObjectId
            If owner.Database Is Nothing Then Throw New InvalidOperationException("The " & owner.GetType().Name & " is in no database.")
            owner.Database.Touch(owner)
            owner.Database.Register(o, owner.ObjectId)
            items.Add(o.ObjectId)
            Return o.ObjectId
        End Function

        ''' <summary>The ids of the items that are not erased.</summary>
        Friend Shared Function Live(items As List(Of ObjectId)) As IEnumerator(Of ObjectId)
            Return items.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function

        ''' <summary>Makes the object database-resident with a new handle.</summary>
        Friend Sub Register(o As DBObject, owner As ObjectId)
            If o.pDb IsNot Nothing Then Throw New InvalidOperationException("The object is already in a database.")
            o.pDb = Me : o.pOwner = owner : o.pHandle = pNextHandle : pNextHandle += 1
            o.pId = New ObjectId(o)
            Dim e = TryCast(o, Entity)
            If e IsNot Nothing AndAlso e.LayerId.IsNull Then e.LayerId = Clayer
            Dim t = TransactionManager.TopTransaction
            ' An object registered while a transaction is open joins that transaction's added list
            ' at once, so AddNewlyCreatedDBObject is not needed here as it is with the real API.
            If t Is Nothing Then o.pWrite = False Else t.Added.Add(o)
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly Stack As New List(Of Transaction)

        Friend Sub New()
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Stack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keeps the earlier state of every object it opens or changes; ended without Commit, it puts
    ''' those states back and takes away the objects it added. A nested transaction's committed
    ''' changes become changes of the outer one.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pTm As TransactionManager
        Private ReadOnly pSnaps As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly Added As New List(Of DBObject)
        Private pDone As Boolean

        Friend Sub New(tm As TransactionManager)
            pTm = tm
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.IsNull Then Throw New ArgumentNullException(NameOf(id))
            If id.IsErased Then Throw New InvalidOperationException("The object was erased.")
            Dim o = id.Obj
            Touch(o)
            If mode = OpenMode.ForWrite Then o.pWrite = True
            Return o
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add AndAlso obj.Database IsNot Nothing AndAlso Not Added.Contains(obj) Then Added.Add(obj)
        End Sub

        Friend Sub Touch(o As DBObject)
            If o.Database IsNot Nothing AndAlso Not pSnaps.ContainsKey(o) Then pSnaps.Add(o, o.Snap())
        End Sub

        Public Sub Commit()
            Finish(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not pDone Then Finish(False)
        End Sub

        Private Sub Finish(keep As Boolean)
            If pDone Then Throw New InvalidOperationException("The transaction has ended.")
            pDone = True
            pTm.Stack.Remove(Me)
            Dim outer = pTm.TopTransaction
            If keep AndAlso outer IsNot Nothing Then
                For Each kv In pSnaps
                    If Not outer.pSnaps.ContainsKey(kv.Key) Then outer.pSnaps.Add(kv.Key, kv.Value)
                Next
                outer.Added.AddRange(Added.Where(Function(o) Not outer.Added.Contains(o)))
            ElseIf Not keep Then
                For Each kv In pSnaps
                    kv.Key.RestoreFrom(kv.Value)
                Next
                For Each o In Added
                    o.pErased = True
                Next
            End If
            If outer Is Nothing Then
                For Each o In pSnaps.Keys.Concat(Added)
                    o.pWrite = False
                Next
            End If
        End Sub
    End Class

End Namespace
