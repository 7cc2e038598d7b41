' Lets the user insert a vertex into a polyline by picking a point near it and then dragging the
' new vertex into place. VertexAdd builds a three-vertex preview around the picked segment and
' hands it to myJig. myJig moves only the preview's vertex 1, so that slot must hold the new
' point. After a successful drag, the original polyline is copied with the new vertex at the
' dragged position, and results come back through the ByRef outputs.
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Public Class TORTERIOAcadPedit
    Public Class myJig
        Inherits EntityJig

        ''' <summary>
        ''' Vertex 1 is the middle of the three-vertex preview that VertexAdd builds, and it is the
        ''' only vertex the jig moves.
        ''' </summary>
        Private pIndex As Integer = 1
        Private pVertPnt As Point3d

        Public Sub New(ByRef Poly As Polyline)
            MyBase.New(Poly)
            pVertPnt = Poly.GetPoint3dAt(pIndex)
        End Sub

        Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
            Dim SampStatus As SamplerStatus = SamplerStatus.NoChange

            Dim PPoint As PromptPointResult = AcadVersionSpecific.VertexSubSampler(prompts)
            If PPoint.Status = PromptStatus.OK Then
                ' An unchanged cursor position returns NoChange, which skips a redraw. Any prompt
                ' status other than OK cancels the drag.
                If pVertPnt = PPoint.Value Then
                    SampStatus = SamplerStatus.NoChange
                Else
                    pVertPnt = PPoint.Value
                    BaseEnt.SetPointAt(pIndex, New Point2d(pVertPnt.X, pVertPnt.Y))
                    SampStatus = SamplerStatus.OK
                End If
            Else
                SampStatus = SamplerStatus.Cancel
            End If
            Return SampStatus
        End Function

        Protected Overrides Function Update() As Boolean
            Try
                ' Reapplies the last sampled point so the displayed preview matches it.
                BaseEnt.SetPointAt(pIndex, New Point2d(pVertPnt.X, pVertPnt.Y))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public ReadOnly Property BaseEnt() As Polyline
            Get
                Return CType(Entity, Polyline)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns True only when a point was picked, the drag ended in a point and nothing threw; the outputs are set only then.
    ''' </summary>
    Public Shared Function VertexAdd(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Curve As Curve, ByRef PolyNew As Polyline,
                              ByRef PntPicked As Point3d, ByRef PntNew As Point3d) As Boolean
        Dim retValue As Boolean = False
        Dim Editor As Editor = AcadDoc.Editor
        Dim Database As Database = AcadDoc.Database
        Using PolyApp As New Polyline
            Try
                Dim PolyBase As Polyline = Curve
                Dim PickedPoint As New Point3d
                Dim bPickedPoint As Boolean = False
                getPoint(Editor, "Punkt auf Element zeigen: ", PickedPoint, bPickedPoint, 512, False)
                If bPickedPoint Then
                    Dim PntonElement As Point3d = PolyBase.GetClosestPointTo(PickedPoint, False)
                    Dim ParamPnt As Double = PolyBase.GetParameterAtPoint(PntonElement)
                    ' Int rounds down, so a parameter of 2.4 on segment 2 gives Index 3. That is
                    ' the vertex after the picked segment and the slot the new vertex will take.
                    Dim Index As Integer = Int(ParamPnt + 1)
                    Dim Width As Double = 0.0
                    ' Index equals EndParam only on the last segment. In that case the width is
                    ' read from that segment's starting vertex.
                    If Index = PolyBase.EndParam Then
                        Width = PolyBase.GetStartWidthAt(Index - 1)
                    Else
                        Width = PolyBase.GetEndWidthAt(Index)
                    End If
                    Dim PntVert As New Point2d(PickedPoint.X, PickedPoint.Y)

                    ' Each AddVertexAt(0, ...) inserts at the front, so the preview ends up as
                    ' next vertex, picked point, previous vertex. This leaves the picked point at
                    ' index 1.
                    PolyApp.AddVertexAt(0, PolyBase.GetPoint2dAt(Index - 1), 0, 0, 0)
                    PolyApp.AddVertexAt(0, PntVert, 0, 0, 0)
                    ' On a closed polyline the last segment runs back to vertex 0. For example,
                    ' four vertices with parameter 3.5 give Index 4, so vertex 0 ends the preview.
                    If Index >= PolyBase.NumberOfVertices Then
                        PolyApp.AddVertexAt(0, PolyBase.GetPoint2dAt(0), 0, 0, 0)
                    Else
                        PolyApp.AddVertexAt(0, PolyBase.GetPoint2dAt(Index), 0, 0, 0)
                    End If

                    Dim NewJig As New myJig(PolyApp)
                    ' A drag that ends in anything but a point (Escape, for example) changes nothing.
                    If Editor.Drag(NewJig).Status <> PromptStatus.OK Then Return retValue

                    Dim PolyNeu As New Polyline
                    ' Works on a copy so the caller's polyline is left as it was. The inserted
                    ' vertex gets the width found above, then takes the dragged position from the
                    ' preview.
                    PolyNeu.CopyFrom(PolyBase)
                    PolyNeu.AddVertexAt(Index, PntVert, 0, Width, Width)
                    PolyNeu.SetPointAt(Index, PolyApp.GetPoint2dAt(1))
                    If PolyNeu IsNot Nothing Then
                        PolyNew = PolyNeu
                        ' PntPicked is the point on the polyline nearest the pick, not the raw
                        ' picked point.
                        PntPicked = PntonElement
                        PntNew = PolyApp.GetPoint3dAt(1)
                        retValue = True
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Fehler bei Polylinienbearbeitung", "TORTERIO.TORTERIOAcadPedit.VertexAdd", ex, TORTERIOMessaging.MsgTypes.MsgAlle, False, Nothing)
            End Try
        End Using
        Return retValue
    End Function
End Class
