' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry: the points, vectors and collections that the
' plug-in calls. AutoCAD itself can't run here.
Imports System.Collections.ObjectModel

Namespace Autodesk.AutoCAD.Geometry

  Public Structure Point3d
    Public ReadOnly X, Y, Z As Double

    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
      Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub

    Public Function DistanceTo(ByVal Other As Point3d) As Double
      Return Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2 + (Z - Other.Z) ^ 2)
    End Function

    Public Shared Operator =(ByVal A As Point3d, ByVal B As Point3d) As Boolean
      Return A.DistanceTo(B) <= 0.0000000001
    End Operator

    Public Shared Operator <>(ByVal A As Point3d, ByVal B As Point3d) As Boolean
      Return Not A = B
    End Operator
  End Structure

  Public Structure Point2d
    Public ReadOnly X, Y As Double

    Public Sub New(ByVal X As Double, ByVal Y As Double)
      Me.X = X : Me.Y = Y
    End Sub
  End Structure

  Public Structure Vector3d
    Public ReadOnly X, Y, Z As Double
    Public Shared ReadOnly ZAxis As New Vector3d(0, 0, 1)

    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
      Me.X = X : Me.Y = Y : Me.Z = Z
    End Sub
  End Structure

  Public Class Point3dCollection
    Inherits Collection(Of Point3d)
  End Class

  Public Class DoubleCollection
    Inherits Collection(Of Double)
  End Class

End Namespace
