' Places raster images into a block table record and keeps one image definition per file in the
' drawing's image dictionary. The public insertRasterImageRef checks the path, gets a definition
' from getRasterImageDef and passes it to the private overload. That overload builds, sizes,
' rotates and appends the RasterImage and links it to the definition. getRasterImageDef relies on
' getRasterDict and getImageNamePrefix. All work runs in the caller's transaction, which this
' class never commits.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCad.Geometry
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
Public Class TORTERIOAcImage

  Public Shared Function insertRasterImageRef(ByRef TrAct As Transaction, ByRef InsSpace As BlockTableRecord, ByRef LayerID As ObjectId, ByVal FullFileName As String, ByVal BCInsPnt As Point3d, ByVal Width As Double, ByVal Rot As Double) As RasterImage

    Dim acRaster As RasterImage = Nothing

    ' A null or blank path is not an error: nothing is inserted and Nothing is returned, whereas a
    ' path to a missing file throws.
    If FullFileName IsNot Nothing AndAlso FullFileName.Trim.Length > 0 Then
      If My.Computer.FileSystem.FileExists(FullFileName) Then
        Try
          Dim newRasterImage As RasterImageDef = getRasterImageDef(TrAct, InsSpace.Database, FullFileName, True, OpenMode.ForRead)
          acRaster = insertRasterImageRef(TrAct, InsSpace, LayerID, newRasterImage, BCInsPnt, Width, Rot)
        Catch ex As System.Exception
Throw new System.Exception("Error inserting Rasterimage: '" & FullFileName & "' (TORTERIO.SolnoRel.TORTERIOAcImage.insertRasterImageRef)"  , ex)
        End Try
      Else
Throw new System.Exception("File does not exist: '" & FullFileName & "' (TORTERIO.SolnoRel.TORTERIOAcImage.insertRasterImageRef)"  )
      End If
    End If

    Return acRaster

  End Function

  Private Shared Function insertRasterImageRef(ByRef TrAct As Transaction, ByRef InsSpace As BlockTableRecord, ByRef LayerID As ObjectId, ByRef RasterImageDef As RasterImageDef, ByVal InsPnt As Point3d, ByVal Width As Double, ByVal Rot As Double) As RasterImage

    Dim acRaster As RasterImage = Nothing

    Try
      Dim RasterImage As New RasterImage
      RasterImage.ImageDefId = RasterImageDef.ObjectId
      RasterImage.ShowImage = True

      RasterImage.SetDatabaseDefaults()
      If LayerID.IsValid Then RasterImage.LayerId = LayerID
      ' InsPnt is the bottom centre of the image: the origin is shifted left by half the target
      ' width, and the later rotation about the Z axis pivots on InsPnt itself.
      Dim orig As New Point3d(InsPnt.X - Width / 2, InsPnt.Y, InsPnt.Z)

      Dim actCurImgWidth As Double = RasterImageDef.Size.X
      Dim actCurImgHeight As Double = RasterImageDef.Size.Y

      ' Scaling keeps the aspect ratio: Width 100 with a definition size of 800 x 600 gives factor
      ' 0.125, so the U vector is 100 long and the V vector 75.
      Dim ImageScaleFactor As Double = Width / actCurImgWidth

      RasterImage.Orientation = New CoordinateSystem3d(orig, Vector3d.XAxis * actCurImgWidth * ImageScaleFactor, Vector3d.YAxis * actCurImgHeight * ImageScaleFactor)

      RasterImage.TransformBy(Matrix3d.Rotation(Rot, New Vector3d(0, 0, 1), InsPnt))
      ' The space and the definition may arrive opened for read, so each is upgraded only when it
      ' is not yet write-enabled.
      If Not InsSpace.IsWriteEnabled Then InsSpace.UpgradeOpen()
      InsSpace.AppendEntity(RasterImage)
      TrAct.AddNewlyCreatedDBObject(RasterImage, True)

      RasterImage.EnableReactors(True)

      If Not RasterImageDef.IsWriteEnabled Then RasterImageDef.UpgradeOpen()
      RasterImage.AssociateRasterDef(RasterImageDef)
      acRaster = RasterImage
    Catch ex As System.Exception
