' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput: the command line's prompts and jigs, as far
' as the plug-in calls them. AutoCAD itself can't run here: the user's answers are read line by
' line from the host's input, and each prompt is written with its answer to the host's output.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.EditorInput

  Public Enum PromptStatus
    OK
    None
    Cancel
    [Error]
    Keyword
  End Enum

  Public Enum SamplerStatus
    OK
    NoChange
    Cancel
  End Enum

  Public Class PromptResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property StringResult As String

    Friend Sub New(ByVal Status As PromptStatus, Optional ByVal StringResult As String = "")
      Me.Status = Status
      Me.StringResult = StringResult
    End Sub
  End Class

  Public Class PromptPointResult
    Inherits PromptResult
    Public ReadOnly Property Value As Point3d

    Friend Sub New(ByVal Status As PromptStatus, Optional ByVal Value As Point3d = Nothing, Optional ByVal StringResult As String = "")
      MyBase.New(Status, StringResult)
      Me.Value = Value
    End Sub
  End Class

  Public Class PromptEntityResult
    Inherits PromptResult
    Public ReadOnly Property ObjectId As ObjectId

    Friend Sub New(ByVal Status As PromptStatus, ByVal Id As ObjectId)
      MyBase.New(Status)
      ObjectId = Id
    End Sub
  End Class

  Public Class PromptSelectionResult
    Inherits PromptResult
    Public ReadOnly Property Value As SelectionSet

    Friend Sub New(ByVal Status As PromptStatus, ByVal Value As SelectionSet)
      MyBase.New(Status)
      Me.Value = Value
    End Sub
  End Class

  Public Class SelectionSet
    Private ReadOnly pIds As ObjectId()

    Friend Sub New(ByVal Ids As ObjectId())
      pIds = Ids
    End Sub

    Public Function GetObjectIds() As ObjectId()
      Return pIds
    End Function
  End Class

  Public Class FullSubentityPath
    Private ReadOnly pIds As ObjectId()

    Friend Sub New(ByVal Ids As ObjectId())
      pIds = Ids
    End Sub

    Public Function GetObjectIds() As ObjectId()
      Return pIds
    End Function
  End Class

  Public Class InputPointContext
    Public ReadOnly Property RawPoint As Point3d
    Private ReadOnly pPicked As FullSubentityPath()

    Friend Sub New(ByVal RawPoint As Point3d, ByVal Picked As FullSubentityPath())
      Me.RawPoint = RawPoint
      pPicked = Picked
    End Sub

    Public Function GetPickedEntities() As FullSubentityPath()
      Return pPicked
    End Function
  End Class

  Public Class PointMonitorEventArgs
    Inherits EventArgs
    Public ReadOnly Property Context As InputPointContext

    Friend Sub New(ByVal Context As InputPointContext)
      Me.Context = Context
    End Sub
  End Class

  Public Class KeywordCollection
    Inherits Collection(Of String)
  End Class

  Public Class JigPromptPointOptions
    Public ReadOnly Property Message As String
    Public ReadOnly Property Keywords As New KeywordCollection
    Public Property BasePoint As Point3d
    Public Property UseBasePoint As Boolean

    Public Sub New(ByVal Message As String)
      Me.Message = Message
    End Sub
  End Class

  ''' <summary>Answers the jig's Sampler with the line that the user gave during a drag.</summary>
  Public Class JigPrompts
    Private ReadOnly pEditor As Editor
    Friend Input As String
    Friend Result As PromptPointResult

    Friend Sub New(ByVal Editor As Editor)
      pEditor = Editor
    End Sub

    ''' <summary>A point, or a keyword of Options that the input starts (case-insensitive).</summary>
    Public Function AcquirePoint(ByVal Options As JigPromptPointOptions) As PromptPointResult
      pEditor.LastPrompt = Options.Message
      Dim P As Point3d
      Dim Word As String = Options.Keywords.FirstOrDefault(Function(K) K.StartsWith(Input, StringComparison.OrdinalIgnoreCase))
      If Program.TryPoint(Input, P) Then
        Result = New PromptPointResult(PromptStatus.OK, P)
      ElseIf Word IsNot Nothing Then
        Result = New PromptPointResult(PromptStatus.Keyword, StringResult:=Word)
      Else
        Result = New PromptPointResult(PromptStatus.Error)
      End If
      Return Result
    End Function
  End Class

  Public MustInherit Class Jig
    Protected Friend MustOverride Function Sampler(ByVal Prompts As JigPrompts) As SamplerStatus
  End Class

  Public MustInherit Class DrawJig
    Inherits Jig
    Protected Friend MustOverride Function WorldDraw(ByVal Draw As WorldDraw) As Boolean
  End Class

  Public MustInherit Class EntityJig
    Inherits Jig
    Protected ReadOnly Property Entity As Entity
    Protected Friend MustOverride Function Update() As Boolean

    Protected Sub New(ByVal Ent As Entity)
      Entity = Ent
    End Sub
  End Class

  Public Class Editor
    Private ReadOnly pDocument As Document
    Private ReadOnly pIn As TextReader
    Private ReadOnly pOut As TextWriter
    Friend LastPrompt As String = ""

    Public Event PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs)

    Friend Sub New(ByVal Document As Document, ByVal Input As TextReader, ByVal Output As TextWriter)
      pDocument = Document : pIn = Input : pOut = Output
    End Sub

    ''' <summary>The user's answer, trimmed, written after Prompt; Nothing at the end of input.</summary>
    Friend Function Ask(ByVal Prompt As String) As String
      Dim Answer As String = pIn.ReadLine()
      If Answer IsNot Nothing Then
        Answer = Answer.Trim()
        Echo(Prompt & Answer)
      End If
      Return Answer
    End Function

    Private Sub Echo(ByVal Line As String)
      pOut.WriteLine(Line.Trim(ChrW(10)))
    End Sub

    ''' <summary>The entities of the drawing within 0.1 of P, in the drawing's order.</summary>
    Private Function EntitiesAt(ByVal P As Point3d) As List(Of Entity)
      Return pDocument.Database.ModelSpace.Entities.Where(
        Function(E) Not E.IsErased AndAlso CType(E, Curve).GetClosestPointTo(P, False).DistanceTo(P) <= 0.1).ToList()
    End Function

    ''' <summary>
    ''' AutoCAD's WriteMessage writes the text exactly as given, so callers put "\n" in themselves;
    ''' this stub strips line feeds from both ends and ends every message on its own line.
    ''' </summary>
    Public Sub WriteMessage(ByVal Message As String)
      Echo(Message)
    End Sub

    ''' <summary>There is no screen; what was written is handed on.</summary>
    Public Sub UpdateScreen()
      pOut.Flush()
    End Sub

    Public Function GetPoint(ByVal Message As String) As PromptPointResult
      Dim Answer As String = Ask(Message), P As Point3d
      If Answer Is Nothing Then Return New PromptPointResult(PromptStatus.Cancel)
      If Answer = "" Then Return New PromptPointResult(PromptStatus.None)
      Return If(Program.TryPoint(Answer, P), New PromptPointResult(PromptStatus.OK, P), New PromptPointResult(PromptStatus.Error))
    End Function

    Public Function GetEntity(ByVal Message As String) As PromptEntityResult
      Dim Answer As String = Ask(Message), P As Point3d
      If Answer Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, Nothing)
      Dim Found As List(Of Entity) = If(Program.TryPoint(Answer, P), EntitiesAt(P), New List(Of Entity))
      If Found.Count = 0 Then Return New PromptEntityResult(PromptStatus.Error, Nothing)
      Return New PromptEntityResult(PromptStatus.OK, Found(0).ObjectId)
    End Function

    ''' <summary>Points on one line; each selects the entities near it.</summary>
    Public Function GetSelection() As PromptSelectionResult
      ' Unlike AutoCAD, which keeps asking for objects until Enter, one input line is the whole
      ' answer here, and any word on it that is not an x,y point is skipped.
      Dim Answer As String = Ask("Objekte wählen: ")
      If Answer Is Nothing Then Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
      Dim Ids As New List(Of ObjectId), P As Point3d
      For Each Word As String In Answer.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If Program.TryPoint(Word, P) Then Ids.AddRange(EntitiesAt(P).Select(Function(E) E.ObjectId))
      Next
      Return New PromptSelectionResult(If(Ids.Count > 0, PromptStatus.OK, PromptStatus.Error), New SelectionSet(Ids.Distinct().ToArray()))
    End Function

    ''' <summary>
    ''' Per line: "MOVE x,y" moves the cursor; "x,y" moves it and ends with OK; a keyword ends with
    ''' Keyword; an empty line ends with None; the end of input cancels.
    ''' </summary>
    Public Function Drag(ByVal Jig As Jig) As PromptResult
      Dim Prompts As New JigPrompts(Me)
      If TypeOf Jig Is DrawJig Then CType(Jig, DrawJig).WorldDraw(New WorldDraw)
      Do
        Dim Answer As String = pIn.ReadLine()
        If Answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel)
        Answer = Answer.Trim()
        If Answer = "" Then
          Echo(LastPrompt)
          Return New PromptResult(PromptStatus.None)
        End If
        Dim IsMove As Boolean = Answer.StartsWith("MOVE ", StringComparison.OrdinalIgnoreCase)
        Dim P As Point3d
        Prompts.Input = If(IsMove, Answer.Substring(5).Trim(), Answer)
        If Program.TryPoint(Prompts.Input, P) Then
          Dim Picked As FullSubentityPath() = EntitiesAt(P).Select(Function(E) New FullSubentityPath({E.ObjectId})).ToArray()
          ' AutoCAD raises PointMonitor whenever the cursor moves; here it is raised at most once
          ' per input line, only when that line parses as x,y, and before Sampler sees the line.
          RaiseEvent PointMonitor(Me, New PointMonitorEventArgs(New InputPointContext(P, Picked)))
        End If
        Dim Sampled As SamplerStatus = Jig.Sampler(Prompts)
        Echo(LastPrompt & Answer)
        If Prompts.Result.Status = PromptStatus.Keyword Then Return Prompts.Result
        If Prompts.Result.Status = PromptStatus.OK Then
          If Sampled = SamplerStatus.OK AndAlso TypeOf Jig Is DrawJig Then CType(Jig, DrawJig).WorldDraw(New WorldDraw)
          If Sampled = SamplerStatus.OK AndAlso TypeOf Jig Is EntityJig Then CType(Jig, EntityJig).Update()
          If Not IsMove Then Return New PromptResult(PromptStatus.OK)
        Else
          pOut.WriteLine("Punkt oder Option erforderlich.")
        End If
      Loop
    End Function
  End Class

End Namespace
