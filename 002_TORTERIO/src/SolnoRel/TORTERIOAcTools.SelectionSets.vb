' Collects AutoCAD entities by block name, layer, layout, extended-data application name, entity
' type or position, and returns them as ObjectIdCollection, SelectionSet or a single ObjectId.
' Most methods build a SelectionFilter from DXF group codes: 0 for entity type, 8 for layer, 410
' for layout and 1001 for registered application. The filter goes either to Editor.SelectAll for a
' silent search or to Editor.GetSelection/GetEntity for an interactive prompt. When objects must
' be opened, a method either reuses a caller's transaction and leaves it open, or starts its own
' and disposes it without committing. Failures mostly surface as Nothing, ObjectId.Null or an
' empty collection rather than as exceptions.
Imports System.Runtime.InteropServices

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports MPG = Autodesk.AutoCAD.DatabaseServices

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOStringTools


Namespace SolnoRel
Partial Public Class TORTERIOAcTools


    ''' <summary>
    ''' gibt alle Blockreferenzen in den Layouts einer Zeichnung zurück, deren Blockname und Layer zu den Suchmustern passen
    ''' </summary>
    ''' <returns>ObjectIdCollection mit den Blöcken; wenn leer, dann wurden keine Blöcke gefunden; Nothing bei Fehler</returns>
    Public Shared Function getDBObjIDCol_ByBlockNamesLayoutsOnly( _
                        ByRef acaddoc As Document, BlockName As String, LayerName As String) As ObjectIdCollection

        ' The collection is returned even when empty, so an empty result means no match, while
        ' Nothing from the outer Catch means the search itself failed.
        Dim ObjIDColl = New ObjectIdCollection
        Dim Trans As Transaction = Nothing
        ' An empty layer or block argument becomes the Like wildcard "*", which matches every
        ' layer or every block name.
        If LayerName = String.Empty Then LayerName = "*"
        If BlockName = String.Empty Then BlockName = "*"
        ' Several block patterns may be given comma-separated; "Door*,Window?" yields the patterns
        ' "Door*" and "Window?", and a reference is kept if any one of them matches.
        Dim searchblocknames = BlockName.Split(",".ToCharArray)
        Dim searchlayer As String = ""
        Try
            '==========================
            Trans = acaddoc.TransactionManager.StartTransaction
            '==========================
            Dim LayerOUTDICT As DBDictionary = CType(Trans.GetObject(acaddoc.Database.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
            ' Each entry is a Layout whose BlockTableRecordId points to the record holding that
            ' layout's entities, so walking every entry visits the contents of every layout in the
            ' dictionary.
            For Each ed As DBDictionaryEntry In LayerOUTDICT
                Dim lay = CType(Trans.GetObject(ed.Value, OpenMode.ForRead), Layout)
                searchlayer = searchlayer
                Dim br As BlockTableRecord = CType(Trans.GetObject(lay.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                For Each objID As ObjectId In br
                    ' Entities are only opened for read and the transaction is never committed,
                    ' only disposed in Finally, so the drawing is left unchanged.
                    Dim dbo As DBObject = Trans.GetObject(objID, OpenMode.ForRead)
                    If TypeOf dbo Is BlockReference Then
                        Dim bkr As BlockReference = CType(dbo, BlockReference)
                        Try
                            For Each block As String In searchblocknames
                                ' Both names and patterns are lower-cased, so matching does not
                                ' depend on case; for example, block "DOOR_01" on layer "A-Doors"
                                ' matches pattern "door*" with layer pattern "a-*".
                                If bkr.Name.ToLower Like block.ToLower AndAlso bkr.Layer.ToLower Like LayerName.ToLower Then
                                    ObjIDColl.Add(bkr.ObjectId)
                                    ' Stopping at the first matching pattern means a reference is
                                    ' added at most once, even when several patterns fit it.
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                            ' A failure on one reference is reported and the scan continues with
                            ' the next entity, so one unreadable block does not end the whole
                            ' search.
                            TORTERIOMessaging.MessageAdd2("Block in Layout: " & lay.LayoutName & " konnte nicht ausgewertet werden. Bitte führen Sie eine Zeichnungsprüfung durch", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                        End Try
                    End If
                Next
            Next
            ' Returning inside Try still runs Finally, which disposes the transaction.
            Return ObjIDColl
            '==============
        Catch ex As Exception
            '==============
            TORTERIOMessaging.MessageAdd2("Fehler beim suchen von Blöcken in Layouts", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
            ' Nothing marks a failed search, as distinct from the empty collection returned when
            ' there is no match.
            Return Nothing
        Finally
            If Trans IsNot Nothing Then
                Trans.Dispose()
                Trans = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Collects ids of block references whose name, as getBlockName returns it, equals or
    ''' Like-matches one of the given keys. Candidates come from an INSERT filter, optionally
    ''' narrowed to model space and one layer, and are taken either silently or from a user
    ''' selection. A caller's TrAct is used and left open; otherwise a local transaction is started
    ''' and disposed. Any failure returns whatever was collected so far, never Nothing.
    ''' </summary>
    Public Shared Function getSelectionSet_ByDynamicBlockNames(ByRef Editor As Editor,
                ByRef TrAct As Transaction, BlockNames As String, LayerName As String, ModelSpaceOnly As Boolean,
                SelectManual As Boolean, MsgText As String) As ObjectIdCollection


        Dim ResultColl As New ObjectIdCollection()
        Try
            'Selektion über Layer und Inserts einschränken
            'Filter für Layer und Blockreferenz definieren
            Dim typValues As New ResultBuffer()
            ' DXF code 0 with "INSERT" admits only block references, which the later cast to
            ' BlockReference depends on.
            typValues.Add(New TypedValue(DxfCode.Start, "INSERT"))
            If ModelSpaceOnly Then
                ' DXF code 410 with "Model" limits the search to model space; without it,
                ' references in every paper space layout are found as well.
                typValues.Add(New TypedValue(DxfCode.LayoutName, "Model"))
            End If
            If LayerName IsNot Nothing AndAlso LayerName.Trim.Length > 0 Then
                ' The layer goes into the filter unchanged, so AutoCAD's filter wildcards and
                ' comma lists apply to it, whereas block names are matched in code below.
                typValues.Add(New TypedValue(DxfCode.LayerName, LayerName))
            End If

            'Selection erzeugen und Objecte merken
            Dim filter = New SelectionFilter(typValues.AsArray)
            Dim selRes As PromptSelectionResult
            If Not SelectManual Then
                ' SelectAll takes everything in the drawing that passes the filter, without asking
                ' the user.
                selRes = Editor.SelectAll(filter)
            Else
                TORTERIOAcConn.AcSetFocus()
                Dim Options As New PromptSelectionOptions()
                If MsgText IsNot Nothing AndAlso MsgText.Length > 0 Then
                    ' Without a message, the prompt keeps AutoCAD's default selection text.
                    Options.MessageForAdding = MsgText
                End If

                selRes = Editor.GetSelection(Options, filter)
            End If

            ' A cancelled prompt, a non-OK status or an empty set skips all matching and leaves
            ' the collection empty.
            If selRes IsNot Nothing AndAlso selRes.Status = PromptStatus.OK AndAlso selRes.Value IsNot Nothing AndAlso selRes.Value.GetObjectIds.Length > 0 Then
                'DBTrans lokal machen, da für andere aufrufende Funktionen ungeeignet

                Dim DBTrans As Transaction = Nothing
                Try
                    ' A borrowed caller transaction is never disposed here; only a locally started
                    ' one is disposed in Finally. Neither is committed, since objects are only
                    ' read.
                    If TrAct Is Nothing Then
                        DBTrans = Editor.Document.Database.TransactionManager.StartTransaction
                    Else
                        DBTrans = TrAct
                    End If

                    'komma toleranter machen, sonst geht das ganze wieder auf dieselbe Enttäuschung als wäre z.B. ein Standletter falsch -> Selektionscut
                    Dim blockKeys As String() = BlockNames.Replace(",", ";").ToUpper.Split(";".ToCharArray)

                    'Mit selres.value.GetObjectIds gehen alle dynblocks durch
                    For Each item As ObjectId In selRes.Value.GetObjectIds

                        ' The direct cast relies on the INSERT filter having admitted only block
                        ' references.
                        Dim bt = CType(DBTrans.GetObject(item, OpenMode.ForRead), BlockReference)
                        Dim currblockname As String = getBlockName(DBTrans, bt, True).ToUpper

                        If Array.IndexOf(blockKeys, currblockname) > 0 Then
                            'Der aktuelle Blockname ist dabei
                            ResultColl.Add(item)
                        Else
                            'schauen, ob die Pattern passen -> dann einfügen
                            For Each currKey As String In blockKeys
                                ' Keys are trimmed, so blanks around separators are tolerated, and
                                ' empty keys from input such as "A,,B" or a trailing comma are
                                ' skipped.
                                If currKey.Trim.Length > 0 Then
                                    ' Keys without * or ? must equal the name exactly, so "DOOR"
                                    ' matches "DOOR" but not "DOOR2". A key holding only # or [ ]
                                    ' as special characters is therefore also compared literally
                                    ' rather than through Like.
                                    If currKey.IndexOfAny("*?".ToCharArray) < 0 Then
                                        'keine Wildcard -> auf Gleichheit prüfen
                                        If currblockname = currKey.Trim Then
                                            'Deckt sich näher als like
                                            ResultColl.Add(item)
                                            ' Leaving the key loop here keeps a reference from
                                            ' being added twice when several keys match it.
                                            Exit For
                                        End If
                                    Else
                                        If currblockname Like currKey.Trim Then
                                            'Pattern passt
                                            ResultColl.Add(item)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                Catch ex As Exception
                Finally
                    ' The guard keeps a caller-owned transaction open; disposing the uncommitted
                    ' local one leaves the drawing unchanged, because everything was opened for
                    ' read.
                    If TrAct Is Nothing AndAlso DBTrans IsNot Nothing Then
                        DBTrans.Dispose()
                        DBTrans = Nothing
                    End If
                End Try

            End If
        Catch ex As Exception
        End Try

        ' The result is always a collection, never Nothing, whether nothing matched or an
        ' exception was swallowed.
        Return ResultColl

    End Function


    ''' <summary>
    ''' Returns the set of entities carrying extended data registered under EEDAppName, taken from
    ''' model space only unless includePaperSpace is set, either silently or from a user pick. The
    ''' result is Nothing when nothing is found, the prompt is not OK, or an exception occurs.
    ''' </summary>
    Public Shared Function getSelectionSet_ByEEDAppName(ByRef AcadDocED As Editor, EEDAppName As String, SelectManual As Boolean, MsgText As String, Optional includePaperSpace As Boolean = False) As SelectionSet


        Dim ResultSel As SelectionSet = Nothing
        Try
            'Filter für den EED-Applikationsnamen bestimmen
            Dim typValues() As TypedValue = {New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppName)}
            'Wenn Papierraum nicht gewünscht dann einschränken
            If Not includePaperSpace Then
                ' ReDim Preserve grows the one-element array to two while keeping the application
                ' filter, so { app } becomes { app, LayoutName "Model" }.
                ReDim Preserve typValues(typValues.GetUpperBound(0) + 1)
                typValues(typValues.GetUpperBound(0)) = New TypedValue(DxfCode.LayoutName, "Model")
            End If

            Dim filter = New SelectionFilter(typValues)
            Dim selRes As PromptSelectionResult = Nothing

            'Grafikbereich und Kamera auf die Anwendung einstellen
            If SelectManual Then
                TORTERIOAcConn.AcSetFocus()
                Dim Options As New PromptSelectionOptions()
                If MsgText IsNot Nothing AndAlso MsgText.Length > 0 Then
                    Options.MessageForAdding = MsgText
                End If
                ' The user may pick freely, but only entities that pass the filter end up in the
                ' set.
                selRes = AcadDocED.GetSelection(Options, filter)
            Else
                selRes = AcadDocED.SelectAll(filter)
            End If

            If selRes IsNot Nothing AndAlso selRes.Status = PromptStatus.OK Then
                ' A set with zero ids is treated like no selection, so callers only need to test
                ' for Nothing.
                If selRes.Value.GetObjectIds.Length > 0 Then
                    ResultSel = selRes.Value
                End If
            End If

        Catch ex As Exception

        End Try

        Return ResultSel

    End Function

    ''' <summary>
    ''' A silent, model-space-only use of getSelectionSet_ByEEDAppName that hands back the ids as a
    ''' collection. It returns Nothing, not an empty collection, when no entity carries the
    ''' application's data.
    ''' </summary>
    Public Shared Function getSelectionObjIDs_ByEEDAppName(ByRef AcadDocED As Editor, EEDAppName As String) As ObjectIdCollection


        Dim ResultObjIDC As ObjectIdCollection = Nothing
        ' With SelectManual False, SelectAll is used and the empty message text is never shown.
        Dim Selset = getSelectionSet_ByEEDAppName(AcadDocED, EEDAppName, False, "", False)
        If Selset IsNot Nothing AndAlso Selset.GetObjectIds.Length > 0 Then
            ResultObjIDC = SelectionSet_to_ObjectIDCollection(Selset)
        End If

        Return ResultObjIDC

    End Function


    ''' <summary>
    ''' Ruft einen Manual Selectset auf, Grundlage für die anderen Varianten
    ''' </summary>
    ''' <returns>Selectset, sofern selektiert</returns>
    Public Shared Function getSelectionSet_byUser(ByRef Editor As Editor, _
                                    ByVal MsgTxt As String, _
                        Optional ByVal byLayerName As Boolean = False, _
                        Optional ByVal LayerName As String = "") As SelectionSet


        ' On Error Resume Next skips any failing statement, so the function returns Nothing or
        ' whatever was set instead of throwing, and AcSendCommandPrompt below is still reached.
        On Error Resume Next
        getSelectionSet_byUser = Nothing

        ' In layer mode, every model-space entity on one layer is selected. The layer comes from
        ' LayerName or, when that is empty, from an entity the user picks.
        If byLayerName Then
            Dim layname As String = ""
            If LayerName.Length > 0 Then
                layname = LayerName
            Else
                Dim Trans41 As Transaction = Nothing
                Dim DBTrans As Autodesk.AutoCAD.DatabaseServices.TransactionManager = Editor.Document.Database.TransactionManager
                ' A new transaction is started only when none is active. DBTrans here is the
                ' transaction manager, whose GetObject works through the current top transaction,
                ' so a caller's open transaction is reused and left alone.
                Dim transactionRunning As Boolean = DBTrans.NumberOfActiveTransactions > 0
                If Not transactionRunning Then
                    Trans41 = DBTrans.StartTransaction
                End If
                ' The pick prompt repeats until an entity is picked or the user cancels; any other
                ' status asks again.
                Do
                    Dim PIEO As New PromptEntityOptions(vbCrLf & MsgTxt)
                    Dim entres As PromptEntityResult
                    entres = Editor.GetEntity(PIEO)
                    If entres.Status = PromptStatus.OK Then
                        ' Setting forceOpenOnLockedLayer lets a pick on a locked layer still yield
                        ' its layer name.
                        layname = CType(DBTrans.GetObject(entres.ObjectId, OpenMode.ForRead, False, True), Entity).Layer
                        Exit Do
                    ElseIf entres.Status = PromptStatus.Cancel Then
                        Exit Do
                    End If
                Loop
                If Not transactionRunning Then
                    ' The local transaction only read data, so it is aborted rather than
                    ' committed.
                    Trans41.Abort()
                    Trans41.Dispose()
                    Trans41 = Nothing
                End If
            End If

            ' After a cancelled pick, layname stays empty, no search runs and the result remains
            ' Nothing.
            If layname.Length > 0 Then
                Dim AValues() As TypedValue = {New TypedValue(DxfCode.LayoutName, "Model"), _
                                               New TypedValue(DxfCode.LayerName, layname)}
                Dim FilterList As New SelectionFilter(AValues)
                Dim SRes As PromptSelectionResult
                ' All model-space entities on that layer are taken without further prompting.
                SRes = Editor.SelectAll(FilterList)
                If SRes.Status = PromptStatus.OK Then
                    getSelectionSet_byUser = SRes.Value
                End If
            End If
        Else
            ' Even the manual selection is limited to model space by the DXF 410 filter.
            Dim AValues() As TypedValue = {New TypedValue(DxfCode.LayoutName, "Model")}
            Dim FilterList As New SelectionFilter(AValues)
            Dim Options As New PromptSelectionOptions
            Options.MessageForAdding = MsgTxt
            ' With AllowDuplicates False, an entity picked twice appears only once in the set.
            Options.AllowDuplicates = False
            Dim SRes As PromptSelectionResult
            SRes = Editor.GetSelection(Options, FilterList)
            If SRes.Status = PromptStatus.OK Then
                getSelectionSet_byUser = SRes.Value
            End If
        End If
        ' This runs after both branches, whether or not a set was obtained.
        TORTERIOAcConn.AcSendCommandPrompt()
        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Ruft einen Manual Selectset auf, Grundlage für die anderen Varianten
    ''' </summary>
    ''' <returns>ObjCollection, sofern selektiert</returns>
    Public Shared Function getSelectionSet_byUser_asIDs(ByRef Editor As Editor, _
                                    ByVal MsgTxt As String, _
                        Optional ByVal byLayerName As Boolean = False, _
                        Optional ByVal LayerName As String = "") As ObjectIdCollection


        ' Follows getSelectionSet_byUser, but copies the ids into a new ObjectIdCollection and
        ' returns Nothing when no set was obtained.
        On Error Resume Next
        getSelectionSet_byUser_asIDs = Nothing

        Dim SSet As SelectionSet = Nothing
        If byLayerName Then
            Dim layname As String = ""
            If LayerName.Length > 0 Then
                layname = LayerName
            Else
                ' Unlike getSelectionSet_byUser, there is no check for an active transaction here;
                ' a new one is always started, nested in any outer one, and aborted after the
                ' layer is read.
                Dim DBTrans As Transaction = Editor.Document.Database.TransactionManager.StartTransaction
                Do
                    Dim PIEO As New PromptEntityOptions(vbCrLf & MsgTxt)
                    Dim entres As PromptEntityResult
                    entres = Editor.GetEntity(PIEO)
                    If entres.Status = PromptStatus.OK Then
                        layname = CType(DBTrans.GetObject(entres.ObjectId, OpenMode.ForRead, False, True), Entity).Layer
                        Exit Do
                    ElseIf entres.Status = PromptStatus.Cancel Then
                        Exit Do
                    End If
                Loop
                If DBTrans IsNot Nothing Then
                    DBTrans.Abort()
                    DBTrans.Dispose()
                    DBTrans = Nothing
                End If

            End If

            If layname.Length > 0 Then
                Dim AValues() As TypedValue = {New TypedValue(DxfCode.LayoutName, "Model"), _
                                               New TypedValue(DxfCode.LayerName, layname)}
                Dim FilterList As New SelectionFilter(AValues)
                Dim SRes As PromptSelectionResult
                SRes = Editor.SelectAll(FilterList)
                If SRes.Status = PromptStatus.OK Then
                    SSet = SRes.Value
                End If
            End If

        Else

            Dim AValues() As TypedValue = {New TypedValue(DxfCode.LayoutName, "Model")}
            Dim FilterList As New SelectionFilter(AValues)
            Dim Options As New PromptSelectionOptions
            Options.MessageForAdding = MsgTxt
            Options.AllowDuplicates = False
            Dim SRes As PromptSelectionResult
            SRes = Editor.GetSelection(Options, FilterList)
            If SRes.Status = PromptStatus.OK Then
                SSet = SRes.Value
            End If
        End If
        If SSet IsNot Nothing Then
            ' The ids are copied, so the returned collection does not depend on the SelectionSet
            ' object.
            getSelectionSet_byUser_asIDs = New ObjectIdCollection(SSet.GetObjectIds())
        End If
        TORTERIOAcConn.AcSendCommandPrompt()
        On Error GoTo 0

    End Function


    ''' <summary>
    ''' versucht an einer gegebenen Stelle (3D) ein beliebiges Element zu finden; dies basiert auf einer Fangbox
    ''' mit der Toleranz in jede Richtung.
    ''' </summary>
    Public Shared Function getSelectionSet_atPoint(ByRef Editor As Editor, ByVal Pnt As Point3d, Tolerance As Double) As ObjectIdCollection

        ' The empty collection stays the result when nothing is crossed or an exception occurs.
        getSelectionSet_atPoint = New ObjectIdCollection
        Try
            ' The corners span a cube with edge 2×Tolerance centred on Pnt; Pnt (10,5,0) with
            ' Tolerance 0.5 gives (9.5,4.5,-0.5) and (10.5,5.5,0.5).
            Dim pt1 As New Point3d(Pnt.X - Tolerance, Pnt.Y - Tolerance, Pnt.Z - Tolerance)
            Dim pt2 As New Point3d(Pnt.X + Tolerance, Pnt.Y + Tolerance, Pnt.Z + Tolerance)

            ' The current UCS counts as the WCS only if its origin is the world origin and its X,
            ' Y and Z axes each have component 1.0 along the matching world axis. Failing any one
            ' test switches to coordinate translation.
            Dim UsesWCS As Boolean = True
            ' does the current UCS == WCS?  
            If UsesWCS AndAlso _
                Not Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Origin.Equals(Point3d.Origin) Then
                UsesWCS = False
            End If
            If UsesWCS AndAlso Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Xaxis.X <> 1.0 Then
                UsesWCS = False
            End If
            If UsesWCS AndAlso Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Yaxis.Y <> 1.0 Then
                UsesWCS = False
            End If
            If UsesWCS AndAlso Editor.CurrentUserCoordinateSystem.CoordinateSystem3d.Zaxis.Z <> 1.0 Then
                UsesWCS = False
            End If

            If Not UsesWCS Then
                ' if we do not use the WCS, we translate  
                Dim ThisDrawing As IAcadDocument = AcadVersionSpecific.getAcadDocCOM(Editor.Document, True)
                ' Editor selection methods take UCS points, so the world corners are converted
                ' from acWorld to acUCS through the COM Utility object. The returned Double array
                ' feeds the Point3d constructor.
                pt1 = New Point3d(CType(ThisDrawing.Utility.TranslateCoordinates(pt1.ToArray(), AcCoordinateSystem.acWorld, AcCoordinateSystem.acUCS, 0, Type.Missing), Double()))
                pt2 = New Point3d(CType(ThisDrawing.Utility.TranslateCoordinates(pt2.ToArray(), AcCoordinateSystem.acWorld, AcCoordinateSystem.acUCS, 0, Type.Missing), Double()))

            End If

            'auch ein Rechteck
            Dim res = Editor.SelectCrossingWindow(pt1, pt2)
            ' The crossing window selects everything inside or touching the box; only an OK status
            ' replaces the empty collection.
            If res.Status = PromptStatus.OK Then
                Dim SelSet = res.Value
                getSelectionSet_atPoint = SelectionSet_to_ObjectIDCollection(SelSet)
            End If

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Returns entities in the named layout, optionally narrowed by DXF entity name and layer,
    ''' taken silently or from a user selection. The result is Nothing when the status is not OK or
    ''' an exception occurs.
    ''' </summary>
    Public Shared Function getSelectionSet_ByObjectTypeLayout(ByRef Editor As Editor,
            ObjectName As String, LayerName As String, LayoutName As String, SelectManual As Boolean, MsgText As String) As SelectionSet


        Dim ResultSel As SelectionSet = Nothing
        Try
            'Selektion über Layer und Inserts einschränken
            'Filter für Layer und Blockreferenz definieren
            Dim typValues As New ResultBuffer()
            ' The layout name is always part of the filter, such as "Model" for model space or a
            ' paper space layout name, so every search is confined to that layout.
            typValues.Add(New TypedValue(DxfCode.LayoutName, LayoutName))
            If ObjectName IsNot Nothing AndAlso ObjectName.Trim.Length > 0 Then
                ' DXF code 0 expects DXF entity names such as "LWPOLYLINE" or "LINE,ARC", not .NET
                ' class names.
                typValues.Add(New TypedValue(DxfCode.Start, ObjectName))
            End If
            If LayerName IsNot Nothing AndAlso LayerName.Trim.Length > 0 Then
                typValues.Add(New TypedValue(DxfCode.LayerName, LayerName))
            End If


            Dim Options As New PromptSelectionOptions()
            If MsgText IsNot Nothing AndAlso MsgText.Length > 0 Then
                Options.MessageForAdding = MsgText
            End If


            'Filter erzeugen (nur falls auch etwas im typValues enthalten ist)
            Dim selRes As PromptSelectionResult = Nothing
            If typValues.AsArray.GetLength(0) > 0 Then
                Dim filter = New SelectionFilter(typValues.AsArray)

                'Selection erzeugen und Objecte merken
                If Not SelectManual Then
                    selRes = Editor.SelectAll(filter)
                Else
                    ' The prompt options, including the optional message, apply only to
                    ' GetSelection; SelectAll does not take them.
                    selRes = Editor.GetSelection(Options, filter)
                End If
            Else
                'kein Filter definiert -> kein Filter wird erzeugt
                '-> alles selektieren, wonach auch immer gefragt wurde
                If Not SelectManual Then
                    selRes = Editor.SelectAll()
                Else
                    selRes = Editor.GetSelection(Options)
                End If
            End If


            If selRes IsNot Nothing AndAlso selRes.Status = PromptStatus.OK Then
                ResultSel = selRes.Value
            End If

        Catch ex As Exception

        End Try

        Return ResultSel

    End Function


    ''' <summary>
    ''' Selects what lies inside or crosses the rectangle between Pnt1 and Pnt2, optionally limited
    ''' to model space and one layer. The result is Nothing when the status is not OK or an
    ''' exception occurs.
    ''' </summary>
    Public Shared Function getSelectionSet_WindowCrossing(ByRef AcadEditor As Editor, LayerName As String, ModelSpaceOnly As Boolean, Pnt1 As Point3d, Pnt2 As Point3d) As SelectionSet

        Dim ResultSel As SelectionSet = Nothing
        Try
            Dim selRes As PromptSelectionResult

            Dim typValues As New ResultBuffer()
            If ModelSpaceOnly Then
                typValues.Add(New TypedValue(DxfCode.LayoutName, "Model"))
            End If
            If LayerName IsNot Nothing AndAlso LayerName.Trim.Length > 0 Then
                typValues.Add(New TypedValue(DxfCode.LayerName, LayerName))
            End If

            'Selection erzeugen und Objecte merken
            Dim Options As New PromptSelectionOptions()
            ' With neither restriction, the buffer is empty and the unfiltered overload is used,
            ' so no SelectionFilter is built from zero values.
            If typValues.AsArray.GetLength(0) > 0 Then
                Dim filter = New SelectionFilter(typValues.AsArray)
                ' Pnt1 and Pnt2 are taken as UCS points as given; unlike getSelectionSet_atPoint,
                ' no world-to-UCS translation is done here.
                selRes = AcadEditor.SelectCrossingWindow(Pnt1, Pnt2, filter)
            Else
                selRes = AcadEditor.SelectCrossingWindow(Pnt1, Pnt2)
            End If


            If selRes IsNot Nothing Then
                If selRes.Status = PromptStatus.OK Then
                    ResultSel = selRes.Value
                End If
            End If

        Catch ex As Exception

        End Try

        Return ResultSel

    End Function


    ''' <summary>
    ''' lässt den Benutzer ein einzelnes Element wählen und prüft, ob es dem gewünschten Typ entspricht
    ''' </summary>
    ''' <param name="TrAct">die aktuelle Transaktion; wenn leer, dann wird eine eigene Transaktion gestartet</param>
    ''' <param name="AcadDoc">Document der Zeichnung</param>
    ''' <param name="MsgText">Auffordernder Text bei Selektion</param>
    ''' <param name="TypeString">Zieltyp (Klassenname, voller Klassenname oder Objektname-Muster)</param>
    ''' <returns>ObjectId des gewählten Elements; ObjectId.Null bei Abbruch</returns>
    Public Shared Function selectSingle_byGeomName_asID(ByRef TrAct As Transaction,
                    ByRef AcadDoc As Document, MsgText As String, TypeString As String) As ObjectId

        ' On Error Resume Next keeps errors from escaping; a failing statement is skipped, and the
        ' result stays ObjectId.Null unless a matching entity was accepted.
        On Error Resume Next
        selectSingle_byGeomName_asID = ObjectId.Null

        'die aktuelle Transaktion
        Dim DBTrans As Transaction = Nothing
        ' A locally started transaction is disposed at the end, while a caller's TrAct is reused
        ' and left open.
        If TrAct Is Nothing Then
            DBTrans = AcadDoc.Database.TransactionManager.StartTransaction  'Nur sinnvoll wenn oben abgelegt!
        Else
            DBTrans = TrAct
        End If

        ' The loop ends only on a pick of the right type or on a prompt status other than OK; a
        ' wrong type prints a message and prompts again.
        Do
            'Falls die Applikation den Focus verloren hat:
            TORTERIOAcConn.AcSetFocus()

            'die Daten selektieren
            Dim Options As New PromptEntityOptions(vbCrLf & MsgText)
            ' Entities on locked layers may be picked, since they are only read.
            Options.AllowObjectOnLockedLayer = True
            Dim res As PromptEntityResult = AcadDoc.Editor.GetEntity(Options)
            If res.Status = PromptStatus.OK Then
                'die Nummer des  Objektes lesen
                Dim AcadObj As DBObject = DBTrans.GetObject(res.ObjectId, OpenMode.ForRead)
                ' TypeString matches in three ways. It can be the class name, as in "Line", or the
                ' full name, as in "Autodesk.AutoCAD.DatabaseServices.Line", and both of these
                ' compare case-sensitively. It can also be a Like pattern on the upper-cased COM
                ' ObjectName, so "ACDB*LINE" matches both "AcDbLine" and "AcDbPolyline".
                If AcadObj IsNot Nothing AndAlso _
                        (AcadObj.GetType().Name = TypeString OrElse AcadObj.GetType().FullName = TypeString OrElse _
                          CType(AcadObj.AcadObject, IAcadEntity).ObjectName.ToUpper Like TypeString.ToUpper) Then
                    selectSingle_byGeomName_asID = AcadObj.ObjectId
                    Exit Do
                Else
                    ' The hint shows only the text after the last dot:
                    ' "Autodesk.AutoCAD.DatabaseServices.Line" gives "Line", while a name without
                    ' a dot gives LastIndexOf −1, plus 1 = 0, so the whole string is shown.
                    TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)", True, False, True)
                    selectSingle_byGeomName_asID = ObjectId.Null
                End If
            Else
                ' Escape or any other non-OK status ends the loop with ObjectId.Null.
                selectSingle_byGeomName_asID = ObjectId.Null
                Exit Do
            End If
        Loop

        ' The local transaction is disposed uncommitted; the object was only read, and the
        ' returned id can still be opened in another transaction.
        If TrAct Is Nothing AndAlso DBTrans IsNot Nothing Then
            DBTrans.Dispose()
            DBTrans = Nothing
        End If
        On Error GoTo 0

    End Function


End Class
End Namespace
