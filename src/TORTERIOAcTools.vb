Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIOAcadConn
  ''' <summary>
  '''     Hilfsfunktionen für den Zugriff auf AutoCAD
  ''' </summary>
  Public Class TORTERIOAcTools

    ''' <summary>
    '''     Der aktuelle Zeichenbereich
    ''' </summary>
    Public Shared Function getActiveSpace(ByRef TrAct As Transaction, ByRef Database As Database, ByVal Mode As OpenMode) As BlockTableRecord
      ' Opens the space the drawing currently works in through the caller's transaction; the
      ' DBObject is narrowed to BlockTableRecord implicitly, which compiles only with Option
      ' Strict off.
      Return TrAct.GetObject(Database.CurrentSpaceId, Mode)
    End Function

    Public Shared Function getObjectByObjectID(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByVal Mode As OpenMode) As DBObject
      Return TrAct.GetObject(ObjID, Mode)
    End Function

    Public Shared Function getEntityByObjectID(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByVal Mode As OpenMode) As Entity
      Return TrAct.GetObject(ObjID, Mode)
    End Function

    ''' <summary>
    ''' The points come back in a new collection; IntersectType says which curve may be extended,
    ''' and the zero markers ask for the whole entities rather than subentities.
    ''' </summary>
    Public Shared Function getIntersectPoints(ByRef Curve1 As Curve, ByRef Curve2 As Curve, ByVal IntersectType As Intersect) As Point3dCollection
      Dim returnValue As New Point3dCollection
      Curve1.IntersectWith(Curve2, IntersectType, returnValue, IntPtr.Zero, IntPtr.Zero)
      Return returnValue
    End Function

    ''' <summary>
    '''     Bulge of a line (0) or an arc traced from StartVertex: positive from the arc's StartPoint
    '''     (counter-clockwise), negative from its EndPoint
    ''' </summary>
    Public Shared Function getBulge(ByRef Curve As Curve, ByVal StartVertex As Point3d, ByVal Tolerance As Double) As Double
      Dim returnValue As Double = 0
      If TypeOf Curve Is Arc Then
        Dim ArcCurve As Arc = Curve
        ' A quarter circle has TotalAngle π/2, giving tan(π/8) ≈ 0.414; a half circle gives
        ' tan(π/4) = 1; a Line never enters here and keeps 0.
        returnValue = Math.Tan(ArcCurve.TotalAngle / 4)
        ' Entering the arc at its EndPoint means walking it clockwise, so the sign flips; a vertex
        ' that is within Tolerance of neither end keeps the positive value.
        If ArcCurve.EndPoint.DistanceTo(StartVertex) < Tolerance Then returnValue = -returnValue
      End If
      Return returnValue
    End Function

    ''' <summary>
    '''     Asks for a point with the object snaps OSMODE, which are restored afterwards
    ''' </summary>
    Public Shared Sub getPoint(ByRef Editor As Editor, ByVal Message As String, ByRef Point As Point3d, ByRef IsPicked As Boolean,
                               ByVal OSMODE As Integer, ByVal ShowErrors As Boolean)
      ' Stays Nothing if reading OSMODE throws, so the Finally block then leaves the variable
      ' untouched.
      Dim OldOSMODE As Object = Nothing
      Try
        OldOSMODE = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE")
        Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", OSMODE)
        Dim PntResult As PromptPointResult = Editor.GetPoint(Message)
        ' Any status other than OK leaves Point as the caller passed it, so callers must check
        ' IsPicked.
        IsPicked = PntResult.Status = PromptStatus.OK
        If IsPicked Then Point = PntResult.Value
      Catch ex As Exception
        ' The error is stored under this source in any case; ShowErrors only decides whether it is
        ' also printed at once.
        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Punktwahl", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getPoint", ex,
          TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, ShowErrors, Nothing)
      Finally
        If OldOSMODE IsNot Nothing Then Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", OldOSMODE)
      End Try
    End Sub

  End Class
End Namespace
