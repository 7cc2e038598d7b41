' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices: the drawing database, its objects and
' transactions, as far as the plug-in calls them. AutoCAD itself can't run here; there is no undo.
Imports System.Collections.ObjectModel

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Enum OpenMode
    ForRead
    ForWrite
  End Enum

  Public Structure Handle
    Public ReadOnly Value As Long

    Public Sub New(ByVal Value As Long)
      Me.Value = Value
    End Sub
  End Structure

  ''' <summary>Refers to an object of the database; equal ids refer to the same object.</summary>
  Public Structure ObjectId
    Friend ReadOnly Obj As DBObject

    Friend Sub New(ByVal Obj As DBObject)
      Me.Obj = Obj
    End Sub

    Public ReadOnly Property Handle As Handle
      Get
        Return Obj.Handle
      End Get
    End Property
  End Structure

  Public Class DBObject
    Implements IDisposable

    ''' <summary>0 while the object is not in a database.</summary>
    Friend HandleValue As Long
    Friend IsErased As Boolean
    Private pIsDisposed As Boolean

    Public ReadOnly Property Handle As Handle
      Get
        Return New Handle(HandleValue)
      End Get
    End Property

    Public ReadOnly Property ObjectId As ObjectId
      Get
        Return If(HandleValue > 0, New ObjectId(Me), Nothing)
      End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean
      Get
        Return pIsDisposed
      End Get
    End Property

    Public Sub [Erase]()
      IsErased = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      pIsDisposed = True
    End Sub

    ''' <summary>A copy that is not in the database.</summary>
    Public Overridable Function Clone() As Object
      Dim Copy As DBObject = MemberwiseClone()
      Copy.HandleValue = 0
      Copy.IsErased = False
      Copy.pIsDisposed = False
      Return Copy
    End Function
  End Class

  Public Class DBObjectCollection
    Inherits Collection(Of DBObject)
  End Class

  Public Class ObjectIdCollection
    Inherits Collection(Of ObjectId)
  End Class

  ''' <summary>A space of the drawing: the entities appended to it, in order.</summary>
  Public Class BlockTableRecord
    Inherits DBObject

    Friend ReadOnly Entities As New List(Of Entity)
    Private ReadOnly pDatabase As Database

    Friend Sub New(ByVal Database As Database)
      pDatabase = Database
      Database.Register(Me)
    End Sub

    Public Function AppendEntity(ByVal Ent As Entity) As ObjectId
      pDatabase.Register(Ent)
      Entities.Add(Ent)
      Return Ent.ObjectId
    End Function
  End Class

  Public Class Database
    Private pLastHandle As Long
    Friend ReadOnly ModelSpace As BlockTableRecord
    Public ReadOnly Property TransactionManager As New TransactionManager

    Public Sub New()
      ModelSpace = New BlockTableRecord(Me)
    End Sub

    Public ReadOnly Property CurrentSpaceId As ObjectId
      Get
        Return ModelSpace.ObjectId
      End Get
    End Property

    Friend Sub Register(ByVal Obj As DBObject)
      pLastHandle += 1
      Obj.HandleValue = pLastHandle
    End Sub
  End Class

  Public Class TransactionManager
    Friend ReadOnly Open As New List(Of Transaction)

    Public Function StartTransaction() As Transaction
      Dim TrAct As New Transaction(Me)
      Open.Add(TrAct)
      Return TrAct
    End Function

    ''' <summary>The transaction started last of those still open, or Nothing.</summary>
    Public ReadOnly Property TopTransaction As Transaction
      Get
        Return Open.LastOrDefault
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Changes take effect at once and stay; only objects added through a transaction that ends
  ''' without Commit are erased again.
  ''' </summary>
  Public Class Transaction
    Implements IDisposable

    Private ReadOnly pManager As TransactionManager
    Private ReadOnly pCreated As New List(Of DBObject)
    Private pCommitted As Boolean

    Friend Sub New(ByVal Manager As TransactionManager)
      pManager = Manager
    End Sub

    Public Function GetObject(ByVal Id As ObjectId, ByVal Mode As OpenMode) As DBObject
      Return Id.Obj
    End Function

    Public Sub AddNewlyCreatedDBObject(ByVal Obj As DBObject, ByVal Add As Boolean)
      If Add Then pCreated.Add(Obj)
    End Sub

    Public Sub Commit()
      pCommitted = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Not pCommitted Then pCreated.ForEach(Sub(Obj) Obj.Erase())
      pManager.Open.Remove(Me)
    End Sub
  End Class

End Namespace
