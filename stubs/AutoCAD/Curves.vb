' Stand-in for AutoCAD's curve entities (Line, Arc, Polyline, Polyline2d). AutoCAD itself can't
' run here. One small core serves all four: a curve is a list of vertices, each with the bulge of
' the segment that starts at it (tan of a quarter of the segment's sweep, positive counter-
' clockwise); a parameter is a segment index plus the fraction of that segment.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Enum Intersect
    OnBothOperands
    ExtendThis
    ExtendArgument
    ExtendBoth
  End Enum

  Public Enum Poly2dType
    ''' <summary>
    ''' Only SimplePoly exists here, while AutoCAD's Poly2dType also has fit-curve and spline kinds.
    ''' </summary>
    SimplePoly
  End Enum

  Friend Structure Vertex
    Public P As Point3d
    Public Bulge, StartWidth, EndWidth As Double

    Public Sub New(ByVal P As Point3d, ByVal Bulge As Double, Optional ByVal StartWidth As Double = 0, Optional ByVal EndWidth As Double = 0)
      Me.P = P : Me.Bulge = Bulge : Me.StartWidth = StartWidth : Me.EndWidth = EndWidth
    End Sub
  End Structure

  ''' <summary>A straight (Bulge 0) or circular segment from P1 to P2.</summary>
  Friend Class Seg
    Public ReadOnly P1, P2 As Point3d
    Public ReadOnly Bulge As Double
    Private Const Eps As Double = 0.000000001

    Public Sub New(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal Bulge As Double)
      Me.P1 = P1 : Me.P2 = P2 : Me.Bulge = Bulge
    End Sub

    Public ReadOnly Property Sweep As Double
      Get
        Return 4 * Math.Atan(Bulge)
      End Get
    End Property

    Public ReadOnly Property Center As Point3d
      Get
        Dim dx As Double = P2.X - P1.X, dy As Double = P2.Y - P1.Y
        Dim c As Double = Math.Sqrt(dx * dx + dy * dy), s As Double = Bulge * c / 2
        Dim k As Double = (c * c / 4 - s * s) / (2 * s) / c
        Return New Point3d((P1.X + P2.X) / 2 - dy * k, (P1.Y + P2.Y) / 2 + dx * k, 0)
      End Get
    End Property

    Public ReadOnly Property Radius As Double
      Get
        Return Center.DistanceTo(P1)
      End Get
    End Property

    Public ReadOnly Property Length As Double
      Get
        Return If(Bulge = 0, P1.DistanceTo(P2), Radius * Math.Abs(Sweep))
      End Get
    End Property

    Public Shared Function Angle(ByVal C As Point3d, ByVal P As Point3d) As Double
      Return Math.Atan2(P.Y - C.Y, P.X - C.X)
    End Function

    Public Function PointAt(ByVal t As Double) As Point3d
      If Bulge = 0 Then Return New Point3d(P1.X + t * (P2.X - P1.X), P1.Y + t * (P2.Y - P1.Y), 0)
      Dim C As Point3d = Center, a As Double = Angle(C, P1) + t * Sweep
      Return New Point3d(C.X + Radius * Math.Cos(a), C.Y + Radius * Math.Sin(a), 0)
    End Function

    ''' <summary>The fraction of P along the segment, its line or circle unbounded.</summary>
    Public Function FractionOf(ByVal P As Point3d) As Double
      If Bulge = 0 Then
        Dim dx As Double = P2.X - P1.X, dy As Double = P2.Y - P1.Y
        Return ((P.X - P1.X) * dx + (P.Y - P1.Y) * dy) / (dx * dx + dy * dy)
      End If
      Dim C As Point3d = Center
      Dim d As Double = ((Angle(C, P) - Angle(C, P1)) * Math.Sign(Bulge)) Mod (2 * Math.PI)
      If d < 0 Then d += 2 * Math.PI
      If d > 2 * Math.PI - Eps Then d -= 2 * Math.PI
      Return d / Math.Abs(Sweep)
    End Function

    Public Function ClosestFraction(ByVal P As Point3d) As Double
      Dim t As Double = FractionOf(P)
      If Bulge = 0 OrElse t <= 1 Then Return Math.Min(Math.Max(t, 0), 1)
      Return If(P.DistanceTo(P1) < P.DistanceTo(P2), 0, 1)
    End Function

    ''' <summary>Whether P, on the segment's line or circle, lies within it or its extension.</summary>
    Public Function Holds(ByVal P As Point3d, ByVal ExtendStart As Boolean, ByVal ExtendEnd As Boolean) As Boolean
      If Bulge <> 0 AndAlso (ExtendStart OrElse ExtendEnd) Then Return True
      Dim t As Double = FractionOf(P)
      Return (t >= -Eps OrElse ExtendStart) AndAlso (t <= 1 + Eps OrElse ExtendEnd)
    End Function

    Public Function Part(ByVal t0 As Double, ByVal t1 As Double) As Seg
      Return New Seg(PointAt(t0), PointAt(t1), Math.Tan(Sweep * (t1 - t0) / 4))
    End Function

    ''' <summary>The points where the lines or circles of both segments meet.</summary>
    Public Function Crossings(ByVal Other As Seg) As List(Of Point3d)
      Dim Result As New List(Of Point3d)
      If Bulge = 0 AndAlso Other.Bulge = 0 Then
        Dim dx As Double = P2.X - P1.X, dy As Double = P2.Y - P1.Y
        Dim ex As Double = Other.P2.X - Other.P1.X, ey As Double = Other.P2.Y - Other.P1.Y
        Dim Denom As Double = dx * ey - dy * ex
        If Math.Abs(Denom) > Eps Then
          Dim u As Double = ((Other.P1.X - P1.X) * ey - (Other.P1.Y - P1.Y) * ex) / Denom
          Result.Add(PointAt(u))
        End If
      ElseIf Bulge = 0 Then
        Return Other.Crossings(Me)
      ElseIf Other.Bulge = 0 Then
        ' Line P1 + u (P2 - P1) against this circle.
        Dim C As Point3d = Center, R As Double = Radius
        Dim dx As Double = Other.P2.X - Other.P1.X, dy As Double = Other.P2.Y - Other.P1.Y
        Dim fx As Double = Other.P1.X - C.X, fy As Double = Other.P1.Y - C.Y
        Dim a As Double = dx * dx + dy * dy, b As Double = 2 * (fx * dx + fy * dy)
        Dim Disc As Double = b * b - 4 * a * (fx * fx + fy * fy - R * R)
        If Disc >= 0 Then
          For Each u As Double In {(-b - Math.Sqrt(Disc)) / (2 * a), (-b + Math.Sqrt(Disc)) / (2 * a)}
            Result.Add(Other.PointAt(u))
          Next
        End If
      Else
        Dim C1 As Point3d = Center, C2 As Point3d = Other.Center
        Dim r1 As Double = Radius, r2 As Double = Other.Radius, d As Double = C1.DistanceTo(C2)
        If d > Eps AndAlso d <= r1 + r2 + Eps AndAlso d >= Math.Abs(r1 - r2) - Eps Then
          Dim a As Double = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
          Dim h As Double = Math.Sqrt(Math.Max(0, r1 * r1 - a * a))
          Dim ux As Double = (C2.X - C1.X) / d, uy As Double = (C2.Y - C1.Y) / d
          Result.Add(New Point3d(C1.X + a * ux - h * uy, C1.Y + a * uy + h * ux, 0))
          Result.Add(New Point3d(C1.X + a * ux + h * uy, C1.Y + a * uy - h * ux, 0))
        End If
      End If
      Return Result
    End Function
  End Class

  Public MustInherit Class Entity
    Inherits DBObject

    ''' <summary>Nothing is drawn: there is no screen.</summary>
    Public Function WorldDraw(ByVal Draw As WorldDraw) As Boolean
      ' Draws nothing and returns True, whereas in AutoCAD the entity puts its own geometry into
      ' Draw.
      Return True
    End Function
  End Class

  Public MustInherit Class Curve
    Inherits Entity

    Friend V As New List(Of Vertex)
    Friend IsClosed As Boolean

    Friend Function Segs() As List(Of Seg)
      Dim Result As New List(Of Seg)
      For i As Integer = 0 To If(IsClosed, V.Count, V.Count - 1) - 1
        Result.Add(New Seg(V(i).P, V((i + 1) Mod V.Count).P, V(i).Bulge))
      Next
      Return Result
    End Function

    Public ReadOnly Property Closed As Boolean
      Get
        Return IsClosed
      End Get
    End Property

    Public ReadOnly Property StartPoint As Point3d
      Get
        Return V(0).P
      End Get
    End Property

    Public ReadOnly Property EndPoint As Point3d
      Get
        Return If(IsClosed, V(0).P, V(V.Count - 1).P)
      End Get
    End Property

    ''' <summary>
    ''' Here the segment count for every curve; AutoCAD measures this way only for polylines, while
    ''' a Line's parameter runs along its length and an Arc's is its angle.
    ''' </summary>
    Public ReadOnly Property EndParam As Double
      Get
        Return Segs.Count
      End Get
    End Property

    ''' <summary>The parameter of the point of the curve nearest to P.</summary>
    Public Function GetParameterAtPoint(ByVal P As Point3d) As Double
      ' Returns the nearest point's parameter for any P, whereas AutoCAD throws when P is not on
      ' the curve.
      Dim Best As Double = 0, BestDist As Double = Double.MaxValue, AllSegs As List(Of Seg) = Segs()
      For i As Integer = 0 To AllSegs.Count - 1
        Dim t As Double = AllSegs(i).ClosestFraction(P)
        Dim Dist As Double = AllSegs(i).PointAt(t).DistanceTo(P)
        If Dist < BestDist - 0.000000001 Then Best = i + t : BestDist = Dist
      Next
      Return Best
    End Function

    Friend Function PointAtParam(ByVal Param As Double) As Point3d
      Dim AllSegs As List(Of Seg) = Segs()
      Dim i As Integer = Math.Min(Int(Param), AllSegs.Count - 1)
      Return AllSegs(i).PointAt(Param - i)
    End Function

    ''' <summary>The stand-in never extends the curve.</summary>
    Public Function GetClosestPointTo(ByVal P As Point3d, ByVal Extend As Boolean) As Point3d
      ' Extend is ignored, so the point never lies beyond the curve's ends, unlike AutoCAD, which
      ' extends the curve when Extend is True.
      Return PointAtParam(GetParameterAtPoint(P))
    End Function

    Public Function GetDistAtPoint(ByVal P As Point3d) As Double
      Dim Param As Double = GetParameterAtPoint(P), AllSegs As List(Of Seg) = Segs()
      Dim i As Integer = Math.Min(Int(Param), AllSegs.Count - 1)
      Return AllSegs.Take(i).Sum(Function(S) S.Length) + (Param - i) * AllSegs(i).Length
    End Function

    ''' <summary>The ends of a line or arc, the vertices of a polyline.</summary>
    Public Sub GetStretchPoints(ByVal Points As Point3dCollection)
      V.ForEach(Sub(Vtx) Points.Add(Vtx.P))
    End Sub

    Public Sub Explode(ByVal Pieces As DBObjectCollection)
      Segs.ForEach(Sub(S) Pieces.Add(MakeCurve(S)))
    End Sub

    ''' <summary>A Line, or an Arc, which runs counter-clockwise whichever way S runs.</summary>
    Friend Shared Function MakeCurve(ByVal S As Seg) As Curve
      Dim Result As Curve = If(S.Bulge = 0, New Line, New Arc)
      If S.Bulge >= 0 Then
        Result.V.AddRange({New Vertex(S.P1, S.Bulge), New Vertex(S.P2, 0)})
      Else
        Result.V.AddRange({New Vertex(S.P2, -S.Bulge), New Vertex(S.P1, 0)})
      End If
      Return Result
    End Function

    ''' <summary>The pieces between the sorted points, from start to end, each of this type.</summary>
    Public Function GetSplitCurves(ByVal Points As Point3dCollection) As DBObjectCollection
      Dim Params As New List(Of Double) From {0, EndParam}
      For Each P As Point3d In Points
        Params.Add(GetParameterAtPoint(P))
      Next
      Params.Sort()
      Dim Result As New DBObjectCollection, AllSegs As List(Of Seg) = Segs()
      For k As Integer = 1 To Params.Count - 1
        Dim p0 As Double = Params(k - 1), p1 As Double = Params(k)
        If p1 - p0 > 0.000000001 Then
          Dim Piece As Curve = Clone(), S As Seg = Nothing
          Piece.V = New List(Of Vertex)
          Piece.IsClosed = False
          For i As Integer = Int(p0) To Math.Min(AllSegs.Count - 1, Math.Ceiling(p1) - 1)
            Dim t0 As Double = Math.Max(p0 - i, 0), t1 As Double = Math.Min(p1 - i, 1)
            If t1 > t0 Then
              S = AllSegs(i).Part(t0, t1)
              Piece.V.Add(New Vertex(S.P1, S.Bulge))
            End If
          Next
          Piece.V.Add(New Vertex(S.P2, 0))
          Result.Add(Piece)
        End If
      Next
      Return Result
    End Function

    ''' <summary>The points where this curve meets Other; Extend says which of them is extended.</summary>
    Public Sub IntersectWith(ByVal Other As Entity, ByVal Extend As Intersect, ByVal Points As Point3dCollection,
                             ByVal ThisMarker As IntPtr, ByVal OtherMarker As IntPtr)
      Dim Mine As List(Of Seg) = Segs(), Theirs As List(Of Seg) = CType(Other, Curve).Segs()
      Dim ExtMine As Boolean = Extend = Intersect.ExtendThis OrElse Extend = Intersect.ExtendBoth
      Dim ExtTheirs As Boolean = Extend = Intersect.ExtendArgument OrElse Extend = Intersect.ExtendBoth
      ' Every crossing comes out with Z 0 because the segment maths works in XY only, whereas
      ' AutoCAD returns the points at the curves' own height.
      For i As Integer = 0 To Mine.Count - 1
        For j As Integer = 0 To Theirs.Count - 1
          For Each P As Point3d In Mine(i).Crossings(Theirs(j))
            If Mine(i).Holds(P, ExtMine AndAlso i = 0, ExtMine AndAlso i = Mine.Count - 1) AndAlso
               Theirs(j).Holds(P, ExtTheirs AndAlso j = 0, ExtTheirs AndAlso j = Theirs.Count - 1) Then Points.Add(P)
          Next
        Next
      Next
    End Sub

    Public Overrides Function Clone() As Object
      Dim Copy As Curve = MyBase.Clone()
      Copy.V = New List(Of Vertex)(V)
      Return Copy
    End Function
  End Class

  Public Class Line
    Inherits Curve

    Public Overrides Function ToString() As String
      Return "LINE " & Program.Pnt(StartPoint) & " " & Program.Pnt(EndPoint)
    End Function
  End Class

  ''' <summary>Counter-clockwise from StartPoint to EndPoint; angles in radians.</summary>
  Public Class Arc
    Inherits Curve

    Public ReadOnly Property Center As Point3d
      Get
        Return Segs(0).Center
      End Get
    End Property

    Public ReadOnly Property TotalAngle As Double
      Get
        Return Segs(0).Sweep
      End Get
    End Property

    Public Overrides Function ToString() As String
      Dim Start As Double = Seg.Angle(Center, StartPoint) * 180 / Math.PI
      Return "ARC " & Program.Pnt(Center) & " " & Program.Num(Segs(0).Radius) & " " &
        Program.Num((Start + 360) Mod 360) & " " & Program.Num((Start + TotalAngle * 180 / Math.PI + 360) Mod 360)
    End Function
  End Class

  ''' <summary>The lightweight polyline, with widths per vertex.</summary>
  Public Class Polyline
    Inherits Curve

    Public ReadOnly Property NumberOfVertices As Integer
      Get
        Return V.Count
      End Get
    End Property

    Public Sub AddVertexAt(ByVal Index As Integer, ByVal P As Point2d, ByVal Bulge As Double, ByVal StartWidth As Double, ByVal EndWidth As Double)
      ' The vertex is stored at Z 0, since this stub has no Elevation, whereas AutoCAD places a
      ' polyline's vertices at its elevation.
      V.Insert(Index, New Vertex(New Point3d(P.X, P.Y, 0), Bulge, StartWidth, EndWidth))
    End Sub

    Public Function GetPoint3dAt(ByVal Index As Integer) As Point3d
      Return V(Index).P
    End Function

    Public Function GetPoint2dAt(ByVal Index As Integer) As Point2d
      Return New Point2d(V(Index).P.X, V(Index).P.Y)
    End Function

    Public Sub SetPointAt(ByVal Index As Integer, ByVal P As Point2d)
      V(Index) = New Vertex(New Point3d(P.X, P.Y, 0), V(Index).Bulge, V(Index).StartWidth, V(Index).EndWidth)
    End Sub

    Public Function GetStartWidthAt(ByVal Index As Integer) As Double
      Return V(Index).StartWidth
    End Function

    Public Function GetEndWidthAt(ByVal Index As Integer) As Double
      Return V(Index).EndWidth
    End Function

    ''' <summary>Takes the vertices and Closed of Source.</summary>
    Public Sub CopyFrom(ByVal Source As Polyline)
      V = New List(Of Vertex)(Source.V)
      IsClosed = Source.IsClosed
    End Sub

    Public Overrides Function ToString() As String
      Return Program.PolyText("PLINE", Me)
    End Function
  End Class

  Public Class Polyline2d
    Inherits Curve

    Public Sub New(ByVal PolyType As Poly2dType, ByVal Vertices As Point3dCollection, ByVal Elevation As Double, ByVal Closed As Boolean,
                   ByVal StartWidth As Double, ByVal EndWidth As Double, ByVal Bulges As DoubleCollection)
      For i As Integer = 0 To Vertices.Count - 1
        V.Add(New Vertex(New Point3d(Vertices(i).X, Vertices(i).Y, Elevation), Bulges(i), StartWidth, EndWidth))
      Next
      IsClosed = Closed
    End Sub

    Public Overrides Function ToString() As String
      Return Program.PolyText("POLYLINE2D", Me)
    End Function
  End Class

End Namespace
