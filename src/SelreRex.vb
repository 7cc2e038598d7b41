' Lets the user draw a new 2D polyline by tracing along a set of previously selected base curves,
' and then replaces those curves with it. FollowLine locks the document and fills the shared
' fields pObjectsToFollow and pObjectIDsToFollow through SelectBaseEntites. It commits that step,
' opens a second transaction and runs the cPLineJig drag loop. While dragging, the jig's
' PointMonitor handler reacts when the cursor hovers over a base curve: it splits that curve at
' the points reported with the other base curves, picks the piece under the cursor and appends its
' vertices to a PLineDetail list, and WorldDraw rebuilds and shows the preview polyline from that
' list. The shared fields must be filled before the jig runs and are cleared when FollowLine ends;
' if a polyline comes back, the base objects are erased and the polyline is appended in the same
' transaction.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime

Partial Public Class SelreRex

  'Selection of base objects
  Private Shared pObjectsToFollow As DBObjectCollection = Nothing
  ''' <summary>
  ''' Object IDs of the base curves held in pObjectsToFollow. Both shared fields are filled by
  ''' SelectBaseEntites inside FollowLine and read by the jig while it runs: PointMonitor reacts
  ''' only to entities whose ID is in this set, and getIntPnts and getElementsAtPoint walk
  ''' pObjectsToFollow. FollowLine resets both to Nothing in its Finally, so the jig depends on a
  ''' running FollowLine call to fill them.
  ''' </summary>
  Private Shared pObjectIDsToFollow As ObjectIdCollection = Nothing

  ''' <summary>
  '''     Entfernt Teile der im pObjectsToFollow stehenden Objekte
  ''' </summary>
  Public Shared Function FollowLine(ByRef AcadDoc As Document, ByVal ShowErrors As Boolean, ByVal Tolerance As Double) As DBObject
    ' Holds the new database-resident polyline. It stays Nothing when no base objects were
    ' accepted, when the jig produced no polyline, or when appending it failed.
    Dim returnValue As DBObject = Nothing
    ' Remembers the newest message ID before any work, so that at the end only messages added
    ' during this call are shown when ShowErrors is set.
    Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle)

    ' A value of -1 marks that the snap setting has not been read yet; the Finally restores OSMODE
    ' only when a value of 0 or more was read.
    Dim OSMODE As Integer = -1

    Dim AcadLock As DocumentLock = Nothing
    Dim TrAct As Transaction = Nothing
    Dim BltRecSpace As BlockTableRecord

    Try
      OSMODE = Val(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE"))
      ' Snap mode is forced to 1 for the duration of the trace. The previous value saved on the
      ' line above is put back in the Finally block, even if an exception occurs.
      Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", 1)
      'AutoCAD-Sperre einrichten
      AcadLock = AcadDoc.LockDocument

      'Transaktion einrichten
      TrAct = AcadDoc.Database.TransactionManager.StartTransaction

      'aktiven Zeichenbereich auswählen
      BltRecSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getActiveSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

      'Basisobjekte auswählen
      If SelectBaseEntites(TrAct, AcadDoc, BltRecSpace, pObjectsToFollow, pObjectIDsToFollow, Tolerance) Then

      'Update für Transaktion entfernen
      TrAct.Commit()
      ' The first transaction is committed and discarded before the jig starts, so whatever the
      ' selection step did is saved on its own. The second transaction opened next stays open for
      ' the whole drag, and it is the TopTransaction that PointMonitor uses to read base curves.
      TrAct.Dispose()
      TrAct = Nothing
      'neue Transaktion einrichten
      TrAct = AcadDoc.Database.TransactionManager.StartTransaction
      'neuen Zeichenbereich einrichten
      BltRecSpace = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getActiveSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
      Dim jigVertizes As Point3dCollection = New Point3dCollection
      Dim jigBulges As DoubleCollection = New DoubleCollection

      'Polygonzug erstellen und hinzufügen
      Dim jig As New cPLineJig
      ' DoIt blocks until the user ends the drag. It returns the in-memory preview polyline built
      ' from the traced vertices, not yet in any database, or Nothing.
      Dim NewPoly As Polyline2d = jig.DoIt(AcadDoc, jigVertizes, jigBulges)

      '
      'unterlegte Objekte löschen
      'jetzt sind nur noch Reststücke übrig
      'die unabhängig von der Kante gelöscht werden
      'z.B. Insel, etc
      If Not NewPoly Is Nothing Then
      ' Every base object is erased, not just the parts covered by the trace. These erasures
      ' become permanent only if the commit below succeeds; a transaction disposed in the Finally
      ' without a commit rolls them back.
      For Each ObjID As ObjectId In pObjectIDsToFollow
        TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ObjID, OpenMode.ForWrite).Erase()
      Next

        Try
          'neue Polylinie anhängen und committen
          BltRecSpace.AppendEntity(NewPoly)
          TrAct.AddNewlyCreatedDBObject(NewPoly, True)
          TrAct.Commit()
          AcadDoc.Editor.UpdateScreen()
          returnValue = NewPoly
        Catch ex As Exception
          ' If appending or committing fails, the polyline is disposed and returnValue stays
          ' Nothing. The transaction is then left uncommitted and is disposed in the Finally.
          If Not (NewPoly Is Nothing) Then
            NewPoly.Dispose()
            NewPoly = Nothing
          End If
        End Try
      Else
        ' With no polyline built, nothing was erased and the originals stay.
        If pObjectIDsToFollow.Count > 0 Then TrAct.Commit()
      End If
      '
      Else
        ' Reached when SelectBaseEntites reports no usable base objects. The message is only
        ' collected here and is shown at the end if ShowErrors is set.
        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("keine (zugelassenen) Geometrieelemente für Verfolgung gewählt (Linie, Polylinie, Bogen, ..)", "TORTERIO.SelreRex.FollowLine", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgCheck, False, Nothing)
      End If
    Catch ex As Exception
      ' Any exception from the steps above is logged rather than rethrown, so the caller gets
      ' Nothing as the result.
      Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler in FollowLine aufgetreten", "TORTERIO.SelreRex.FollowLine", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, False, Nothing)
    Finally
      ' Clearing the shared selection lets the next FollowLine call start fresh, and keeps the jig
      ' helpers from seeing curves from an earlier run.
      If Not (pObjectIDsToFollow Is Nothing) Then pObjectIDsToFollow = Nothing
      If Not (pObjectsToFollow Is Nothing) Then pObjectsToFollow = Nothing
      If Not (TrAct Is Nothing) Then
        TrAct.Dispose() 'VB documentation: Do not explicitly call Transaction.Dispose in your code. The Using statement will explicitly call Dispose when execution leaves the Using block.
        TrAct = Nothing
      End If
      ' The lock is released after the transaction is disposed, the reverse of the order in which
      ' they were taken.
      If Not AcadLock Is Nothing Then
        AcadLock.Dispose()
        AcadLock = Nothing
      End If
      If OSMODE >= 0 Then
        Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", OSMODE)
      End If
    End Try
    If ShowErrors AndAlso TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle) > msgLastID Then
      Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, Nothing, False, False)
    End If
    Return returnValue
  End Function

  ''' <summary>
  '''     Vergleich zweier Objekte auf geometrische Gleichheit mit Toleranz
  ''' </summary>
  Private Shared Function isEqual(ByRef DBObj1 As DBObject, ByRef DBObj2 As DBObject, ByVal Tolerance As Double) As Boolean
    Dim returnValue As Boolean = False

    ' Only objects of exactly the same runtime type are compared. The type name selects the Line
    ' or Arc overload, and any other type gives False.
    If (DBObj1.GetType.Equals(DBObj2.GetType)) Then
      Select Case DBObj1.GetType.ToString
        Case GetType(Line).ToString
          returnValue = isEqual(CType(DBObj1, Line), CType(DBObj2, Line), Tolerance)
        Case GetType(Arc).ToString
          returnValue = isEqual(CType(DBObj1, Arc), CType(DBObj2, Arc), Tolerance)
      End Select
    End If
    Return returnValue
  End Function

  ''' <summary>
  '''     Find out if 2 lines are equal
  ''' </summary>
  Private Shared Function isEqual(ByRef Line1 As Autodesk.AutoCAD.DatabaseServices.Line,
      ByRef Line2 As Autodesk.AutoCAD.DatabaseServices.Line, ByVal Tolerance As Double) As Boolean
    Dim returnValue As Boolean = False

    ' Endpoints are matched in both directions, so a line equals its reversed copy. With Tolerance
    ' 0.001, the lines (0,0)-(5,0) and (5,0.00001)-(0,0) fail the first start test, then pass the
    ' crossed pair in the ElseIf branch.
    If Line1.StartPoint.DistanceTo(Line2.StartPoint) < Tolerance Then
      If Line1.EndPoint.DistanceTo(Line2.EndPoint) < Tolerance Then returnValue = True
    ElseIf Line1.StartPoint.DistanceTo(Line2.EndPoint) < Tolerance Then
      If Line1.EndPoint.DistanceTo(Line2.StartPoint) < Tolerance Then returnValue = True

    End If
    Return returnValue
  End Function

  ''' <summary>
  '''     Find out if 2 arcs are equal (center, radius, endpoints)
  ''' </summary>
  Private Shared Function isEqual(ByRef Arc1 As Autodesk.AutoCAD.DatabaseServices.Arc,
      ByRef Arc2 As Autodesk.AutoCAD.DatabaseServices.Arc, ByVal Tolerance As Double) As Boolean
    Dim returnValue As Boolean = False

    If Arc1.StartPoint.DistanceTo(Arc2.StartPoint) < Tolerance Then
      If Arc1.EndPoint.DistanceTo(Arc2.EndPoint) < Tolerance Then returnValue = True
    ElseIf Arc1.StartPoint.DistanceTo(Arc2.EndPoint) < Tolerance Then
      If Arc1.EndPoint.DistanceTo(Arc2.StartPoint) < Tolerance Then returnValue = True

    End If

    ' Besides matching endpoints, the two centers must lie within Tolerance of each other. A
    ' center distance exactly equal to Tolerance still passes, because this test uses > while the
    ' endpoint tests use <.
    If returnValue Then
      If Arc1.Center.DistanceTo(Arc2.Center) > Tolerance Then returnValue = False
    End If
    Return returnValue
  End Function

  ''' <summary>
  '''     Erstellen einer Polyline als Basis zum Entfernen der Flächen in selektierten Objekten
  ''' </summary>
  Private Class cPLineJig
    Inherits DrawJig

    ''' <summary>
    ''' Start and end width given to every vertex of both the preview polyline and the returned
    ''' polyline.
    ''' </summary>
    Private Const pPolyWidth As Double = 1.0
    ''' <summary>
    ''' Coincidence tolerance for all point comparisons inside the jig. It is fixed and independent
    ''' of the Tolerance passed to FollowLine.
    ''' </summary>
    Private Const pTolerance As Double = 0.0001

    Private pAcadDoc As Document

    ''' <summary>
    ''' Declared WithEvents, so assigning an editor attaches PointMonitor and setting it to Nothing
    ''' detaches it. DoIt assigns it just before each Drag and clears it right after, so hover
    ''' tracing happens only while dragging.
    ''' </summary>
    Private WithEvents pAcadDocED As Autodesk.AutoCAD.EditorInput.Editor

    ''' <summary>
    ''' Ordered vertices of the trace. Undo, hover tracing and drawing all work on this list, and
    ''' pPoly is rebuilt from it.
    ''' </summary>
    Private pPolyDetails As New List(Of PLineDetail)

    Private pPoly As Polyline2d = Nothing
    ''' <summary>
    ''' Set whenever pPolyDetails changes, so that PolyCreate rebuilds pPoly on the next WorldDraw
    ''' instead of on every frame.
    ''' </summary>
    Private pPolyVertexChanged As Boolean = False

    ''' <summary>
    ''' The origin, used as a "no point" marker: cursor positions and candidate split points exactly
    ''' at (0,0,0) are ignored.
    ''' </summary>
    Private pEmptyPoint As New Point3d

    ''' <summary>
    ''' Latest cursor position accepted by Sampler. DoIt adds it as a vertex on a click, and
    ''' WorldDraw draws the rubber line to it.
    ''' </summary>
    Private pNewPoint As Point3d

    Private pNewBulge As Double

    Private pNewHandle As Long

    ''' <summary>
    ''' When False, one piece is added per hover. When True, tracing keeps following connected base
    ''' curves until a junction. The keywords in Sampler switch it.
    ''' </summary>
    Private pFollowToCrossing As Boolean = False

    Private pLastPoint As Point3d

    Public Function DoIt(ByRef AcadDoc As Document,
      ByRef Vertizes As Point3dCollection, ByRef Bulges As DoubleCollection) As Polyline2d
      ' Runs Editor.Drag repeatedly. A click adds the cursor point as a vertex, a keyword status
      ' starts the next Drag, and any other status or an exception from Drag ends the loop.
      Dim returnValue As Polyline2d = Nothing
      Try
        pAcadDoc = AcadDoc
        Dim pr As PromptResult = Nothing

        Do
          pAcadDocED = pAcadDoc.Editor
          Try
            pr = AcadDoc.Editor.Drag(Me)
          Catch ex As Exception
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler in PLineJIG", "TORTERIO.SelreRex.cPLineJig.DoIt",
                ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, False, Nothing)
            Exit Do
          End Try

          pAcadDocED = Nothing
          If pr.Status = PromptStatus.OK Then
            ' Clicked points are stored as undo points, which is where VertexAddUndo stops.
            VertexAdd(pNewPoint, 0.0, True)
          ElseIf pr.Status = PromptStatus.Keyword Then
            Continue Do

          Else
            Exit Do
          End If
        Loop
        ' pPoly holds what the last WorldDraw built and needs at least two vertices; with fewer
        ' vertices the result is Nothing.
        If Not pPoly Is Nothing Then returnValue = pPoly


      Catch ex As Exception
      Finally
        pAcadDocED = Nothing
        pAcadDoc = Nothing
      End Try
      Return returnValue
    End Function

    ''' <summary>
    ''' Adds a vertex unless it equals the current last vertex, which keeps zero-length segments out
    ''' of the polyline. An empty list accepts any point.
    ''' </summary>
    Private Sub VertexAdd(ByVal NewPnt As Point3d, ByVal NewBulge As Double, ByVal IsUndoPnt As Boolean)
      If pPolyDetails.Count = 0 OrElse pPolyDetails(pPolyDetails.Count - 1).Vertex <> NewPnt Then
        Dim newItm As New PLineDetail(NewPnt, NewBulge, IsUndoPnt)
        pPolyDetails.Add(newItm)
        pPolyVertexChanged = True
      End If
    End Sub

    ''' <summary>
    ''' Removes vertices from the end back to and including the newest undo point, but never the
    ''' first vertex. For example, with A(undo),B,C(undo),D,E the call removes E, D and C and leaves
    ''' A,B. With a single vertex nothing happens.
    ''' </summary>
    Private Sub VertexAddUndo()
      If Not pPolyDetails Is Nothing AndAlso pPolyDetails.Count > 1 Then
        For i As Integer = pPolyDetails.Count - 1 To 1 Step -1
          If pPolyDetails(i).IsUndoPoint Then
            pPolyDetails.RemoveAt(i)
            Exit For
          Else
            pPolyDetails.RemoveAt(i)
          End If
        Next
        pPolyVertexChanged = True
      End If
    End Sub

    ''' <summary>
    ''' Rebuilds pPoly from pPolyDetails only when the dirty flag is set; otherwise it just reports
    ''' whether a polyline already exists. Building needs two or more vertices, and the flag is
    ''' cleared even when building fails.
    ''' </summary>
    Private Function PolyCreate() As Boolean
      Dim returnValue As Boolean = False
      If pPolyVertexChanged Then
        Try
          PolyRemove()
          If Not (pPolyDetails Is Nothing) AndAlso pPolyDetails.Count > 1 Then
            Dim PntColl As New Point3dCollection
            Dim Bulges As New DoubleCollection
            Dim isFirst As Boolean = True
            ' Each stored bulge describes the segment ending at its vertex, but Polyline2d expects
            ' the bulge of the segment starting at a vertex. So the first bulge is skipped and a
            ' trailing 0 pads the list: vertices P0,P1,P2 with bulges b0,b1,b2 give [b1,b2,0].
            For Each Itm As PLineDetail In pPolyDetails
              PntColl.Add(Itm.Vertex)
              If Not isFirst Then
                Bulges.Add(Itm.Bulge)
              Else
                isFirst = False
              End If
            Next
            Bulges.Add(0)
            ' Builds a simple, open polyline with elevation 0 from the collected points; it is not
            ' added to any database.
            pPoly = New Polyline2d(Poly2dType.SimplePoly, PntColl, 0, False, pPolyWidth, pPolyWidth, Bulges)
            returnValue = True

          Else
            returnValue = False
          End If
        Catch ex As Exception
          returnValue = False
        End Try
        pPolyVertexChanged = False

      Else
        'Wenn es Poly schon gibt
        'den aktuellen als Acad-Objekt zurückgeben
        If Not (pPoly Is Nothing) Then returnValue = True

      End If
      Return returnValue
    End Function

    Private Sub PolyRemove()
      ' Disposes the previous preview before a new one replaces it.
      If Not (pPoly Is Nothing) AndAlso Not pPoly.IsDisposed Then pPoly.Dispose()
      pPoly = Nothing
    End Sub

    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
      Dim returnValue As SamplerStatus = SamplerStatus.Cancel

      ' Point input and keywords come from the SubSampler helper, which also receives the vertex
      ' list and the follow mode.
      Dim pr As PromptPointResult =
      AcadVersionSpecific.SubSampler(prompts, pPolyDetails, pFollowToCrossing)
      Dim InPnt As Point3d = pr.Value

      ' Keyword input changes state and returns NoChange: "Zurück" undoes back to the last undo
      ' point, and "Einzel" and "Kreuzung" switch the follow mode.
      If pr.Status = PromptStatus.Keyword Then
        Select Case pr.StringResult
          Case "Zurück"
            VertexAddUndo()
            returnValue = SamplerStatus.NoChange
          Case "Einzel"
            'Nur bis zum nächsten Verfolgungselement
            pFollowToCrossing = False
            returnValue = SamplerStatus.NoChange
          Case "Kreuzung"
            'Weiter folgen bis zur nächsten Kreuzung
            pFollowToCrossing = True
            returnValue = SamplerStatus.NoChange
          Case Else
            returnValue = SamplerStatus.NoChange
        End Select

      ElseIf pr.Status = PromptStatus.OK Then
        ' An unchanged cursor position returns NoChange, so identical input does not trigger a
        ' redraw.
        If InPnt = pNewPoint Then
          returnValue = SamplerStatus.NoChange
        Else
          pNewPoint = InPnt
          returnValue = SamplerStatus.OK
        End If
      Else
        returnValue = SamplerStatus.Cancel
      End If

      Return returnValue
    End Function

    Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
      Dim returnValue As Boolean = True


      ' Nothing is drawn until the first vertex exists. After that, the preview polyline is drawn
      ' once there are two vertices, plus a rubber line from the last vertex to the cursor.
      If Not (pPolyDetails Is Nothing) AndAlso pPolyDetails.Count > 0 Then
      'aktuelle Koordinaten pPoly erstellen

        If PolyCreate() Then pPoly.WorldDraw(draw)

      'Linie vom letzen festgelegten Punkt des Polygonzuges zur aktuellen Position des Mauszeigers
        Dim tmpColl As New Point3dCollection
        tmpColl.Add(pPolyDetails(pPolyDetails.Count - 1).Vertex)
        tmpColl.Add(pNewPoint)
        draw.Geometry.Polyline(tmpColl, Vector3d.ZAxis, New IntPtr(-1))
      End If
      Return returnValue
    End Function


    ''' <summary>
    ''' Runs on every cursor move during a drag. Among the entities under the cursor, the first one
    ''' that is in the base selection and yields a connecting piece is traced, and the remaining
    ''' entities are skipped after that.
    ''' </summary>
    Private Sub PointMonitor(ByVal sender As Object, ByVal e As PointMonitorEventArgs) Handles pAcadDocED.PointMonitor

      Dim TrAct As Transaction = Nothing
      Try
        If Not (pPolyDetails Is Nothing) AndAlso pPolyDetails.Count > 0 Then

          Dim PickPnt As Point3d = e.Context.RawPoint
          Dim selObjs As FullSubentityPath() = e.Context.GetPickedEntities()

          ' Tracing is skipped when nothing is picked or when the raw point is exactly at the
          ' origin.
          If PickPnt <> pEmptyPoint AndAlso selObjs.Length > 0 Then
            Dim isAdded As Boolean = False
          'Alle geprüften Objekte durchlaufen
            For i As Integer = 0 To selObjs.GetUpperBound(0)
              For intLoop As Integer = 0 To selObjs(i).GetObjectIds().GetUpperBound(0)
                Dim ObjID As ObjectId = selObjs(i).GetObjectIds()(intLoop)
                If pObjectIDsToFollow.Contains(ObjID) Then

                  ' Borrows the transaction FollowLine opened before starting the jig. It is not
                  ' disposed here; the Finally only drops the reference.
                  TrAct = pAcadDoc.Database.TransactionManager.TopTransaction

                  ' Gets the split piece of the hovered curve that lies under the cursor.
                  Dim tmpCurve As Curve = getSplittedSegment(TrAct, ObjID, PickPnt)
                  If Not tmpCurve Is Nothing Then
                    isAdded = addSegment(tmpCurve)
                    ' The piece is a separate object that is no longer needed once its points are
                    ' in pPolyDetails.
                    tmpCurve.Dispose()

                  'Soll weiter gefolgt werden bis zur nächsten Kreuzung
                    If pFollowToCrossing Then
                      ' In crossing mode, the trace walks on from the new last vertex to the next
                      ' base curve, for at most 1000 steps.
                      Dim cnt As Integer = 0 'Sicherung gegen Endlosschleife
                      Const CntMax As Integer = 1000
                      Do While cnt < CntMax
                        cnt = cnt + 1
                        ' Asks for up to two base curves, other than the current one, that start
                        ' or end at the last vertex. The walk continues only when exactly one is
                        ' found; none, or two or more (a junction), stops it.
                        Dim colObjectsAtPoint As DBObjectCollection =
                        getElementsAtPoint(pPolyDetails(pPolyDetails.Count - 1).Vertex, 2, ObjID.Handle.Value)
                        If Not colObjectsAtPoint Is Nothing AndAlso colObjectsAtPoint.Count = 1 Then
                          ObjID = colObjectsAtPoint.Item(0).ObjectId
                          Dim nextCurve As Curve =
                          getSplittedSegment(TrAct, ObjID, pPolyDetails(pPolyDetails.Count - 1).Vertex)
                          If Not nextCurve Is Nothing Then
                            addSegment(nextCurve)
                            ' If the newly added last vertex equals any earlier vertex, the trace
                            ' has closed a loop and the walk stops.
                            If pPolyDetails.Count > 1 Then
                              Dim EqualVertex As Point3d = pPolyDetails(pPolyDetails.Count - 1).Vertex
                              For PolyLoop As Integer = 0 To pPolyDetails.Count - 2
                                If pPolyDetails(PolyLoop).Vertex = EqualVertex Then
                                  nextCurve.Dispose()
                                  Exit Do
                                End If
                              Next
                            End If
                            nextCurve.Dispose()
                          Else
                            Exit Do
                          End If
                        Else
                          Exit Do
                        End If
                      Loop
                    End If

                  End If
                End If
                If isAdded Then Exit For
              Next
              If isAdded Then Exit For
            Next
          End If
        End If


      Catch ex As Exception
        ' Errors during hover tracing are caught here, so the drag goes on.
        Debug.Print("Wann auch immer")
      Finally
        If Not (TrAct Is Nothing) Then TrAct = Nothing
      End Try
      If e.Context.RawPoint <> pEmptyPoint Then pLastPoint = e.Context.RawPoint
    End Sub

    ''' <summary>
    ''' Returns True when PntColl's first two or last two points match, in either direction, the
    ''' last traced segment or the one before it. For example, with last vertices A,B, a piece with
    ''' points [A,B] matches the second test, because B is the last vertex and A the second-last.
    ''' With fewer than two vertices it returns False.
    ''' </summary>
    Private Function isJustTraced(ByRef PntColl As Point3dCollection) As Boolean
      Dim returnValue As Boolean = False

      If Not pPolyDetails Is Nothing AndAlso pPolyDetails.Count > 1 Then

        If pPolyDetails(pPolyDetails.Count - 1).Vertex.DistanceTo(PntColl.Item(0)) < pTolerance AndAlso
       pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(PntColl.Item(1)) < pTolerance Then
          returnValue = True
      ElseIf pPolyDetails(pPolyDetails.Count - 1).Vertex.DistanceTo(PntColl.Item(PntColl.Count - 1)) < pTolerance AndAlso
       pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(PntColl.Item(PntColl.Count - 2)) < pTolerance Then
          returnValue = True
      ElseIf pPolyDetails.Count > 2 AndAlso
       pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(PntColl.Item(0)) < pTolerance AndAlso
       pPolyDetails(pPolyDetails.Count - 3).Vertex.DistanceTo(PntColl.Item(1)) < pTolerance Then
          returnValue = True
      ElseIf pPolyDetails.Count > 2 AndAlso
       pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(PntColl.Item(PntColl.Count - 1)) < pTolerance AndAlso
       pPolyDetails(pPolyDetails.Count - 3).Vertex.DistanceTo(PntColl.Item(PntColl.Count - 2)) < pTolerance Then
          returnValue = True
      End If
      End If
      Return returnValue
    End Function


    ''' <summary>
    ''' Adds the hovered piece only if it is not already traced and its first or last stretch point
    ''' touches the end of the trace. If the piece touches the second-last vertex instead, the
    ''' latest undo step is removed first, so the trace branches from there. Returns True when
    ''' pieces were added.
    ''' </summary>
    Private Function addSegment(ByRef SegCurve As Curve) As Boolean
      Dim returnValue As Boolean = False

      Try

        Dim StretchPoint As New Point3dCollection
        SegCurve.GetStretchPoints(StretchPoint)
        If Not StretchPoint Is Nothing AndAlso StretchPoint.Count > 1 Then
          If Not isJustTraced(StretchPoint) Then
            If pPolyDetails(pPolyDetails.Count - 1).Vertex.DistanceTo(StretchPoint.Item(0)) < pTolerance OrElse
            pPolyDetails(pPolyDetails.Count - 1).Vertex.DistanceTo(StretchPoint.Item(StretchPoint.Count - 1)) < pTolerance Then
              addSegmentPieces(SegCurve)
              returnValue = True

            ElseIf pPolyDetails.Count > 1 Then
              If pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(StretchPoint.Item(0)) < pTolerance OrElse
              pPolyDetails(pPolyDetails.Count - 2).Vertex.DistanceTo(StretchPoint.Item(StretchPoint.Count - 1)) < pTolerance Then
                VertexAddUndo()
                addSegmentPieces(SegCurve)
                returnValue = True
              End If
            End If
          End If
        End If

      Catch ex As Exception
        returnValue = False
      End Try
      Return returnValue
    End Function

    Private Sub addSegmentPieces(ByRef SegCurve As Curve)
      Dim colCurves As New DBObjectCollection

      Try
        ' Polylines, recognised by their type name in any letter case, are exploded into separate
        ' pieces; any other curve is used as a single piece.
        If SegCurve.GetType.ToString.ToUpper Like "*POLYL*" Then
          SegCurve.Explode(colCurves)
        Else
          colCurves.Add(SegCurve)
        End If

        Dim PrevPoint As Point3d = pPolyDetails(pPolyDetails.Count - 1).Vertex
        If Not (colCurves Is Nothing) AndAlso colCurves.Count > 0 Then

          Dim foundNext As Boolean = False
          ' Chains pieces end to end, starting at the last vertex. Each piece touching PrevPoint
          ' adds its far end as a vertex and is removed from the collection. In single mode the
          ' first match ends the work; in crossing mode the scan restarts until a full pass finds
          ' no touching piece.
          Do While colCurves.Count > 0
            Dim UpperIndex As Integer = colCurves.Count - 1
            For i As Integer = 0 To UpperIndex
              foundNext = False
              Dim TmpCurve As Curve = Nothing
              Try
                TmpCurve = colCurves.Item(i)
                If TmpCurve.StartPoint.DistanceTo(PrevPoint) < pTolerance Then
                  PrevPoint = TmpCurve.EndPoint
                  foundNext = True
                ElseIf TmpCurve.EndPoint.DistanceTo(PrevPoint) < pTolerance Then
                  PrevPoint = TmpCurve.StartPoint
                  foundNext = True
                End If
                If foundNext Then
                  ' The bulge is computed from the piece and the vertex it starts from, which is
                  ' still the last vertex because the new vertex is added only after this call.
                  VertexAdd(PrevPoint, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBulge(colCurves.Item(i),
                  pPolyDetails(pPolyDetails.Count - 1).Vertex, pTolerance), False)
                  If Not (colCurves.Item(i).IsDisposed) Then colCurves.Item(i).Dispose()
                  colCurves.RemoveAt(i)
                  If Not pFollowToCrossing Then
                    Exit Do
                  Else
                    Exit For
                  End If
                End If
              Catch ex As Exception
              End Try
            Next
            If Not foundNext Then Exit Do
          Loop
          ' Marks the last added vertex as an undo point, which is where VertexAddUndo stops as it
          ' walks back from the end.
          pPolyDetails(pPolyDetails.Count - 1).IsUndoPoint = True

        End If
      Catch ex As Exception
      Finally
        ' Disposes every piece that was not consumed. In the non-polyline case the collection
        ' holds SegCurve itself, so the caller's curve is disposed here as well.
        Do Until colCurves.Count = 0
          colCurves.Item(0).Dispose()
          colCurves.RemoveAt(0)
        Loop
      End Try
    End Sub

    Private Function getSplittedSegment(ByRef TrAct As Transaction, ByRef ObjID As ObjectId, ByVal Pnt As Point3d) As Curve
      Dim returnValue As Curve = Nothing

      Try
        Dim ObjCurve As Curve = TORTERIOAcadConn.TORTERIOAcTools.getEntityByObjectID(TrAct, ObjID, OpenMode.ForRead)
        ' The cursor's projection onto the whole curve is used below to pick the split piece that
        ' contains it.
        Dim ClosestPnt As Point3d = ObjCurve.GetClosestPointTo(Pnt, False)
        Dim colIntPoint As Point3dCollection = getIntPnts(TrAct, ObjCurve)
        If Not (colIntPoint Is Nothing) AndAlso colIntPoint.Count > 0 Then
          Try
            Dim colSplitCurves As DBObjectCollection = Nothing
            Try
              ' Splits at the ordered points from getIntPnts, which include the curve's own ends
              ' and, if it lies on the curve, the trace's last vertex.
              colSplitCurves = ObjCurve.GetSplitCurves(colIntPoint)
            Catch ex As Exception
              ' If splitting throws, a Line falls back to a copy of the whole line; other curve
              ' types give Nothing.
              If ObjCurve.GetType.Equals(GetType(Line)) Then
                colSplitCurves = New DBObjectCollection
                colSplitCurves.Add(ObjCurve.Clone)
              End If
            End Try

            If Not (colSplitCurves Is Nothing) AndAlso colSplitCurves.Count > 0 Then
              Dim closedCurve As Curve = Nothing
              For Each TmpCurve As Curve In colSplitCurves
                ' A piece contains the cursor projection when its own closest point to the cursor
                ' coincides with that projection. The first open match wins, and a closed match is
                ' used only if no open piece matches.
                If ClosestPnt.DistanceTo(TmpCurve.GetClosestPointTo(Pnt, False)) < pTolerance Then
                  If TmpCurve.Closed Then
                    closedCurve = TmpCurve
                  Else
                    returnValue = TmpCurve
                    Exit For
                  End If
                Else
                  TmpCurve.Dispose()
                End If

              Next
              If returnValue Is Nothing AndAlso Not (closedCurve Is Nothing) Then returnValue = closedCurve
              ' Pieces left after Exit For, and a closed piece not returned, are disposed too.
              For Each TmpObj As DBObject In colSplitCurves
                If TmpObj IsNot returnValue AndAlso Not TmpObj.IsDisposed Then TmpObj.Dispose()
              Next
            End If
          Catch ex As Exception
            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Segmentbildung (1)",
              "TORTERIO.SelreRex.cPLineJig.createSplittedSegment", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, False, Nothing)
          End Try
        End If


      Catch ex As Exception
        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Segmentbildung (2)",
           "TORTERIO.SelreRex.cPLineJig.createSplittedSegment", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgAlle, False, Nothing)
      End Try

      Return returnValue
    End Function

    Private Function getIntPnts(ByRef TrAct As Transaction, ByRef Curve As Curve) As Point3dCollection
      Dim returnValue As New Point3dCollection
      Dim tmpCol As New Point3dCollection

      ' Returns an empty collection when the curve is Nothing or there are no base objects.
      ' Otherwise it collects candidate split points and sorts them along the curve.
      If Not (Curve Is Nothing) AndAlso Not (pObjectsToFollow Is Nothing) AndAlso pObjectsToFollow.Count > 0 Then
      'schneidende Elemente durchlaufen
        For Each TmpObjCurve As Curve In pObjectsToFollow

          ' Skips the curve itself, compared by handle.
          If Not (TmpObjCurve.Handle.Value = Curve.Handle.Value) Then
          Dim TmpIntPoints As Point3dCollection =
          TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(TmpObjCurve, Curve, Autodesk.AutoCAD.DatabaseServices.Intersect.ExtendArgument)

            If Not (TmpIntPoints Is Nothing) AndAlso TmpIntPoints.Count > 0 Then
              For Each p As Point3d In TmpIntPoints

              'Entferungsprüfung zwischen 3D-Punkt kann unzuverlässig sein
              'newpnt nehmen der nächst liegend auf der Kurve sein muss

              'newpnt entweder der 3D-oder der kürzeste abstand, durch newdist entschieden
              'Die Punkte übereinstimmen
                Dim NewPnt As Point3d = Curve.GetClosestPointTo(p, False)
                ' The helper is called with ExtendArgument, so points may lie on an extension of a
                ' curve. Only points within pTolerance of the real curve are kept, snapped onto
                ' it.
                If p.DistanceTo(NewPnt) < pTolerance Then tmpCol.Add(NewPnt)
              Next
            End If
          End If
        Next
      'Anfangs-und Endpunkt hinzugeben
        tmpCol.Add(Curve.StartPoint)
        ' Start, end and the trace's last vertex are added as candidates so that split pieces end
        ' there too. The last vertex is dropped in the sort below if it is not on this curve.
        tmpCol.Add(Curve.EndPoint)
      If Not (pPolyDetails Is Nothing) AndAlso pPolyDetails.Count > 0 Then

        Dim LastPnt As Point3d = pPolyDetails(pPolyDetails.Count - 1).Vertex
        tmpCol.Add(LastPnt)

      End If

      If tmpCol.Count > 0 Then
        ' Selection sort by distance from the curve start. Each pass drops origin points and
        ' points off the curve, picks the remaining point with the smallest GetDistAtPoint, and
        ' appends it unless it equals the point appended just before. For example, a line from
        ' (2,0) to (12,0) with crossings at (7,0) and (4,0) and last vertex (4,0) yields
        ' (2,0),(4,0),(7,0),(12,0); the second (4,0) is skipped as a repeat.
        Do While (tmpCol.Count > 0)
          Dim NewPnt As New Point3d
          Dim NewDist As Double = -1
          For i As Integer = tmpCol.Count - 1 To 0 Step -1
            Dim tmpPnt As Point3d = tmpCol.Item(i)

            If tmpPnt = pEmptyPoint Then
              tmpCol.Remove(tmpPnt)
            Else

              Try
                'kürzeste Entfernung auf ObjID.Curve aufnehmen
                'Punkt tmpPnt auf Kurve Curve nächstliegendsten Punkt finden
                Dim NewCurvePnt As Point3d =
                Curve.GetClosestPointTo(tmpPnt, False)
                'kürzester Abstand zwischen NewCurvePnt und Startpunkte und auch zu
                'der durch Abgleich Tolerance bestimmten Kante direkt gegeben
                'Wenn die gewählte Kante nicht tmpPnt enthält, einen höheren Wert erhalten
                If NewCurvePnt.DistanceTo(tmpPnt) < pTolerance Then
                  Dim DistFromStart As Double =
                  Curve.GetDistAtPoint(Curve.GetClosestPointTo(tmpPnt, False))
                  If NewDist = -1 OrElse DistFromStart < NewDist Then
                  'kürzerer Weg gefunden
                  'oder den ersten überhaupt erkennen
                    NewPnt = tmpPnt
                    NewDist = DistFromStart
                  End If
                Else
                  tmpCol.Remove(tmpPnt)
                End If
              Catch ex As Exception
                tmpCol.Remove(tmpPnt)
              End Try
            End If
          Next

        'gibt es kein NewPnt mit NewDist = -1
        'Dann nichts mehr unternehmen
          If NewDist = -1 Then
            Exit Do
          ElseIf returnValue.Count = 0 OrElse returnValue(returnValue.Count - 1) <> NewPnt Then
            returnValue.Add(NewPnt)
          End If
          tmpCol.Remove(NewPnt)
        Loop
      End If
      End If
      Return returnValue
    End Function

    ''' <summary>
    ''' Collects base curves that start or end at Pnt, stopping once MaxToFind are found. A curve is
    ''' added only when HandleToIgnore is positive and differs from its handle, so a HandleToIgnore
    ''' of zero or less returns an empty collection.
    ''' </summary>
    Private Function getElementsAtPoint(ByRef Pnt As Point3d,
      ByVal MaxToFind As Integer, ByVal HandleToIgnore As Long) As DBObjectCollection
      Dim returnValue As New DBObjectCollection

      For Each TmpCurve As Curve In pObjectsToFollow
        If TmpCurve.StartPoint.DistanceTo(Pnt) < pTolerance OrElse
          TmpCurve.EndPoint.DistanceTo(Pnt) < pTolerance Then
          If HandleToIgnore > 0 Then
            If Not TmpCurve.Handle.Value = HandleToIgnore Then
              returnValue.Add(TmpCurve)
            End If

          End If
        End If
        If returnValue.Count >= MaxToFind Then Exit For
      Next

      Return returnValue
    End Function

  End Class

  ''' <summary>
  ''' One vertex of the trace: its position, the bulge of the segment that ends at it, and whether
  ''' undo stops here.
  ''' </summary>
  Friend Class PLineDetail
    Public Vertex As Point3d = New Point3d
    Public Bulge As Double = 0
    Public IsUndoPoint As Boolean = False

    Public Sub New(ByVal NewVertex As Point3d, ByVal NewBulge As Double, ByVal NewIsUndoPoint As Boolean)
      Vertex = NewVertex
      Bulge = NewBulge
      IsUndoPoint = NewIsUndoPoint
    End Sub

  End Class

End Class
