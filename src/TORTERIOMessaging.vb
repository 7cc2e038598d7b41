Imports Autodesk.AutoCAD.EditorInput

Namespace TORTERIOTools
  ''' <summary>
  '''     Sammelt Meldungen mit steigender ID und zeigt sie in der Befehlszeile
  ''' </summary>
  Public Class TORTERIOMessaging

    ''' <summary>
    ''' MsgAlle stands for every type.
    ''' </summary>
    Public Enum MsgTypes
      MsgAlle
      MsgCheck
    End Enum

    Private Class Message
      Public ID As Long
      Public Text, Source As String
      Public Ex As Exception
      Public MsgType As MsgTypes
    End Class

    Private Shared pMessages As New List(Of Message)
    Private Shared pLastID As Long = 0

    ''' <summary>
    ''' ShowNow shows the message at once, on Target or, when it is Nothing, the active document's editor.
    ''' </summary>
    Public Shared Sub MessageAdd(ByVal Text As String, ByVal Source As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes,
                                 ByVal ShowNow As Boolean, ByVal Target As Editor)
      pLastID += 1
      pMessages.Add(New Message With {.ID = pLastID, .Text = Text, .Source = Source, .Ex = Ex, .MsgType = MsgType})
      If ShowNow Then MessagesShow(pLastID - 1, MsgType, Target, False, False)
    End Sub

    ''' <summary>
    ''' The ID of the last message of that type, 0 when there is none.
    ''' </summary>
    Public Shared Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
      Dim Found As Message = pMessages.LastOrDefault(Function(Msg) MsgType = MsgTypes.MsgAlle OrElse Msg.MsgType = MsgType)
      Return If(Found Is Nothing, 0, Found.ID)
    End Function

    ''' <summary>
    ''' Writes the messages of that type after FromID: text, source and exception, or only the text
    ''' when TextOnly; Remove drops them once shown.
    ''' </summary>
    Public Shared Sub MessagesShow(ByVal FromID As Long, ByVal MsgType As MsgTypes, ByVal Target As Editor, ByVal Remove As Boolean, ByVal TextOnly As Boolean)
      If Target Is Nothing Then Target = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor
      Dim Shown As List(Of Message) = pMessages.FindAll(Function(Msg) Msg.ID > FromID AndAlso (MsgType = MsgTypes.MsgAlle OrElse Msg.MsgType = MsgType))
      For Each Msg As Message In Shown
        Dim Line As String = Msg.Text
        If Not TextOnly Then Line &= " [" & Msg.Source & "]" & If(Msg.Ex Is Nothing, "", ": " & Msg.Ex.Message)
        Target.WriteMessage(vbLf & Line)
      Next
      If Remove Then pMessages.RemoveAll(Function(Msg) Shown.Contains(Msg))
    End Sub

  End Class
End Namespace
