' Static helpers for AutoCAD drawings. They read the application version and the stored drawing
' extents, find or create layers and text styles, copy layer definitions, empty a layer and make a
' layer current, and prompt the user for distances and points. The layer helpers share one lookup
' pattern: Has, then Item, then a case-insensitive scan of the table when Item yields an erased
' record. setEntLayer, the record-based createLayerCopy, cleanLayer and setActiveLayer all call
' createLayer, which runs inside the caller's Transaction or, when given Nothing, opens, commits
' and disposes its own. Failures are reported through MessageAdd2 instead of exceptions, so a
' failed step leaves the result at ObjectId.Null or False.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Internal
Imports System.Drawing

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace SolnoRel
Partial Public Class TORTERIOAcTools

    '===========================================================================================
#Region "declarations and properties ==================================================================================="
    '===========================================================================================

    Private Shared pDrawOrderMoveUp_EntColl As ObjectIdCollection
    Private Shared pDrawOrderMoveDown_EntColl As ObjectIdCollection

    ''' <summary>
    ''' Each character here is one forbidden character. createLayer rejects any layer name that
    ''' contains one of them, so "Walls/Old" or "A:B" is refused with a message and no layer is
    ''' created.
    ''' </summary>
    Friend Shared pDisallowedCharForNAMES As String = "\/|:;""'=*?<>"

    Private Shared pAcadDoc As Document

#End Region '===========================================================================================================

    '===========================================================================================
#Region "version and meta infos ======================================================================================="
    '===========================================================================================

    ''' <summary>
    ''' Gets the AutoCAD version
    ''' </summary>
    ''' <returns>AutoCAD-Version with which AutoDesk AutoCAD is started</returns>
    ''' <remarks>Has to run in the document environment of AutoDesk AutoCAD</remarks>
    Public Shared Function getAcadVersion() As String
        ' The version string is taken from the COM application object held by TORTERIOAcConn, not
        ' from the managed Document API.
        Return TORTERIOAcConn.AcadAppCOM.Version
    End Function


#End Region '===========================================================================================================

    '===========================================================================================
