Imports System.Diagnostics
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
Public Class TORTERIOAcLayout

    ''' <summary>
    ''' Returns True on success, and also when the destination already exists and is not
    ''' overwritten. Outcomes of the local copy and template import paths are described at their
    ''' branches.
    ''' </summary>
    Public Shared Function createLayoutFromTemplate(ByRef AcadDoc As Document, ByVal SourceFileName As String, ByVal SourceLayoutName As String, ByVal DestLayoutName As String, ByVal OverwriteExistingLayout As Boolean, ByVal UseLocalLayout As Boolean, ByRef RetRegenWillBeRequired As Boolean, ByVal RegenDoc As Boolean, Optional ByVal ignoreXRefPartInLayernames As Boolean = False) As Boolean

        'This Function tries to create a new Layout in the current drawing on the basis of an drawing file and a desired layout in this file
        'The SourceFileName is the fully qualified path and filename wherein a layout with the name "SourceLayoutName" is located.
        'The Layout is copied into the current
        'returnValue is true, if the function executes successful, false otherwise nothing is changed by this function.
        'RetRegenWillBeRequired is true if a document Regen or redraw will be necessary and equals the value of RegenDoc (i.e., will be accomplished by this function) if that is true

        '          */Paper_Space[n]              // n  layout's associated block
        '          LAYOUTn                       // n  layout
        '          PLOTSETTINGS                  // various layout settings for printing



        Dim returnValue As Boolean = False

        Dim SourceLayoutId As ObjectId
        Dim DestLayoutId As ObjectId
        Dim renamedSourceLayout As Boolean = False
        Dim LM As LayoutManager = Nothing

        Try
            LM = LayoutManager.Current

            ' Layouts are created only while the current drawing holds at most 254 layouts.
            ' Otherwise a message is logged and False is returned.
            If LM.LayoutCount <= 254 Then
                SourceLayoutId = LM.GetLayoutId(SourceLayoutName) ' sourcelayout exists in current drawing
                ' The local copy path is used only when the source layout exists in the current
                ' drawing and UseLocalLayout is set. Otherwise the layout is read from
                ' SourceFileName.
                If SourceLayoutId.IsValid AndAlso UseLocalLayout Then 'current document already contains LayoutName 

                    '=> delete destLayoutname if layout is in current doc and overwrite

                    'if layout with dest name already exists
                    Try
                        DestLayoutId = LM.GetLayoutId(DestLayoutName) 'Check if layout already exists in current Doc Database 
                        If DestLayoutId.IsValid AndAlso OverwriteExistingLayout Then
                            LM.DeleteLayout(DestLayoutName)
                        End If

                        ' The id is queried again after the delete. If the destination exists and
                        ' overwrite is off, no copy is made, but True is still returned.
                        DestLayoutId = LM.GetLayoutId(DestLayoutName) 'If layout is still not there or still exists, then create it
                        If Not DestLayoutId.IsValid Then
                            LM.CopyLayout(SourceLayoutName, DestLayoutName)
                        End If

                        ' No regen is done on this path, whatever RegenDoc says.
                        RetRegenWillBeRequired = True

                        Return True
                    Catch ex As System.Exception
                        TORTERIOMessaging.MessageAdd2("Error while copying layout / Fehler beim Kopieren des Layouts '" & SourceLayoutName & "'", Nothing, , False)
                        Return False
                    End Try
                Else

                    '===========================================================================================================================================
                    '==================================== Layout is not locatated in current drawing, but in the template ======================================
                    '==================================== take it over into current drawing                               ======================================
                    '===========================================================================================================================================

                    '-> rename existing source layout in current with sourcelayout & optional postfix n leading zeros - for missing blocretrecord

                    Dim postfixCounter As Integer = 1

                    SourceLayoutId = LM.GetLayoutId(SourceLayoutName)
                    ' A local layout with the template layout's name is moved aside, because the
                    ' import below runs only when SourceLayoutName is absent from the current
                    ' drawing.
                    If SourceLayoutId.IsValid Then

                        Do
                            ' Format(n, "#000") pads to three digits: 1 gives "001" and 12 gives
                            ' "012", so "Plan" is tried as "Plan001", "Plan002" and so on.
                            SourceLayoutId = LM.GetLayoutId(SourceLayoutName & Format(postfixCounter, "#000"))
                            If Not SourceLayoutId.IsValid Then Exit Do
                            postfixCounter += 1
                        Loop Until postfixCounter > 1000

                        ' If no free suffix below 1000 is found, nothing is renamed. The check
                        ' further down then still sees SourceLayoutName and returns True without
                        ' importing.
                        If postfixCounter < 1000 Then

                            LM.RenameLayout(SourceLayoutName, SourceLayoutName & Format(postfixCounter, "#000"))
                            renamedSourceLayout = True
                        End If
                    End If

                    DestLayoutId = LM.GetLayoutId(DestLayoutName)

                    '-> check, if source does not exist in current drawing and destination is free or to be overwritten
                    SourceLayoutId = LM.GetLayoutId(SourceLayoutName)
                    ' A destination that exists while OverwriteExistingLayout is False leaves the
                    ' drawing as it is, yet returnValue is True.
                    If Not SourceLayoutId.IsValid AndAlso (OverwriteExistingLayout OrElse Not DestLayoutId.IsValid) Then

                        Dim AcadDocDB As Database = Nothing
                        Dim AcadDocDBTrAct As Transaction = Nothing
                        Dim CurrentAcadDocTrAct As Transaction = Nothing

                        ' Any exception in this block lands in the empty Catch below. The current
                        ' drawing's transaction is then disposed without Commit, so the new block,
                        ' clones and layout are all discarded, and the function returns False with
                        ' no message.
                        Try

                            'open template file in new database
                            AcadDocDB = New Database(False, True)
                            ' The database is read without a document window, shared for read,
                            ' with an empty password.
                            AcadDocDB.ReadDwgFile(SourceFileName, FileOpenMode.OpenForReadAndAllShare, True, "")

                            'start a transaction in source file database
                            AcadDocDBTrAct = AcadDocDB.TransactionManager.StartTransaction()

                            Dim LayouDic As DBDictionary = DirectCast(AcadDocDBTrAct.GetObject(AcadDocDB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                            If LayouDic.Contains(SourceLayoutName) Then
                                '-> check existing destination layoutname in current & delete, if brute force "overwrite" is activated
                                ' Only once the template's layout is found, so an unreadable template or a
                                ' layout it lacks leaves the existing one.
                                If DestLayoutId.IsValid AndAlso OverwriteExistingLayout Then
                                    LM.DeleteLayout(DestLayoutName)
                                End If
                                SourceLayoutId = LayouDic.GetAt(SourceLayoutName)
                                Dim layout As Layout = DirectCast(SourceLayoutId.GetObject(OpenMode.ForRead), Layout)
                                Dim pbtr As BlockTableRecord = DirectCast(AcadDocDBTrAct.GetObject(layout.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)

                                Dim idCol As New ObjectIdCollection

                                ' Every entity in the template's paper space block is collected,
                                ' viewports included, so they can all be cloned in one call.
                                For Each blockEntry As ObjectId In pbtr
                                    idCol.Add(blockEntry)
                                Next

                                '--------------------------------------------------------------------------------------------------------------------------------------------------------
                                'Create the new layout in the current drawing (current Doc)
                                CurrentAcadDocTrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                                'clone the blockreccords into current drawing's block table 
                                Dim curdocbt As BlockTable = DirectCast(CurrentAcadDocTrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite), BlockTable)
                                ' The number starts from the template's layout dictionary and counts
                                ' on past names the current drawing already has. For example, a
                                ' template holding Model plus two layouts gives "*Paper_Space2".
                                Dim pPaperNr As Integer = LayouDic.Count - 1
                                Do While curdocbt.Has("*Paper_Space" & CStr(pPaperNr))
                                    pPaperNr += 1
                                Loop
                                Dim pbtrnew As BlockTableRecord = New BlockTableRecord With {
                                    .Name = "*Paper_Space" & CStr(pPaperNr)
                                }

                                curdocbt.Add(pbtrnew)
                                CurrentAcadDocTrAct.AddNewlyCreatedDBObject(pbtrnew, True)

                                'clone the correspponding  layout into current drawing's layoutdicionary
                                Dim idMap As New IdMapping
                                ' DuplicateRecordCloning.Ignore keeps the current drawing's own
                                ' layers, linetypes and other records when names clash. idMap
                                ' records source id to clone id, and the viewport loop below
                                ' relies on it.
                                AcadDocDB.WblockCloneObjects(idCol, pbtrnew.ObjectId, idMap, DuplicateRecordCloning.Ignore, False)

                                'copy layer settings, with focus on viewport specific layer freezes
                                Dim lt As LayerTable = DirectCast(AcadDocDBTrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead), LayerTable)
                                Dim cltab As LayerTable = DirectCast(CurrentAcadDocTrAct.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
                                For Each idm As IdPair In idMap
                                    ' Layer overrides and freezes are stored per viewport, so only
                                    ' cloned VIEWPORT objects are processed. Every other entity is
                                    ' only cloned.
                                    If idm.IsCloned AndAlso idm.Key.ObjectClass.DxfName = "VIEWPORT" Then

                                        Dim vpsource As Viewport = DirectCast(AcadDocDBTrAct.GetObject(idm.Key, OpenMode.ForRead), Viewport)
                                        Dim vptarget As Viewport = DirectCast(CurrentAcadDocTrAct.GetObject(idm.Value, OpenMode.ForRead), Viewport)

                                        For Each layerSource As ObjectId In lt

                                            If layerSource.IsValid AndAlso Not layerSource.IsErased Then

                                                'get correspoindingLater by name of current drawing (if exists); Layer with same name and layer freeze will be made in current file if not already exists
                                                Dim SourceLayer As LayerTableRecord = DirectCast(AcadDocDBTrAct.GetObject(layerSource, OpenMode.ForRead), LayerTableRecord)
                                                ' Layers are matched by name. A template layer with
                                                ' no same-named layer in the current drawing carries
                                                ' over no overrides.
                                                If cltab.Has(SourceLayer.Name) Then
                                                    Dim layerTarget As ObjectId = cltab(SourceLayer.Name)
                                                    Dim LayerTargetRecord As LayerTableRecord = DirectCast(CurrentAcadDocTrAct.GetObject(layerTarget, OpenMode.ForRead), LayerTableRecord)

                                                    'check, if overrides at all redefined and not default
                                                    Dim lvpo1 As LayerViewportProperties = SourceLayer.GetViewportOverrides(vpsource.ObjectId)
                                                    ' lvpo2 is read from the target layer record, so
                                                    ' that record has to be write-open before any
                                                    ' property is assigned. This is why UpgradeOpen
                                                    ' precedes each assignment and the record stays
                                                    ' read-only when nothing is overridden.
                                                    Dim lvpo2 As LayerViewportProperties = LayerTargetRecord.GetViewportOverrides(vptarget.ObjectId)

                                                    If lvpo1.IsColorOverridden Then
                                                        If Not LayerTargetRecord.IsWriteEnabled Then LayerTargetRecord.UpgradeOpen()
                                                        lvpo2.Color = lvpo1.Color
                                                    End If

                                                    If lvpo1.IsLinetypeOverridden Then
                                                        Dim LinetypeRecord As LinetypeTableRecord = DirectCast(AcadDocDBTrAct.GetObject(lvpo1.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord)
                                                        Dim Linetypetbl As LinetypeTable = DirectCast(CurrentAcadDocTrAct.GetObject(AcadDoc.Database.LinetypeTableId, OpenMode.ForRead), LinetypeTable)

                                                        ' Linetype ids belong to the template database, so
                                                        ' the override is re-pointed to the current
                                                        ' drawing's linetype of the same name. It is dropped
                                                        ' if no such linetype exists.
                                                        If Linetypetbl.Has(LinetypeRecord.Name) Then
                                                            If Not LayerTargetRecord.IsWriteEnabled Then LayerTargetRecord.UpgradeOpen()
                                                            lvpo2.LinetypeObjectId = Linetypetbl(LinetypeRecord.Name)
                                                        End If
                                                    End If

                                                    If lvpo1.IsLineWeightOverridden Then
                                                        If Not LayerTargetRecord.IsWriteEnabled Then LayerTargetRecord.UpgradeOpen()
                                                        lvpo2.LineWeight = lvpo1.LineWeight
                                                    End If


                                                    'Plot Stye not implemented

                                                    If lvpo1.IsPlotStyleOverridden Then
                                                    End If

                                                    If lvpo1.IsTransparencyOverridden Then
                                                        If Not LayerTargetRecord.IsWriteEnabled Then LayerTargetRecord.UpgradeOpen()
                                                        lvpo2.Transparency = lvpo1.Transparency
                                                    End If
                                                End If
                                            End If
                                        Next

                                        'do renaming of freeze-relevant layers in VP

                                        'collect and rename layers to be frozen
                                        Dim idsfreeze As ObjectIdCollection = vpsource.GetFrozenLayers
                                        Dim idsrenameF As New ObjectIdCollection

                                        If ((Not idsfreeze Is Nothing) AndAlso (idsfreeze.Count > 0)) Then

                                            For Each itm As ObjectId In idsfreeze

                                                If itm.IsValid AndAlso Not itm.IsErased Then
                                                    Dim SourceLayer As LayerTableRecord = DirectCast(AcadDocDBTrAct.GetObject(itm, OpenMode.ForRead), LayerTableRecord)
                                                    If cltab.Has(SourceLayer.Name) Then
                                                        ' Frozen layers are also mapped by name into the
                                                        ' current drawing. Names that cannot be mapped are
                                                        ' skipped, unless the xref filter below finds
                                                        ' matches.
                                                        idsrenameF.Add(cltab(SourceLayer.Name))
                                                    Else
                                                        'Layernames werden im Template mit vorangestellten XREF-Namen und Distrinct ergänzt z.B. "XRefName|LayerName", 
                                                        '                                                           hier wird angesetzt, dass das Makro ohne den Präfix aufgerufen wird und sucht da dann anhand eines Filters
                                                        If (ignoreXRefPartInLayernames AndAlso (SourceLayer.Name.Contains("|"))) Then
                                                            Dim LayerNameFilter As String = SourceLayer.Name
                                                            ' Mid is 1-based while IndexOf is 0-based, so the
                                                            ' filter keeps the "|" itself: "XR1|WALL" gives
                                                            ' IndexOf 3, Mid from position 4 gives "|WALL", and
                                                            ' the filter becomes "*|WALL". That matches WALL
                                                            ' under any xref prefix, but not a plain layer named
                                                            ' WALL.
                                                            LayerNameFilter = "*" & Mid(LayerNameFilter, LayerNameFilter.IndexOf("|") + 1)

                                                            Dim layersToFreeze As ObjectIdCollection = findLayersByName(CurrentAcadDocTrAct, cltab, LayerNameFilter)

                                                            If Not (layersToFreeze Is Nothing) Then
                                                                For Each itm2 As ObjectId In layersToFreeze
                                                                    idsrenameF.Add(itm2)
                                                                Next
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' The viewport is opened for write only when at least
                                            ' one layer will be frozen.
                                            If idsrenameF.Count > 0 Then
                                                If Not vptarget.IsWriteEnabled Then vptarget.UpgradeOpen()
                                                vptarget.FreezeLayersInViewport(idsrenameF.GetEnumerator())
                                            End If
                                        End If
                                        Debug.Print("")
                                    End If
                                    Debug.Print("")
                                Next

                                'asign to new layout associated paperspacesource blockinstance in current drawing database (current Doc)

                                Dim newlayoutdic As DBDictionary = DirectCast(CurrentAcadDocTrAct.GetObject(AcadDoc.Database.LayoutDictionaryId, OpenMode.ForWrite), DBDictionary)
                                Dim newlayout As New Layout() With {
                                    .LayoutName = DestLayoutName
                                }
                                ' The layout must be linked to pbtrnew before it is added to the
                                ' transaction, so that the new paper space block becomes its
                                ' block.
                                newlayout.AddToLayoutDictionary(AcadDoc.Database, pbtrnew.ObjectId)
                                CurrentAcadDocTrAct.AddNewlyCreatedDBObject(newlayout, True)

                                'import plotsettings into current drawing
                                newlayout.CopyFrom(layout)

                                'check, whether the copied layout has the right plotsettings attached
                                Dim plotsetdic As DBDictionary = DirectCast(CurrentAcadDocTrAct.GetObject(AcadDoc.Database.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary)
                                ' This runs only when the copied layout names a page setup that
                                ' the current drawing's dictionary does not contain yet. A page
                                ' setup of that name is then created and filled from the template's
                                ' entry. A template without that entry throws, which discards the
                                ' whole import.
                                If Not String.IsNullOrEmpty(newlayout.PlotSettingsName) AndAlso Not plotsetdic.Contains(newlayout.PlotSettingsName) Then

                                    plotsetdic.UpgradeOpen()
                                    Dim newplotset As New PlotSettings(newlayout.ModelType)
                                    newplotset.PlotSettingsName = newlayout.PlotSettingsName
                                    newplotset.AddToPlotSettingsDictionary(AcadDoc.Database)
                                    CurrentAcadDocTrAct.AddNewlyCreatedDBObject(newplotset, True)

                                    Dim plotsetdic_source As DBDictionary = DirectCast(AcadDocDBTrAct.GetObject(AcadDocDB.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary)
                                    Dim sourceplotset As PlotSettings = DirectCast(AcadDocDBTrAct.GetObject(plotsetdic_source.GetAt(newlayout.PlotSettingsName), OpenMode.ForRead), PlotSettings)
                                    newplotset.CopyFrom(sourceplotset)

                                End If
                                'asign layout's plot settings name to current drawing's layout's plotsetting and copy most plotsettings from newly imported plotsettings in current database 

                                '--------------------------------------------------------------------------------------------------------------------------------------------------------

                                AcadDocDBTrAct.Dispose()
                                ' The template's transaction is ended before the current one is
                                ' committed. Its objects were only read.
                                AcadDocDBTrAct = Nothing

                                'commit changes
                                CurrentAcadDocTrAct.Commit()
                                CurrentAcadDocTrAct.Dispose()
                                CurrentAcadDocTrAct = Nothing

                                returnValue = True
                            End If
                        Catch ex As System.Exception

                        Finally
                            If Not AcadDocDBTrAct Is Nothing Then
                                AcadDocDBTrAct.Dispose()
                                AcadDocDBTrAct = Nothing
                            End If

                            If Not AcadDocDB Is Nothing Then
                                AcadDocDB.Dispose()
                                AcadDocDB = Nothing
                            End If

                            If Not CurrentAcadDocTrAct Is Nothing Then
                                CurrentAcadDocTrAct.Dispose()
                                CurrentAcadDocTrAct = Nothing
                            End If
                        End Try

                        ' The regen runs even when the import failed. RetRegenWillBeRequired is
                        ' set only when no regen is done here.
                        If RegenDoc Then
                            AcadDoc.Editor.Regen()
                        Else
                            RetRegenWillBeRequired = True
                        End If
                    Else
                        ' True here means no import was needed or possible. The source name is
                        ' still taken, or the destination exists and was kept.
                        returnValue = True
                    End If

                    If renamedSourceLayout Then
                        SourceLayoutId = LM.GetLayoutId(SourceLayoutName) 'Check if layout already exists in current Doc Database 
                        ' The name is restored only if it is free again. When DestLayoutName
                        ' equals SourceLayoutName, the imported layout now holds that name, and
                        ' the local layout keeps its numbered suffix.
                        If Not SourceLayoutId.IsValid Then LM.RenameLayout(SourceLayoutName & Format(postfixCounter, "#000"), SourceLayoutName)
                    End If

                End If
            Else
                TORTERIOMessaging.MessageAdd2("Maximale Anzahl Layouts erreicht", Nothing, , False)
            End If

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen des Layouts '" & DestLayoutName & "'", Nothing, , False)
            ' Renames or deletions already made through the layout manager are not undone here.
            Return False
        Finally
            If Not LM Is Nothing Then
                LM.Dispose()
            End If
        End Try

        Return returnValue
    End Function

    Public Shared Function createLayout(ByRef AcadDocDB As Database, ByVal DestLayoutName As String, ByVal PC3Name As String, ByVal PageFormatName As String, ByVal OverwriteExistingLayout As Boolean, ByVal LandScape As Boolean) As ObjectId
        'Create a new blank layout with raster plot settings

        '          */Paper_Space[n]              // n  layout's associated block
        '          LAYOUTn                       // n  layout
        '          PLOTSETTINGS                  // various layout settings for printing

        Dim returnValue As ObjectId = ObjectId.Null
        Dim LM As LayoutManager = Nothing

        Try
            LM = LayoutManager.Current

            Dim RetLayoutId As ObjectId = ObjectId.Null

            'Check if layout already exists in current Doc Database 
            RetLayoutId = LM.GetLayoutId(DestLayoutName)
            ' When the layout exists and overwrite is off, its id is returned as it is, and its
            ' plot settings are left unchanged.
            If RetLayoutId.IsValid AndAlso Not RetLayoutId.IsErased Then
                If OverwriteExistingLayout Then
                    'Delete old layout and its associated block if requested
                    LayoutManager.Current.CurrentLayout = "Model"
                    LM.DeleteLayout(DestLayoutName)
                Else
                    'Asign the existing layout ObjectID to deliver layout's ID as function result  
                    returnValue = LM.GetLayoutId(DestLayoutName)
                End If
            End If

            If Not returnValue.IsValid Then

                If LM.LayoutCount <= 254 Then

                    ' LM works on the current drawing, so AcadDocDB must be that drawing's
                    ' database for the transaction lookup below to find the layout.
                    RetLayoutId = LM.CreateLayout(DestLayoutName) 'Create a blank layout

                    'copy Plotsettings
                    Dim AcadDocDBTrAct As Transaction = Nothing

                    Try
                        ' The new layout becomes the active tab before its settings are changed.
                        LM.CurrentLayout = DestLayoutName

                        AcadDocDBTrAct = AcadDocDB.TransactionManager.StartTransaction()

                        ' Get the layout dictionary of the drawing
                        Dim layout As Layout = DirectCast(AcadDocDBTrAct.GetObject(LM.GetLayoutId(DestLayoutName), OpenMode.ForWrite), Layout)


                        'Create new Plotsettings
                        Dim pSet As New PlotSettings(layout.ModelType)
                        ' Defaults are taken from the layout first, and only the values below are
                        ' changed.
                        pSet.CopyFrom(layout)
                        pSet.PlotSettingsName = "OoC_RasterPlot"

                        'Assign plotsettings
                        Dim ps As PlotSettingsValidator = PlotSettingsValidator.Current

                        ' Spaces in the page format name become underscores, for example "A3 quer"
                        ' becomes "A3_quer".
                        ps.SetPlotConfigurationName(pSet, PC3Name, PageFormatName.Replace(" ", "_")) 'the name of the printer device, defined in the pc3 file  "HP_DesignJet_T790_PS.pc3"
                        ps.SetPlotType(pSet, Autodesk.AutoCAD.DatabaseServices.PlotType.Layout)
                        ps.SetUseStandardScale(pSet, True)
                        ps.SetStdScaleType(pSet, StdScaleType.StdScale1To1)
                        ps.SetPlotPaperUnits(pSet, PlotPaperUnit.Millimeters)
                        pSet.ScaleLineweights = False
                        ' RefreshLists follows the device change, so that the later rotation and
                        ' zoom calls use the new device's lists.
                        ps.RefreshLists(pSet)

                        pSet.ShadePlot = PlotSettingsShadePlotType.AsDisplayed
                        pSet.ShadePlotResLevel = ShadePlotResLevel.Normal
                        pSet.PrintLineweights = True
                        pSet.PlotTransparency = False
                        pSet.PlotPlotStyles = False
                        pSet.DrawViewportsFirst = True
                        pSet.PlotHidden = False

                        If LandScape Then
                            ' Landscape is plotted with a 90 degree rotation, and portrait with
                            ' none.
                            ps.SetPlotRotation(pSet, Autodesk.AutoCAD.DatabaseServices.PlotRotation.Degrees090) 'set Landscape paper Orientation
                        Else
                            ps.SetPlotRotation(pSet, Autodesk.AutoCAD.DatabaseServices.PlotRotation.Degrees000) 'set Portrait paper Orientation
                        End If

                        ps.SetZoomToPaperOnUpdate(pSet, True)


                        'assign plotsettings to layout
                        layout.PlotSettingsName = "OoC_RasterPlot"
                        ' pSet is never added to the plot settings dictionary. Only its values are
                        ' copied into the layout.
                        layout.CopyFrom(pSet)

                        AcadDocDBTrAct.Commit()

                        'Transfer new LayoutID to function returnvalue 
                        returnValue = RetLayoutId
                    Catch ex As System.Exception
                        TORTERIOMessaging.MessageAdd2("Error creating layout", ex, , False)
                        ' The blank layout created above stays in the drawing. Only the returned
                        ' id is Null.
                        returnValue = ObjectId.Null
                    Finally
                        If Not AcadDocDBTrAct Is Nothing Then
                            AcadDocDBTrAct.Dispose()
                            AcadDocDBTrAct = Nothing
                        End If
                    End Try

                Else
                    TORTERIOMessaging.MessageAdd2("Error creating layout, maximum number of layouts reached.", Nothing, , False)
                End If

            End If


        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error creating layout '" & DestLayoutName & "'.", ex, , False)
            ' Assigning Nothing to an ObjectId yields ObjectId.Null.
            returnValue = Nothing
        End Try

        Return returnValue
    End Function

    Public Shared Function createLayout(ByRef AcadDoc As Document, ByVal DestLayoutName As String, ByVal PC3Name As String, ByVal PageFormatName As String, ByVal OverwriteExistingLayout As Boolean, ByVal LandScape As Boolean) As ObjectId
        Return createLayout(AcadDoc.Database, DestLayoutName, PC3Name, PageFormatName, OverwriteExistingLayout, LandScape)
    End Function

    ''' <summary>
    ''' Returns Nothing, not an empty collection, when nothing matches, when the filter is empty or
    ''' when an argument is Nothing. Callers must test for Nothing.
    ''' </summary>
    Private Shared Function findLayersByName(ByRef TrAct As Transaction, ByRef LayTab As LayerTable, ByVal LayerNameFilter As String) As ObjectIdCollection

        Dim returnValue As New ObjectIdCollection

        Dim LayerFilter As String = LayerNameFilter.Trim.ToUpper

        'Bei den Filtern steht / sind:
        '* = 0 oder n beliebige Zeichen
        '? = genau ein beliebiges Zeichen
        '# = genau eine beliebige Ziffer von 0 bis 9
        '[] = genau ein Zeichen in der Liste oder dem Intervall, in einem Intervall öbergibt einen Bindestrich 

        If Not TrAct Is Nothing AndAlso Not LayTab Is Nothing AndAlso Not String.IsNullOrEmpty(LayerNameFilter) Then
            For Each layerId As ObjectId In LayTab
                If layerId.IsValid AndAlso Not layerId.IsErased Then
                    Dim layer As LayerTableRecord = DirectCast(TrAct.GetObject(layerId, OpenMode.ForRead), LayerTableRecord)
                    ' Both sides are upper-cased, so matching ignores case. Brackets or "#" in a
                    ' layer name act as pattern characters.
                    If layer.Name.ToUpper Like LayerFilter Then
                        returnValue.Add(layerId)
                    End If
                End If
            Next
        End If

        If Not returnValue Is Nothing AndAlso returnValue.Count = 0 Then returnValue = Nothing

        Return returnValue

    End Function

    Public Shared Function deleteLayout(ByVal LayoutName As String) As Boolean

        ' The result is True also when no layout of that name exists.
        deleteLayout = True
        Dim LM As LayoutManager = Nothing
        Try
            LM = LayoutManager.Current

            'Check if layout already exists in current Doc Database 
            If LM.GetLayoutId(LayoutName).IsValid Then
                LM.DeleteLayout(LayoutName)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Löschen des Layouts '" & LayoutName & "'", ex, , False)
            deleteLayout = False
        Finally
            If Not LM Is Nothing Then
                LM.Dispose()
                LM = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing if the layout is missing or cannot be opened. The object belongs to TrAct
    ''' and is usable only while that transaction is open.
    ''' </summary>
    Public Shared Function getLayout(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal LayoutName As String, OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode) As Layout

        Dim returnValue As Layout = Nothing

        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not LayoutName Is Nothing AndAlso LayoutName.Length > 0 Then
            Dim LayoutsDictionary As DBDictionary = Nothing
            Dim LayoutId As ObjectId = Nothing
            Dim Lay As Layout = Nothing

            Try
                If AcadDocDB.LayoutDictionaryId.IsValid Then
                    LayoutsDictionary = DirectCast(TrAct.GetObject(AcadDocDB.LayoutDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), DBDictionary)
                    If LayoutsDictionary.Contains(LayoutName) Then

                        LayoutId = LayoutsDictionary.GetAt(LayoutName)

                        If LayoutId.IsValid Then
                            Lay = DirectCast(TrAct.GetObject(LayoutId, OpenMode), Layout)
                        End If
                        If Not Lay Is Nothing Then
                            returnValue = Lay
                        End If
                    End If
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Auf Layout '" & LayoutName & "' kann nicht zugegriffen werden", Nothing, , False)
            End Try

        End If

        Return returnValue
    End Function

    Public Shared Function ViewportFreezeLayer(ByRef TrAct As Transaction, ViewPortID As ObjectId, LayerNamesToFreeze As String) As Boolean

        ViewportFreezeLayer = True

        Try
            Dim vpt As Viewport = CType(TrAct.GetObject(ViewPortID, OpenMode.ForWrite), Viewport)

            ' A viewport without XData is rejected with the invalid-id message and False.
            If Not vpt Is Nothing AndAlso Not vpt.XData Is Nothing Then

                Dim layerIDs As New ObjectIdCollection

                Dim Layers() As String = LayerNamesToFreeze.Split(";"c)
                If Not Layers Is Nothing AndAlso Layers.GetUpperBound(0) >= 0 Then
                    For Each layer As String In Layers
                        ' Blank entries are skipped. The others are passed to createLayer
                        ' untrimmed, so " B" from "A; B" keeps its leading space.
                        If layer.Trim.Length > 0 Then
                            Dim LayerId As ObjectId = TORTERIOAcTools.createLayer(TrAct, ViewPortID.Database, layer, 7, -1, 0.0, "", True, False, 0)
                            If LayerId.IsValid Then
                                layerIDs.Add(LayerId)
                            End If
                        End If
                    Next

                    ' The result stays True even when no layer id was valid and nothing was
                    ' frozen.
                    If layerIDs.Count > 0 Then vpt.FreezeLayersInViewport(layerIDs.GetEnumerator)


                End If

            Else
                TORTERIOMessaging.MessageAdd2("übergebene ViewPort-ObjectID nicht gültig", Nothing, , False)
                Return False
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Layerstatus in Ansichtsfenster setzen", ex, , False)
            Return False
        End Try

    End Function

    Public Shared Function setCurrentViewport(ByRef Viewport As Viewport) As Boolean


        setCurrentViewport = True
        Try
            ' The unmanaged pointer of Viewport is passed on, so the viewport must still be open
            ' while this call runs.
            AcadVersionSpecific.acedSetCurrentVPort(Viewport.UnmanagedObject)

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error setting active viewport", ex, 160)
            Return False
        End Try

    End Function

End Class
End Namespace
