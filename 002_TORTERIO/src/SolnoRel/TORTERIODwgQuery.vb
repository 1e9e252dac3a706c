' Runs a drawing query dialog and copies matching model-space entities from DWG or DXF files into
' a target drawing. showDialog fills the F_DwgQuery form with a source directory and layer list,
' taken from its arguments or remembered from the previous call. It then runs the form modally or
' at once, and reports how many objects were queried plus any errors logged in the meantime. The
' nested SourceDrawingItem holds the filters for one source file. getObjects reads what
' setFileName, setCoords and setLayerNames stored, loads the file into a side database, filters
' its model space, clones the survivors into the target model space and can rescale them between
' unit systems.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.IO
Imports System.ComponentModel

Namespace SolnoRel
Public Class TORTERIODwgQuery
    ''' <summary>
    ''' Shared, so the directory and layer list from the last showDialog call survive into later
    ''' calls within the same process and can be offered again when showPreviousDefaults is set.
    ''' </summary>
    Private Shared pSourceDir As String = ""
    Private Shared pLayerNamesStr As String = ""

    Public Sub myFinalize()
      'Nothing to do yet, place here reset of public properties
      'usefull for standalone drawing queries
    End Sub

    ''' <summary>
    ''' Haupt Function
    ''' </summary>
    ''' <param name="DestDoc">Zugriffsobjekt der Zeichnung in die gequeryt werden soll</param>
    ''' <param name="SourceDir">Source Directory der DXF-Dateien.</param>
    ''' <param name="LayerNamesStr">Liste der zu abzufragenden Layer</param>
    ''' <returns>Anzahl gefundener Objekte im DestDoc</returns>
    Public Function showDialog(ByRef DestDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                               ByVal SourceDir As String, ByVal LayerNamesStr As String,
                               ByVal showPreviousDefaults As Boolean, ByVal ShowErr As Boolean,
                               ByVal automaticStart As Boolean, ByVal dialogDebugClose As Boolean) As Integer
      Dim objCellCount As Integer = 0
      ' Remembers the newest error ID before the query runs, so only errors added by this run are
      ' shown at the end.
      Dim lastMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.ERR)
      Dim frmQuery As New F_DwgQuery

      frmQuery.AcadDoc = DestDoc
      ' A non-blank argument always wins; the remembered value is used only when the argument is
      ' blank and showPreviousDefaults is True, otherwise the form keeps its own default text.
      If SourceDir.Trim.Length > 0 Then
        frmQuery.TXT_DwgDirSelect.Text = SourceDir.Trim
      ElseIf showPreviousDefaults Then
        frmQuery.TXT_DwgDirSelect.Text = pSourceDir
      End If
      If LayerNamesStr.Trim.Length > 0 Then
        frmQuery.TXT_LayerNames.Text = LayerNamesStr.Trim
      ElseIf showPreviousDefaults Then
        frmQuery.TXT_LayerNames.Text = pLayerNamesStr
      End If
      ' In automatic mode the form is shown modeless and the query runs immediately, with no user
      ' confirmation.
      If automaticStart Then
        frmQuery.Show()
        frmQuery.BringToFront()
        frmQuery.runQuery()
        objCellCount = frmQuery.ObjectsQueried
      Else
        frmQuery.runInDebugMode = dialogDebugClose
        ' The count is read only when the modal dialog returns OK; on Cancel the result stays 0.
        ' With runInDebugMode set, the query is started here, after the dialog has closed.
        If Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(frmQuery) = Windows.Forms.DialogResult.OK Then
          If frmQuery.runInDebugMode Then
            frmQuery.runQuery()
          End If
          objCellCount = frmQuery.ObjectsQueried
        End If
      End If

      ' The texts are saved after every call, including a cancelled one, so the next call with
      ' showPreviousDefaults gets whatever was last in the form.
      pSourceDir = frmQuery.TXT_DwgDirSelect.Text
      pLayerNamesStr = frmQuery.TXT_LayerNames.Text

      ' A modeless form from automatic mode is still visible here and must be closed before
      ' Dispose.
      If frmQuery.Visible Then
        frmQuery.Close()
      End If
      frmQuery.Dispose()
      frmQuery = Nothing

      ' Check for new Errors and Warnings
      If ShowErr Then
        ' Errors are shown only if new ones were logged after lastMsgID, and showing starts from
        ' that ID, so older messages are not repeated.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.ERR) > lastMsgID Then
          TORTERIOTools.TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.ERR, Nothing, False, False, False)
        End If
      End If

      Return objCellCount
    End Function

    ''' <summary>
    ''' Filter state for one source drawing. Without a border, every position passes; without layer
    ''' names, every layer passes.
    ''' </summary>
    Public Class SourceDrawingItem
      Private pFullFileName As String = ""
      Private pQueryBorderPolyTemp As Polyline = Nothing 'Hier temporär zwischengespeichert damit später wieder freigegeben wird
      ''' <summary>
      ''' Built from pQueryBorderPolyTemp, so the polyline must stay alive as long as this border is
      ''' used.
      ''' </summary>
      Private pQueryBorder As MPolygon_TORTERIO = Nothing 'Abgrenzung des Querybereiches (kann auch innere Inseln haben!)
      ''' <summary>
      ''' Set only together with a border polyline; isWithinExtents relies on this because it is
      ''' reached only when pQueryBorder exists.
      ''' </summary>
      Private pQueryBorderExtents As Extents3d = Nothing

      'Diverse anderen Kriterien
      Private pLayerNames As Collection = Nothing
      ''' <summary>
      ''' Lets isLayerMatching skip the wildcard loop entirely when only exact names were given.
      ''' </summary>
      Private pLayerNamesContainsWildChar As Boolean = False
      Private pUnits As UnitsValue
      Public Sub myFinalize()
        ' The border is dropped before the polyline it was built from is disposed.
        If Not (pQueryBorder Is Nothing) Then
          pQueryBorder = Nothing
        End If
        If Not pQueryBorderPolyTemp Is Nothing Then
          pQueryBorderPolyTemp.Dispose()
          pQueryBorderPolyTemp = Nothing
        End If
      End Sub
      Public Function setFileName(ByVal FullFileName As String) As Boolean
        Dim rVal As Boolean = False

        ' If the file does not exist, False is returned and any previously stored name is kept.
        If My.Computer.FileSystem.FileExists(FullFileName) Then
          pFullFileName = FullFileName
          rVal = True
        End If
        Return rVal
      End Function
      ''' <param name="CoordsStr">Strichpunktseparierte X und Y Koordinaten MinX;MinY;MaxX;MaxY;...</param>
      ''' <returns>Evtl. Error beim Ermitteln der Koordinaten</returns>
      Public Function setCoords(ByVal CoordsStr As String) As Boolean
        Dim rVal As Boolean = True

        ' A blank string leaves the border unset and returns True, so the whole drawing passes the
        ' position filter.
        If CoordsStr.Trim.Length > 0 Then
          Try
            Dim strArr() As String = CoordsStr.Trim.Split(";")
            Dim coords As New Point3dCollection
            Dim i As Integer
            Dim p As Point3d
            ' Values are read in X;Y pairs. An odd number of entries makes strArr(i + 1) go out of
            ' range, which the Catch turns into a False result. Val yields 0 for text that is not
            ' a number.
            For i = 0 To strArr.GetUpperBound(0) Step 2
              p = New Point3d(Val(strArr(i)), Val(strArr(i + 1)), 0)
              coords.Add(p)
            Next
            ' Two points are treated as opposite corners of an axis-aligned rectangle. For
            ' 0;0;10;5 the repeated inserts at index 1 leave the vertices in the order (0,0),
            ' (0,5), (10,5), (10,0).
            If coords.Count = 2 Then
              pQueryBorderPolyTemp = New Polyline(4)
              pQueryBorderPolyTemp.AddVertexAt(0, New Point2d(coords(0).X, coords(0).Y), 0, 0, 0)
              pQueryBorderPolyTemp.AddVertexAt(1, New Point2d(coords(1).X, coords(0).Y), 0, 0, 0)
              pQueryBorderPolyTemp.AddVertexAt(1, New Point2d(coords(1).X, coords(1).Y), 0, 0, 0)
              pQueryBorderPolyTemp.AddVertexAt(1, New Point2d(coords(0).X, coords(1).Y), 0, 0, 0)
              pQueryBorderPolyTemp.closed = True
              pQueryBorder = New MPolygon_TORTERIO(pQueryBorderPolyTemp)
            ElseIf coords.Count > 2 Then
              pQueryBorderPolyTemp = New Polyline(coords.Count)
              For i = 0 To coords.Count - 1
                pQueryBorderPolyTemp.AddVertexAt(i, New Point2d(coords(i).X, coords(i).Y), 0, 0, 0)
              Next
              pQueryBorderPolyTemp.closed = True
              pQueryBorder = New MPolygon_TORTERIO(pQueryBorderPolyTemp)
            End If
            If pQueryBorderPolyTemp IsNot Nothing Then
              pQueryBorderExtents = pQueryBorderPolyTemp.GeometricExtents
            End If
          Catch ex As Exception
            rVal = False
          End Try
        End If
        Return rVal
      End Function
      Public Function setLayerNames(ByVal LayStr As String) As Boolean
        Dim rVal As Boolean = True

        ' Each call replaces the previous list; an empty string or one holding only separators
        ' leaves pLayerNames Nothing, which lets every layer match.
        pLayerNames = Nothing

        ' Commas and semicolons are both accepted as separators, and everything is upper-cased so
        ' matching ignores case. For example, "Wall, Door*" becomes the exact name WALL and the
        ' pattern DOOR*.
        Dim str As String = LayStr.Trim.ToUpper.Replace(",", ";")
        If str.Length > 0 Then
          Dim names() As String = str.Split(";")
          For Each name As String In names
            If name.Trim.Length > 0 Then
              If pLayerNames Is Nothing Then
                pLayerNames = New Collection
              End If
              ' Wildcard names are stored without a key, so only the loop in isLayerMatching
              ' reaches them. All names are trimmed, and exact names keep any inner spaces.
              If name.Contains("*") OrElse name.Contains("?") Then
                pLayerNamesContainsWildChar = rVal
                pLayerNames.Add(name.ToUpper.Trim)
              Else
                ' The name is also the key, so isLayerMatching can look it up directly. Repeating
                ' the same exact name makes Collection.Add throw, because keys must be unique.
                pLayerNames.Add(name.ToUpper.Trim, name.ToUpper.Trim)
              End If
            End If
          Next
        End If

        Return rVal
      End Function

      ''' <summary>
      ''' Kopiert die passenden Objekte der Quellzeichnung in den Modelspace der Zielzeichnung
      ''' </summary>
      ''' <param name="excludeXRefs">Sollen X-Ref, -Bound usw ausgeschlossen werden?</param>
      ''' <param name="excludeObjElev0">True: alle Objekte die nicht closed Elev(Thickness) = 0.0000 deklariert werden, also alle "FlachLinien", Später ev. weiter detailieren!</param>
      ''' <param name="excludeByDxfNames">Liste von Dxf-Namen (commaseriert) welche ausgefiltert davon dann angegeben werden, Groß/Kleinschriftig angeben, funktioniert case insensitiv!</param>
      Public Function getObjects(ByRef DestDB As Database, ByVal queryCompleteDrawing As Boolean, ByVal queryBlockRefsOnly As Boolean, ByVal excludeXRefs As Boolean,
                                 ByVal excludeObjElev0 As Boolean, ByVal excludeByDxfNames As String, ByVal rescaleUnits As Boolean) As Integer
        ' The result is -1 when any exception reaches the outer Catch, 0 when nothing matched, and
        ' otherwise the number of top-level source objects handed to the clone.
        Dim cellCount As Integer = 0
        Dim sourceTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim destTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim destMSID As ObjectId
        Dim sourceMS As BlockTableRecord = Nothing
        Dim sourceDB As Database = Nothing
        Dim ismat As IdMapping

        Try
          destMSID = TORTERIOAcTools.getModelSpaceID(DestDB)
          ' Only .DWG and .DXF endings are loaded. For any other name sourceDB stays Nothing, the
          ' access to Insunits fails, and the method returns -1.
          If pFullFileName.ToUpper.EndsWith(".DWG") Then
            sourceDB = New Database(False, True)
            sourceDB.ReadDwgFile(pFullFileName, System.IO.FileShare.None, True, Nothing)
            sourceDB.CloseInput(True)
          ElseIf pFullFileName.ToUpper.EndsWith(".DXF") Then
            Try
              sourceDB = New Database(False, True)
              sourceDB.DxfIn(pFullFileName, Nothing)
            Catch ex As Exception
              TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading DXF File (incomplete header, imported failed or not complete)!" & vbNewLine & pFullFileName, ex, MsgTypes.ERR, False, Nothing)
            Finally
              sourceDB.CloseInput(True)
            End Try
          End If
          ' The list is wrapped in semicolons so that only whole names match. For "LINE,TEXT", the
          ' string ";LINE;TEXT;" contains ";LINE;" but not ";MLINE;". Entries are not trimmed, so
          ' a space after a separator becomes part of the name.
          Dim excludeList As String = ";" & excludeByDxfNames.ToUpper.Trim.Replace(",", ";") & ";"
          pUnits = sourceDB.Insunits
          sourceTrans = sourceDB.TransactionManager.StartTransaction
          sourceMS = TORTERIOAcTools.getModelSpace(sourceTrans, sourceDB, OpenMode.ForRead)
          Dim objC As New ObjectIdCollection
          Using iT = sourceMS.GetEnumerator
            While iT.MoveNext
              Dim objId As ObjectId = iT.Current
              Dim dxfName As String = objId.ObjectClass.DxfName
              Select Case dxfName
                ' Objects with this DXF name are always skipped, whatever the filters say.
                Case "AECC_ROADWAYSTATE"
                  'Gesonderte Behandlung davon NÖTIG!
                Case Else
                  If Not excludeList.Contains(";" & dxfName.ToUpper & ";") Then
                    Dim Include As Boolean = True
                    If queryBlockRefsOnly AndAlso objId.ObjectClass.DxfName <> "INSERT" Then
                      Include = False
                    End If
                    If Include Then
                      Dim ent As Entity = CType(sourceTrans.GetObject(objId, OpenMode.ForRead), Entity)
                      ' Only objects whose exact type is BlockReference are checked here; objects
                      ' of derived types are not.
                      If excludeXRefs AndAlso ent.GetType.Equals(GetType(BlockReference)) Then
                        Dim blkTR As BlockTableRecord = CType(sourceTrans.GetObject(CType(ent, BlockReference).BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                        Include = Not blkTR.IsFromExternalReference AndAlso Not blkTR.IsFromOverlayReference
                      End If
                      ' Removes open Line, Arc, Circle, 2D and lightweight polylines whose
                      ' thickness is below 0.0001. The match is on the exact type name, so other
                      ' curve types are kept.
                      If excludeObjElev0 AndAlso TypeOf ent Is Curve AndAlso Not CType(ent, Curve).Closed Then
                        'open Curves
                        Select Case ent.GetType.FullName
                          Case GetType(Line).FullName
                            If CType(ent, Line).Thickness < 0.0001 Then
                              Include = False
                            End If
                          Case GetType(Arc).FullName
                            If CType(ent, Arc).Thickness < 0.0001 Then
                              Include = False
                            End If
                          Case GetType(Circle).FullName
                            If CType(ent, Circle).Thickness < 0.0001 Then
                              Include = False
                            End If

                          Case GetType(Polyline2d).FullName
                            If CType(ent, Polyline2d).Thickness < 0.0001 Then
                              Include = False
                            End If
                          Case GetType(Polyline).FullName
                            If CType(ent, Polyline).Thickness < 0.0001 Then
                              Include = False
                            End If
                        End Select
                      End If
                      ' The filters run from cheapest to most costly: DXF name, block-only, xref,
                      ' thickness, then layer, and finally the geometric test.
                      If Include Then
                        Include = isLayerMatching(ent.Layer)
                      End If
                      If Include Then
                        Include = queryCompleteDrawing OrElse isObjectWithinCoords(ent)
                      End If
                      If Include Then
                        objC.Add(objId)
                      End If
                    End If
                  End If
              End Select
            End While
          End Using
          If sourceMS IsNot Nothing Then
            sourceMS.Dispose()
            sourceMS = Nothing
          End If
          ' The source transaction is only used for reading and is disposed without commit before
          ' cloning, since WblockCloneObjects works on the database directly.
          sourceTrans.Dispose()
          sourceTrans = Nothing

          If objC.Count > 0 Then
            ismat = New IdMapping
            ' Clones into the target model space. DuplicateRecordCloning.Ignore keeps any layer,
            ' block or other symbol table record that already exists in the target under the same
            ' name.
            sourceDB.WblockCloneObjects(objC, destMSID, ismat, DuplicateRecordCloning.Ignore, False)

            ' Convert Units to given destination drawing

            ' Only rescale Units if Destination differs from Source
            If rescaleUnits AndAlso DestDB.Insunits <> pUnits Then
              ' Each factor is the number of these units per meter, and the scale is dest /
              ' source. Source Meters (1) to target Millimeters (1000) gives 1000; source Feet to
              ' target Meters gives 1 / 3.28084, about 0.3048. Unit values not listed count as
              ' meters.
              Dim destUnitFaktor As Double
              Select Case DestDB.Insunits
                Case UnitsValue.Millimeters
                  destUnitFaktor = 1000
                Case UnitsValue.Centimeters
                  destUnitFaktor = 100
                Case UnitsValue.Decimeters
                  destUnitFaktor = 10
                Case UnitsValue.Meters
                  destUnitFaktor = 1
                Case UnitsValue.Kilometers
                  destUnitFaktor = 0.001
                Case UnitsValue.Feet
                  destUnitFaktor = 3.28084
                Case UnitsValue.Inches
                  destUnitFaktor = 39.370079
                Case Else
                  destUnitFaktor = 1
              End Select
              Dim sourceUnitFaktor As Double
              Select Case sourceDB.Insunits
                Case UnitsValue.Millimeters
                  sourceUnitFaktor = 1000
                Case UnitsValue.Centimeters
                  sourceUnitFaktor = 100
                Case UnitsValue.Decimeters
                  sourceUnitFaktor = 10
                Case UnitsValue.Meters
                  sourceUnitFaktor = 1
                Case UnitsValue.Kilometers
                  sourceUnitFaktor = 0.001
                Case UnitsValue.Feet
                  sourceUnitFaktor = 3.28084
                Case UnitsValue.Inches
                  sourceUnitFaktor = 39.370079
                Case Else
                  sourceUnitFaktor = 1
              End Select
              ' Scaling is about the world origin, so positions are converted as well as sizes.
              Dim sourceDestScale As Matrix3d = Matrix3d.Scaling(destUnitFaktor / sourceUnitFaktor, Point3d.Origin)
              For Each pair As IdPair In ismat
                If pair.Value.IsValid Then
                  'Ggf. Jetzt hier nur für die Kopierten Objekte die Scale-Umrechnung durchführen!
                  If destTrans Is Nothing Then
                    ' The target transaction is started only when the first valid cloned object
                    ' turns up, and is committed only if it was started.
                    destTrans = pair.Value.Database.TransactionManager.StartTransaction
                  End If
                  Dim destObj As DBObject = destTrans.GetObject(pair.Value, OpenMode.ForRead)
                  Select Case destObj.GetType.FullName
                    Case GetType(BlockBegin).FullName,
                         GetType(BlockEnd).FullName,
                         GetType(SequenceEnd).FullName,
                         GetType(FaceRecord).FullName
                      ' diese Objekte werden nicht transformiert
                    Case Else
                      ' Only entities owned directly by the target model space are transformed.
                      ' Block contents and other owned records are left alone, and they change
                      ' size only through their scaled block references.
                      If TypeOf destObj Is Entity AndAlso CType(destObj, Entity).BlockId = destMSID Then
                        Try
                          ' Reopening the same object for write in the same transaction upgrades
                          ' the earlier read-only open.
                          Dim destEnt As Entity = CType(destTrans.GetObject(pair.Value, OpenMode.ForWrite), Entity)
                          destEnt.TransformBy(sourceDestScale)
                        Catch ext As Exception
                          ' Eventuell new Entity kann nicht transformiert werden!
                          ' dürfte es aber eigentlich nicht geben!
                        End Try
                      End If
                  End Select
                End If
                Debug.Print("")
              Next
            End If
            If ismat IsNot Nothing Then
              ismat.Dispose()
              ismat = Nothing
            End If

            If destTrans IsNot Nothing Then
              destTrans.Commit()
            End If
            cellCount = objC.Count
          End If
        Catch ex As Exception
          cellCount = -1
        Finally
          ' Clean-up runs on both success and failure. Disposing the target transaction after it
          ' was committed has no further effect, but on failure it discards the scaling changes.
          If sourceTrans IsNot Nothing Then
            sourceTrans.Dispose()
            sourceTrans = Nothing
          End If
          If sourceDB IsNot Nothing Then
            Try
            Catch ex As Exception

            Finally
              sourceDB.Dispose()
              sourceDB = Nothing
            End Try
          End If
          If destTrans IsNot Nothing Then
            destTrans.Dispose()
            destTrans = Nothing
          End If
        End Try
        Try
          GC.Collect()
        Catch ex As Exception
        End Try
        Try
          GC.WaitForPendingFinalizers()
        Catch ex As Exception
        End Try

        Return cellCount
      End Function

      ''' <summary>
      ''' Returns True when no layer filter is set. An exact name is looked up by key first, and
      ''' only then are the stored wildcard patterns tried.
      ''' </summary>
      Private Function isLayerMatching(ByVal LayName As String) As Boolean
        Dim rVal As Boolean = False

        If pLayerNames IsNot Nothing Then
          Dim curLay As String = LayName.ToUpper.Trim
          If pLayerNames.Contains(curLay) Then
            rVal = True
          ElseIf pLayerNamesContainsWildChar Then
            For Each name As String In pLayerNames
              If name.Contains("*") OrElse name.Contains("?") Then
                ' Like treats * and ? as wildcards. Because both sides are upper case, "WALL_01"
                ' matches the pattern "WALL*".
                If curLay Like name Then
                  rVal = True
                  Exit For
                End If
              End If
            Next
          End If
        Else
          rVal = True
        End If
        Return rVal
      End Function

      ''' <summary>
      ''' Compares bounding rectangles in X and Y only, using strict comparisons, so an object that
      ''' just touches the border's box does not count.
      ''' </summary>
      Private Function isWithinExtents(ByRef Ent As Entity) As Boolean
        Dim rVal As Boolean = False
        Dim entExt As Extents3d = Nothing

        'Quick and Dirty Check ohne Berücksichtigung von ViPort als Übergangslösung
        If Ent.GetType.Equals(GetType(BlockReference)) Then
          Dim blkPos As Point3d = CType(Ent, BlockReference).Position
          entExt = New Extents3d(blkPos, blkPos)
        Else
          entExt = Ent.GeometricExtents
        End If
        If entExt.MinPoint.X < pQueryBorderExtents.MaxPoint.X AndAlso entExt.MaxPoint.X > pQueryBorderExtents.MinPoint.X AndAlso
           entExt.MinPoint.Y < pQueryBorderExtents.MaxPoint.Y AndAlso entExt.MaxPoint.Y > pQueryBorderExtents.MinPoint.Y Then
          rVal = True
        End If

        Return rVal
      End Function

      ''' <summary>
      ''' Without a border, every object passes. Otherwise the cheap box test runs first, then
      ''' individual points are checked against the border until one lies inside.
      ''' </summary>
      Private Function isObjectWithinCoords(ByRef Ent As Entity) As Boolean
        Dim rVal As Boolean = False
        If pQueryBorder IsNot Nothing Then
          If isWithinExtents(Ent) Then
            Dim ObjCoords As New Point3dCollection
            ' For these objects the four corners and the center of their bounding box are used as
            ' test points.
            If Ent.ObjectId.ObjectClass.DxfName Like "AECC_*" Then
              'AECC Objekte werden NUN einfach über ihr GeometricExtents-Rechteck abgefragt
              Dim ext As Extents3d = Ent.GeometricExtents
              ObjCoords.Add(New Point3d(ext.MinPoint.X, ext.MinPoint.Y, 0))
              ObjCoords.Add(New Point3d(ext.MaxPoint.X, ext.MinPoint.Y, 0))
              ObjCoords.Add(New Point3d(ext.MaxPoint.X, ext.MaxPoint.Y, 0))
              ObjCoords.Add(New Point3d(ext.MinPoint.X, ext.MaxPoint.Y, 0))
              ObjCoords.Add(New Point3d((ext.MinPoint.X + ext.MaxPoint.X) / 2, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2, 0))
            Else
              Try
                ' If getting the stretch points fails, the error is logged and the object ends up
                ' with no test points, so it is rejected.
                Ent.GetStretchPoints(ObjCoords)
              Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Ermittlung der Extents eines Objekts." & vbNewLine &
                                     "aus Zeichnung: " & Ent.Database.Filename & vbNewLine &
                                     "Handle: &h" & Hex(Ent.ObjectId.Handle.Value) & vbNewLine &
                                     "ObjectName: " & Ent.GetType.Name, ex, MsgTypes.ERR, False, Nothing)
              End Try
            End If
            ' An object that overlaps the border while none of its test points lie inside it is
            ' still rejected.
            If ObjCoords.Count > 0 Then
              For Each Coord As Point3d In ObjCoords
                If pQueryBorder.isInside2D(Coord, 0) Then
                  rVal = True
                  Exit For
                End If
              Next
            Else
              Debug.Print("Element ohne StretchPoints?")
            End If
          End If
        Else
          rVal = True
        End If
        Return rVal
      End Function

      ''' <summary>
      ''' The INSUNITS value of the source drawing, valid after getObjects has loaded it.
      ''' </summary>
      Friend ReadOnly Property Units As UnitsValue
        Get
          Return pUnits
        End Get
      End Property
    End Class

  End Class

End Namespace
