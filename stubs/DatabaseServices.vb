' Stand-in for the CAD host's API: the drawing database, its objects and transactions, kept in
' memory. A plain version written from the plug-in's callers.

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum AttachmentPoint
        MiddleCenter = 1
    End Enum

    Public NotInheritable Class HostApplicationServices
        ' Set by the host to the active drawing.
        Public Shared Property WorkingDatabase As Database
    End Class

    ''' <summary>The drawing: every object in it, in the order they were added.</summary>
    Public Class Database
        Private lastHandle As Integer

        ' Host: the objects of the drawing, for LIST and picks.
        Public ReadOnly Objects As New List(Of DBObject)
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        Public Sub New()
            Dim table As New BlockTable(), modelSpace As New BlockTableRecord()
            Add(table, Nothing)
            Add(modelSpace, table)
            BlockTableId = table.ObjectId
            table.Records(BlockTableRecord.ModelSpace) = modelSpace.ObjectId
        End Sub

        ''' <summary>Puts obj into the drawing with a new handle; owner is its block or dictionary key.</summary>
        Friend Sub Add(obj As DBObject, owner As Object)
            lastHandle += 1
            obj.HandleText = lastHandle.ToString("X")
            obj.Db = Me
            obj.Owner = owner
            Objects.Add(obj)
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(db)
        End Function
    End Class

    ''' <summary>Edits apply at once; what the transaction made new leaves the drawing unless it is committed.</summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly db As Database
        Private ReadOnly made As New List(Of DBObject)

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.Obj Is Nothing OrElse Not db.Objects.Contains(id.Obj) Then
                Throw New Autodesk.AutoCAD.Runtime.Exception("no object in the drawing for id " & id.ToString())
            End If
            Return id.Obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            made.Add(obj)
        End Sub

        Public Sub Commit()
            made.Clear()
        End Sub

        Public Sub Abort()
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            db.Objects.RemoveAll(AddressOf made.Contains)
            made.Clear()
        End Sub
    End Class

    Public Class DBObject
        Friend Db As Database
        Friend Owner As Object
        Friend HandleText As String

        ''' <summary>Null until the object is in a drawing.</summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(If(Db Is Nothing, Nothing, Me))
            End Get
        End Property

        Public Overridable Sub SetToStandard(db As Database)
        End Sub

        Public Sub SubSetDatabaseDefaults(db As Database)
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject

        Public Sub SetDatabaseDefaults(db As Database)
        End Sub

        Public Sub SetDefaultLayer()
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub

        Public Shared ReadOnly Property Null As New ObjectId()

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator

        ''' <summary>"AecDb" and the type's name for the Autodesk.Aec types, "AcDb" and the type's name for the others.</summary>
        Public ReadOnly Property ObjectClass As DbClass
            Get
                Dim type = Obj.GetType()
                Return New DbClass(If(type.Namespace.StartsWith("Autodesk.Aec"), "AecDb", "AcDb") & type.Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Obj Is Nothing, "0", Obj.HandleText)
        End Function
    End Structure

    ''' <summary>The class the drawing knows an object by.</summary>
    Public Class DbClass
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class BlockTable
        Inherits DBObject

        Friend ReadOnly Records As New Dictionary(Of String, ObjectId)

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Records(name)
            End Get
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable

        Public Const ModelSpace As String = "*Model_Space"

        Public Function AppendEntity(entity As Entity) As ObjectId
            Db.Add(entity, Me)
            Return entity.ObjectId
        End Function

        ''' <summary>The ObjectIds of the entities in this record, in the order they were added.</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Db.Objects.Where(Function(o) o.Owner Is Me).Select(Function(o) o.ObjectId).GetEnumerator()
        End Function
    End Class

End Namespace
