' Renders the contents of one block table record to a BMP file through an off-screen AutoCAD
' graphics device. DwgToBMP prepares the file path and can edit attribute definitions and ByBlock
' colours in the record. It then works out a square view window, builds a kernel, device, view and
' model, and saves a snapshot of the view. Results are reported through the Boolean return value
' and TORTERIOMessaging rather than exceptions. The Finally block disposes the graphics objects
' and the transaction on every path.
Imports Autodesk.AutoCAD.GraphicsSystem
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.Geometry
Namespace SolnoRel
Public Class TORTERIOAcadTools_DwgToImage

  Public Shared Function DwgToBMP(ByVal BlTabRecID As ObjectId,
                                  ByVal FileName As String,
                                  ByVal OverwriteFileIfExisting As Boolean,
                                  ByVal SizeInPixel As System.Drawing.Size,
                                  ByVal ZoomWindow As Extents3d,
                                  ByVal ZoomExtentsFactor As Double,
                                  ByVal UpVector As Autodesk.AutoCAD.Geometry.Vector3d,
                                  ByVal ShowImage As Boolean,
                                  ByVal OutputErrMsg As Boolean,
                                  ByVal recalcExtents As Boolean,
                                  ByVal excludeAttributes As Boolean, Optional ByVal LineweightFactor As Double = 0.25, Optional ByVal LinetypeFactor As Double = 1, Optional ByVal changeColorByBlockToBlack As Boolean = False) As Boolean


    ' Stays False unless GetSnapshot returns a bitmap that is saved, so a missing snapshot, an
    ' existing file or any exception all give False.
    Dim success As Boolean = False

    Dim AcadDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
    Dim acTransAct As Transaction = Nothing
    Dim acModel As Model = Nothing
    Dim acDevice As Device = Nothing
    Dim acView As View = Nothing

      ' Near-black colour given to entities whose colour index is 0 (ByBlock) when
      ' changeColorByBlockToBlack is set.
      Dim colorblack As Autodesk.AutoCAD.Colors.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(10, 10, 10)
    Try
      ' An existing file is deleted only when OverwriteFileIfExisting is set; otherwise the second
      ' check fails and the method logs and returns False without rendering.
      If My.Computer.FileSystem.FileExists(FileName) Then
        If OverwriteFileIfExisting Then
          My.Computer.FileSystem.DeleteFile(FileName)
        End If
      End If
      If Not My.Computer.FileSystem.FileExists(FileName) Then

        Dim SizeInPix As System.Drawing.Size = SizeInPixel
          Dim zoomFactor As Double = ZoomExtentsFactor
          Dim acPntMin As Point3d = ZoomWindow.MinPoint
          Dim acPntMax As Point3d = ZoomWindow.MaxPoint

        Dim acGsMgr As Manager = AcadDoc.GraphicsManager
        acTransAct = BlTabRecID.Database.TransactionManager.StartTransaction
          Dim acBlkTblRec As BlockTableRecord = acTransAct.GetObject(BlTabRecID, OpenMode.ForRead)

          ' Every entity is visited once. Attribute definitions are found by DXF name, so other
          ' entities are not opened for them; one just erased is not opened again for its colour.
          For Each objectid As ObjectId In acBlkTblRec
            ' Excluded attribute definitions are erased. Kept ones with blank text get their tag
            ' as text, so they still show in the image.
            If objectid.ObjectClass.DxfName = "ATTDEF" Then
              If excludeAttributes Then
                acTransAct.GetObject(objectid, OpenMode.ForWrite).Erase()
              Else
                Dim attdef As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition = acTransAct.GetObject(objectid, OpenMode.ForWrite)
                If String.IsNullOrWhiteSpace(attdef.TextString) Then
                  attdef.TextString = attdef.Tag
                End If
              End If
            End If
            If changeColorByBlockToBlack AndAlso Not objectid.IsErased Then
              Dim ent As Entity = acTransAct.GetObject(objectid, OpenMode.ForRead)
              If ent.ColorIndex = 0 Then
                ent.UpgradeOpen()
                ent.Color = colorblack
              End If
            End If
          Next


          ' A zero-size ZoomWindow, such as one with both points at the origin, counts as no
          ' window. The extents then come from the block's own geometry or from the database's
          ' Extmin and Extmax.
          If acPntMin.DistanceTo(acPntMax) < 0.00001 Then
            If recalcExtents Then
              Dim ext3d As Extents3d
              ext3d = TORTERIOAcTools.BlockDefExtents2(acTransAct, BlTabRecID, True, False)
              acPntMin = ext3d.MinPoint
              acPntMax = ext3d.MaxPoint
            Else
              acPntMin = BlTabRecID.Database.Extmin
              acPntMax = BlTabRecID.Database.Extmax
            End If
          End If

        ' The window is made square around the centre, using the larger side, then shrunk by
        ' zoomFactor. Extents (0,0)-(40,20) with factor 2 give centre (20,10), side 40 and half
        ' side 10, so the view spans (10,0)-(30,20).
        Dim PntCenter As New Point3d(((acPntMin.X + acPntMax.X) / 2), ((acPntMin.Y + acPntMax.Y) / 2), ((acPntMin.Z + acPntMax.Z) / 2))
        Dim dimX As Double = acPntMax.X - acPntMin.X
        Dim dimY As Double = acPntMax.Y - acPntMin.Y

        Dim Squarewidth As Double = dimX
        If dimY > dimX Then Squarewidth = dimY

        ' Zero or negative factors fall back to 1, which avoids dividing by zero or inverting the
        ' window.
        If zoomFactor <= 0 Then zoomFactor = 1
            Dim pntmin As Point3d = New Point3d(PntCenter.X - (Squarewidth / 2 / zoomFactor), PntCenter.Y - (Squarewidth / 2 / zoomFactor), acPntMin.Z)
            Dim pntmax As Point3d = New Point3d(PntCenter.X + (Squarewidth / 2 / zoomFactor), PntCenter.Y + (Squarewidth / 2 / zoomFactor), acPntMax.Z)

          ' The kernel acquired with the 3D Drawing requirement is used to create both the
          ' off-screen device and the model, so the two share it.
          Dim acKernel As New KernelDescriptor
          acKernel.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"))
          Dim acSysKernel As GraphicsKernel = Manager.AcquireGraphicsKernel(acKernel)

          acView = New View
          acView.VisualStyle = New Autodesk.AutoCAD.GraphicsInterface.VisualStyle()
          acDevice = acGsMgr.CreateAutoCADOffScreenDevice(acSysKernel)
          acDevice.OnSize(SizeInPix)
          acDevice.DeviceRenderType = RendererType.Default
          acDevice.BackgroundColor = System.Drawing.Color.Transparent
          acDevice.Add(acView)
          acDevice.Update()
          acModel = acGsMgr.CreateAutoCADModel(acSysKernel)
          acView.Add(acBlkTblRec, acModel)
          acView.ZoomExtents(pntmin, pntmax)
          ' Committing here keeps the entity edits made above. If an exception is thrown before
          ' this point, disposing the uncommitted transaction in Finally aborts them.
          acTransAct.Commit()
          Dim bitmapdestRec As System.Drawing.Rectangle = New System.Drawing.Rectangle(0, 0, SizeInPix.Width - 1, SizeInPix.Height - 1)
          Dim snapshot As System.Drawing.Bitmap = acView.GetSnapshot(bitmapdestRec)
          If snapshot IsNot Nothing Then
            snapshot.Save(FileName, System.Drawing.Imaging.ImageFormat.Bmp)
            success = True
          End If
          If success Then
            If ShowImage Then
              If My.Computer.FileSystem.FileExists(FileName) Then
                ' The saved file is handed to Process.Start to be opened.
                System.Diagnostics.Process.Start(FileName)
              End If
            End If
          End If
      Else
        success = False
        ' OutputErrMsg only chooses the message channel, All when set and LogOnly otherwise; the
        ' exception case below follows the same rule.
        If OutputErrMsg Then
          TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
          TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", Nothing, TORTERIOMessaging.MsgTypes.LogOnly, False, Nothing)
        End If
      End If

    Catch ex As System.Exception
      If OutputErrMsg Then
        TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
      Else
        TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", ex, TORTERIOMessaging.MsgTypes.LogOnly, False, Nothing)
      End If
      success = False
    Finally
      ' Objects are disposed device first, then view, model and transaction. Each is checked for
      ' Nothing because an exception can stop setup at any step.
      If acDevice IsNot Nothing Then
        acDevice.Dispose()
        acDevice = Nothing
      End If
      If acView IsNot Nothing Then
        acView.Dispose()
        acView = Nothing
      End If
      If acModel IsNot Nothing Then
        acModel.Dispose()
        acModel = Nothing
      End If
      If acTransAct IsNot Nothing Then
        acTransAct.Dispose()
        acTransAct = Nothing
      End If
    End Try

    Return success
  End Function


End Class
End Namespace