#Region "getting info form or about drawings ==========================================================================="
    '===========================================================================================

    ' ---------------------------------------------------------------------------------------------- 
    ' Draw: Filename of open document
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function getAcadDocFileName(ByRef AcadDoc As Document) As String
        ' Returns the name AutoCAD holds for the open document. Nothing is read from the file
        ' itself.
        Return AcadDoc.Name
    End Function


    ''' <summary>
    ''' Builds a flat array from the database's stored Extmin and Extmax header values. In 2D it is
    ''' {minX, minY, maxX, maxY}; in 3D it is {minX, minY, minZ, maxX, maxY, maxZ}. Errors are
    ''' skipped by On Error Resume Next, so a failed read leaves its slots at 0.
    ''' </summary>
    Public Shared Function getExtents(ByRef DocDB As Database, Optional Return3D As Boolean = False) As Double() ' 3D
        On Error Resume Next
        Dim RetExtents() As Double

        ' translate extents 
        ReDim RetExtents(IIf(Return3D, 5, 3))

        Dim act As Point3d
        act = DocDB.Extmin
        ' For 2D the Z values are dropped, so the minimum point fills slots 0 and 1 only.
        If Return3D Then
            RetExtents(0) = act.X
            RetExtents(1) = act.Y
            RetExtents(2) = act.Z
        Else
            RetExtents(0) = act.X
            RetExtents(1) = act.Y
        End If

        act = DocDB.Extmax
        ' The maximum point starts at slot 3 in 3D and at slot 2 in 2D, directly after the minimum
        ' coordinates. A 2D drawing from (0,0) to (420,297) yields {0, 0, 420, 297}.
        If Return3D Then
            RetExtents(3) = act.X
            RetExtents(4) = act.Y
            RetExtents(5) = act.Z
        Else
            RetExtents(2) = act.X
            RetExtents(3) = act.Y
        End If

        getExtents = RetExtents
        On Error GoTo 0
    End Function

#End Region '===========================================================================================================

    '===========================================================================================
#Region "set attributes of drawing elements ==========================================================================="
    '===========================================================================================

#Region "=== Layer =========================================================================================================="
    '===========================================================================================

    ' ---------------------------------------------------------------------------------------------- 
    ' Layer: Assign object to Layer
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function setEntLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Ent As Entity, _
                                       ByVal LayerName As String, _
                                       Optional ByVal ColorIndex As Short = 7, _
                                       Optional ByVal TrueColor As Integer = -1, _
                                       Optional ByVal LineWidth As Double = 0, _
                                       Optional ByVal LineType As String = "", _
                                       Optional ByVal Plotable As Boolean = True, _
                                       Optional ByVal Transparency As Short = 0) As Boolean
        ' Remembers the newest message id before any work. Afterwards MessagesErrOccured can tell
        ' whether this call, including the nested createLayer, added an error message.
        Dim actLastMsg As Long = MessagesLastID(MsgTypes.All)
        On Error Resume Next

        ' Create layer if necessary
        Dim LayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId = createLayer(TrAct, AcadDocDB, LayerName, ColorIndex, TrueColor, LineWidth, LineType, Plotable, True, Transparency)
        ' The entity keeps its current layer unless createLayer produced a live record. A missing
        ' or erased layer never gets assigned.
        If LayerID.IsValid AndAlso Not LayerID.IsErased Then
            Ent.LayerId = LayerID
        End If

        ' Reports a failure either when no usable layer id came back or when any statement raised
        ' an error that On Error Resume Next skipped.
        If Not LayerID.IsValid Or Err.Number <> 0 Then
            MessageAdd2("Set Object to Layer '" & LayerName & "' failed", Err, MsgTypes.All, False, Nothing)
        End If

        ' Success needs both conditions: no new error message since the id taken at the start, and
        ' no pending Err.
        setEntLayer = Not MessagesErrOccured(actLastMsg) AndAlso Err.Number = 0

        On Error GoTo 0
    End Function


    ' ---------------------------------------------------------------------------------------------- 
    ' Layer: Create Layer
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function createLayer(ByRef TrAct As Transaction, _
                                       ByRef AcadDocDB As Database, _
                                       ByVal LayerName As String, _
                                       Optional ByVal ColorIndex As Short = 7, _
                                       Optional ByVal TrueColor As Integer = -1, _
                                       Optional ByVal LineWidth As Double = 0, _
                                       Optional ByVal LineType As String = "", _
                                       Optional ByVal Plotable As Boolean = True, _
                                       Optional ByVal createIfNotExists As Boolean = True, _
                                       Optional ByVal Transparency As Short = 0) As ObjectId
        ' Returns the id of the layer named LayerName, creating it when createIfNotExists is True.
        ' Every failure path returns ObjectId.Null, and the cause goes to MessageAdd2 instead of
        ' being thrown.
        On Error Resume Next
        Dim RetVal As ObjectId
        Dim AcadTrans As Transaction = TrAct


        ' Create layer if necessary
        If LayerName IsNot Nothing AndAlso LayerName.Trim().Length > 0 Then
            ' The trimmed name is checked for forbidden characters, but the lookup and the new
            ' record use LayerName exactly as given, including any surrounding spaces.
            If LayerName.Trim().IndexOfAny(pDisallowedCharForNAMES) < 0 Then
                ' A private transaction is started only when the caller passed none. The block at
                ' the end of the method commits or discards it, so a caller-supplied transaction
                ' is never committed here.
                If AcadTrans Is Nothing Then AcadTrans = AcadDocDB.TransactionManager.StartTransaction()

                ' The table is opened for write up front because a new record may have to be added
                ' to it further down.
                Dim AcadLayTab As Autodesk.AutoCAD.DatabaseServices.LayerTable = AcadTrans.GetObject(AcadDocDB.LayerTableId, OpenMode.ForWrite, False)
                Dim AcadLayID As ObjectId
                If AcadLayTab IsNot Nothing Then

                    If Not AcadLayTab.Has(LayerName) Then
                        RetVal = ObjectId.Null
                    Else
                        AcadLayID = AcadLayTab.Item(LayerName)
                        ' Item can return the id of an erased record with that name. In that case
                        ' the table is scanned for a live record whose name matches when both are
                        ' upper-cased.
                        If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                            RetVal = AcadLayID
                        Else
                            Dim pIter As SymbolTableEnumerator = AcadLayTab.GetEnumerator()
                            While pIter.MoveNext()
                                AcadLayID = pIter.Current

                                If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                                    Dim pLayerItem As LayerTableRecord = AcadTrans.GetObject(AcadLayID, OpenMode.ForRead)
                                    If pLayerItem IsNot Nothing AndAlso pLayerItem.Name.ToUpper = LayerName.ToUpper Then
                                        RetVal = pLayerItem.ObjectId
                                        Exit While
                                    End If
                                End If
                            End While
                            If pIter IsNot Nothing Then
                                pIter.Dispose()
                            End If
                        End If
                    End If

                    ' Reached when the name is absent, or when only erased records carry it. A new
                    ' record is then made, unless the caller asked for lookup only.
                    If Not RetVal.IsValid Then
                        If createIfNotExists Then
                            Dim AcadLaySymTabRec As New LayerTableRecord()
                            AcadLaySymTabRec.Name = LayerName
                            ' A TrueColor of 0 or more wins over ColorIndex and is read as packed
                            ' 0xRRGGBB. For example, &H12AB34 splits into red 18, green 171 and
                            ' blue 52. The masks make each division exact.
                            If TrueColor >= 0 Then
                                ' "rrrrrrrrggggggggbbbbbbbb" -> "00000000rrrrrrrr00000000gggggggg00000000bbbbbbbb"
                                Dim tmpRed As Byte = (TrueColor And &HFF0000) / 256 / 256
                                Dim tmpGreen As Byte = (TrueColor And &HFF00) / 256
                                Dim tmpBlue As Byte = TrueColor And &HFF
                                AcadLaySymTabRec.Color = Autodesk.AutoCAD.Colors.Color.FromRgb(tmpRed, tmpGreen, tmpBlue)
                            Else
                                ' An ACI index of 0 or below leaves the new record with its
                                ' default color. Default arguments give index 7.
                                If ColorIndex > 0 Then
                                    AcadLaySymTabRec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(ColorMethod.ByAci, ColorIndex)
                                End If
                            End If
                            ' The number is converted straight into the LineWeight enumeration,
                            ' whose values count hundredths of a millimetre. For example, 25
                            ' becomes 0.25 mm, and the default 0 becomes a zero weight.
                            AcadLaySymTabRec.LineWeight = CInt(LineWidth)
                            AcadLaySymTabRec.IsPlottable = Plotable
                            ' Adding the record to the table first and then registering it with
                            ' the transaction binds it to that transaction, so it is kept on
                            ' commit and dropped on abort.
                            RetVal = AcadLayTab.Add(AcadLaySymTabRec)
                            AcadTrans.AddNewlyCreatedDBObject(AcadLaySymTabRec, True)
                            AcadLaySymTabRec.IsFrozen = False
                            ' Transparency is applied through the version-specific helper after
                            ' the record is in the database.
                            AcadVersionSpecific.setLayerTransparency(AcadLaySymTabRec, Transparency)
                        Else
                            RetVal = ObjectId.Null
                        End If
                    End If

                    AcadLayTab = Nothing
                Else
                    ' Err carries whatever error made GetObject fail to deliver the table.
                    MessageAdd2("Open of Layertable failed", Err, MsgTypes.All, False, Nothing)
                End If

            Else
                ' No transaction was started on this path, because the private one is opened only
                ' after the name check passes.
                MessageAdd2("Invalid character(s) in layername '" & LayerName & "'", Nothing, MsgTypes.All, False, Nothing)
            End If
        Else
            RetVal = ObjectId.Null
        End If

        ' Applies only to a transaction this method started. It is committed when a valid id
        ' resulted; otherwise disposing it without a commit discards the table edits. For example,
        ' a lookup-only call for an absent name leaves the drawing untouched.
        If TrAct Is Nothing AndAlso AcadTrans IsNot Nothing Then
            If RetVal.IsValid Then AcadTrans.Commit()
            AcadTrans.Dispose()
            AcadTrans = Nothing
        End If

        createLayer = RetVal

        On Error GoTo 0
    End Function


    ' ---------------------------------------------------------------------------------------------- 
    ' Layer: Create Copy of Layer 
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function createLayerCopy(ByRef TrAct As Transaction, _
                                       ByRef AcadDocDB As Database, _
                                       ByVal LayerName As String, _
                                       ByVal SourceLayerID As ObjectId, _
                                       ByVal EnsureVisible As Boolean) As ObjectId
        ' Needs a live caller transaction and never opens its own. If the named layer already
        ' exists, its id is returned unchanged and EnsureVisible is not applied to it.
        On Error Resume Next
        Dim RetVal As ObjectId

        If TrAct IsNot Nothing Then
            Dim AcadLayTab As Autodesk.AutoCAD.DatabaseServices.LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForWrite, False)
            Dim AcadLayID As ObjectId
            If AcadLayTab IsNot Nothing Then

                ' Uses the same lookup as createLayer: Has, then Item, then a case-insensitive
                ' scan past erased records.
                If Not AcadLayTab.Has(LayerName) Then
                    RetVal = ObjectId.Null
                Else
                    AcadLayID = AcadLayTab.Item(LayerName)
                    If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                        RetVal = AcadLayID
                    Else
                        Dim pIter As SymbolTableEnumerator = AcadLayTab.GetEnumerator()
                        While pIter.MoveNext()
                            AcadLayID = pIter.Current

                            If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                                Dim pLayerItem As LayerTableRecord = TrAct.GetObject(AcadLayID, OpenMode.ForRead)
                                If pLayerItem IsNot Nothing AndAlso pLayerItem.Name.ToUpper = LayerName.ToUpper Then
                                    RetVal = pLayerItem.ObjectId
                                    Exit While
                                End If
                            End If
                        End While
                        If pIter IsNot Nothing Then
                            pIter.Dispose()
                        End If
                    End If
                End If

                If Not RetVal.IsValid Then
                    ' The new record takes every property of the source layer through CopyFrom and
                    ' then only receives the new name.
                    Dim SourceLayerDef As LayerTableRecord = TrAct.GetObject(SourceLayerID, OpenMode.ForRead)
                    Dim NewLayerDef As New LayerTableRecord()
                    NewLayerDef.CopyFrom(SourceLayerDef)
                    NewLayerDef.Name = LayerName

                    ' Only freeze and on/off states are changed. The copied lock state, color and
                    ' other settings stay as they were on the source layer.
                    If EnsureVisible Then
                        If NewLayerDef.IsFrozen Then
                            NewLayerDef.IsFrozen = False
                        End If
                        If NewLayerDef.IsOff Then
                            NewLayerDef.IsOff = False
                        End If
                    End If

                    ' Added to the table and then registered with the caller's transaction, so the
                    ' copy persists only if the caller commits.
                    RetVal = AcadLayTab.Add(NewLayerDef)
                    TrAct.AddNewlyCreatedDBObject(NewLayerDef, True)

                End If

                AcadLayTab = Nothing
            Else
                MessageAdd2("Open of Layertable failed", Err, MsgTypes.All, False, Nothing)
            End If
        Else
            ' Without a transaction nothing is looked up or created, and the result is
            ' ObjectId.Null.
            MessageAdd2("Open of TransAction for creating LayerTableRecord failed", Err, MsgTypes.All, False, Nothing)
        End If

        createLayerCopy = RetVal
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Creates a duplicated wblock of the given source layer definition (including inclusive of look and feel inforamtion)
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="SourceLayerDef"></param>
    ''' <param name="EnsureVisible"></param>
    ''' <returns></returns>
    ''' <remarks>e.g. used in template handling between drawings</remarks>
    Public Shared Function createLayerCopy(ByRef TrAct As Transaction, _
                                           ByRef AcadDocDB As Database, _
                                           ByRef SourceLayerDef As LayerTableRecord, _
                                           ByVal EnsureVisible As Boolean) _
                                                As ObjectId

        ' Copies a layer record, possibly from another database, into the layer table of AcadDocDB
        ' under the source record's own name. As in the other overload, an existing layer of that
        ' name is returned untouched.
        On Error Resume Next
        Dim RetVal As ObjectId

        If TrAct IsNot Nothing AndAlso SourceLayerDef IsNot Nothing Then
            Dim AcadLayTab As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForWrite, False)
            Dim AcadLayID As ObjectId
            If AcadLayTab IsNot Nothing Then

                If Not AcadLayTab.Has(SourceLayerDef.Name) Then
                    RetVal = ObjectId.Null
                Else
                    AcadLayID = AcadLayTab.Item(SourceLayerDef.Name)
                    If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                        RetVal = AcadLayID
                    Else
                        Dim pIter As SymbolTableEnumerator = AcadLayTab.GetEnumerator()
                        While pIter.MoveNext()
                            AcadLayID = pIter.Current

                            If AcadLayID.IsValid AndAlso Not AcadLayID.IsErased Then
                                Dim pLayerItem As LayerTableRecord = TrAct.GetObject(AcadLayID, OpenMode.ForRead)
                                If pLayerItem IsNot Nothing AndAlso pLayerItem.Name.ToUpper = SourceLayerDef.Name.ToUpper Then
                                    RetVal = pLayerItem.ObjectId
                                    Exit While
                                End If
                            End If
                        End While
                        If pIter IsNot Nothing Then
                            pIter.Dispose()
                        End If
                    End If
                End If

                ' The layer is missing, so the source record is cloned into this database, and the
                ' clone is then found by name below.
                If Not RetVal.IsValid Then

                    ' try wblock clone first (so that the it's more or less an exact copy)
                    Dim SourceIDs As New ObjectIdCollection
                    SourceIDs.Add(SourceLayerDef.ObjectId)
                    Dim IDMap As New IdMapping
                    ' The clone reads from the source record's own database and writes into the
                    ' target layer table. DuplicateRecordCloning.Ignore keeps any existing record
                    ' of the same name in place of the clone.
                    SourceLayerDef.Database.WblockCloneObjects(SourceIDs, AcadLayTab.ObjectId, IDMap, _
                                                               DuplicateRecordCloning.Ignore, False)
                    If IDMap IsNot Nothing Then
                        ' The mapping is needed only for the clone call itself and is released
                        ' right after it.
                        IDMap.Dispose()
                        IDMap = Nothing
                    End If

                    ' Lookup only, since createIfNotExists is False. If the clone failed silently
                    ' under On Error Resume Next, no substitute layer is built and the result
                    ' stays ObjectId.Null.
                    Dim LayerID = createLayer(TrAct, AcadLayTab.Database, SourceLayerDef.Name, , , , , , False)
                    If LayerID.IsValid Then
                        TORTERIOAcConn.AcSendMessage("Layer '" & SourceLayerDef.Name & "' created", True, True, True)
                        ' Opened for write inside the caller's transaction so that the visibility
                        ' changes below commit together with the clone.
                        Dim NewLayerDef As LayerTableRecord = TrAct.GetObject(LayerID, OpenMode.ForWrite)

                        If EnsureVisible Then
                            If NewLayerDef.IsFrozen Then
                                NewLayerDef.IsFrozen = False
                            End If
                            If NewLayerDef.IsOff Then
                                NewLayerDef.IsOff = False
                            End If
                        End If

                        RetVal = LayerID
                    End If

                End If

                AcadLayTab = Nothing
            Else
                MessageAdd2("Open of Layertable failed", Err, MsgTypes.All, False, Nothing)
            End If
        Else
            MessageAdd2("Open of TransAction for creating LayerTableRecord failed", Err, MsgTypes.All, False, Nothing)
        End If

        createLayerCopy = RetVal
        On Error GoTo 0
    End Function


    ' ---------------------------------------------------------------------------------------------- 
    ' Layer: make layer empty - dependent on paste/pick option it shows a warning
    ' ContinueAfterCleaning gets false if e.g. command is canceled
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function cleanLayer(ByRef TrAct As Transaction, ByRef AcadDoc As Document, _
                                      ByVal LayerName As String, ByVal MsgText1 As String, _
                                      ByVal MsgText2 As String, ByVal ShowQuestion As Boolean, _
                                      ByVal ModelSpaceOnly As Boolean) As Boolean

        ' Returns True when the layer ends up empty or already was. It returns False when the user
        ' answers No or when any step fails, which callers treat as a signal not to continue.
        Dim RetVal As Boolean = False

        Try
            ' Uses createLayer with its default arguments, so a missing layer is created here with
            ' color 7 before anything is selected.
            Dim pdetBNM_LayerID As ObjectId = createLayer(TrAct, AcadDoc.Database, LayerName)
            If pdetBNM_LayerID.IsValid Then

                Dim SetLayerOn As Boolean
                Dim SelSet As SelectionSet

                SetLayerOn = True
                ' getSelectionSet is asked for LayerName with the ModelSpaceOnly flag. Only the
                ' objects it returns are erased.
                SelSet = getSelectionSet(AcadDoc.Editor, LayerName, ModelSpaceOnly, False, Nothing)
                ' Nothing selected, or no selection set at all, counts as success and shows no
                ' question.
                If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then

                    ' The dialog appears only when ShowQuestion is True. Answering No leaves
                    ' RetVal False and nothing is erased.
                    If Not ShowQuestion OrElse MsgBox(MsgText1 & vbCrLf & MsgText2, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                        For Each acSSObj As SelectedObject In SelSet
                            ' Each object is opened for write and erased in TrAct, so the erasures
                            ' persist only when the caller commits. Any exception here, including
                            ' a TrAct of Nothing, lands in the Catch and returns False, possibly
                            ' after some objects were already erased.
                            TrAct.GetObject(acSSObj.ObjectId, OpenMode.ForWrite).Erase(True)
                        Next
                        RetVal = True
                    End If
                Else
                    RetVal = True
                End If
            Else
                MessageAdd2("Fehler bei Layerzugriff für Layerbereinigung", Nothing, MsgTypes.All, False, Nothing)
            End If
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Layerbereinigung", ex, MsgTypes.All, False, Nothing)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Sets given (existing) Layer to the Active Layer
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="LayerName">The Layer the Active Layer should be switched to</param>
    ''' <param name="SwitchToON">Switches the Layer to ON if it is currently set to OFF</param>
    ''' <param name="SwitchToUNLOCKED">Switches the Layer to UNLOCKED if it is currently set to LOCKED</param>
    ''' <returns>true = successfully set, false = layer not found or invalid parameters</returns>
    ''' <remarks></remarks>
    Public Shared Function setActiveLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, _
                                          ByVal LayerName As String, _
                                          ByVal SwitchToON As Boolean, _
                                          ByVal SwitchToUNLOCKED As Boolean) As Boolean
        ' Returns False without touching the drawing when an argument is missing or the layer does
        ' not exist.
        Dim RetVal As Boolean = False
        If TrAct IsNot Nothing AndAlso AcadDocDB IsNot Nothing _
            AndAlso LayerName IsNot Nothing AndAlso LayerName.Length > 0 Then
            ' Lookup only, since createIfNotExists is False, so this method never creates the
            ' layer it is asked to make current.
            Dim LayerID As Autodesk.AutoCAD.DatabaseServices.ObjectId = createLayer(TrAct, AcadDocDB, LayerName, , , , , , False)
            If LayerID.IsValid AndAlso Not LayerID.IsErased Then
                Dim LayerDef As LayerTableRecord = TrAct.GetObject(LayerID, OpenMode.ForWrite)
                ' The layer is always thawed, whatever the switches say, before it becomes the
                ' current layer.
                If LayerDef.IsFrozen Then
                    LayerDef.IsFrozen = False  ' just in case ..
                End If
                If SwitchToON AndAlso LayerDef.IsOff Then
                    LayerDef.IsOff = False
                End If
                If SwitchToUNLOCKED AndAlso LayerDef.IsLocked Then
                    LayerDef.IsLocked = False
                End If
                ' Clayer is changed inside the caller's transaction, together with the thaw, on
                ' and unlock edits above.
                AcadDocDB.Clayer = LayerID

                RetVal = True
            End If
        End If
        Return RetVal
    End Function

