' Renders AutoCAD drawing content into bitmaps without touching the visible screen: a block
' definition, a rectangular window of a model or layout space, or one image per entity. Each
' routine builds the same pipeline: acquire a "3D Drawing" graphics kernel, create an off-screen
' device sized to the image, attach a new view, and create a model. It then opens a transaction,
' adds a block table record to the view through that model, zooms, and calls GetSnapshot. A
' Finally block tears down the transaction, erases the drawables and disposes the device, view and
' model, so no graphics objects outlive a call. Failures are reported through MessageAdd2, and the
' caller gets Nothing.
Imports System.Drawing
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.GraphicsSystem
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace SolnoRel

    Public Class TORTERIOAcBlockPreview

        Private Shared pMessageIsSent As Boolean = False

        ''' <summary>
        ''' Returns a preview of the named block definition, zoomed to its extents. Attribute
        ''' definitions are counted in the extents only when IncludeAttDefs is True. Returns Nothing
        ''' if the document is missing, the name is blank, the block is not found or its extents
        ''' cannot be computed.
        ''' </summary>
        Overloads Public Shared Function getImage(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                  ByRef BlockName As String, ImgSize As Size, IncludeAttDefs As Boolean) As Bitmap

            Dim BlkImg As Bitmap = Nothing
            If AcadDoc Is Nothing Then Return BlkImg
            ' A name made only of spaces trims to length 0 and is rejected here, before any
            ' graphics objects are created.
            If BlockName.Trim.Length = 0 Then Return BlkImg

            Dim ed As Editor = Nothing
            Dim tr As Transaction = Nothing
            Dim gm As Manager = Nothing
            Dim gd As Device = Nothing
            Dim vw As View = Nothing
            Dim ld As Model = Nothing

            Try

                ed = AcadDoc.Editor
                gm = AcadDoc.GraphicsManager

                Dim gkd As KernelDescriptor = New KernelDescriptor()
                ' The kernel must offer the "3D Drawing" capability; the off-screen device and the
                ' model below are both created from this same kernel.
                gkd.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"))
                Dim gk As GraphicsKernel = Manager.AcquireGraphicsKernel(gkd)

                vw = New View
                vw.VisualStyle = New VisualStyle
                gd = gm.CreateAutoCADOffScreenDevice(gk)

                ' The device's pixel size is set before the view is added, so the view renders at
                ' the requested image size.
                gd.OnSize(ImgSize)
                gd.DeviceRenderType = RendererType.Default
                gd.BackgroundColor = Color.White

                gd.Add(vw)
                gd.Update()
                ld = gm.CreateAutoCADModel(gk)

                tr = AcadDoc.TransactionManager.StartTransaction
                ' The rectangle is one pixel smaller than ImgSize on each axis. For example, a
                ' 200x150 request gives Rectangle(0, 0, 199, 149).
                Dim ImgRect As New Rectangle(0, 0, ImgSize.Width - 1, ImgSize.Height - 1)

                Dim BlkDef As BlockTableRecord = TORTERIOAcTools.getBlockDef(tr, AcadDoc.Database, BlockName, OpenMode.ForRead)
                If BlkDef IsNot Nothing Then
                    ' The block definition is drawn through the model; nothing is inserted into
                    ' the drawing database.
                    vw.Add(BlkDef, ld)
                    Dim BlkDefExts() As Point3d = TORTERIOAcTools.BlockDefExtents(tr, BlkDef, IncludeAttDefs)
                    If BlkDefExts IsNot Nothing Then
                        ' BlkDefExts(0) and BlkDefExts(1) are used as the minimum and maximum
                        ' corners of the zoom window.
                        vw.ZoomExtents(BlkDefExts(0), BlkDefExts(1))
                        ' The commit happens only on the success path. If the extents are Nothing,
                        ' the read-only transaction is disposed uncommitted in Finally.
                        tr.Commit()
                        Dim Img As Bitmap = vw.GetSnapshot(ImgRect)
                        If Img IsNot Nothing Then BlkImg = Img
                    End If
                End If

            Catch ex As Exception
                ' This overload always reports at Critical level and does not pass the exception
                ' object on.
                MessageAdd2("Unknown Error getting Block-PreviewImage", Nothing, MsgTypes.Critical, False, Nothing)
                BlkImg = Nothing
            Finally
                ' Teardown order: transaction first, then the drawables are erased from device and
                ' view, then the device is disposed before the view, and the model last.
                If tr IsNot Nothing Then tr.Dispose() : tr = Nothing
                If gd IsNot Nothing Then gd.EraseAll()
                If vw IsNot Nothing Then vw.EraseAll()
                If gd IsNot Nothing Then gd.Dispose() : gd = Nothing
                If vw IsNot Nothing Then vw.EraseAll() : vw.Dispose() : vw = Nothing
                If ld IsNot Nothing Then ld.Dispose() : ld = Nothing
            End Try

            Return BlkImg
        End Function

        ''' <summary>
        ''' Snapshots a window of the space record SpaceID, from PntMin to PntMax, in 2D wireframe.
        ''' Layers listed in LayerIDsToFreeze are hidden only in this off-screen view; the drawing's
        ''' layer table is not changed. sendErrMsgAsCritical decides whether a failure is logged as
        ''' Critical or Warning.
        ''' </summary>
        Overloads Public Shared Function getImage(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                  ByVal SpaceID As ObjectId,
                                                  ByVal PntMin As Point3d, ByVal PntMax As Point3d,
                                                  ByVal ImgSize As Size,
                                                  Optional ByVal sendErrMsgAsCritical As Boolean = True,
                                                  Optional ByVal LayerIDsToFreeze As ObjectIdCollection = Nothing,
                                                  Optional ByVal LineweightDcScale As Double = 0.1) As Bitmap

            Dim MS_Img As Bitmap = Nothing

            If AcadDoc Is Nothing Then Return MS_Img

            Dim gm As Manager = Nothing
            Dim ed As Editor = Nothing
            Dim tr As Transaction = Nothing
            Dim gd As Device = Nothing
            Dim vw As View = Nothing
            Dim ld As Model = Nothing

            Try
                ed = AcadDoc.Editor
                gm = AcadDoc.GraphicsManager

                Dim CurrVp As View = AcadDoc.GraphicsManager.GetCurrentAcGsView(CInt(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("CVPORT")) + 1)

                Dim gkd As KernelDescriptor = New KernelDescriptor()
                gkd.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"))
                Dim gk As GraphicsKernel = Manager.AcquireGraphicsKernel(gkd)

                vw = New View
                ' Wireframe2D with the Optimized2D renderer produces a flat line drawing. The
                ' block-preview overload uses the default style and renderer instead.
                vw.VisualStyle = New VisualStyle(VisualStyleType.Wireframe2D)

                gd = gm.CreateAutoCADOffScreenDevice(gk)
                gd.OnSize(ImgSize)
                gd.DeviceRenderType = RendererType.Optimized2D
                gd.BackgroundColor = Color.White

                gd.Add(vw)
                gd.Update()

                ld = gm.CreateAutoCADModel(gk)
                tr = AcadDoc.TransactionManager.StartTransaction
                Dim SpaceRec As BlockTableRecord = tr.GetObject(SpaceID, OpenMode.ForRead)
                vw.Add(SpaceRec, ld)
                vw.ZoomExtents(PntMin, PntMax)

                If LayerIDsToFreeze IsNot Nothing Then
                    For Each LayerID As ObjectId In LayerIDsToFreeze
                        ' Invalid or erased layer ids are skipped, so a stale collection does not
                        ' abort the snapshot.
                        If LayerID.IsValid AndAlso Not LayerID.IsErased Then
                            vw.FreezeLayer(LayerID.OldIdPtr)
                        End If
                    Next
                End If

                ' The transaction is closed before the snapshot, and tr is set to Nothing so that
                ' Finally does not dispose it a second time.
                tr.Commit() : tr.Dispose()
                tr = Nothing

                Dim ImgRect As New Rectangle(0, 0, ImgSize.Width - 1, ImgSize.Height - 1)

                Dim Img As Bitmap = vw.GetSnapshot(ImgRect)
                If Img IsNot Nothing Then
                    MS_Img = Img
                Else
                    MS_Img = Nothing
                End If
                vw.EraseAll()
                gd.Erase(vw)

                ' Each disposed object is set to Nothing so the matching Finally checks skip it.
                ld.Dispose() : ld = Nothing
                gd.Dispose() : gd = Nothing
                vw.Dispose() : vw = Nothing

            Catch ex As Exception
                If sendErrMsgAsCritical Then
                    MessageAdd2("Unknown Error getting Block-PreviewImage", ex, MsgTypes.Critical, False, Nothing)
                Else
                    MessageAdd2("Unknown Error getting Block-PreviewImage", ex, MsgTypes.Warning, False, Nothing)
                End If
                MS_Img = Nothing
            Finally
                If tr IsNot Nothing Then tr.Dispose() : tr = Nothing
                If vw IsNot Nothing Then vw.EraseAll()
                If gd IsNot Nothing Then gd.EraseAll()
                If gd IsNot Nothing Then gd.Dispose() : gd = Nothing
                If vw IsNot Nothing Then vw.EraseAll() : vw.Dispose() : vw = Nothing
                If ld IsNot Nothing Then ld.Dispose() : ld = Nothing
            End Try

            Return MS_Img

        End Function

        'images of single ents
        Public Shared Function getImages(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                         ByVal SpaceID As ObjectId,
                                         ByVal ents As List(Of Autodesk.AutoCAD.DatabaseServices.Entity),
                                         ByVal ImgSize As Size,
                                         ByVal ScreenshotBackgroundColor As System.Drawing.Color,
                                         Optional ByVal sendErrMsgAsCritical As Boolean = True
                                         ) As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.Entity, Bitmap)

            Dim DcImg As New Dictionary(Of Autodesk.AutoCAD.DatabaseServices.Entity, Bitmap)

            If AcadDoc Is Nothing Then Return DcImg
            If ents Is Nothing OrElse ents.Count <= 0 Then Return DcImg

            Dim ed As Editor = Nothing
            Dim tr As Transaction = Nothing
            Dim gm As Manager = Nothing
            Dim gd As Device = Nothing
            Dim vw As View = Nothing
            Dim ld As Model = Nothing

            Try

                ed = AcadDoc.Editor
                gm = AcadDoc.GraphicsManager

                Dim gkd As KernelDescriptor = New KernelDescriptor()
                gkd.addRequirement(Autodesk.AutoCAD.UniqueString.Intern("3D Drawing"))
                Dim gk As GraphicsKernel = Manager.AcquireGraphicsKernel(gkd)

                vw = New View
                vw.VisualStyle = New VisualStyle

                gd = gm.CreateAutoCADOffScreenDevice(gk)
                gd.OnSize(ImgSize)
                gd.DeviceRenderType = RendererType.Default
                gd.BackgroundColor = ScreenshotBackgroundColor

                gd.Add(vw)
                gd.Update()

                ld = gm.CreateAutoCADModel(gk)
                tr = AcadDoc.TransactionManager.StartTransaction

                Dim SpaceRec As BlockTableRecord = tr.GetObject(SpaceID, OpenMode.ForRead)
                ' The space is loaded into the view only once; the loop below just re-zooms the
                ' same view for each entity.
                vw.Add(SpaceRec, ld)

                tr.Commit() : tr.Dispose()
                tr = Nothing

                Dim ImgRect As New Rectangle(0, 0, ImgSize.Width - 1, ImgSize.Height - 1)

                For Each ent As Entity In ents
                    If ent Is Nothing Then Continue For
                    Dim pMin As Point3d, pMax As Point3d
                    If TORTERIOAcTools.getObjectExtents(ent, pMin, pMax) Then
                        vw.ZoomExtents(pMin, pMax)
                        Dim Img As Bitmap = vw.GetSnapshot(ImgRect)
                        ' If an entity appears more than once, its first snapshot is kept and
                        ' later ones are disposed. A Nothing snapshot can still be stored as the
                        ' value for an entity's first occurrence.
                        If Not DcImg.ContainsKey(ent) Then
                            DcImg.Add(ent, Img)
                        ElseIf Img IsNot Nothing Then
                            Img.Dispose()
                        End If
                    End If
                Next

                vw.EraseAll()
                gd.Erase(vw)

                ld.Dispose() : ld = Nothing
                gd.Dispose() : gd = Nothing
                vw.Dispose() : vw = Nothing

            Catch ex As Exception
                If sendErrMsgAsCritical Then
                    MessageAdd2("Unknown Error getting Block-PreviewImage", ex, MsgTypes.Critical, False, Nothing)
                Else
                    MessageAdd2("Unknown Error getting Block-PreviewImage", ex, MsgTypes.Warning, False, Nothing)
                End If
                ' On failure, any images already collected are dropped with the dictionary, and
                ' the caller receives Nothing rather than a partial result.
                DcImg = Nothing
            Finally
                If tr IsNot Nothing Then tr.Dispose() : tr = Nothing
                If vw IsNot Nothing Then vw.EraseAll()
                If gd IsNot Nothing Then gd.EraseAll()
                If gd IsNot Nothing Then gd.Dispose() : gd = Nothing
                If vw IsNot Nothing Then vw.EraseAll() : vw.Dispose() : vw = Nothing
                If ld IsNot Nothing Then ld.Dispose() : ld = Nothing
            End Try

            Return DcImg

        End Function

    End Class

End Namespace
