Imports Xunit

' The plug-in keeps Shared state, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Each test runs commands through the stand-in host, which dispatches them to the plug-in.</summary>
Public Class CommandTests

  Private Shared Function Run(ByVal Drawing As String, ByVal Input As String) As String
    Return Autodesk.AutoCAD.Program.Run(GetType(TORTERIO.TORTERIOCommands).Assembly, Drawing, Input)
  End Function

  ''' <summary>The entities printed after the commands, one per line.</summary>
  Private Shared Function DrawingAfter(ByVal Output As String) As String()
    Return Output.Split(ChrW(10)).Select(Function(L) L.Trim()).
      Where(Function(L) L.StartsWith("LINE ") OrElse L.StartsWith("ARC ") OrElse L.StartsWith("PLINE ") OrElse L.StartsWith("POLYLINE2D ")).ToArray()
  End Function

  <Fact>
  Public Sub FollowLineTracesHoveredLinesAndReplacesThem()
    Dim Output As String = Run("LINE 1,1 11,1" & vbLf & "LINE 11,1 11,11",
      "FOLLOWLINE" & vbLf & "6,1 11,6" & vbLf & "1,1" & vbLf & "MOVE 6,1" & vbLf & "MOVE 11,6" & vbLf & vbLf)
    Assert.Equal({"POLYLINE2D 1,1,0,1,1 11,1,0,1,1 11,11,0,1,1"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub VertexAddInsertsTheDraggedVertex()
    Dim Output As String = Run("PLINE 1,1 11,1 11,11",
      "VERTEXADD" & vbLf & "6,1" & vbLf & "6,1" & vbLf & "MOVE 6,3" & vbLf & "6,4")
    Assert.Equal({"PLINE 1,1 6,4 11,1 11,11"}, DrawingAfter(Output))
  End Sub

End Class