#End Region '===========================================================================================================
#Region "=== TextStyle ========================================================================================="
    '===========================================================================================

    ' ---------------------------------------------------------------------------------------------- 
    ' Create new or get existing TextstyleTableRecord based on StandardStyle
    ' ---------------------------------------------------------------------------------------------- 
    Public Shared Function createTextStyle(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal TextStyleName As String) As ObjectId
        ' Returns the id of the named text style. A missing style is created as a copy of
        ' "Standard", an existing one is returned unchanged, and invalid arguments give
        ' ObjectId.Null.
        On Error Resume Next
        Dim RetVal As ObjectId
        If TrAct IsNot Nothing AndAlso AcadDocDB IsNot Nothing AndAlso _
            TextStyleName IsNot Nothing AndAlso TextStyleName.Trim.Length > 0 Then

            ' Opened for write because a new record may be added below.
            Dim AcadTextStyleTable As Autodesk.AutoCAD.DatabaseServices.TextStyleTable = TrAct.GetObject(AcadDocDB.TextStyleTableId, OpenMode.ForWrite, False)
            If AcadTextStyleTable IsNot Nothing Then
                If Not AcadTextStyleTable.Has(TextStyleName) Then
                    ' "Standard" is read with openErased and forceOpenOnLockedLayer both True. The
                    ' new style therefore inherits its font, height and other settings.
                    Dim AcadStyle As TextStyleTableRecord = TrAct.GetObject(AcadTextStyleTable("Standard"), OpenMode.ForRead, True, True)
                    If AcadStyle IsNot Nothing Then
                        Dim Style As New TextStyleTableRecord()
                        Style.CopyFrom(AcadStyle)
                        Style.Name = TextStyleName
                        ' Checks for any error skipped during CopyFrom or the renaming, for
                        ' example a name AutoCAD rejects. On error the unsaved record is disposed
                        ' and only a warning is logged.
                        If Err.Number = 0 Then
                            RetVal = AcadTextStyleTable.Add(Style)
                            TrAct.AddNewlyCreatedDBObject(Style, True)
                        Else
                            Style.Dispose()
                            MessageAdd2("Failure to add TextStyle '" & TextStyleName & "'", Nothing, MsgTypes.Warning, False, Nothing)
                        End If
                    End If
                Else
                    ' An existing style is returned as it stands, and its settings are not
                    ' compared with "Standard".
                    RetVal = AcadTextStyleTable.Item(TextStyleName)
                End If
            End If
        End If
        createTextStyle = RetVal

        On Error GoTo 0
    End Function


