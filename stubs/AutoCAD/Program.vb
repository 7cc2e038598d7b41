' Stand-in for AutoCAD's host program: it loads the plug-in, reads a drawing into model space, runs
' the commands named in the input, answering their prompts from the following lines, and prints
' the entities left in model space. AutoCAD itself can't run here.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD

  Public Module Program

    Public Function Main(ByVal Args As String()) As Integer
      If Args.Length <> 2 Then
        Console.Error.WriteLine("Aufruf: dotnet run --project stubs/AutoCAD -- PLUGIN.dll DRAWING.txt < INPUT.txt")
        Return 2
      End If
      Console.Write(Run(Assembly.LoadFrom(Path.GetFullPath(Args(0))), File.ReadAllText(Args(1)), Console.In.ReadToEnd()))
      Return 0
    End Function

    Public Function Run(ByVal Plugin As Assembly, ByVal Drawing As String, ByVal Input As String) As String
      Dim Out As New StringWriter
      Dim Doc As New Document(New StringReader(Input), Out)
      Core.Application.DocumentManager.MdiActiveDocument = Doc
      Core.Application.SetSystemVariable("OSMODE", 0)
      For Each Line As String In Drawing.Split(ChrW(10)).Select(Function(L) L.Trim()).Where(Function(L) L <> "")
        Doc.Database.ModelSpace.AppendEntity(ReadEntity(Line))
      Next
      Dim Commands As List(Of MethodInfo) = Plugin.GetTypes().SelectMany(Function(T) T.GetMethods()).
        Where(Function(M) M.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).ToList()
      Do
        Dim Name As String = Doc.Editor.Ask("Befehl: ")
        If Name Is Nothing Then Exit Do
        If Name = "" Then Continue Do
        Dim Command As MethodInfo = Commands.FirstOrDefault(
          Function(M) String.Equals(M.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, Name, StringComparison.OrdinalIgnoreCase))
        If Command Is Nothing Then
          Out.WriteLine("Unbekannter Befehl """ & Name & """.")
        Else
          ' AutoCAD creates one instance of an instance command's class per document and reuses
          ' it; this stub creates a new instance for every call, so instance fields do not carry
          ' over from one command to the next.
          Command.Invoke(If(Command.IsStatic, Nothing, Activator.CreateInstance(Command.DeclaringType)), Nothing)
        End If
      Loop
      For Each Ent As Entity In Doc.Database.ModelSpace.Entities.Where(Function(E) Not E.IsErased)
        Out.WriteLine(Ent.ToString())
      Next
      Return Out.ToString()
    End Function

    ''' <summary>LINE x1,y1 x2,y2 · ARC cx,cy radius startDeg endDeg · PLINE [CLOSED] x,y[,bulge[,sw,ew]] ...</summary>
    Private Function ReadEntity(ByVal Text As String) As Entity
      Dim Words As String() = Text.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
      Dim Result As Curve
      Select Case Words(0).ToUpperInvariant()
        Case "LINE"
          Result = New Line
          Result.V.AddRange({New Vertex(ReadPoint(Words(1)), 0), New Vertex(ReadPoint(Words(2)), 0)})
        Case "ARC"
          Dim C As Point3d = ReadPoint(Words(1)), R As Double = Numbers(Words(2))(0)
          Dim A0 As Double = Numbers(Words(3))(0) * Math.PI / 180, A1 As Double = Numbers(Words(4))(0) * Math.PI / 180
          Dim Sweep As Double = (A1 - A0) Mod (2 * Math.PI)
          If Sweep <= 0 Then Sweep += 2 * Math.PI
          Result = New Arc
          Result.V.Add(New Vertex(New Point3d(C.X + R * Math.Cos(A0), C.Y + R * Math.Sin(A0), 0), Math.Tan(Sweep / 4)))
          Result.V.Add(New Vertex(New Point3d(C.X + R * Math.Cos(A1), C.Y + R * Math.Sin(A1), 0), 0))
        Case "PLINE"
          Result = New Polyline
          Result.IsClosed = Words(1).ToUpperInvariant() = "CLOSED"
          For Each Word As String In Words.Skip(If(Result.IsClosed, 2, 1))
            Dim N As Double() = Numbers(Word)
            Result.V.Add(New Vertex(New Point3d(N(0), N(1), 0), If(N.Length > 2, N(2), 0), If(N.Length > 4, N(3), 0), If(N.Length > 4, N(4), 0)))
          Next
        Case Else
          Throw New FormatException("Unbekannte Zeichnungszeile: " & Text)
      End Select
      Return Result
    End Function

    Private Function Numbers(ByVal Word As String) As Double()
      Return Word.Split(","c).Select(Function(S) Double.Parse(S, CultureInfo.InvariantCulture)).ToArray()
    End Function

    Private Function ReadPoint(ByVal Word As String) As Point3d
      Dim N As Double() = Numbers(Word)
      Return New Point3d(N(0), N(1), 0)
    End Function

    Friend Function TryPoint(ByVal Text As String, ByRef P As Point3d) As Boolean
      Dim Parts As String() = Text.Split(","c)
      Dim X, Y As Double
      ' Only a plain x,y pair counts as a point here; AutoCAD's command line also takes x,y,z and
      ' relative @ input, both of which make this return False.
      If Parts.Length = 2 AndAlso Double.TryParse(Parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, X) AndAlso
         Double.TryParse(Parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, Y) Then
        P = New Point3d(X, Y, 0)
        Return True
      End If
      Return False
    End Function

    Friend Function Num(ByVal Value As Double) As String
      Return (Math.Round(Value, 4) + 0.0).ToString("0.####", CultureInfo.InvariantCulture)
    End Function

    Friend Function Pnt(ByVal P As Point3d) As String
      Return Num(P.X) & "," & Num(P.Y)
    End Function

    Friend Function PolyText(ByVal Kind As String, ByVal Poly As Curve) As String
      Dim Words As New List(Of String) From {Kind}
      If Poly.IsClosed Then Words.Add("CLOSED")
      For Each Vtx As Vertex In Poly.V
        Dim Word As String = Pnt(Vtx.P)
        Dim HasWidth As Boolean = Vtx.StartWidth <> 0 OrElse Vtx.EndWidth <> 0
        If HasWidth OrElse Vtx.Bulge <> 0 Then Word &= "," & Num(Vtx.Bulge)
        If HasWidth Then Word &= "," & Num(Vtx.StartWidth) & "," & Num(Vtx.EndWidth)
        Words.Add(Word)
      Next
      Return String.Join(" ", Words)
    End Function

  End Module

End Namespace
