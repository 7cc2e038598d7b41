Imports Xunit

' The plug-in keeps Shared state, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Each test runs commands through the stand-in host, which dispatches them to the plug-in.</summary>
Public Class CommandTests

  ''' <summary>
  ''' Runs the drawing and input through the host in stubs with the assembly that holds
  ''' TORTERIOCommands; the result holds every echoed prompt with its answer, followed by the
  ''' entities that remain.
  ''' </summary>
  Private Shared Function Run(ByVal Drawing As String, ByVal Input As String) As String
    Return Autodesk.AutoCAD.Program.Run(GetType(TORTERIO.TORTERIOCommands).Assembly, Drawing, Input)
  End Function

  ''' <summary>The entities printed after the commands, one per line.</summary>
  Private Shared Function DrawingAfter(ByVal Output As String) As String()
    ' The prefix filter drops echoed prompts such as "Befehl: FOLLOWLINE" and keeps only the final
    ' entity listing.
    Return Output.Split(ChrW(10)).Select(Function(L) L.Trim()).
      Where(Function(L) L.StartsWith("LINE ") OrElse L.StartsWith("ARC ") OrElse L.StartsWith("PLINE ") OrElse L.StartsWith("POLYLINE2D ")).ToArray()
  End Function

  <Fact>
  Public Sub FollowLineTracesHoveredLinesAndReplacesThem()
    ' MOVE lines hover without ending the drag, and the empty line ends it. Each expected vertex
    ' reads x,y,bulge,start width,end width, the same order ReadEntity parses for PLINE words.
    Dim Output As String = Run("LINE 1,1 11,1" & vbLf & "LINE 11,1 11,11",
      "FOLLOWLINE" & vbLf & "6,1 11,6" & vbLf & "1,1" & vbLf & "MOVE 6,1" & vbLf & "MOVE 11,6" & vbLf & vbLf)
    Assert.Equal({"POLYLINE2D 1,1,0,1,1 11,1,0,1,1 11,11,0,1,1"}, DrawingAfter(Output))
  End Sub

  Private Shared Function Lines(ParamArray Text As String()) As String
    ' The trailing line feed turns a final "" argument into an empty input line, that is Enter.
    Return String.Join(vbLf, Text) & vbLf
  End Function

  Private Const Chain As String = "LINE 1,1 5,1" & vbLf & "LINE 5,1 5,5" & vbLf & "LINE 5,5 9,5" & vbLf & "LINE 5,5 5,9" & vbLf & "LINE 9,5 9,9"
  ''' <summary>
  ''' One point on each Chain line, in order: 3,1 lies on the first line and 9,7 on the last.
  ''' </summary>
  Private Const ChainSelection As String = "3,1 5,3 7,5 5,7 9,7"

  <Fact>
  Public Sub KreuzungFollowsToTheCrossingOrAroundTheLoopAndEinzelSwitchesBack()
    Dim Output As String = Run(Chain, Lines("FOLLOWLINE", ChainSelection, "1,1", "k", "MOVE 3,1", "e", "MOVE 7,5", ""))
    Assert.Equal({"POLYLINE2D 1,1,0,1,1 5,1,0,1,1 5,5,0,1,1 9,5,0,1,1"}, DrawingAfter(Output))
    ' 7,4 and 3,4 are the midpoints of the other two sides; the expected path closes by repeating
    ' 1,1 as a fourth vertex rather than with a CLOSED flag.
    Output = Run("LINE 1,1 9,1" & vbLf & "LINE 9,1 5,7" & vbLf & "LINE 5,7 1,1", Lines("FOLLOWLINE", "5,1 7,4 3,4", "1,1", "k", "MOVE 5,1", ""))
    Assert.Equal({"POLYLINE2D 1,1,0,1,1 9,1,0,1,1 5,7,0,1,1 1,1,0,1,1"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub ZurueckTakesBackTheLastStepButNotTheStartAndClicksAddFreeVertices()
    ' Each plain 20,20 ends a drag of its own, yet the expected result holds that vertex only
    ' once.
    Dim Output As String = Run(Chain, Lines("FOLLOWLINE", ChainSelection, "1,1", "z", "MOVE 3,1", "MOVE 5,3", "Zur", "20,20", "20,20", ""))
    Assert.Equal({"POLYLINE2D 1,1,0,1,1 5,1,0,1,1 20,20,0,1,1"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub ArcsKeepTheirCurvatureInEitherDirection()
    ' The drawn arc gets bulge tan(180°/4) = 1. Traced clockwise from 1,5 through 5,9, where the
    ' line crosses it, each quarter gets -tan(90°/4) = -0.4142.
    Dim Output As String = Run("ARC 5,5 4 0 180" & vbLf & "LINE 5,3 5,11",
      Lines("FOLLOWLINE", "7.8284,7.8284 5,10", "1,5", "MOVE 2.1716,7.8284", "MOVE 7.8284,7.8284", ""))
    Assert.Equal({"POLYLINE2D 1,5,-0.4142,1,1 5,9,-0.4142,1,1 9,5,0,1,1"}, DrawingAfter(Output))
    ' Bulge 1 puts a semicircle below 1,1-5,1 around 3,1 with radius 2. The point 1.5858,-0.4142
    ' lies on it at 225°, and the line meets it at 3,-1.
    Output = Run("PLINE 1,1,1 5,1 5,5" & vbLf & "LINE 3,-3 3,2", Lines("FOLLOWLINE", "5,3 3,1.5", "1,1", "MOVE 1.5858,-0.4142", "MOVE 3,0", ""))
    Assert.Equal({"POLYLINE2D 1,1,0.4142,1,1 3,-1,0,1,1 3,2,0,1,1"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub EqualLinesAreFollowedAsOne()
    ' 3,1 lies on both equal lines, so one pick selects both, yet the expected drawing keeps one
    ' of them unchanged.
    Dim Output As String = Run("LINE 1,1 5,1" & vbLf & "LINE 5,1 1,1" & vbLf & "LINE 5,1 5,5", Lines("FOLLOWLINE", "3,1 5,3", "1,1", "k", "MOVE 3,1", ""))
    Assert.Equal({"LINE 5,1 1,1", "POLYLINE2D 1,1,0,1,1 5,1,0,1,1 5,5,0,1,1"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub EmptySelectionIsReportedAndEnterAfterTheStartKeepsTheDrawing()
    Dim Drawing As String = "LINE 1,1 11,1" & vbLf & "LINE 6,-3 6,5"
    ' An empty selection line yields no ids, so GetSelection returns Error.
    Dim Output As String = Run(Drawing, Lines("FOLLOWLINE", ""))
    Assert.Contains("keine (zugelassenen) Geometrieelemente für Verfolgung gewählt (Linie, Polylinie, Bogen, ..)", Output)
    Assert.Equal({"LINE 1,1 11,1", "LINE 6,-3 6,5"}, DrawingAfter(Output))
    Assert.Equal({"LINE 1,1 11,1", "LINE 6,-3 6,5"}, DrawingAfter(Run(Drawing, Lines("FOLLOWLINE", "3,1 6,4", "2,1", ""))))
  End Sub

  <Fact>
  Public Sub VertexAddInsertsTheDraggedVertex()
    ' The input has no trailing line feed: after 6,4 ends the drag, the end of input ends the
    ' command loop.
    Dim Output As String = Run("PLINE 1,1 11,1 11,11",
      "VERTEXADD" & vbLf & "6,1" & vbLf & "6,1" & vbLf & "MOVE 6,3" & vbLf & "6,4")
    Assert.Equal({"PLINE 1,1 6,4 11,1 11,11"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub VertexAddWrapsOnTheClosingSegmentAndTakesTheWidthTheCodeTakes()
    ' 1,6 lies on the closing side from 1,11 to 1,1, so -1,6 goes last; the new vertices' widths,
    ' 7,7 and 4,4, are asserted exactly as the plug-in sets them.
    Dim Output As String = Run("PLINE CLOSED 1,1,0,1,2 11,1,0,3,4 11,11,0.5,5,6 1,11,0,7,8",
      Lines("VERTEXADD", "1,6", "1,6", "MOVE 0,6", "-1,6", "VERTEXADD", "1,1", "6,1", "6,-2"))
    Assert.Equal({"PLINE CLOSED 1,1,0,1,2 6,-2,0,4,4 11,1,0,3,4 11,11,0.5,5,6 1,11,0,7,8 -1,6,0,7,7"}, DrawingAfter(Output))
  End Sub

  <Fact>
  Public Sub VertexAddReportsAnotherEntityAndEnterOrACancelledDragChangesNothing()
    ' The third VERTEXADD runs out of input while MOVE 6,3 keeps the drag open, so Drag returns
    ' Cancel.
    Dim Output As String = Run("LINE 20,1 30,1" & vbLf & "PLINE 1,1 11,1", Lines("VERTEXADD", "25,1", "VERTEXADD", "6,1", "", "VERTEXADD", "6,1", "6,1", "MOVE 6,3"))
    Assert.Contains("Fehler bei Polylinienbearbeitung", Output)
    Assert.Equal({"LINE 20,1 30,1", "PLINE 1,1 11,1"}, DrawingAfter(Output))
  End Sub

End Class