Throw new System.Exception("Error creating Image-Reference: '" & RasterImageDef.SourceFileName & "' (TORTERIO.SolnoRel.TORTERIOAcImage.insertRasterRef)"  , ex)
    End Try

    Return acRaster
  End Function
 
  Private Shared Function getRasterImageDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal FullFileName As String, ByVal createIfMissing As Boolean, ByVal OpenMode As OpenMode) As RasterImageDef

    Dim FoundRasterImageDef As RasterImageDef = Nothing

    Try
      Dim RasterDict As DBDictionary = getRasterDict(TrAct, AcadDocDB, OpenMode.ForRead)

      Dim PreName As String = getImageNamePrefix(FullFileName)

      ' Entries are tried as prefix, prefix0001, prefix0002 and so on, until a name is free or its
      ' definition points at the same file, compared case-insensitively. For plan.tif, with 'plan'
      ' and 'plan0001' holding other files, a new definition is stored as 'plan0002'.
      Dim i As Integer = 0
      Dim ImageDictEntryName As String = PreName
      Do While RasterDict.Contains(ImageDictEntryName)
        Dim imgOid As ObjectId = RasterDict.GetAt(ImageDictEntryName)
        ' An invalid or erased entry is skipped, but its name still counts as taken, so it is not
        ' reused.
        If imgOid.IsValid AndAlso Not imgOid.IsErased Then
          Dim RasterImageDef As RasterImageDef = TrAct.GetObject(imgOid, OpenMode)
          If RasterImageDef.ActiveFileName.ToUpper = FullFileName.ToUpper Then
            If OpenMode = OpenMode.ForWrite Then RasterImageDef.UpgradeOpen()
            FoundRasterImageDef = RasterImageDef
            Exit Do
          Else
            RasterImageDef.Dispose()
            RasterImageDef = Nothing
          End If
        End If
        i += 1
        ImageDictEntryName = PreName & Format(i, "0000")
      Loop


      ' When no match is found, ImageDictEntryName already holds the first unused name from the
      ' loop. Load reads the file before the definition is stored.
      If FoundRasterImageDef Is Nothing Then
        Dim NewRasterImageDef As New RasterImageDef
        NewRasterImageDef.SourceFileName = FullFileName
        NewRasterImageDef.Load()

        RasterDict.UpgradeOpen()
        Dim newId As ObjectId = RasterDict.SetAt(ImageDictEntryName, NewRasterImageDef)
        TrAct.AddNewlyCreatedDBObject(NewRasterImageDef, True)

        FoundRasterImageDef = NewRasterImageDef
      End If
    Catch ex As System.Exception
Throw new System.Exception("Error creating Image-Reference: '" & FullFileName & "' (TORTERIO.SolnoRel.TORTERIOAcImage.getRasterImageDef)"  , ex)
    End Try

    Return FoundRasterImageDef

  End Function

  Private Shared Function getImageNamePrefix(ByVal FullFileName As String) As String
    Dim FileInfo As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FullFileName)
    Dim DictEntryName As String = FileInfo.Name
    ' Only the last extension is stripped, so 'plan.tif' gives 'plan' and 'a.b.png' gives 'a.b'.
    If DictEntryName.EndsWith(FileInfo.Extension) Then DictEntryName = Left(DictEntryName, DictEntryName.Length - FileInfo.Extension.Length)
    Return DictEntryName
  End Function

  Private Shared Function getRasterDict(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal OpenMode As OpenMode) As DBDictionary
    Dim imgdictOid As ObjectId = RasterImageDef.GetImageDictionary(AcadDocDB)

    ' A missing or erased image dictionary is created first, so the lookup always has a dictionary
    ' to open.
    If Not imgdictOid.IsValid OrElse imgdictOid.IsErased Then
      imgdictOid = RasterImageDef.CreateImageDictionary(AcadDocDB)
    End If

    Return TrAct.GetObject(imgdictOid, OpenMode)

  End Function

End Class

End Namespace
