Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Partial Public Class SelreRex

  ''' <summary>
  '''     Auswahl der Basisobjekte: Linien, Bögen und Polylinien, ohne geometrisch gleiche doppelt
  ''' </summary>
  Private Shared Function SelectBaseEntites(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef BltRecSpace As BlockTableRecord,
      ByRef Objects As DBObjectCollection, ByRef ObjectIDs As ObjectIdCollection, ByVal Tolerance As Double) As Boolean
    ' Both collections are replaced before the prompt, so a cancelled selection returns them empty
    ' instead of keeping the caller's old entries.
    Objects = New DBObjectCollection
    ObjectIDs = New ObjectIdCollection
    Dim SelResult As PromptSelectionResult = AcadDoc.Editor.GetSelection()
    If SelResult.Status = PromptStatus.OK Then
      For Each ObjID As ObjectId In SelResult.Value.GetObjectIds()
        Dim DBObj As DBObject = TrAct.GetObject(ObjID, OpenMode.ForRead)
        If TypeOf DBObj Is Line OrElse TypeOf DBObj Is Arc OrElse TypeOf DBObj Is Polyline Then
          Dim isNew As Boolean = True
          ' Each candidate is compared with every object kept so far, and the first of several
          ' geometrically equal entities wins; its id goes in at the same index as the object.
          For Each Taken As DBObject In Objects
            If isEqual(DBObj, Taken, Tolerance) Then isNew = False
          Next
          If isNew Then
            Objects.Add(DBObj)
            ObjectIDs.Add(ObjID)
          End If
        End If
      Next
    End If
    ' A cancelled selection, or one without a line, arc or polyline, gives False.
    Return Objects.Count > 0
  End Function

End Class
