' Stand-in for AutoCAD (not AutoCAD itself): a drawing's database, its transactions and objects,
' and solids kept as plain boxes.
Namespace DatabaseServices
    Public Enum OpenMode
        ForWrite
    End Enum

    ' Objects are kept in the order in which they were added: an object's handle is its place in
    ' that list counted from 1, so model space, made with the database, is 1.
    Public Class Database
        Public ReadOnly Property Objects As New List(Of DBObject)
        Public ReadOnly Property CurrentSpaceId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        Public Sub New()
            CurrentSpaceId = Add(New BlockTableRecord)
        End Sub

        Friend Function Add(obj As DBObject) As ObjectId
            Objects.Add(obj)
            obj.Database = Me
            obj.ObjectId = New ObjectId(Objects.Count)
            Return obj.ObjectId
        End Function

        Friend Function GetObject(id As ObjectId) As DBObject
            Return Objects(id.Handle - 1)
        End Function

        ' Copies each entity with its own geometry into the owner and records the pair.
        Public Sub DeepCloneObjects(identifiers As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, deferTranslation As Boolean)
            Dim owner As BlockTableRecord = GetObject(ownerId)
            For Each id In identifiers
                mapping(id) = owner.AppendEntity(CType(GetObject(id), Entity).Copy())
            Next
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

    ' The stand-in keeps no undo: every change is made at once, so a commit has nothing left to do.
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            Return db.GetObject(id)
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure ObjectId
        Friend ReadOnly Handle As Integer

        Friend Sub New(handle As Integer)
            Me.Handle = handle
        End Sub

        Public Shared ReadOnly Property Null As ObjectId

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle <> b.Handle
        End Operator

        Public Overrides Function ToString() As String
            Return Handle.ToString()
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    ' Each object cloned, with the id of its copy.
    Public Class IdMapping
        Inherits Dictionary(Of ObjectId, ObjectId)

        Public Function Lookup(key As ObjectId) As IdPair
            Return New IdPair(Me(key))
        End Function
    End Class

    Public Structure IdPair
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(value As ObjectId)
            Me.Value = value
        End Sub
    End Structure

    Public MustInherit Class DBObject
        Public Property ObjectId As ObjectId
        Public Property IsErased As Boolean
        Friend Property Database As Database

        ' An erased object stays in the database, left out of the drawing's listing and of picks.
        Public Sub [Erase]()
            IsErased = True
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Public MustOverride ReadOnly Property Bounds As Extents3d

        Public MustOverride Sub TransformBy(transform As Matrix3d)

        ' The stand-in's drawing has no layer, colour or other default to give an entity.
        Public Sub SetDatabaseDefaults()
        End Sub

        Friend Overridable Function Copy() As Entity
            Return MemberwiseClone()
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject

        Public Function AppendEntity(entity As Entity) As ObjectId
            Return Database.Add(entity)
        End Function
    End Class

    ' Every solid is kept as its axis-aligned box.
    Public Class Solid3d
        Inherits Entity

        Private box As Extents3d

        Public Sub New(corner As Point3d, otherCorner As Point3d)
            box = New Extents3d({corner, otherCorner})
        End Sub

        Public Overrides ReadOnly Property Bounds As Extents3d
            Get
                Return box
            End Get
        End Property

        ' Moves every side out by the distance.
        Public Sub OffsetBody(offsetDistance As Double)
            Dim out As New Vector3d(offsetDistance, offsetDistance, offsetDistance)
            box = New Extents3d({box.MinPoint.TransformBy(Matrix3d.Displacement(-1 * out)), box.MaxPoint.TransformBy(Matrix3d.Displacement(out))})
        End Sub

        Public Overrides Sub TransformBy(transform As Matrix3d)
            box = New Extents3d({box.MinPoint.TransformBy(transform), box.MaxPoint.TransformBy(transform)})
        End Sub
    End Class

    Public Enum SubentityType
        Null
        Vertex
        Edge
        Face
    End Enum

    Public Structure SubentityId
        Public ReadOnly Property Type As SubentityType
        Friend ReadOnly Property Index As Integer

        Public Sub New(type As SubentityType, index As Integer)
            Me.Type = type
            Me.Index = index
        End Sub
    End Structure

    Public Class FullSubentityPath
        Public ReadOnly Property SubentId As SubentityId

        Friend Sub New(subentId As SubentityId)
            Me.SubentId = subentId
        End Sub
    End Class
End Namespace