#Region "changing textstyle ---------------------------------------------------------------------------------------------------------"
    '---------------------------------------------------------------------------------------------------------

    Public Shared Function setTextStyle(ByRef AttRefObj As AttributeReference, ByRef TextStyleID As ObjectId) As Boolean
        ' The setTextStyle overloads choose by entity type and leave all the work to
        ' AcadVersionSpecific.
        Return AcadVersionSpecific.setTextStyle(AttRefObj, TextStyleID)
    End Function

    Public Shared Function setTextStyle(ByRef TextObj As DBText, ByRef TextStyleID As ObjectId) As Boolean
        Return AcadVersionSpecific.setTextStyle(TextObj, TextStyleID)
    End Function

    Public Shared Function setTextStyle(ByRef MTextObj As MText, ByRef TextStyleID As ObjectId) As Boolean
        Return AcadVersionSpecific.setTextStyle(MTextObj, TextStyleID)
    End Function
#End Region '-------------------------------------------------------------------------------------------------------------------------

#Region "reading textstyle ------------------------------------------------------------------------------------------------------------"
    '-------------------------------------------------------------------------------------------------------------

    ' ---------------------------------------------------------------------------------------------- 
    ' get actual Textstyle-ID
    ' ref: http://www.theswamp.org/index.php?topic=39424.0;prev_next=prev
    ' for the different entities like MText or AttributeDefinition
    ' ---------------------------------------------------------------------------------------------- 

    Public Shared Function getTextStyleID(ByRef AttDefObj As AttributeDefinition) As ObjectId
        ' The getTextStyleID overloads choose by entity type and leave all the work to
        ' AcadVersionSpecific.
        Return AcadVersionSpecific.getTextStyleID(AttDefObj)
    End Function

    Public Shared Function getTextStyleID(ByRef AttRefObj As AttributeReference) As ObjectId
        Return AcadVersionSpecific.getTextStyleID(AttRefObj)
    End Function

    Public Shared Function getTextStyleID(ByRef MTextObj As MText) As ObjectId
        Return AcadVersionSpecific.getTextStyleID(MTextObj)
    End Function

    Public Shared Function getTextStyleID(ByRef TextObj As DBText) As ObjectId
        Return AcadVersionSpecific.getTextStyleID(TextObj)
    End Function

