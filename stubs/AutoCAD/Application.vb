' Stand-in for AutoCAD's application, document, drawing and command registration types, as far as
' the plug-in calls them. AutoCAD itself can't run here; there is no screen and no object snap.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices

  Public Class Document
    Public ReadOnly Property Database As New Database
    Public ReadOnly Property Editor As Editor

    Friend Sub New(ByVal Input As TextReader, ByVal Output As TextWriter)
      Editor = New Editor(Me, Input, Output)
    End Sub

    Public Function LockDocument() As DocumentLock
      Return New DocumentLock
    End Function
  End Class

  ''' <summary>Nothing else runs beside the plug-in, so there is nothing to lock out.</summary>
  Public Class DocumentLock
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class DocumentCollection
    Public Property MdiActiveDocument As Document
  End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

  Public NotInheritable Class Application
    Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    ''' <summary>Only kept: the stand-in has no object snaps that OSMODE could switch.</summary>
    Friend Shared ReadOnly SystemVariables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function GetSystemVariable(ByVal Name As String) As Object
      Return SystemVariables(Name)
    End Function

    Public Shared Sub SetSystemVariable(ByVal Name As String, ByVal Value As Object)
      SystemVariables(Name) = Value
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

  Public Class WorldDraw
    Public ReadOnly Property Geometry As New WorldGeometry
  End Class

  Public Class WorldGeometry
    ''' <summary>There is no screen: nothing is drawn, so drawing is never aborted (False).</summary>
    Public Function Polyline(ByVal Points As Point3dCollection, ByVal Normal As Vector3d, ByVal SubEntityMarker As IntPtr) As Boolean
      Return False
    End Function
  End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

  <AttributeUsage(AttributeTargets.Method)>
  Public NotInheritable Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly Property GlobalName As String

    Public Sub New(ByVal GlobalName As String)
      Me.GlobalName = GlobalName
    End Sub
  End Class

End Namespace
