Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.SolnoRel
Imports System.Drawing
Imports GI = Autodesk.AutoCAD.GraphicsInterface

Module M_FbxExport
    ''' <summary>
    ''' This is the target chord length when curved hatch edges are turned into straight vertices. A
    ''' smaller value gives more vertices per curve.
    ''' </summary>
    Private Const HatchOutlineBorderSegSize As Double = 0.025 'Schraffurkantensegmentierung
    ''' <summary>
    ''' Every hatch solid and the ground slab are extruded by this thickness.
    ''' </summary>
    Private Const ExtHeight As Double = 0.01 'Schraffurfläche Stärke
    Private Const MastHeight As Double = 2.5 'Altitude of Mast/Light
    ''' <summary>
    ''' A diameter of 0.08 gives a pole radius of 0.04, which the plan offset in Main_WriteFBX
    ''' relies on.
    ''' </summary>
    Private Const MastDiameter As Double = 0.08 'Diameter of Mast

    ''' <summary>
    ''' This is the size of the off-screen device. The saved texture is the cropped snapshot, so its
    ''' pixel size can be smaller.
    ''' </summary>
    Private pImgSizeDefault As Size = New Size(512, 512)


    ''' <summary>
    ''' This opens the drawing, erases hidden and control attribute definitions, and finds the
    ''' largest hatch outline. It renders model space to a PNG beside the drawing and makes a "VZ"
    ''' material textured with it. It then extrudes the outline into a slab with that material,
    ''' sends FBXEXPORT, and saves a copy. TitleStr, ThemeStr and FileUnits are not read. Success
    ''' gates only the building steps; the export command is sent regardless.
    ''' </summary>
    Public Sub Main_WriteFBX2(ByVal filename As String, ByVal TitleStr As String, ByVal ThemeStr As String, ByVal FileUnits As Integer)
        Dim Success As Boolean = True 'Indikator für erfolgreichen Durchlauf
        Dim AcadDoc As Document = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing
        Dim ExtentForMatMapper As Extents3d
        Dim MatObjId As ObjectId

        Try
            AcadDoc = AcadVersionSpecific.openAcadDocument(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager, filename, False)
            DocLock = AcadDoc.LockDocument()
            TrAct = AcadDoc.TransactionManager.StartTransaction
            '---------------------------------------------------------------------
            'Get BlockTableRecord of ModelSpace
            '---------------------------------------------------------------------
            Dim BtrMod As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)
            Dim PolBoden As Polyline = Nothing 'Boden-Fläche
            Dim LargestArea As Double 'Maximale Schraffuraufläche (des bisher gecheckten)
            LargestArea = 0.0

            '---------------------------------------------------------------------
            'Boden-Polyline (größte Schraffurkontur) ermitteln und unnötige Attribut-Definitionen löschen
            '---------------------------------------------------------------------
            If (Success = True) Then
                ' Erased ids stay in the enumeration, so they are skipped here.
                For Each ObjId As ObjectId In BtrMod
                    If (ObjId.IsValid = True AndAlso ObjId.IsErased = False) Then
                        Select Case ObjId.ObjectClass.DxfName
                            Case "ATTDEF"
                                ' The definition is opened for write because every branch may
                                ' erase it.
                                Dim AttDef As AttributeDefinition = TrAct.GetObject(ObjId, OpenMode.ForWrite) 'type AttributeDefinition
                                ' Hidden definitions are erased whatever their tag. Continue For
                                ' skips the tag check on the erased object.
                                If Not AttDef.Visible OrElse AttDef.Invisible Then
                                    'abhängige Attribute löschen
                                    AttDef.Erase()
                                    Continue For
                                End If

                                ' The tag is compared in upper case, so matching ignores case.
                                ' Visible definitions with other tags are kept and show in the
                                ' picture.
                                Select Case AttDef.Tag.ToUpper
                                    Case "$BlInsLine_MASTSICHT;0.5$".ToUpper
                                        AttDef.Erase()
                                    Case "$BlInsLine_MAST;0.5$".ToUpper
                                        AttDef.Erase()
                                    Case "BELEUCHTET"
                                        AttDef.Erase()
                                    Case "VZROT"
                                        AttDef.Erase()
                                    Case "MAST_ID"
                                        AttDef.Erase()
                                    Case "MASTSICHT_ID"
                                        AttDef.Erase()
                                    Case "DATE_START"
                                        AttDef.Erase()
                                    Case "DATE_END"
                                        AttDef.Erase()
                                    Case "DB_ID"
                                        AttDef.Erase()
                                    Case "DB_IDSTR"
                                        AttDef.Erase()
                                    Case Else


                                End Select

                            Case "HATCH"
                                Dim SourceHatch As Hatch = TrAct.GetObject(ObjId, OpenMode.ForRead) 'type Hatch
                                Dim PolTemp As Polyline = getMaxOutlinefromHatchBordersSegmented(TrAct, SourceHatch, HatchOutlineBorderSegSize)
                                ' The comparison is strict, so among hatches of equal area the
                                ' first one found wins. A hatch whose outline has no area never
                                ' becomes the ground.
                                If (PolTemp IsNot Nothing AndAlso PolTemp.Area > LargestArea) Then
                                    PolBoden = PolTemp
                                    LargestArea = PolTemp.Area
                                End If
                        End Select
                    End If
                Next
                '---------------------------------------------------------------------
                'Commit the transaction
                '---------------------------------------------------------------------
                TrAct.Commit()
                ' The erased attribute definitions are committed before getImage renders model
                ' space in its own transaction, so they do not appear in the texture.
                TrAct.Dispose()
                TrAct = Nothing

                ' Without any hatch there is no ground, and every later building step is skipped.
                If (PolBoden IsNot Nothing) Then
                    ExtentForMatMapper = PolBoden.GeometricExtents
                Else : Success = False
                End If
            End If
            '----------------------------------------------------------------------------
            'Bild erzeugen
            '----------------------------------------------------------------------------
            Dim pImgSize As Size = pImgSizeDefault 'den gewünschten Wert für width/height hier erfassen 
            Dim bmpPreview As Bitmap = Nothing 'Grafik erzeugen; Fehlschlag, wenn die Variable Nothing enthält.
            ' The picture path is the drawing name plus ".png", for example "plan.dwg.png". An
            ' existing file of that name is replaced.
            Dim ImgFileName As String = AcadDoc.Database.Filename & ".png"
            If (Success = True) Then
                bmpPreview = getImage(AcadDoc, False, pImgSize)
                If Not (bmpPreview Is Nothing) Then
                    If My.Computer.FileSystem.FileExists(ImgFileName) Then
                        My.Computer.FileSystem.DeleteFile(ImgFileName)
                    End If
                    bmpPreview.Save(ImgFileName, System.Drawing.Imaging.ImageFormat.Png)
                Else
                    Success = False
                End If
            End If
            '----------------------------------------------------------------------------
            'Material anlegen (Bild-basierend)
            '----------------------------------------------------------------------------
            If (Success = True) Then
                TrAct = AcadDoc.TransactionManager.StartTransaction
                ' The texture size in drawing units is the outline's extents. For extents
                ' (0,0)-(20,10) it is 20 by 10, and the pixel size is that of the cropped picture.
                MatObjId = addMaterialToLibrary(AcadDoc, TrAct, "VZ", ImgFileName, ExtentForMatMapper.MaxPoint.X - ExtentForMatMapper.MinPoint.X, ExtentForMatMapper.MaxPoint.Y - ExtentForMatMapper.MinPoint.Y, bmpPreview.Width, bmpPreview.Height)
                TrAct.Commit()
                TrAct.Dispose()
                TrAct = Nothing
                ' addMaterialToLibrary returns ObjectId.Null when "VZ" already exists. A drawing
                ' that already holds that material therefore stops here, and no slab is built.
                Success = MatObjId.IsValid()
            End If
            If bmpPreview IsNot Nothing Then
                bmpPreview.Dispose()
                bmpPreview = Nothing
            End If

            '----------------------------------------------------------------------------
            'Boden-Region und 3D-Solid erzeugen, wenn notwendig
            '----------------------------------------------------------------------------
            If (Success = True) Then

                If TrAct Is Nothing Then
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                End If

                ' BtrMod was opened in the first transaction, which is already disposed, so it is
                ' always reopened for write in the current one.
                If (BtrMod Is Nothing OrElse Not BtrMod.IsWriteEnabled) Then
                    BtrMod = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                End If
                '----------------------------------------------------------------------------
                'Boden-Region aus Polyline erzeugen und extrudieren
                '----------------------------------------------------------------------------
                Dim BouCrvColl As New DBObjectCollection
                BouCrvColl.Add(PolBoden)
                Dim ReGes As DBObjectCollection = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(BouCrvColl)
                Dim SolBoden As Solid3d = Nothing
                ' Anything other than exactly one region leaves SolBoden empty, and Success then
                ' becomes False.
                If ReGes IsNot Nothing AndAlso ReGes.Count = 1 Then
                    Dim ReBou As Autodesk.AutoCAD.DatabaseServices.Region = ReGes(0)
                    SolBoden = New Solid3d()
                    ' A positive height builds the slab upward from the outline's plane.
                    SolBoden.Extrude(ReBou, ExtHeight, 0.0) 'positive value -> build Up from the square's level

                    SolBoden.MaterialId = MatObjId

                    BtrMod.AppendEntity(SolBoden)
                    TrAct.AddNewlyCreatedDBObject(SolBoden, True)
                Else
                    Debug.Print("Region failed")
                End If

                ' Without a slab the transaction is left uncommitted, and disposing it in Finally
                ' discards it.
                If SolBoden IsNot Nothing Then
                    TrAct.Commit()
                    TrAct.Dispose()
                    TrAct = Nothing
                Else : Success = False
                End If

            End If

            ' The lock is released before the export command is sent.
            DocLock.Dispose()
            DocLock = Nothing

            ' The last four characters are dropped on the assumption that they are ".dwg". For
            ' example, "plan.dwg" becomes "plan.fbx".
            Dim fbxFilename As String = Left(filename, filename.Length - 4) & ".fbx"
            'Objekt als FBX bereitstellen
            TORTERIOAcConn.AcSendCommand("_-FBXEXPORT " &
                                   "_SELECT" & " (ssget " & Chr(34) & "X" & Chr(34) & " '((0 . " & Chr(34) & "3DSOLID" & Chr(34) & ")))" &
                                   " " &
                                   " _SETTINGS _YES _NO _NO _YES _REF " & Chr(34) & fbxFilename & Chr(34) & vbCrLf)
        Catch ex As Exception
            ' Errors are only printed, and the caller gets no failure signal.
            Debug.Print("Error during FbxExport")
        Finally
            If (TrAct IsNot Nothing) Then
                TrAct.Dispose()
                TrAct = Nothing
            End If

            If (DocLock IsNot Nothing) Then
                DocLock.Dispose()
                DocLock = Nothing
            End If

        End Try

        If AcadDoc IsNot Nothing Then

            Try
                ' The drawing is saved under a new name, so the opened file keeps its content. For
                ' example, "C:\p\plan.dwg" is saved as "C:\p\plan.dwgA.dwg". This also runs after
                ' an exception, saving whatever was committed.
                AcadDoc.CloseAndSave(AcadDoc.Database.Filename & "A.dwg")

            Catch ex As Exception
                Debug.Print("Error during FbxExport")
            End Try
        End If


    End Sub
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' This builds one closed polyline for each loop that counts as a boundary under the hatch
    ''' style, and returns the one with the largest area. It returns Nothing when no ring has a
    ''' positive area, when the hatch has no loops, or on an exception.
    ''' </summary>
    Private Function getMaxOutlinefromHatchBordersSegmented(ByRef TrAct As Transaction, ByRef HatchObj As Hatch, ByVal SegSize As Double) As Polyline
        Dim MaxOutlinePolyline As Polyline = Nothing
        ' boolean operation is to be applied on the outest ring (largest area).
        ' therefore we need to find this ring. First open a collection of polylines of the hatch border rings
        Dim HatchPolyRingsColl As New DBObjectCollection
        Try
            If (TrAct IsNot Nothing) AndAlso (HatchObj IsNot Nothing) AndAlso (HatchObj.NumberOfLoops > 0) Then

                For ii As Integer = 0 To HatchObj.NumberOfLoops - 1

                    Dim HatchPolyRing As New Polyline 'here we put it together
                    Dim HatchLoopAt As HatchLoop = HatchObj.GetLoopAt(ii) 'this is the loop processed
                    'check if their is an evaluation to find the "outest" ring:
                    If (HatchObj.HatchStyle = HatchStyle.Normal) OrElse
                       (HatchObj.HatchStyle = HatchStyle.Ignore AndAlso (HatchLoopAt.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) OrElse
                       (HatchObj.HatchStyle = HatchStyle.Outer AndAlso (((HatchLoopAt.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) _
                                                                     OrElse ((HatchLoopAt.LoopType And HatchLoopTypes.Outermost) = HatchLoopTypes.Outermost))) Then
                        ' Polyline loops keep their bulges, so arcs stay as arc segments here.
                        ' getSolid3DfromHatchBordersSegmented segments them instead.
                        If (HatchLoopAt.IsPolyline) Then
                            'Remark: when the loop is a polyline, no curves will be created

                            Dim PolyLoop As New Polyline

                            For Each pVertex As BulgeVertex In HatchLoopAt.Polyline
                                PolyLoop.AddVertexAt(PolyLoop.NumberOfVertices, New Point2d(pVertex.Vertex.X, pVertex.Vertex.Y), pVertex.Bulge, 0, 0)
                            Next
                            PolyLoop.Closed = True

                            ' The empty ring made at the top of the loop is replaced, so it is
                            ' disposed first.
                            HatchPolyRing.Dispose()
                            HatchPolyRing = PolyLoop
                            HatchPolyRing.Closed = True
                            HatchPolyRingsColl.Add(HatchPolyRing) 'adding curves to the collection
                        Else
                            '------------------------------------------------------------------
                            'Schraffuren können vom Typ "Polyline" oder aber auch Circle/Line/Arc etc. sein
                            'Deshalb "normalisieren" wir die Bestandteile der Kontur:
                            '======================================================================
                            'Punkte werden immer eine längenhomogene Liste bereitgestellt
                            ' 1. line und arc segmente ... segement of curves collection loop ring is segmented by getSamplePoints
                            ' 2. Kreissegmente von Circle-Objekten unterteilt mit CurveToPoints Function, (Segment durch mittelpunktwinkel von 15°)
                            ' 3. Scheitelpunkte von Polylines       
                            '------------------------------------------------------------------
                            For Each Crv2D As Curve2d In HatchLoopAt.Curves

                                Try
                                    'Iterate the loop types, build polylines and regions from loops
                                    Select Case Crv2D.GetType.ToString
                                        Case GetType(LineSegment2d).ToString
                                            Dim Lin As LineSegment2d = Crv2D
                                            'Lines are converted into polylines directly.
                                            HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(Lin.StartPoint.X, Lin.StartPoint.Y), 0.0, 0.0, 0.0)
                                            HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(Lin.EndPoint.X, Lin.EndPoint.Y), 0.0, 0.0, 0.0)

                                        Case GetType(CircularArc2d).ToString
                                            Dim Arc As CircularArc2d = Crv2D
                                            Dim AngDiff As Double
                                            ' The difference is only reduced from above, down to
                                            ' at most 2π. A value within 1e-6 of 0 or 2π is
                                            ' treated as a full circle and built as a Circle.
                                            AngDiff = Arc.EndAngle - Arc.StartAngle
                                            While AngDiff > 2 * Math.PI
                                                AngDiff = AngDiff - 2 * Math.PI
                                            End While
                                            If Math.Abs(AngDiff) > 0.000001 AndAlso Math.Abs(AngDiff - (2 * Math.PI)) > 0.000001 Then
                                                'Arcs are converted into Point2dCollection
                                                Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                                Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                                Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                                ' This gives at least three samples, including both
                                                ' ends. An arc of length 0.5 gives Int(0.5 / 0.025 +
                                                ' 3) = 23 points. A vertex shared with the next
                                                ' segment is added again.
                                                Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                                For Each pt As Point2d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next
                                            Else
                                                ' This temporary Circle is not added to the
                                                ' database. It is disposed after sampling.
                                                Dim CrCirc As New Circle(New Point3d(Arc.Center.X, Arc.Center.Y, 0), New Vector3d(0, 0, 1), Arc.Radius)

                                                Dim CrCirc_crv As Curve
                                                CrCirc_crv = CrCirc

                                                'Arcs are converted into Point2dCollection
                                                Dim ArcVert As Point3dCollection = TORTERIOAcTools.CurveToPoints(CrCirc_crv, SegSize, False, True)

                                                'Segment of Arc is made by converting Arc to Point3dCollection
                                                For Each pt As Point3d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                                CrCirc.Dispose()
                                            End If
                                        Case GetType(EllipticalArc2d).ToString
                                            ' IMPORTANT when creation region from polyline, region cannot be correctly created, if two elliptical areas are tangetial at intersection. (especially when the ellipsis are complete)
                                            ' The tanget point needs to be removed. or cut with the border ellipsis. this cannot be done in the polyline, as polyline is normalised.
                                            Dim Ell As EllipticalArc2d = Crv2D
                                            If (Ell.IsClosed) Then
                                                'Ellipses are trnsfered as ellipse to allow creation of closed polylines
                                                'Full Ellipses cannot be included as Points in the polyline (like arcs) because of tangential intersection points of ellipse segments issu
                                                Dim CrEllipse As New Ellipse(New Point3d(Ell.Center.X, Ell.Center.Y, 0), New Vector3d(0, 0, 1), New Vector3d(Ell.MajorAxis.X, Ell.MajorAxis.Y, 0.0) * Ell.MajorRadius, Ell.MinorRadius / Ell.MajorRadius, Ell.StartAngle, Ell.EndAngle)
                                                CrEllipse.StartAngle = Ell.StartAngle
                                                CrEllipse.EndAngle = Ell.EndAngle

                                                Dim CrEllipse_crv As Curve
                                                CrEllipse_crv = CrEllipse

                                                'Ellipses are converted into Point2dCollection
                                                Dim EllVert As Point3dCollection = TORTERIOAcTools.CurveToPoints(CrEllipse_crv, SegSize, False, True)

                                                'Segment of Arc is made by converting Arc to Point3dCollection
                                                For Each pt As Point3d In EllVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                                CrEllipse.Dispose()
                                            Else
                                                'for Elliptical Arcs
                                                'Arcs are converted into Point2dCollection
                                                Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                                Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                                Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                                Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                                For Each pt As Point2d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                            End If
                                        Case Else
                                            'Other Types will be approximated
                                            'Arcs are converted into Point2dCollection
                                            Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                            Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                            Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                            Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                            For Each pt As Point2d In ArcVert
                                                HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                            Next

                                    End Select
                                Catch ex As Exception
                                    ' A curve that fails is left out, and the ring is still closed
                                    ' from the remaining vertices.
                                    Debug.Print(ex.Message)
                                End Try
                            Next

                            'All line-like hatch boundaries are closed
                            HatchPolyRing.Closed = True
                            HatchPolyRingsColl.Add(HatchPolyRing) 'adding curves to the collection
                        End If

                        ' The collection now holds this ring, so the variable is cleared rather
                        ' than disposed.
                        HatchPolyRing = Nothing
                    Else
                        If (HatchPolyRing IsNot Nothing) Then
                            HatchPolyRing.Dispose()
                            HatchPolyRing = Nothing
                        End If

                    End If
                Next

            End If
            'Iterating through the Rings of the hatchobject

            Dim Outline As Polyline = Nothing
            ' Despite its name, this holds the largest area found. Starting at 0 means only rings
            ' with a positive area can be chosen.
            Dim MostInnerArea As Double = 0.0
            'find Polyline objects with biggest area
            For Each PolRing As Polyline In HatchPolyRingsColl
                If PolRing.Area > MostInnerArea Then
                    Outline = PolRing
                    MostInnerArea = PolRing.Area
                End If
            Next
            ' now we have the biggest area polyline.
            MaxOutlinePolyline = Outline 'now return it as the search result

        Catch ex As Exception
            Trace.WriteLine("Fehler beim Berechnen der Schraffurgrenzen (Handle: " & HatchObj.Handle.ToString & ")")
            getMaxOutlinefromHatchBordersSegmented = Nothing
            Exit Function
        End Try

        getMaxOutlinefromHatchBordersSegmented = MaxOutlinePolyline

    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

#Disable Warning BC42105 ' Function cannot return a value on all code paths
    ''' <summary>
    ''' This renders model space, seen from above on a white background, into an off-screen device
    ''' of ImgSize. It zooms to the model-space extents and returns the snapshot with its white
    ''' border cropped.
    ''' </summary>
    Private Function getImage(ByRef AcadDoc As Document, ByVal IncludeAttDefs As Boolean, ByVal ImgSize As Size) As Bitmap
        ' The function returns Nothing when there is no document, model space or extents, when the
        ' snapshot is Nothing, or on an exception. Exit Function inside Try still runs Finally.
        If AcadDoc Is Nothing Then getImage = Nothing : Exit Function

        Dim ed As Editor = Nothing
        Dim TrAct As Transaction = Nothing

        Dim gsManager As Autodesk.AutoCAD.GraphicsSystem.Manager = Nothing
        Dim gsDevice As Autodesk.AutoCAD.GraphicsSystem.Device = Nothing
        Dim vDm As Autodesk.AutoCAD.GraphicsSystem.View = Nothing
        Dim dModel As Autodesk.AutoCAD.GraphicsSystem.Model = Nothing

        Try

            ed = AcadDoc.Editor
            gsManager = AcadDoc.GraphicsManager

            Dim gsKernel As Autodesk.AutoCAD.GraphicsSystem.GraphicsKernel
            Dim descriptor As New Autodesk.AutoCAD.GraphicsSystem.KernelDescriptor
            ' The requirement string must match a graphics kernel name known to AutoCAD, or no
            ' suitable kernel is acquired.
            descriptor.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"))
            gsKernel = Autodesk.AutoCAD.GraphicsSystem.Manager.AcquireGraphicsKernel(descriptor)

            vDm = New Autodesk.AutoCAD.GraphicsSystem.View
            'set the visual style to custom visualstyle

            vDm.VisualStyle = New Autodesk.AutoCAD.GraphicsInterface.VisualStyle
            gsDevice = gsManager.CreateAutoCADOffScreenDevice(gsKernel)
            gsDevice.OnSize(ImgSize)
            gsDevice.DeviceRenderType = Autodesk.AutoCAD.GraphicsSystem.RendererType.Default
            ' White is the colour getImgCropped trims. Changing one requires changing the other.
            gsDevice.BackgroundColor = Color.White

            gsDevice.Add(vDm)
            gsDevice.Update()

            dModel = gsManager.CreateAutoCADModel(gsKernel)


            TrAct = AcadDoc.TransactionManager.StartTransaction
            'create snapshot of acBtrTblRecMdlSpce values
            Dim ResRect As New System.Drawing.Rectangle(0, 0, ImgSize.Width - 1, ImgSize.Height - 1)
            Dim BtrMdlSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)
            If BtrMdlSpace Is Nothing Then
                getImage = Nothing
                Exit Function
            End If

            vDm.Add(BtrMdlSpace, dModel) 'add block with values to view

            Dim pnt3AExt() As Point3d = TORTERIOAcTools.BlockDefExtents(TrAct, BtrMdlSpace, IncludeAttDefs)
            If pnt3AExt Is Nothing Then
                getImage = Nothing
                Exit Function
            End If
            ' pnt3AExt(0) and pnt3AExt(1) are used as the two corners of the model-space extents,
            ' so the whole model fills the view.
            vDm.ZoomExtents(pnt3AExt(0), pnt3AExt(1)) 'activate

            TrAct.Commit()

            Dim ImgSnap As Bitmap = vDm.GetSnapshot(ResRect)
            If ImgSnap IsNot Nothing Then
                getImage = getImgCropped(ImgSnap)
                ImgSnap.Dispose()
            End If
        Catch ex As Exception
            Debug.Print("Unknown Error getting Block-PreviewImage")
            getImage = Nothing

        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If Not gsDevice Is Nothing Then
                gsDevice.EraseAll()
            End If
            If Not vDm Is Nothing Then
                vDm.EraseAll()
            End If
            If Not gsDevice Is Nothing Then
                gsDevice.Dispose()
                gsDevice = Nothing
            End If
            If Not vDm Is Nothing Then
                vDm.EraseAll()
                vDm.Dispose()
                vDm = Nothing
            End If
            If dModel IsNot Nothing Then
                dModel.Dispose()
                dModel = Nothing
            End If

        End Try

    End Function
