Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools

''' <summary>
'''     Die Befehle des Plug-ins
''' </summary>
Public Class TORTERIOCommands

  <CommandMethod("FOLLOWLINE")>
  Public Sub FollowLineCommand()
    ' The active drawing is traced with 0.0001 as the tolerance for comparing points.
    SelreRex.FollowLine(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument, True, 0.0001)
  End Sub

  <CommandMethod("VERTEXADD")>
  Public Sub VertexAddCommand()
    Dim AcadDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
    ' Remembers the newest message ID so that only the messages logged during this command are
    ' shown at the end.
    Dim msgLastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgAlle)
    Dim EntResult As PromptEntityResult = AcadDoc.Editor.GetEntity(vbLf & "Polylinie wählen: ")
    If EntResult.Status = PromptStatus.OK Then
      Using TrAct As Transaction = AcadDoc.Database.TransactionManager.StartTransaction
        ' Opened for write at once because, on success, its vertices are replaced in place by
        ' CopyFrom.
        Dim Curve As Curve = TrAct.GetObject(EntResult.ObjectId, OpenMode.ForWrite)
        Dim PolyNew As Polyline = Nothing
        Dim PntPicked, PntNew As Point3d
        If TORTERIOAcadPedit.VertexAdd(TrAct, AcadDoc, Curve, PolyNew, PntPicked, PntNew) Then
          ' Copying into the existing entity keeps its ObjectId; if VertexAdd fails, no Commit
          ' happens and disposing the transaction drops the change.
          CType(Curve, Polyline).CopyFrom(PolyNew)
          TrAct.Commit()
        End If
      End Using
    End If
    ' Prints only when something new was logged; MsgAlle takes every type, and the messages stay
    ' stored because Remove is False.
    If TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgAlle) > msgLastID Then
      TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOMessaging.MsgTypes.MsgAlle, Nothing, False, False)
    End If
  End Sub

End Class