#End Region ' ------------------------------------------------------------------------------------------------------------

#End Region '===========================================================================================================

#End Region ' ==========================================================================================================

    '===========================================================================================
#Region "user interaction ============================================================================================"
    '===========================================================================================

#Region "get input for parameters and point coordinates ----------------------------------------------------------------------------------"

    ''' <summary>
    ''' Prompts with distance options, so the user can type a number or pick two points. RetVal is
    ''' written only on an OK result, and Esc or an empty reply leave it unchanged and return False.
    ''' </summary>
    Public Shared Function getDouble(ByRef AcadDocED As Editor, _
                                     ByVal MsgStr As String, _
                                     ByVal PreDefinedValue As Double, _
                                     ByVal allowZero As Boolean, _
                                     ByVal allowNegative As Boolean, _
                                     ByRef RetVal As Double) As Boolean

        Dim RetValBool As Boolean = False
        Dim pointPromptOptions1 As New PromptDistanceOptions(vbLf & MsgStr)
        ' A negative PreDefinedValue means no default. For example, -1 gives a prompt without a
        ' default, while 0 offers 0 as the default that Enter accepts.
        If PreDefinedValue >= 0 Then
            pointPromptOptions1.DefaultValue = PreDefinedValue
            pointPromptOptions1.UseDefaultValue = True
        Else
            pointPromptOptions1.UseDefaultValue = False
        End If
        ' These flags make the editor itself refuse negative or zero input, so the returned value
        ' already obeys them.
        pointPromptOptions1.AllowNegative = allowNegative
        pointPromptOptions1.AllowZero = allowZero
        ' request the input
        Dim generalPointResult As PromptDoubleResult = AcadDocED.GetDistance(pointPromptOptions1)
        ' exit if a selection was not made
        If (Not generalPointResult Is Nothing) AndAlso (generalPointResult.Status = PromptStatus.OK) Then
            ' extract the picked point 
            RetVal = generalPointResult.Value
            RetValBool = True
        End If

        getDouble = RetValBool

    End Function

    Public Shared Function getDistance(ByRef AcadDocED As Editor, _
                                       ByVal MsgStr As String, _
                                       ByVal PreDefinedValue As Double, _
                                       ByVal allowZero As Boolean, _
                                       ByVal allowNegative As Boolean, _
                                       ByRef RetVal As Double) As Boolean

        ' Only a second name for getDouble, with the same prompt, checks and result.
        Return getDouble(AcadDocED, MsgStr, PreDefinedValue, allowZero, allowNegative, RetVal)

    End Function


    ' extended code from
    ' https://forums.autodesk.com/autodesk/attachments/autodesk/155/127476/1/clsprompts.vb
    Public Shared Function getPoint(ByRef AcadDocED As Editor, _
                                    ByVal MsgStr As String, _
                                    ByRef RetPoint As Point3d) As Boolean

        ' Returns True only for a picked or typed point, which comes back in the coordinates the
        ' editor reports. Enter, Esc and any exception give False and leave RetPoint unchanged.
        getPoint = False

        Try

            ' The prompt text starts with a carriage return, so it replaces the current
            ' command-line text instead of starting a new line.
            Dim pointOptions1 As New PromptPointOptions(vbCr & MsgStr)
            ' Allow "Enter" for the null input.
            pointOptions1.AllowNone = True
            ' define what kind of result do we expect
            Dim generalPointResult As PromptPointResult = AcadDocED.GetPoint(pointOptions1)

            ' exit if selection was not made
            If (generalPointResult.Status = PromptStatus.OK) Then
                ' extract the picked point 
                RetPoint = generalPointResult.Value
                ' and process the result in the subsequent functions
                getPoint = True
            End If
        Catch Ex As System.Exception

        End Try

    End Function


    ' extended code from
    ' https://forums.autodesk.com/autodesk/attachments/autodesk/155/127476/1/clsprompts.vb
    Public Shared Function getPoint(ByRef AcadDocED As Editor, _
                                    ByVal MsgStr As String, _
                                    ByRef RetPoint As Point3d, _
                                    DragLineToPoint As Point3d) As Boolean

        ' Same contract as the other overload: True only for a point, with RetPoint left unchanged
        ' otherwise.
        getPoint = False

        Try

            Dim pointOptions1 As New PromptPointOptions(vbCr & MsgStr)
            ' Allow "Enter" for the null input.
            pointOptions1.AllowNone = True
            ' The editor draws a dashed rubber-band line from DragLineToPoint to the cursor while
            ' the user picks.
            pointOptions1.BasePoint = DragLineToPoint
            pointOptions1.UseBasePoint = True
            pointOptions1.UseDashedLine = True
            ' define what kind of result do we expect
            Dim generalPointResult As PromptPointResult = AcadDocED.GetPoint(pointOptions1)

            ' exit if selection was not made
            If (generalPointResult.Status = PromptStatus.OK) Then
                ' extract the picked point 
                RetPoint = generalPointResult.Value
                ' and process the result in the subsequent functions
                getPoint = True
            End If
        Catch Ex As System.Exception

        End Try

    End Function

#End Region ' ----------------------------------------------------------------------------------------------------------

#End Region '===========================================================================================================

End Class

End Namespace