#Enable Warning BC42105 ' Function cannot return a value on all code paths
    ''' <summary>
    ''' Whole rows and columns of exactly white pixels are cut away from each side, leaving a
    ''' one-pixel margin around the content. The left and top scans start at index 1, the right and
    ''' bottom scans at Width-2 and Height-2.
    ''' </summary>
    Private Function getImgCropped(ByRef SourceImg As Bitmap) As Bitmap

        Dim SourceBitmap As Bitmap = SourceImg 'Original Picturebox aquivalent bitmap
        Dim newX As Integer = 0 'New X (Start from the far left)
        Dim newWidth As Integer = SourceImg.Width - 1 'New Width (Start from the far right)
        Dim newY As Integer = 0 'New Y (Start from the top)
        Dim newHeight As Integer = SourceImg.Height - 1 'New Height (Start from the bottom)

        'Make sure we actually got a SourceImage and that the Image height/width is more than 0.
        If SourceImg.Width > 0 AndAlso SourceImg.Height > 0 Then

            'Start from the far left and work our way to the right
            For X As Integer = 1 To SourceImg.Width - 1

                'A variable indicating that the pixel is empty (white)
                Dim Empty As Boolean = True

                'Loop from top to bottom
                For Y As Integer = 0 To SourceImg.Height - 1

                    'Check if the pixel is empty
                    If Not comparePixelColor(SourceBitmap.GetPixel(X, Y), Color.White) Then 'If this pixel isn't empty then..

                        'Set Empty to false
                        Empty = False

                        'Set the X
                        'Remember, X is the left
                        'The first non-empty X will become our New X
                        'This is because we are looking for the first non-empty column from the left
                        newX = X - 1

                        'Exit the Y loop (we have a non-empty pixel)
                        Exit For
                    End If

                Next
                'If we found a non empty x then..
                If (Empty = False) Then
                    Exit For
                End If
            Next
            'Start from the far right and work our way to the left
            For Z As Integer = SourceImg.Width - 2 To 1 Step -1

                'A variable indicating that the pixel is empty (white)
                Dim Empty As Boolean = True

                'Loop from top to bottom
                For Y As Integer = 0 To SourceImg.Height - 1

                    'Check if the pixel is empty
                    If Not comparePixelColor(SourceBitmap.GetPixel(Z, Y), Color.White) Then 'If this pixel isn't empty then..

                        'Set Empty to false
                        Empty = False

                        'Set the Width
                        'Remember, Z is the right
                        'The first non-empty X will become our New Width.
                        'This is because we are looking for the first non-empty column from the right
                        newWidth = Z + 2

                        'Exit the Y loop (we have a non-empty pixel)
                        Exit For
                    End If

                Next
                'If we found a non empty Z then..
                If (Empty = False) Then
                    Exit For
                End If
            Next
            'Start from the top and work our way down
            For Y As Integer = 1 To SourceImg.Height - 1

                'A variable indicating that the pixel is empty (white)
                Dim Empty As Boolean = True

                'Loop from left to right
                For X As Integer = 1 To SourceImg.Width - 1

                    'Check if the pixel is empty
                    If Not comparePixelColor(SourceBitmap.GetPixel(X, Y), Color.White) Then 'If this pixel isn't empty then..

                        'Set Empty to false
                        Empty = False

                        'Set the y
                        'Remember, y is the top
                        'The first non-empty X will become our New Y
                        'This is because we are looking for the first non-empty row from the top
                        newY = Y - 1

                        'Exit the X loop (we have a non-empty pixel)
                        Exit For
                    End If

                Next
                'If we found a non empty Y then..
                If (Empty = False) Then
                    Exit For
                End If

            Next
            'Start from the bottom and work our way up
            For Y As Integer = SourceImg.Height - 2 To 1 Step -1

                'A variable indicating that the pixel is empty (white)
                Dim Empty As Boolean = True

                'Loop from left to right
                For X As Integer = 0 To SourceImg.Width - 1

                    'Check if the pixel is empty
                    If Not comparePixelColor(SourceBitmap.GetPixel(X, Y), Color.White) Then 'If this pixel isn't empty then..

                        'Set Empty to false
                        Empty = False

                        'Set the height
                        'Remember, Y is the bottom
                        'The first non-empty X will become our New height
                        'This is because we are looking for the first non-empty row from the bottom
                        newHeight = Y + 2

                        'Exit the X loop (we have a non-empty pixel)
                        Exit For
                    End If

                Next
                'If we found a non empty Y then..
                If (Empty = False) Then
                    Exit For
                End If

            Next
        End If


        'Corp the original [picture]
        'The cropped bitmap will be the new width and height and will be a 96 DPI image
        Dim CroppedBitmap As New Bitmap(newWidth - newX, newHeight - newY) 'Width - (equals) Right - Left, Height - (equals) Bottom - Top
        Dim CroppedGraphics As Graphics = Graphics.FromImage(CroppedBitmap)
        ' Source and target rectangles have the same size, so pixels are copied without scaling.
        CroppedGraphics.DrawImage(SourceBitmap, (New RectangleF(0, 0, CroppedBitmap.Width, CroppedBitmap.Height)), (New RectangleF(newX, newY, CroppedBitmap.Width, CroppedBitmap.Height)), GraphicsUnit.Pixel)

        CroppedGraphics.Dispose()

        'Return
        Return CroppedBitmap
    End Function
    ''' <summary>
    ''' The comparison is exact on R, G, B and A, so near-white edge pixels count as content.
    ''' Color.White has A = 255.
    ''' </summary>
    Private Function comparePixelColor(ByVal ColPixel As Color, ByVal RefColor As Color) As Boolean
        'used instead of Compare for better performance reasons
        ' vb can instead compare the rgba integer value of the color.
        Dim Istgleich As Boolean
        Istgleich = True
        If ColPixel.R <> RefColor.R Then Istgleich = False
        If ColPixel.G <> RefColor.G Then Istgleich = False
        If ColPixel.B <> RefColor.B Then Istgleich = False
        If ColPixel.A <> RefColor.A Then Istgleich = False
        Return Istgleich
    End Function

    Private Function addMaterialToLibrary(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal MatName As String, ByVal TextureFileName As String, ByVal GeomTextureWidth As Double, ByVal GeomTextureHeight As Double, ByVal ImgWidth As Integer, ByVal ImgHeight As Integer) As ObjectId
        'see example of texture material creation:
        'http://knowledge.autodesk.com/support/autocad/learn-explore/caas/CloudHelp/cloudhelp/2018/ENU/AutoCAD-ProgGuide/files/GUID-0D30091A-7A4C-4C5F-969D-F1013DB84AE9-htm.html
        addMaterialToLibrary = ObjectId.Null

        Dim MatDbDict As DBDictionary = TrAct.GetObject(AcadDoc.Database.MaterialDictionaryId, OpenMode.ForRead)
        ' An existing material of this name is not reused. The function returns ObjectId.Null,
        ' which the caller treats as failure.
        If MatDbDict.Contains(MatName) Then Exit Function
        '
        '----------------------------------------------------------------------------
        'Create a new texture for the material
        '----------------------------------------------------------------------------
        Dim matBluePrint As New GI.ImageFileTexture
        matBluePrint.SourceFileName = TextureFileName
        '----------------------------------------------------------------------------
        ' Images are scaled up so that a zoom of 1 in VAWebViewer or the browsers SVG preview 
        ' will look like the real size of the Bodenplan. note that unit scale (length) of the browser preview is not known 
        ' (depends) on the aspect scale factor of the current window.
        ' Better approach may be to make the material length independent and calculate it as part of the offset mapper.
        '----------------------------------------------------------------------------
        Dim matMapperScaleX As Double = 1 / GeomTextureWidth
        Dim matMapperScaleY As Double = 1 / GeomTextureHeight

        ' Axes are swapped only when both the outline and the picture are portrait. For an outline
        ' 10 wide and 20 tall with a 200 x 400 image, ScaleX becomes 1/20 and ScaleY 1/10, instead
        ' of 1/10 and 1/20.
        If (GeomTextureWidth < GeomTextureHeight) AndAlso (ImgWidth < ImgHeight) Then
            matMapperScaleY = 1 / GeomTextureWidth
            matMapperScaleX = 1 / GeomTextureHeight
        End If

        Dim matMapperOffsetLeft As Double = 0 'Abstand nach Links
        Dim matMapperOffsetUp As Double = 0 'Abstand nach Oben

        ' The first row takes the Y scale and the second the X scale. With both offsets at 0, the
        ' translation column stays 0.
        Dim matTextureMatrix As New Matrix3d(New Double() {matMapperScaleY, 0, 0, matMapperScaleY * matMapperOffsetUp,
                                                            0, matMapperScaleX, 0, matMapperScaleX * matMapperOffsetLeft,
                                                            0, 0, 1.0, 0,
                                                            0, 0, 0, 1.0})

        '----------------------------------------------------------------------------
        'Erzeugen
        Dim NewMapper As New GI.Mapper(GI.Projection.Planar, GI.Tiling.Tile, GI.Tiling.Tile,
                                       GI.AutoTransform.InheritAutoTransform, matTextureMatrix) ' TextureMatrix verschiebt die UV-Koordinaten
        Dim NewImageMap As New GI.MaterialMap(GI.Source.File, matBluePrint, 1.0, NewMapper)
        '----------------------------------------------------------------------------
        'Create the composite material from the texture.
        '----------------------------------------------------------------------------'
        Dim matDiffuseComponent As New GI.MaterialDiffuseComponent(New GI.MaterialColor, NewImageMap)
        ' The same image map serves diffuse and refraction, with refraction index 2.
        Dim matRefractionComponent As New GI.MaterialRefractionComponent(2, NewImageMap)

        Dim MatVzBild As New Material
        MatVzBild.Name = MatName
        MatVzBild.Diffuse = matDiffuseComponent
        MatVzBild.Refraction = matRefractionComponent
        MatVzBild.Mode = GI.Mode.Realistic
        MatVzBild.Reflectivity = 1.0
        MatVzBild.IlluminationModel = GI.IlluminationModel.BlinnShader

        '----------------------------------------------------------------------------
        'Add the material to the drawing database.
        '----------------------------------------------------------------------------
        '
        MatDbDict.UpgradeOpen()
        ' SetAt returns the new id. The material must also be registered with the transaction,
        ' which the next line does.
        addMaterialToLibrary = MatDbDict.SetAt(MatName, MatVzBild)
        TrAct.AddNewlyCreatedDBObject(MatVzBild, True)


    End Function
    Private Function addMaterialToLibrary(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef SourceEnt As Entity) As ObjectId
        addMaterialToLibrary = ObjectId.Null
        Dim MatDbDict As DBDictionary = TrAct.GetObject(AcadDoc.Database.MaterialDictionaryId, OpenMode.ForRead)
        '
        'RGB Value des referenzierten Layers
        '----------------------------------------------------------------------------
        Dim VzEntColor As New Autodesk.AutoCAD.Colors.EntityColor
        ' Colour index 256 means ByLayer, so the layer's RGB is taken instead of the entity's.
        If (SourceEnt.ColorIndex = 256) Then
            Dim SourceEntLayr As LayerTableRecord = TrAct.GetObject(SourceEnt.LayerId, OpenMode.ForRead)
            VzEntColor = New Autodesk.AutoCAD.Colors.EntityColor(SourceEntLayr.Color.ColorValue.R, SourceEntLayr.Color.ColorValue.G, SourceEntLayr.Color.ColorValue.B)
        Else
            VzEntColor = New Autodesk.AutoCAD.Colors.EntityColor(SourceEnt.Color.ColorValue.R, SourceEnt.Color.ColorValue.G, SourceEnt.Color.ColorValue.B)
        End If
        Dim MatName As String
        ' The name encodes RGB in hex without padding. For example, 255,0,0 gives "VZ_FF_0_0".
        ' Hatches of the same colour therefore share one material.
        MatName = "VZ_" & Hex(VzEntColor.Red) & "_" & Hex(VzEntColor.Green) & "_" & Hex(VzEntColor.Blue)

        '
        'Unique material braucht Dictionary und muss Neu angelegt werden
        '----------------------------------------------------------------------------
        If MatDbDict.Contains(MatName) = False Then

            Dim MatColor As New GI.MaterialColor(GI.Method.Override, 1.0, VzEntColor)

            Dim matDiffuseComponent As New GI.MaterialDiffuseComponent(MatColor, Nothing)

            Dim MatVzEntColor As New Material
            MatVzEntColor.Name = MatName
            MatVzEntColor.Diffuse = matDiffuseComponent
            MatVzEntColor.Mode = GI.Mode.Realistic
            ' This is low compared with the 1.0 of the texture material.
            MatVzEntColor.Reflectivity = 0.1
            MatVzEntColor.IlluminationModel = GI.IlluminationModel.BlinnShader

            '----------------------------------------------------------------------------
            'Add the material to the drawing database.
            '----------------------------------------------------------------------------
            '
            MatDbDict.UpgradeOpen()
            addMaterialToLibrary = MatDbDict.SetAt(MatName, MatVzEntColor)
            TrAct.AddNewlyCreatedDBObject(MatVzEntColor, True)
        Else
            ' An existing material of that colour is returned, so each colour is created only once
            ' per drawing.
            addMaterialToLibrary = MatDbDict.GetAt(MatName)

        End If


    End Function

    ''' <summary>
    ''' Each hatch becomes a solid with its own colour, layer and colour material. The largest
    ''' outline also gets a slab extruded downward, and a pole cylinder is added. All solids except
    ''' the pole are moved and turned so that the plan stands upright against the pole top. No
    ''' picture or texture is made, and the drawing copy is saved as in Main_WriteFBX2.
    ''' </summary>
    Public Sub Main_WriteFBX(ByVal filename As String, ByVal TitleStr As String, ByVal ThemeStr As String, ByVal FileUnits As Integer)
        Dim AcadDoc As Document = Nothing
        Dim DocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing

        Try
            AcadDoc = AcadVersionSpecific.openAcadDocument(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager, filename, False)
            DocLock = AcadDoc.LockDocument()
            TrAct = AcadDoc.TransactionManager.StartTransaction
            '---------------------------------------------------------------------
            'Get BlockTableRecord of ModelSpace
            '---------------------------------------------------------------------
            Dim BtrMod As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)
            Dim PolBoden As Polyline = Nothing 'Boden-Fläche
            Dim ExtentForMatMapper As Extents3d
            Dim LargestArea As Double 'Maximale Schraffuraufläche (des bisher gecheckten)
            LargestArea = 0.0
            Dim SolidsColl As New DBObjectCollection() 'alle erzeugten Solids (ohne Mast)
            '=============================================================================
            'ATTDEF-Objekte werden gelöscht, wenn sie unsichtbar sind oder Steuer-Attribute sind.
            'Aus jeder Schraffur wird ein 3D-Solid mit Farbe, Layer und Material der Schraffur erzeugt.
            '=============================================================================
            For Each ObjId As ObjectId In BtrMod
                If (ObjId.IsValid = True AndAlso ObjId.IsErased = False) Then
                    Select Case ObjId.ObjectClass.DxfName
                        Case "ATTDEF"
                            Dim AttDef As AttributeDefinition = TrAct.GetObject(ObjId, OpenMode.ForWrite) 'type AttributeDefinition
                            If Not AttDef.Visible OrElse AttDef.Invisible Then
                                'abhängige Attribute löschen
                                AttDef.Erase()
                                Continue For
                            End If

                            Select Case AttDef.Tag.ToUpper
                                Case "$BlInsLine_MASTSICHT;0.5$".ToUpper
                                    AttDef.Erase()
                                Case "$BlInsLine_MAST;0.5$".ToUpper
                                    AttDef.Erase()
                                Case "BELEUCHTET"
                                    AttDef.Erase()
                                Case "VZROT"
                                    AttDef.Erase()
                                Case "MAST_ID"
                                    AttDef.Erase()
                                Case "MASTSICHT_ID"
                                    AttDef.Erase()
                                Case "DATE_START"
                                    AttDef.Erase()
                                Case "DATE_END"
                                    AttDef.Erase()
                                Case "DB_ID"
                                    AttDef.Erase()
                                Case "DB_IDSTR"
                                    AttDef.Erase()
                                Case Else


                            End Select

                        Case "HATCH"
                            Dim SourceHatch As Hatch = TrAct.GetObject(ObjId, OpenMode.ForRead) 'type Hatch
                            Dim PolTemp As Polyline = getMaxOutlinefromHatchBordersSegmented(TrAct, SourceHatch, HatchOutlineBorderSegSize)
                            If (PolTemp IsNot Nothing AndAlso PolTemp.Area > LargestArea) Then
                                PolBoden = PolTemp
                                LargestArea = PolTemp.Area
                            End If

                            ' Each solid takes the hatch's colour and layer, and a material named
                            ' after its RGB value.
                            Dim SolHatch As Solid3d = getSolid3DfromHatchBordersSegmented(TrAct, SourceHatch, HatchOutlineBorderSegSize, ExtHeight)
                            If SolHatch IsNot Nothing Then
                                SolHatch.Color = SourceHatch.Color
                                SolHatch.Layer = SourceHatch.Layer
                                SolHatch.MaterialId = addMaterialToLibrary(AcadDoc, TrAct, CType(SourceHatch, Entity))
                                ' Model space is upgraded on the first append and stays
                                ' write-enabled for the rest of the loop.
                                If BtrMod.IsWriteEnabled = False Then
                                    BtrMod = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                                End If
                                BtrMod.AppendEntity(SolHatch)
                                TrAct.AddNewlyCreatedDBObject(SolHatch, True)
                                SolidsColl.Add(SolHatch)
                            End If
                    End Select
                End If
            Next

            '----------------------------------------------------------------------------
            'create 3d Solid for Bodenplan from the largest hatch outline
            '----------------------------------------------------------------------------
            If BtrMod.IsWriteEnabled = False Then
                BtrMod = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            End If
            If (PolBoden IsNot Nothing) Then
                Dim dbColl As New DBObjectCollection
                dbColl.Add(PolBoden)

                ' Only the first region made from the outline is used for the slab.
                Dim ReBoden As Autodesk.AutoCAD.DatabaseServices.Region = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(dbColl)(0)
                Dim SolidHatchBoden As New Solid3d
                'Schraffurfläche extrudieren (negative value -> build down from the hatch's level)
                SolidHatchBoden.Extrude(ReBoden, -ExtHeight, 0.0)
                BtrMod.AppendEntity(SolidHatchBoden)
                TrAct.AddNewlyCreatedDBObject(SolidHatchBoden, True)
                SolidsColl.Add(SolidHatchBoden)
            End If

            '============================================================
            'Pole Mast
            '============================================================

            Dim SolCirc As New Solid3d
            SolCirc.CreateFrustum(MastHeight, MastDiameter / 2, MastDiameter / 2, MastDiameter / 2)
            ' CreateFrustum centres the cylinder on the origin, spanning z -1.25 to 1.25. Lifting
            ' it by half the height puts its base at z = 0 and its top at MastHeight.
            SolCirc.TransformBy(Matrix3d.Displacement(New Vector3d(0.0, 0.0, MastHeight / 2))) 'transfer pole by half height
            BtrMod.AppendEntity(SolCirc)
            TrAct.AddNewlyCreatedDBObject(SolCirc, True)

            ExtentForMatMapper = PolBoden.GeometricExtents
            Dim BoxOrthCenter3d As New Point3d((ExtentForMatMapper.MaxPoint.X + ExtentForMatMapper.MinPoint.X) / 2, (ExtentForMatMapper.MaxPoint.Y + ExtentForMatMapper.MinPoint.Y) / 2, 0)
            Dim CylBasePoint As New Point3d(0.0, 0.0, MastHeight) 'Base point for rotation of mast
            ' This moves the outline's extents centre onto the pole top. For extents (0,0)-(10,4)
            ' the centre is (5,2,0) and the move is (-5,-2,2.5).
            Dim MatTransVect As Matrix3d = Matrix3d.Displacement(BoxOrthCenter3d.GetVectorTo(CylBasePoint))
            ' A +90° turn about X through the pole top maps (x, y, z) relative to that point to
            ' (x, -z, y). The plan then stands upright, and the slab thickness that was along Z
            ' now lies along -Y or +Y.
            Dim MatTransRot As Matrix3d = Matrix3d.Rotation(Math.PI / 2, New Vector3d(1, 0, 0), CylBasePoint)

            For Each SOL3D As Solid3d In SolidsColl
                SOL3D.TransformBy(MatTransVect) 'transform by vector matrix.
                SOL3D.TransformBy(MatTransRot) 'transform by rotation matrix.
                ' After the rotation the plan stands in the XZ plane with its centre at the pole
                ' top. Shifting down by half its height puts its top edge level with MastHeight.
                ' For a plan 4 units tall, the plan spans z 0.5 to 4.5 before the shift and -1.5
                ' to 2.5 after it. The -0.05 in Y moves the rotated hatch solids to y -0.06 to
                ' -0.05 and the slab to -0.05 to -0.04, so the slab touches the pole surface at
                ' radius 0.04.
                SOL3D.TransformBy(Matrix3d.Displacement(New Vector3d(0.0, -0.05, -(ExtentForMatMapper.MaxPoint.Y - ExtentForMatMapper.MinPoint.Y) / 2))) 'shift 0,05 against mast in camera direcion, shift half height backwards
            Next

            ' The pole is added only after the transform loop, so it stays upright at the origin
            ' while every other solid is moved.
            SolidsColl.Add(SolCirc)

            TrAct.Commit()
            TrAct.Dispose()
            TrAct = Nothing
            DocLock.Dispose()
            DocLock = Nothing

            ' The FBX name is derived the same way as in Main_WriteFBX2.
            Dim nwName As String = Left(filename, filename.Length - 4) & ".fbx"
            'Objekt als FBX bereitstellen
            TORTERIOAcConn.AcSendCommand("_-FBXEXPORT " &
                                   "_SELECT" & " (ssget " & Chr(34) & "X" & Chr(34) & " '((0 . " & Chr(34) & "3DSOLID" & Chr(34) & ")))" &
                                   " " &
                                   " _SETTINGS _YES _NO _NO _YES _EMBED " & nwName & vbCrLf)
        Catch ex As Exception
            Debug.Print("Error during FbxExport")

        Finally
            If (TrAct IsNot Nothing) Then
                TrAct.Dispose()
                TrAct = Nothing
            End If

            If (DocLock IsNot Nothing) Then
                DocLock.Dispose()
                DocLock = Nothing
            End If

        End Try

        If AcadDoc IsNot Nothing Then

            Try
                AcadDoc.CloseAndSave(AcadDoc.Database.Filename & "A.dwg")

            Catch ex As Exception
                Debug.Print("Error during FbxExport")
            End Try
        End If

    End Sub


#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' This works like getMaxOutlinefromHatchBordersSegmented, but it also segments bulge arcs of
    ''' polyline loops. The largest ring becomes the outer region, and every ring with a strictly
    ''' smaller area is subtracted from it. The result is extruded up by ExtHeight. The parameter
    ''' ExtHeight hides the module constant of the same name.
    ''' </summary>
    Private Function getSolid3DfromHatchBordersSegmented(ByRef TrAct As Transaction, ByRef HatchObj As Hatch, ByVal SegSize As Double, ByVal ExtHeight As Double) As Solid3d
        Dim Solid3DObj As Solid3d = Nothing
        ' boolean operation is to be applied on the outest ring (largest area).
        ' therefore we need to find this ring. First open a collection of polylines of the hatch border rings
        Dim HatchPolyRingsColl As New DBObjectCollection
        Try
            If (TrAct IsNot Nothing) AndAlso (HatchObj IsNot Nothing) AndAlso (HatchObj.NumberOfLoops > 0) Then

                For ii As Integer = 0 To HatchObj.NumberOfLoops - 1

                    Dim HatchPolyRing As New Polyline 'here we put it together
                    Dim HatchLoopAt As HatchLoop = HatchObj.GetLoopAt(ii) 'this is the loop processed
                    'check if their is an evaluation to find the "outest" ring:
                    If (HatchObj.HatchStyle = HatchStyle.Normal) OrElse
                       (HatchObj.HatchStyle = HatchStyle.Ignore AndAlso (HatchLoopAt.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) OrElse
                       (HatchObj.HatchStyle = HatchStyle.Outer AndAlso (((HatchLoopAt.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External) _
                                                                     OrElse ((HatchLoopAt.LoopType And HatchLoopTypes.Outermost) = HatchLoopTypes.Outermost))) Then
                        If (HatchLoopAt.IsPolyline) Then
                            'Remark: when the loop is a polyline, no curves will be created

                            Dim PolyLoop As New Polyline
                            For Each pVertex As BulgeVertex In HatchLoopAt.Polyline
                                PolyLoop.AddVertexAt(PolyLoop.NumberOfVertices, New Point2d(pVertex.Vertex.X, pVertex.Vertex.Y), pVertex.Bulge, 0, 0)
                            Next
                            PolyLoop.Closed = True
                            'segment the arcs into additional points for insertion into polyline
                            Dim PolyLoop_Crv As Curve = PolyLoop
                            ' Arcs in the bulges are turned into straight vertices, so every ring
                            ' here has only straight segments.
                            Dim HatchBulCrvs3dCollSeg As Point3dCollection = TORTERIOAcTools.CurveToPoints_SegArcsOnly(PolyLoop_Crv, SegSize)
                            For Each ptHatchSeg As Point3d In HatchBulCrvs3dCollSeg
                                HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(ptHatchSeg.X, ptHatchSeg.Y), 0.0, 0.0, 0.0) 'add a vertex
                            Next
                            HatchPolyRing.Closed = True
                            HatchPolyRingsColl.Add(HatchPolyRing) 'adding curves to the collection
                            PolyLoop.Dispose()

                        Else
                            '------------------------------------------------------------------
                            'Schraffuren können vom Typ "Polyline" oder aber auch Circle/Line/Arc etc. sein
                            'Deshalb "normalisieren" wir die Bestandteile der Kontur:
                            '======================================================================
                            'Punkte werden immer eine längenhomogene Liste bereitgestellt
                            ' 1. line und arc segmente ... segement of curves collection loop ring is segmented by getSamplePoints
                            ' 2. Kreissegmente von Circle-Objekten unterteilt mit CurveToPoints Function, (Segment durch mittelpunktwinkel von 15°)
                            ' 3. Scheitelpunkte von Polylines       
                            '------------------------------------------------------------------
                            For Each Crv2D As Curve2d In HatchLoopAt.Curves

                                Try
                                    'Iterate the loop types, build polylines and regions from loops
                                    Select Case Crv2D.GetType.ToString
                                        Case GetType(LineSegment2d).ToString
                                            Dim Lin As LineSegment2d = Crv2D
                                            'Lines are converted into polylines directly.
                                            HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(Lin.StartPoint.X, Lin.StartPoint.Y), 0.0, 0.0, 0.0)
                                            HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(Lin.EndPoint.X, Lin.EndPoint.Y), 0.0, 0.0, 0.0)

                                        Case GetType(CircularArc2d).ToString
                                            Dim Arc As CircularArc2d = Crv2D
                                            Dim AngDiff As Double
                                            AngDiff = Arc.EndAngle - Arc.StartAngle
                                            While AngDiff > 2 * Math.PI
                                                AngDiff = AngDiff - 2 * Math.PI
                                            End While
                                            If Math.Abs(AngDiff) > 0.000001 AndAlso Math.Abs(AngDiff - (2 * Math.PI)) > 0.000001 Then
                                                'Arcs are converted into Point2dCollection
                                                Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                                Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                                Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                                Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                                For Each pt As Point2d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next
                                            Else
                                                Dim CrCirc As New Circle(New Point3d(Arc.Center.X, Arc.Center.Y, 0), New Vector3d(0, 0, 1), Arc.Radius)

                                                Dim CrCirc_crv As Curve
                                                CrCirc_crv = CrCirc

                                                'Arcs are converted into Point2dCollection
                                                Dim ArcVert As Point3dCollection = TORTERIOAcTools.CurveToPoints(CrCirc_crv, SegSize, False, True)

                                                'Segment of Arc is made by converting Arc to Point3dCollection
                                                For Each pt As Point3d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                                CrCirc.Dispose()
                                            End If
                                        Case GetType(EllipticalArc2d).ToString
                                            ' IMPORTANT when creation region from polyline, region cannot be correctly created, if two elliptical areas are tangetial at intersection. (especially when the ellipsis are complete)
                                            ' The tanget point needs to be removed. or cut with the border ellipsis. this cannot be done in the polyline, as polyline is normalised.
                                            Dim Ell As EllipticalArc2d = Crv2D
                                            If (Ell.IsClosed) Then
                                                'Ellipses are trnsfered as ellipse to allow creation of closed polylines
                                                'Full Ellipses cannot be included as Points in the polyline (like arcs) because of tangential intersection points of ellipse segments issu
                                                Dim CrEllipse As New Ellipse(New Point3d(Ell.Center.X, Ell.Center.Y, 0), New Vector3d(0, 0, 1), New Vector3d(Ell.MajorAxis.X, Ell.MajorAxis.Y, 0.0) * Ell.MajorRadius, Ell.MinorRadius / Ell.MajorRadius, Ell.StartAngle, Ell.EndAngle)
                                                CrEllipse.StartAngle = Ell.StartAngle
                                                CrEllipse.EndAngle = Ell.EndAngle

                                                Dim CrEllipse_crv As Curve
                                                CrEllipse_crv = CrEllipse

                                                'Ellipses are converted into Point2dCollection
                                                Dim EllVert As Point3dCollection = TORTERIOAcTools.CurveToPoints(CrEllipse_crv, SegSize, False, True)

                                                'Segment of Arc is made by converting Arc to Point3dCollection
                                                For Each pt As Point3d In EllVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                                CrEllipse.Dispose()
                                            Else
                                                'for Elliptical Arcs
                                                'Arcs are converted into Point2dCollection
                                                Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                                Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                                Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                                Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                                For Each pt As Point2d In ArcVert
                                                    HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                                Next

                                            End If
                                        Case Else
                                            'Other Types will be approximated
                                            'Arcs are converted into Point2dCollection
                                            Dim Strt As Double = Crv2D.GetParameterOf(Crv2D.StartPoint)
                                            Dim Nd As Double = Crv2D.GetParameterOf(Crv2D.EndPoint)
                                            Dim Lng As Double = Crv2D.GetLength(Strt, Nd)
                                            Dim ArcVert As Point2d() = Crv2D.GetSamplePoints(Int(Lng / SegSize + 3))
                                            For Each pt As Point2d In ArcVert
                                                HatchPolyRing.AddVertexAt(HatchPolyRing.NumberOfVertices, New Point2d(pt.X, pt.Y), 0.0, 0.0, 0.0) 'add a vertex
                                            Next

                                    End Select
                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                End Try
                            Next

                            'All line-like hatch boundaries are closed
                            HatchPolyRing.Closed = True
                            HatchPolyRingsColl.Add(HatchPolyRing) 'adding curves to the collection
                        End If
                        HatchPolyRing = Nothing

                    Else
                        If (HatchPolyRing IsNot Nothing) Then
                            HatchPolyRing.Dispose()
                        End If

                        HatchPolyRing = Nothing
                    End If
                Next

            End If
            'Iterating through the Rings of the hatchobject

            Dim Outline As Polyline = Nothing
            Dim MostInnerArea As Double = 0.0
            'find Polyline objects with biggest area
            For Each PolRing As Polyline In HatchPolyRingsColl
                If PolRing.Area > MostInnerArea Then
                    Outline = PolRing
                    MostInnerArea = PolRing.Area
                End If
            Next
            ' now we have the biggest area polyline.
            ' Boolean SUBTRACT operation is now applied on it, with all other hatch rings 
            ' therefore regions are created from it. First we create the region from the biggest outline 
            ' and then the regions of all smaller rings.
            Dim ValidOuterPoly As New DBObjectCollection
            Dim ValidInnerPolys As New DBObjectCollection
            ValidOuterPoly.Add(Outline)
            For Each PolRing As Polyline In HatchPolyRingsColl
                ' Rings with the same area as the outline are neither the outer region nor
                ' subtracted.
                If PolRing.Area < MostInnerArea Then
                    ValidInnerPolys.Add(PolRing)
                End If
            Next
            Dim ValidOuterPolyRegion As DBObjectCollection = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(ValidOuterPoly)
            Dim ValidInnerPolysRegions As New DBObjectCollection
            ' Regions are built from the inner rings only when there are any.
            If ValidInnerPolys.Count > 0 Then
                ValidInnerPolysRegions = Autodesk.AutoCAD.DatabaseServices.Region.CreateFromCurves(ValidInnerPolys)
            End If

            Dim resultRegion As Autodesk.AutoCAD.DatabaseServices.Region
            ' Anything other than one outer region leaves the function returning Nothing.
            If (ValidOuterPolyRegion.Count = 1) Then 'This is always supposed to be the case as only one ring can be created by curves
                resultRegion = ValidOuterPolyRegion(0) 'select the region at index = 0
                'Substract all inner Polylines from Region
                For Each rgItem As Autodesk.AutoCAD.DatabaseServices.Region In ValidInnerPolysRegions
                    Try
                        ' A subtraction that fails is printed and skipped, so that hole stays
                        ' filled in the solid.
                        resultRegion.BooleanOperation(BooleanOperationType.BoolSubtract, rgItem)
                    Catch ex As Exception
                        Debug.Print("Error subtracting Region") ' the operation is problematic when a region is not formed closed. e.g. in case of linear arc were multiple inner rings intersect at one point.
                    End Try
                Next

                '------------------------------------------------------------------------------------------------------------------------------
                'Hatch von 2D auf 3D extrudieren
                '------------------------------------------------------------------------------------------------------------------------------
                Solid3DObj = New Solid3d

                Solid3DObj.Extrude(resultRegion, ExtHeight, 0) 'extrude by height, positive value creates object up from source level

            Else
                Debug.Print("HatchToRegions has created more than one outline")
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Fehler beim Berechnen der Schraffurgrenzen (Handle: " & HatchObj.Handle.ToString & ")")
            getSolid3DfromHatchBordersSegmented = Nothing
            Exit Function
        End Try

        getSolid3DfromHatchBordersSegmented = Solid3DObj

    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Module
