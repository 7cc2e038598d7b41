Imports Autodesk.AutoCAD.EditorInput

''' <summary>
'''     Eingaben der Jigs, die von der AutoCAD-Version abhängen
''' </summary>
Public Class AcadVersionSpecific

  ''' <summary>
  ''' The next point of the trace, from the last vertex, or one of the keywords that cPLineJig.Sampler handles.
  ''' </summary>
  Friend Shared Function SubSampler(ByVal prompts As JigPrompts, ByVal pPolyDetails As List(Of SelreRex.PLineDetail),
                                    ByVal pFollowToCrossing As Boolean) As PromptPointResult
    Dim Options As New JigPromptPointOptions(vbLf & "Nächster Punkt (" & If(pFollowToCrossing, "Kreuzung", "Einzel") & ") oder [Zurück/Einzel/Kreuzung]: ")
    Options.Keywords.Add("Zurück")
    Options.Keywords.Add("Einzel")
    Options.Keywords.Add("Kreuzung")
    If pPolyDetails.Count > 0 Then
      Options.BasePoint = pPolyDetails(pPolyDetails.Count - 1).Vertex
      Options.UseBasePoint = True
    End If
    Return prompts.AcquirePoint(Options)
  End Function

  ''' <summary>
  ''' The position of the dragged vertex.
  ''' </summary>
  Public Shared Function VertexSubSampler(ByVal prompts As JigPrompts) As PromptPointResult
    Return prompts.AcquirePoint(New JigPromptPointOptions(vbLf & "Neue Position des Stützpunkts: "))
  End Function

End Class
