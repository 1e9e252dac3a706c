Option Strict Off
Option Explicit On
Imports TORTERIO.SolnoRel
Imports TORTERIO.SolnoRel.ACADCommon
''' <summary>
''' All members except Main_ScaleSelSet and the constructor are Shared, so callers work on the class
''' itself and the saved state in the shared fields is common to every call.
''' </summary>
Public Class Application


    ''' <summary>
    ''' Active layer saved by Main_BeforeCommand, then restored and reset to Nothing by
    ''' Main_AfterCommand.
    ''' </summary>
    Private Shared mOldLayer As Autodesk.AutoCAD.Interop.Common.AcadLayer
    ''' <summary>
    ''' System variable values captured by Main_BeforeCommand so that Main_AfterCommand can put them
    ''' back; they only hold meaningful values after a Main_BeforeCommand call.
    ''' </summary>
    Private Shared ACADVarFILEDIA, ACADVarCMDDIA, ACADVarPDMode As Short
    ''' <summary>
    ''' Layer of the point entity that marks a frame's base point: CreateDefByBlock puts the point
    ''' there, Main_GetRahmenInsertionPoint looks it up, and Main_SortSelSet drops everything on
    ''' this layer from the export.
    ''' </summary>
    Private Const ConfigLayerInsPoint As String = "TORTERIO_BLDEF_InsPoint"
    ''' <summary>
    ''' Name of the frame block that CreateDefByBlock inserts and Main_ExportAll selects by.
    ''' </summary>
    Private Const RahmenBlockName As String = "TORTERIO_BLDEFRahmen"
    Private Const RahmenBlockLayer As String = "TORTERIO_BLDEF_Rahmen"
    Private Const overwrite As Boolean = True
    ''' <summary>
    ''' When 1, GetRahmenAtts replaces BlScale by its reciprocal before Main_WriteBlock rescales the
    ''' copies by 1 / BlScale.
    ''' </summary>
    Public Shared BlScaleMode As Short
    ''' <summary>
    ''' Only the value 1 makes Main_WriteBlock call PreviewAndProperties.
    ''' </summary>
    Public Shared OMVProperties As Short
    ''' <summary>
    ''' Main_WriteBlock converts only the first character of the trimmed text into the insert-units
    ''' code; empty text yields -1.
    ''' </summary>
    Public Shared FileUnitsStr As String

    ''' <summary>
    ''' Each access reads the current AutoCAD application through the COM object exposed by the
    ''' managed API.
    ''' </summary>
    Public Shared ReadOnly Property AcadApp() As Autodesk.AutoCAD.Interop.AcadApplication
        Get
            AcadApp = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
        End Get

    End Property
    ''' <summary>
    ''' Reads the active document again on every access, so a document switch between calls changes
    ''' which drawing the other members act on.
    ''' </summary>
    Public Shared ReadOnly Property AcadDoc() As Autodesk.AutoCAD.Interop.AcadDocument
        Get

            AcadDoc = AcadApp.ActiveDocument

        End Get

    End Property
    ''' <summary>
    ''' Opens an undo group and saves the active layer and three system variables. It then turns off
    ''' FILEDIA and CMDDIA so that the EXPORT command sent later reads its file name from the
    ''' command line instead of a dialog. It must be paired with Main_AfterCommand, which closes the
    ''' undo group.
    ''' </summary>
    Public Shared Sub Main_BeforeCommand()

        AcadDoc.StartUndoMark()
        ' The undo mark is set before error trapping starts; after that, a failing read or write
        ' is skipped and leaves the matching field at its previous value.
        On Error Resume Next
        mOldLayer = AcadDoc.ActiveLayer
        ACADVarFILEDIA = AcadDoc.GetVariable("FILEDIA")
        ACADVarCMDDIA = AcadDoc.GetVariable("CMDDIA")
        ' PDMODE is only saved here, not changed, so Main_AfterCommand resets whatever value the
        ' commands in between leave behind.
        ACADVarPDMode = AcadDoc.GetVariable("PDMODE")

        AcadDoc.SetVariable("FILEDIA", 0)
        AcadDoc.SetVariable("CMDDIA", 0)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Reverses Main_BeforeCommand: restores the layer and the system variables, closes the undo
    ''' group so the whole run undoes as one step, and clears the saved layer.
    ''' </summary>
    Public Shared Sub Main_AfterCommand()
        On Error Resume Next
        ' The layer is only restored when Main_BeforeCommand managed to capture one.
        If Not mOldLayer Is Nothing Then
            AcadDoc.ActiveLayer = mOldLayer
        End If

        AcadDoc.SetVariable("FILEDIA", ACADVarFILEDIA)
        AcadDoc.SetVariable("CMDDIA", ACADVarCMDDIA)
        AcadDoc.SetVariable("PDMODE", ACADVarPDMode)

        AcadDoc.EndUndoMark()
        mOldLayer = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    '''     erzeugt einen Rahmenblock um einen beliebigen Block
    ''' </summary>
    ''' <param name="BlGroup">Export-Gruppe</param>
    ''' <param name="BlScaleToPlanscale">Skalieren auf Planmassstab ?</param>
    ''' <param name="BlOutputAscii">Als Ascii exportieren ?</param>
    ''' <param name="BlRefCOM">Blockreferenz</param>
    ''' <param name="BlRahmenInsPnt">neue Einfuegeposition des Rahmenblocks</param>
    ''' <remarks></remarks>
    Public Shared Function CreateDefByBlock(ByVal BlGroup As String,
                                     ByVal BlScaleToPlanscale As Short,
                                     ByVal BlOutputAscii As Short,
                                     ByRef BlRefCOM As Autodesk.AutoCAD.Interop.Common.AcadBlockReference,
                                     ByVal BlRahmenInsPnt As Autodesk.AutoCAD.Geometry.Point3d)

        Dim objEnt As Object = Nothing
        Dim objBlRahmen As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
        Dim InsPnt() As Double
        Dim BlScale As Double = 1.0#

        On Error Resume Next

        Dim BlInsPnt As Autodesk.AutoCAD.Interop.Common.AcadPoint
        Dim objBlEnts As Autodesk.AutoCAD.Interop.Common.AcadEntity
        Dim Pnt1() As Double
        Dim Pnt2() As Double

        ' With no block reference passed in, the user picks blocks interactively and the loop
        ' repeats until a pick or a point prompt is cancelled; with one passed in, the loop body
        ' runs once and uses BlRahmenInsPnt.
        Dim Manuell As Boolean = (BlRefCOM Is Nothing)

        Do

            objEnt = BlRefCOM
            objBlRahmen = Nothing
            Dim RahmenInsPnt As Object = Nothing

            ' BlRef selektieren
            If Manuell Then
                ' GetEntity fills objEnt; on a cancelled or empty pick the error is swallowed and
                ' objEnt stays Nothing, which ends the loop below.
                AcadDoc.Utility.GetEntity(objEnt, RahmenInsPnt, "Block zeigen: ")
            End If

            If objEnt Is Nothing Then
                AcadDoc.Utility.Prompt(vbNewLine & "Kein Block gezeigt")
                Exit Do
            ElseIf Not TypeOf (objEnt) Is Autodesk.AutoCAD.Interop.Common.AcadBlockReference Then
                AcadDoc.Utility.Prompt(vbNewLine & "Kein Block gezeigt")
                Exit Do
            End If
            ' Clears earlier errors so that the Err.Number test after GetPoint reflects only that
            ' call.
            Err.Clear()
            If Manuell Then
                'Einfuegepunkt Rahmenblock abfragen und dorthin neuen Rahmenblock einfuegen
                RahmenInsPnt = AcadApp.ActiveDocument.Utility.GetPoint(, "Einfuegepunkt fuer Rahmenblock: ")
                ' A cancelled point prompt raises an error that is swallowed here and caught by
                ' the test below.
                InsPnt = TryCast(RahmenInsPnt, Double())
                If Err.Number <> 0 Then
                    AcadDoc.Utility.Prompt(vbNewLine & "Kein Punkt fuer neuen Rahmenblock angegeben")
                    Exit Do
                End If
            Else
                ' Automatic mode ignores the Z of the given point and places the frame at Z = 0.
                InsPnt = New Double() _
                                {BlRahmenInsPnt.X,
                                 BlRahmenInsPnt.Y,
                                 0#}

            End If

            ' The frame goes in at unit scale with no rotation, so its 20 by 20 extent matches the
            ' +10 centre offset below and the selection window of Main_GetRahmenEntities.
            objBlRahmen = AcadDoc.ModelSpace.InsertBlock(InsPnt,
                                                         RahmenBlockName,
                                                         1.0#,
                                                         1.0#,
                                                         1.0#,
                                                         0.0#)
            If objBlRahmen Is Nothing Then
                AcadDoc.Utility.Prompt(vbNewLine & "Kein Rahmenblock einfuegbar")
                Exit Do
            End If

            ' The frame reference goes on its own layer, apart from the contents that are later
            ' exported.
            objBlRahmen.Layer = RahmenBlockLayer

            'Block-Attribute setzen
            Att_SetValue(objBlRahmen, "BLNAME", CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Name)
            Att_SetValue(objBlRahmen, "BLSCALETOPLANSCALE", CStr(BlScaleToPlanscale))
            Att_SetValue(objBlRahmen, "BLOUTPUTASCII", CStr(BlOutputAscii))
            Att_SetValue(objBlRahmen, "BLGROUP", BlGroup)


            'Einfuegepunkt in die Rahmenmitte verschieben
            InsPnt(0) = InsPnt(0) + 10.0#
            ' Example: a frame inserted at (100, 50) gets its contents and marker point at (110,
            ' 60), the centre of the 20 by 20 frame.
            InsPnt(1) = InsPnt(1) + 10.0#
            InsPnt(2) = 0

            'Blockreferenz in den Rahmen verschieben
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).InsertionPoint = InsPnt
            ' The block reference is moved to layer 0 (CStr(0) is the text "0") before it is
            ' exploded.
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Layer = CStr(0)


            'neuen Punkt als Blockbasis einfügen
            BlInsPnt = AcadDoc.ModelSpace.AddPoint(InsPnt)
            If BlInsPnt Is Nothing Then
                AcadDoc.Utility.Prompt(vbNewLine & "Kein Punkt (BlockBasis) einfuegbar")
                Exit Do
            End If

            BlInsPnt.Layer = ConfigLayerInsPoint

            'BlockAttribute auslesen und sortieren, sichtbare und unsichtbare Attribute jeweils nach Y-Wert sortieren
            Dim SortedListAtt As New Generic.SortedList(Of Double, String)
            Dim SortedListUnsichtbarAtt As New Generic.SortedList(Of Double, String)
            ' Walks the block definition rather than the reference, so the attribute definitions
            ' are read with their definition coordinates; all other entities are passed over.
            For Each objBlEnts In AcadDoc.Blocks.Item(CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Name)
                If objBlEnts.ObjectName = "AcDbAttributeDefinition" Then
                    With CType(objBlEnts, Autodesk.AutoCAD.Interop.Common.AcadAttribute)

                        'Sortierschluessel ist der negative Y-Wert des Ausrichtungspunkts
                        Dim sy As Double = -1 * .TextAlignmentPoint(1)

                        'ohne gesetzten Ausrichtungspunkt den Einfuegepunkt verwenden
                        If (.TextAlignmentPoint(0) = 0.0# AndAlso .TextAlignmentPoint(1) = 0.0#) Then
                            sy = -1 * .InsertionPoint(1)
                        End If

                        ' SortedList orders keys ascending, so the negated Y puts the highest
                        ' attribute first: tags at Y = 5 and Y = 2 get keys -5 and -2 and come out
                        ' top to bottom. A second tag at Y = 5 gets the key -5.0001 and therefore
                        ' sorts ahead of the first one.
                        If .Invisible Then

                            'unsichtbare Attribute nach Y-Wert sortieren
                            Do While SortedListUnsichtbarAtt.ContainsKey(sy)
                                'Key already exists, decrement the key by 0.0001 until it is unique
                                sy -= 0.0001
                            Loop

                            SortedListUnsichtbarAtt.Add(sy, .TagString)
                        Else
                            'sichtbare Attribute nach Y-Wert sortieren

                            Do While SortedListAtt.ContainsKey(sy)
                                'Key already exists, decrement the key by 0.0001 until it is unique
                                sy -= 0.0001
                            Loop

                            SortedListAtt.Add(sy, .TagString)
                        End If

                    End With
                End If
            Next

            'Sortierung zusammensetzen, zuerst sichtbare Attribute, danach die unsichtbaren
            Dim BlAttSortStr As String = ""
            ' Each tag is followed by two empty brace groups, for example "NAME{}{};TYPE{}{}",
            ' which is the form that Main_WriteBlockCfgFile and Main_SortSelSet split on ";" and
            ' "{".
            For Each NxtBlAtt As String In SortedListAtt.Values
                BlAttSortStr = BlAttSortStr & NxtBlAtt & "{}{};"
            Next

            'jetzt unsichtbare dranhängen
            For Each NxtBlAtt As String In SortedListUnsichtbarAtt.Values
                BlAttSortStr = BlAttSortStr & NxtBlAtt & "{}{};"
            Next

            If Len(BlAttSortStr) > 0 Then
                ' Drops the trailing semicolon; with no attribute definitions the string stays
                ' empty.
                BlAttSortStr = Left(BlAttSortStr, Len(BlAttSortStr) - 1)
            End If

            'jetzt das sortierte Ergebnis in den Rahmenblock schreiben
            Att_SetValue(objBlRahmen, "BLATTSORT", BlAttSortStr)
            ' Clears errors from the attribute steps so that the check after Explode sees only an
            ' Explode failure.
            Err.Clear()

            ' The scale is reset to 1 before exploding so that the exploded entities come out at
            ' the definition's own size, which the fitting below starts from.
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).XScaleFactor = 1
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).YScaleFactor = 1
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).ZScaleFactor = 1
            Dim AcadExplodedBlockEnts As Object = CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Explode()
            If Err.Number <> 0 OrElse AcadExplodedBlockEnts Is Nothing Then
                AcadDoc.Utility.Prompt(vbNewLine & "Block ist nicht explodierbar")
                Exit Do
            End If

            ' Explode returns a plain object array; it is copied into a typed entity array with
            ' the same bounds for GetExtents and ScaleEnts.
            Dim AcadExplodedBlockComEnts(CType(AcadExplodedBlockEnts, Object()).GetUpperBound(0)) As Autodesk.AutoCAD.Interop.Common.AcadEntity


            Dim nBlEnt As Integer
            For nBlEnt = LBound(AcadExplodedBlockEnts) To UBound(AcadExplodedBlockEnts)
                AcadExplodedBlockComEnts(nBlEnt) = AcadExplodedBlockEnts(nBlEnt)
            Next

            ' The original reference is deleted, leaving only its exploded entities inside the
            ' frame.
            CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Delete()
            objEnt = Nothing

            ' The loops below treat Pnt1 as the lower-left corner and Pnt2 as the upper-right
            ' corner of the entities' extents.
            GetExtents(AcadExplodedBlockComEnts, Pnt1, Pnt2)
            BlScale = 1.0#
            ' Halves the entities about the frame centre until they lie within 9.9 of it, a 0.1
            ' margin inside the 10 half-width, and doubles BlScale on each pass. Example: content
            ' 50 wide and centred on the frame has a half-width of 25; two halvings bring it to
            ' 6.25, so BlScale ends at 4.
            Do While Pnt1(0) < (InsPnt(0) - 9.9) Or Pnt1(1) < (InsPnt(1) - 9.9) Or
                        Pnt2(0) > (InsPnt(0) + 9.9) Or Pnt2(1) > (InsPnt(1) + 9.9)
                BlScale = BlScale * 2.0#
                ScaleEnts(AcadExplodedBlockComEnts, InsPnt, 0.5)
                GetExtents(AcadExplodedBlockComEnts, Pnt1, Pnt2)
            Loop

            ' Doubles small content about the centre while all four sides stay inside 4.9, and
            ' halves BlScale on each pass. Content with a half-width of 2 grows to 4 and then to
            ' 8, ending with BlScale 0.25; the 6.25 from the example above skips this loop.
            Do While Pnt1(0) > (InsPnt(0) - 4.9) And Pnt1(1) > (InsPnt(1) - 4.9) And
                        Pnt2(0) < (InsPnt(0) + 4.9) And Pnt2(1) < (InsPnt(1) + 4.9)
                Debug.Print(BlScale.ToString())
                BlScale = BlScale * 0.5
                ScaleEnts(AcadExplodedBlockComEnts, InsPnt, 2.0#)
                GetExtents(AcadExplodedBlockComEnts, Pnt1, Pnt2)
            Loop

            ' The scale is written with a decimal comma; GetRahmenAtts turns the comma back into a
            ' dot before Val reads it.
            Att_SetValue(objBlRahmen, "BLSCALE", Replace(CStr(BlScale), ".", ","))

            If Not Manuell Then
                'beim automatisch Erzeugen des Rahmenblocks nur einmal durchführen
                Exit Do
            End If

        Loop

        On Error GoTo 0
        ' The function returns Nothing in every case; its results are the objects it leaves in the
        ' drawing.
        CreateDefByBlock = Nothing

    End Function

    ''' <summary>
    ''' exportiert alle Block mit Definitions Rahmen in das angegebene Verzeichnis
    ''' </summary>
    ''' <param name="ExportDirName">Verzeichnis (bereits vorhanden)</param>
    ''' <param name="ExportToSubDir">in Untervezeichnis exportieren ? 1= ja</param>
    ''' <param name="WipeOutType">Hintergrundausblendung beim Export ? (0=keine, 1=1.Umrandung, 2=2.Umrandung)</param>
    ''' <param name="WipeOutLayerName">Layer der Hintergrundausblendung</param>
    ''' <param name="LayerGroupFilter">Filter, der auf das Attribut BLGROUP der Definition wirkt</param>
    '''<param name="SortEnts">Objekte nach Typ beim Export sortieren ?</param>
    ''' <param name="MarkedEntsOnly">nur markierte Objekte exportieren</param>
    ''' <param name="MarkedEntsLayer">Layer der Markier-Objekte</param>
    ''' <remarks></remarks>
    Public Shared Function Main_ExportAll(ByVal ExportDirName As String,
                                          ByVal ExportToSubDir As Short,
                                          ByVal WipeOutType As Integer,
                                          ByVal WipeOutLayerName As String,
                                          ByVal LayerGroupFilter As String,
                                          ByVal SortEnts As Boolean,
                                          ByVal FbxExport As Boolean,
                                          ByVal MarkedEntsOnly As Boolean,
                                          ByVal MarkedEntsLayer As String) As Integer

        Dim boolValue As Boolean

        Dim RahmenSSet As Autodesk.AutoCAD.Interop.AcadSelectionSet = Nothing
        Dim RahmenEnt As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = Nothing
        Dim ExportCount As Integer
        Dim Val(1) As Short
        Dim ValType(1) As Object
        On Error Resume Next

        ' Saves and switches the system variables first so that the EXPORT commands sent for each
        ' frame run without file dialogs; every exit path goes through ExitExportAll, which
        ' restores them.
        Main_BeforeCommand()

        Main_ExportAll = 0

        If Not TORTERIO_CREATEDIR(ExportDirName, boolValue) Then
            MsgBox("Exportverzeichnis ungueltig", MsgBoxStyle.OkOnly, My.Application.Info.ProductName & " - Fehler")
            GoTo ExitExportAll
        End If

        ' The set is named tSSetRahmen, while Main_GetRahmenEntities uses tSSet, so the frame list
        ' stays intact while each frame's contents are being selected.
        TORTERIO_ACADSelectionSet.TORTERIO_AcadSS_CreateSelectionSet(AcadDoc, RahmenSSet, "tSSetRahmen", True)
        If RahmenSSet Is Nothing Then
            GoTo ExitExportAll
        End If

        'alle Objekte selektieren, die Rahmenbloecke sind
        If TORTERIO_ACADSelectionSet.TORTERIO_AcadSS_SelectByBlockName(RahmenSSet, RahmenBlockName, True) = 0 Then
            MsgBox("Keine Rahmenbloecke selektiert", MsgBoxStyle.OkOnly, My.Application.Info.ProductName & " - Hinweis")
            GoTo ExitExportAll
        End If

        'alle Rahmenbloecke nacheinander als CAD-Modul exportieren
        For Each RahmenEnt In RahmenSSet

            ' The overwrite argument is passed as True, and only exports that return True are
            ' counted.
            If Main_ExportSingle(ExportDirName,
                                ExportToSubDir,
                                RahmenEnt,
                                WipeOutType,
                                WipeOutLayerName,
                                LayerGroupFilter,
                                SortEnts,
                                FbxExport,
                                True,
                                MarkedEntsOnly,
                                MarkedEntsLayer) Then
                ExportCount += 1
            End If
        Next RahmenEnt

' Returns the pending error number, or 0 after showing the count; an error still set at this point
' also suppresses the count message.
ExitExportAll:

        If Err.Number Then
            Main_ExportAll = Err.Number
        Else
            MsgBox(CStr(ExportCount) & " Bloecke erzeugt", MsgBoxStyle.OkOnly, My.Application.Info.ProductName & " - Meldung")
        End If

        RahmenSSet = Nothing

        Main_AfterCommand()

        Err.Clear()
        On Error GoTo 0

    End Function

    ''' <summary>
    '''     exportiert einen einzelnen Block mit Definitions Rahmen in das angegebene Verzeichnis
    ''' </summary>
    ''' <param name="ExportToSubDir">in Untervezeichnis exportieren ? 1= ja</param>
    ''' <param name="RahmenEnt">Rahmenblock</param>
    ''' <param name="WipeOutType">Hintergrundausblendung beim Export ? (0=keine, 1=1.Umrandung, 2=2.Umrandung)</param>
    ''' <param name="WipeOutLayerName">Layer der Hintergrundausblendung</param>
    ''' <param name="LayerGroupFilter">Filter, der auf das Attribut BLGROUP der Definition wirkt</param>
    ''' <param name="SortEnts">Objekte nach Typ beim Export sortieren ?</param>
    ''' <param name="MarkedEntsOnly">nur markierte Objekte exportieren</param>
    ''' <param name="MarkedEntsLayer">Layer der Markier-Objekte</param>
    ''' <remarks></remarks>
    Public Shared Function Main_ExportSingle(ByVal ExportDirName As String,
                                             ByVal ExportToSubDir As Short,
                                             ByRef RahmenEnt As Autodesk.AutoCAD.Interop.Common.AcadBlockReference,
                                             ByVal WipeOutType As Integer,
                                             ByVal WipeOutLayerName As String,
                                             ByVal LayerGroupFilter As String,
                                             ByVal SortEnts As Boolean,
                                             ByVal FbxExport As Boolean,
                                             ByVal overwrite As Boolean,
                                             ByVal MarkedEntsOnly As Boolean,
                                             ByVal MarkedEntsLayer As String) As Boolean

        On Error Resume Next

        Dim boolValue As Boolean
        Dim RahmenAtts As TypeRahmenAtts
        Dim objBlDef As Autodesk.AutoCAD.Interop.Common.AcadBlock
        Dim objBlkRefCom As Autodesk.AutoCAD.Interop.Common.AcadBlockReference
        Dim EntsSSet As Autodesk.AutoCAD.Interop.AcadSelectionSet

        ' Stays False unless one of the two write branches below runs.
        Main_ExportSingle = False

        ' A frame without attributes is skipped and returns False.
        If RahmenEnt.HasAttributes Then

            Dim EntsSS As Autodesk.AutoCAD.Interop.AcadSelectionSet

            ' GetRahmenAtts has no error handler of its own; if it throws, On Error Resume Next
            ' skips the assignment and RahmenAtts stays Nothing, which the next check catches.
            RahmenAtts = GetRahmenAtts(RahmenEnt)

            ' The group filter that follows is a VB Like pattern, compared without case or
            ' surrounding spaces, so "*" admits every group and "A*" admits only groups that start
            ' with A.
            If RahmenAtts Is Nothing Then
                GoTo ExitExportSingle
            End If

            'passt Layergruppenfilter ?
            If Not UCase(Trim(RahmenAtts.BlGroup)) Like UCase(Trim(LayerGroupFilter)) Then
                'passt nicht
                GoTo ExitExportSingle

            End If

            'alle Objekte des Rahmens selektieren
            EntsSSet = Main_GetRahmenEntities(AcadDoc, RahmenEnt)

            ' Main_GetRahmenEntities returns Nothing when the frame is Nothing or the selection
            ' set could not be created.
            If EntsSSet Is Nothing Then
                GoTo ExitExportSingle
            End If

            If EntsSSet.Count = 0 Then
                GoTo ExitExportSingle
            End If

            ' With MarkedEntsOnly set, a frame is exported only if at least one entity in it lies
            ' on the marking layer.
            If MarkedEntsOnly Then
                If Not Main_GetRahmenIsMarked(EntsSSet, MarkedEntsLayer) Then
                    GoTo ExitExportSingle
                End If
            End If

            Dim RahmenInsPnt As Object
            ' Returns an empty array when no point lies on ConfigLayerInsPoint; its upper bound of
            ' -1 fails the following test, as would a point with fewer than three coordinates.
            RahmenInsPnt = Main_GetRahmenInsertionPoint(EntsSSet, ConfigLayerInsPoint)

            If Not (VarType(RahmenInsPnt) And VariantType.Array) = VariantType.Array OrElse UBound(RahmenInsPnt) < 2 Then
                'kein verwertbarer Einfügepunkt
                GoTo ExitExportSingle
            End If

            ' Only type 1 adds a hatch. The frame's BLWIPEOUT value then picks the smallest or the
            ' largest closed contour, and the hatch joins EntsSSet so that it is sorted and
            ' exported with the rest.
            Select Case WipeOutType
                Case 0

                Case 1
                    Main_CreateWipeOutHatch(EntsSSet,
                                            WipeOutLayerName,
                                            RahmenAtts.BlWipeOut)

                Case 2
            End Select

            'Objekte sortieren
            EntsSS = Main_SortSelSet(EntsSSet,
                                     SortEnts,
                                     ConfigLayerInsPoint,
                                     RahmenAtts.BlSort,
                                     RahmenAtts.BlName,
                                     MarkedEntsLayer)

            Dim strDir As String

            ' The sorted set excludes the marker point and anything on the marking layer. With
            ' subdirectories on and a non-empty group, both files go into a folder named after the
            ' trimmed group; if that folder cannot be created, only a message is shown and the
            ' result stays False.
            If ExportToSubDir = 1 And Len(Trim(RahmenAtts.BlGroup)) > 0 Then
                strDir = ExportDirName & IO.Path.DirectorySeparatorChar & Trim(RahmenAtts.BlGroup)
                If Not TORTERIO_CREATEDIR(strDir, boolValue) Then
                    MsgBox("Main_ExportSingle(0): Fehler beim Anlagen des Verzeichnisses: " & strDir)
                Else
                    Main_WriteBlockCfgFile(strDir, RahmenAtts, EntsSS)
                    Main_WriteBlock(strDir, EntsSS, RahmenInsPnt, RahmenAtts, FbxExport)
                    Main_ExportSingle = True
                End If
            Else
                Main_WriteBlockCfgFile(ExportDirName, RahmenAtts, EntsSS)
                Main_WriteBlock(ExportDirName, EntsSS, RahmenInsPnt, RahmenAtts, FbxExport)

                Main_ExportSingle = True
            End If

        End If

' Errors are cleared before returning, so Main_ExportAll's Err test does not see them.
ExitExportSingle:

        EntsSSet = Nothing
        objBlDef = Nothing
        objBlkRefCom = Nothing

        Err.Clear()

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Writes &lt;BlName&gt;.cfg into the target folder: one KEY:value line per frame setting, then
    ''' one ATT: line per BLATTSORT entry. Each ATT: line carries the tag, {V} or {I} for visible or
    ''' invisible, and up to two further brace groups.
    ''' </summary>
    Private Shared Sub Main_WriteBlockCfgFile(ByVal ExportDirName As String,
                                             ByRef tRahmenAtts As TypeRahmenAtts,
                                             ByRef SSet As Autodesk.AutoCAD.Interop.AcadSelectionSet)

        Dim intFileNum As Integer

        On Error Resume Next

        ' Output mode creates the file or overwrites an existing one.
        intFileNum = FreeFile()
        FileOpen(intFileNum, ExportDirName & IO.Path.DirectorySeparatorChar & tRahmenAtts.BlName & ".cfg", OpenMode.Output)
        PrintLine(intFileNum, "GROUP:" & tRahmenAtts.BlGroup)
        PrintLine(intFileNum, "SCALETOPLANSCALE:" & CStr(tRahmenAtts.BlScaleToPlanscale))
        PrintLine(intFileNum, "OUTPUTTOASCII:" & CStr(tRahmenAtts.BlOutputToAscii))
        PrintLine(intFileNum, "AUTOROTATE:" & CStr(tRahmenAtts.BlAutoRotate))
        PrintLine(intFileNum, "AUTOROTATEANGLE:" & CStr(tRahmenAtts.BlAutoRotateAngle))
        PrintLine(intFileNum, "ISLABEL:" & CStr(tRahmenAtts.BlIsLabel))
        PrintLine(intFileNum, "WIPEOUT:" & tRahmenAtts.BlWipeOut)
        PrintLine(intFileNum, "ATTPOSHOLD:" & CStr(tRahmenAtts.AttPosHold))

        Dim objBlEnts As Autodesk.AutoCAD.Interop.Common.AcadEntity

        'komplexen Sort-Attributstring durchlaufen
        If Len(tRahmenAtts.BlSort) > 0 Then
            Dim BlSortArr() As String
            BlSortArr = Split(tRahmenAtts.BlSort, ";")

            For i As Integer = LBound(BlSortArr) To UBound(BlSortArr)

                If Len(Trim(BlSortArr(i))) > 0 Then

                    Dim strSort As String = "ATT:"
                    Dim AttName As String
                    ' The text before the first brace is the tag; an entry with no brace is taken
                    ' whole.
                    If InStr(BlSortArr(i), "{") = 0 Then
                        AttName = Trim(BlSortArr(i))
                    Else
                        AttName = Trim(Left(BlSortArr(i), InStr(BlSortArr(i), "{") - 1))
                    End If
                    strSort = strSort & AttName
                    ' Visible is the default; any attribute definition in the set whose tag
                    ' matches, ignoring case, and that is invisible switches the marker to {I}.
                    Dim strTemp As String = "{V}"

                    'jetzt noch pruefen, ob Attribut nicht sichtbar ist
                    For Each objBlEnts In SSet
                        'im SSet nach dem Attribut schauen
                        If objBlEnts.ObjectName = "AcDbAttributeDefinition" Then
                            With CType(objBlEnts, Autodesk.AutoCAD.Interop.Common.AcadAttribute)
                                If UCase(.TagString) = UCase(AttName) Then
                                    If .Invisible Then
                                        'unsichtbar
                                        strTemp = "{I}"
                                    End If
                                End If
                            End With
                        End If

                    Next objBlEnts

                    strSort = strSort & strTemp
                    ' The rest of the entry, from the first brace on, is read as up to two brace
                    ' groups. Example: "NAME{}{}" with a visible NAME gives ATT:NAME{V}{}{}. An
                    ' entry without a brace never starts with "{", so strSort is cleared and no
                    ' line is written.
                    BlSortArr(i) = Trim(Mid(BlSortArr(i), InStr(BlSortArr(i), "{")))
                    If Left(BlSortArr(i), 1) = "{" And InStr(BlSortArr(i), "}") > 0 Then
                        strSort = strSort & Trim(Mid(BlSortArr(i), 1, InStr(BlSortArr(i), "}")))
                        BlSortArr(i) = Trim(Mid(BlSortArr(i), InStr(BlSortArr(i), "}") + 1))
                        If Left(BlSortArr(i), 1) = "{" And InStr(BlSortArr(i), "}") > 0 Then
                            strSort = strSort & Left(BlSortArr(i), InStr(BlSortArr(i), "}"))
                        End If
                    Else
                        strSort = ""
                    End If
                    If Len(Trim(strSort)) > 0 Then
                        PrintLine(intFileNum, strSort)
                    End If
                End If
            Next i

        End If

        objBlEnts = Nothing
        ' The file is still closed after a failed step, because errors here only skip the failing
        ' statement.
        FileClose(intFileNum)
        Err.Clear()

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Exports the entities as a drawing. It builds a temporary block definition based at the
    ''' frame's marker point, copies and rescales the entities into it, tags its units, runs EXPORT
    ''' with that block name and finally deletes the definition.
    ''' </summary>
    Private Shared Sub Main_WriteBlock(ByVal ExportDirName As String,
                                       ByRef SSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                       ByRef InsPnt As Object,
                                       ByRef BLAtts As TypeRahmenAtts,
                                       ByVal FbxExport As Boolean)

        Dim EnableUndo As Boolean = False

        Dim strFilename As String
        Dim objBlDef As Autodesk.AutoCAD.Interop.Common.AcadBlock

        strFilename = ExportDirName
        Dim boolValue As Boolean

        If Not TORTERIO_CREATEDIR(strFilename, boolValue) Then
            MsgBox("Exportverzeichnis ungueltig (" & strFilename & ")", MsgBoxStyle.OkOnly, My.Application.Info.ProductName & " - Fehler")
            GoTo ExitWriteBlock
        End If

        strFilename = strFilename & IO.Path.DirectorySeparatorChar & BLAtts.BlName

        If UCase(Right(strFilename, 4)) <> ".DWG" Then
            strFilename = strFilename & ".dwg"
        End If


        ' EnableUndo is False, so this guard always passes and an existing file with the same name
        ' is deleted before the export.
        If Not (TORTERIO_FILEEXIST(strFilename) And EnableUndo) Then
            If TORTERIO_FILEEXIST(strFilename) Then
                TORTERIO_FILEDELETE(strFilename)
            End If

            ' The marker point passed in becomes the base point of the temporary definition.
            objBlDef = AcadDoc.Blocks.Add(InsPnt, BLAtts.BlName)

            Dim ACadEnts As Object
            Dim objEnts() As Object
            ACadEnts = TORTERIO_ACADSelectionSet.TORTERIO_AcadSS_SelectionSetToArray(SSet)

            ' The entities of the sorted set are copied into the definition; the originals stay in
            ' model space.
            objEnts = AcadDoc.CopyObjects(ACadEnts, objBlDef)

            'alle Elemente skalieren
            On Error Resume Next
            ' The copies are scaled about the base point by 1 / BlScale, and a BlScale of 0 or
            ' below skips the step. With BlScaleMode 1, a frame BLSCALE of 4 arrives as 0.25, so
            ' the copies grow by 4 and regain the size they had before CreateDefByBlock halved
            ' them twice.
            If BLAtts.BlScale > 0.0000000001 Then
                Dim n As Integer
                For n = LBound(objEnts) To UBound(objEnts)
                    CType(objEnts(n), Autodesk.AutoCAD.Interop.Common.AcadEntity).ScaleEntity(InsPnt, 1 / BLAtts.BlScale)
                Next n
            End If

            ' Layer 0 is made current before the EXPORT command runs.
            AcadDoc.ActiveLayer = AcadDoc.Layers.Item("0")

            Dim FileUnits As Integer = -1
            If Len(Trim(FileUnitsStr)) > 0 Then
                ' Only the leading character is converted: text starting with "4" gives 4.
                FileUnits = CInt(CDbl(Left(Trim(FileUnitsStr), 1)))
            End If

            ' The units are stored on the definition before EXPORT writes it out.
            setUnitsXData(objBlDef, FileUnits)

            'Blockdefinition als Datei exportieren
            AcadDoc.SendCommand("_.export" & vbCr & strFilename & vbCr & BLAtts.BlName & vbCr)

            ' Group1 and Group2 are the parts of BlGroup taken with indexes -1 and 0 of
            ' TORTERIO_STRINGPART at backslashes; they go only to the preview and FBX steps.
            Dim Group1, Group2 As String
            Group1 = TORTERIO_STRING.TORTERIO_STRINGPART(BLAtts.BlGroup, -1, "\")
            Group2 = TORTERIO_STRING.TORTERIO_STRINGPART(BLAtts.BlGroup, 0, "\")


            'Details Preview und Properties:
            If OMVProperties = 1 Then
                PreviewAndProperties(AcadDoc, strFilename, Group1, Group2, OMVProperties, FileUnits)

            End If
            If FbxExport Then
                Main_WriteFBX(strFilename, Group1, Group2, FileUnits)
            End If

            ' Removes the temporary definition from the drawing once its file is written.
            AcadDoc.Blocks.Item(BLAtts.BlName).Delete()
        End If

ExitWriteBlock:
        objBlDef = Nothing

        Err.Clear()

        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Sets the definition's insert units to FileUnits and attaches the ACAD DesignCenter XData
    ''' group with the same code. XDataType and XDataVal must keep equal length and matching
    ''' positions, because SetXData pairs them index by index.
    ''' </summary>
    Private Shared Sub setUnitsXData(ByRef BlDef As Autodesk.AutoCAD.Interop.Common.AcadBlock, ByRef FileUnits As Integer)

        'add Xdata with the units to the block definition
        Dim XDataType(5) As Short
        Dim XDataVal(5) As Object
        If Not BlDef Is Nothing Then
            'passend zur Datei die Units eintragen, wenn bekannt
            BlDef.Units = CType(FileUnits, Autodesk.AutoCAD.Interop.Common.AcInsertUnits)

            'immer die selbe XData nach den Vorgaben von Autodesk rein
            XDataType(0) = 1001 ' Register name
            XDataVal(0) = "ACAD" ' Application defined name

            XDataType(1) = 1000
            XDataVal(1) = "DesignCenter Data"

            XDataType(2) = 1002 ' Begin group
            XDataVal(2) = "{"

            XDataType(3) = 1070 ' Contents version
            XDataVal(3) = 1

            ' Both an unknown value (-1) and 0 end up as 0 in the XData.
            If FileUnits <= 0 Then
                XDataType(4) = 1070 ' DC_INSUNITS_CODE
                XDataVal(4) = 0 ' 0=unitless, 1=inches, 2=feet, 3=miles, 4=millimeters, 5=centimeters, 6=meters, 7=kilometers...
            Else
                XDataType(4) = 1070 ' DC_INSUNITS_CODE
                XDataVal(4) = FileUnits ' 0=unitless, 1=inches, 2=feet, 3=miles, 4=millimeters, 5=centimeters, 6=meters, 7=kilometers...
            End If

            XDataType(5) = 1002 ' End group
            XDataVal(5) = "}"

            BlDef.SetXData(XDataType, XDataVal)
        End If

    End Sub

    ''' <summary>
    '''     skaliert eine Auswahl
    ''' </summary>
    ''' <param name="SSet">Selektionsmenge</param>
    ''' <param name="ScaleFactor">Skalierungsfaktor</param>
    ''' <param name="InsPnt">Einfuegepunkt der Auswahl</param>
    ''' <remarks></remarks>
    Public Sub Main_ScaleSelSet(ByRef SSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                ByVal ScaleFactor As Double,
                                ByVal InsPnt As Object)

        ' Scales each entity of the set about InsPnt by ScaleFactor; unlike the other members,
        ' this one needs an instance.
        Dim objEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity

        For Each objEnt In SSet
            objEnt.ScaleEntity(InsPnt, ScaleFactor)
        Next objEnt

    End Sub

    ''' <summary>
    '''     selektiert alle Objekt, die innerhalb des übergebene Blocks liegen
    ''' </summary>
    ''' <param name="RahmenEnt">Rahmenblock</param>
    ''' <param name="SelCrossing">selektiert mit crossing, Standard = False = Window-Selektiert</param>
    ''' <remarks></remarks>
    Public Shared Function Main_GetRahmenEntities(ByRef AcadDoc As Autodesk.AutoCAD.Interop.AcadDocument,
                                                  ByRef RahmenEnt As Autodesk.AutoCAD.Interop.Common.AcadBlockReference,
                                                  Optional ByRef SelCrossing As Boolean = False) As Autodesk.AutoCAD.Interop.AcadSelectionSet

        'ermittelt alle Elemente im übergebene Rahmeblock und gibt die Selektionsmenge zurück

        Dim RahmenSSet As Autodesk.AutoCAD.Interop.AcadSelectionSet = Nothing
        Dim BlPnt1() As Double
        Dim BlPnt2() As Double
        Dim objEntArr(0) As Autodesk.AutoCAD.Interop.Common.AcadEntity

        On Error Resume Next
        If RahmenEnt Is Nothing Then GoTo ExitGetSingleEnts

        Dim RahmenExt1, RahmenExt2 As Object
        ' Only the lower-left corner of the bounding box is used; the selection window is then
        ' fixed at 20 by 20 from it, which matches the frame size that CreateDefByBlock relies on.
        RahmenEnt.GetBoundingBox(RahmenExt1, RahmenExt2)
        BlPnt1 = RahmenExt1
        BlPnt2 = RahmenExt2
        'Selektionsrahmen auf 20 x 20 ab der linken unteren Ecke setzen
        BlPnt2(0) = BlPnt1(0) + 20
        BlPnt2(1) = BlPnt1(1) + 20

        TORTERIO_ACADSelectionSet.TORTERIO_AcadSS_CreateSelectionSet(AcadDoc, RahmenSSet, "tSSet", True)
        If RahmenSSet Is Nothing Then
            GoTo ExitGetSingleEnts
        End If

        ' Window and crossing selections only pick objects visible in the current view, so the
        ' view is zoomed to the frame first; this leaves the user's view changed.
        AcadApp.ZoomWindow(BlPnt1, BlPnt2)

        If SelCrossing Then
            RahmenSSet.Select(Autodesk.AutoCAD.Interop.Common.AcSelect.acSelectionSetCrossing, BlPnt1, BlPnt2)
        Else
            RahmenSSet.Select(Autodesk.AutoCAD.Interop.Common.AcSelect.acSelectionSetWindow, BlPnt1, BlPnt2)
        End If

        'Block selbst rausnehmen
        For i As Integer = RahmenSSet.Count - 1 To 0 Step -1
            ' Runs from the last index down, because RemoveItems shifts the later items; every
            ' reference with the frame block's name is dropped, not only RahmenEnt.
            If RahmenSSet.Item(i).ObjectName = "AcDbBlockReference" Then
                If CType(RahmenSSet.Item(i), Autodesk.AutoCAD.Interop.Common.AcadBlockReference).Name = _
                    RahmenEnt.Name Then
                    objEntArr(0) = RahmenSSet.Item(i)
                    RahmenSSet.RemoveItems(objEntArr)
                End If
            End If
        Next i

        ' The function value keeps the set; clearing the local variable afterwards does not
        ' discard it.
        Main_GetRahmenEntities = RahmenSSet

ExitGetSingleEnts:

        RahmenSSet = Nothing

        ' Errors are cleared, so callers learn of a failure only through a Nothing result.
        If Err.Number Then
            Err.Clear()
        End If

        On Error GoTo 0
    End Function

    ''' <summary>
    '''     sortiert die Objekte eines übergebenen Selektionssets um
    ''' </summary>
    ''' <param name="SortEnts">Art der Umordnung</param>
    ''' <param name="LayerFilter">Layer(filter) der umzuordnenden Objekte</param>
    ''' <param name="SortAttString">Attribute nach der Sortierung auszugeben</param>
    ''' <remarks></remarks>
    Public Shared Function Main_SortSelSet(ByRef tSSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                           ByVal SortEnts As Boolean,
                                           ByVal LayerFilter As String,
                                           ByRef SortAttString As String,
                                           ByVal BlockName As String,
                                           ByVal MarkEntLayer As String) As Autodesk.AutoCAD.Interop.AcadSelectionSet

        ' oSSet collects the entities in export order while the caller's set is emptied; every
        ' entity ends up in oSSet except those removed by the layer filter.
        Dim oSSet As Autodesk.AutoCAD.Interop.AcadSelectionSet = Nothing
        Dim objEntArr(0) As Autodesk.AutoCAD.Interop.Common.AcadEntity
        Dim EntCount As Integer
        Dim strEntType As String
        Dim i As Integer

        'hier werden die Entities des übergebenen Rahmenblocks nach den
        'übergebenen Sortierkriterien sortiert


        'erstmal alle herausfiltern, die auf dem Filter- oder Markier-Layer liegen
        TORTERIO_ACADSelectionSet.TORTERIO_AcadSS_CreateSelectionSet(AcadDoc, oSSet, "SelSetSorted", True)
        ' Entities whose layer matches LayerFilter as a Like pattern, or equals MarkEntLayer, are
        ' removed and never reach oSSet. Main_ExportSingle passes the marker-point layer as the
        ' filter. The scan runs backwards because each removal shifts the later indexes.
        For EntCount = tSSet.Count - 1 To 0 Step -1
            If (UCase(tSSet.Item(EntCount).Layer) Like UCase(Trim(LayerFilter)) _
                    Or UCase(tSSet.Item(EntCount).Layer) = UCase(MarkEntLayer)) Then
                objEntArr(0) = tSSet.Item(EntCount)
                tSSet.RemoveItems(objEntArr)
            End If
        Next EntCount

        'jetzt sortieren, falls gewünscht

        EntCount = tSSet.Count - 1
        ' With SortEnts the order is block references, then wipeouts and hatches, then other
        ' geometry, then texts, then attribute definitions. Each pass scans from the end, so the
        ' entities within a group are appended in reverse of their order in the set.
        If SortEnts Then
            Do While EntCount >= 0

                strEntType = tSSet.Item(EntCount).ObjectName

                Select Case strEntType
                    Case "AcDbBlockReference"
                        'Blöcke als erstes rausnehmen
                        objEntArr(0) = tSSet.Item(EntCount)
                        oSSet.AddItems(objEntArr)
                        tSSet.RemoveItems(objEntArr)
                    Case Else
                        'kommt später
                End Select
                EntCount = EntCount - 1
            Loop

            EntCount = tSSet.Count - 1
            Do While EntCount >= 0
                strEntType = tSSet.Item(EntCount).ObjectName

                Select Case strEntType
                    Case "AcDbWipeout", "AcDbHatch"
                        'Hatches nach hinten
                        objEntArr(0) = tSSet.Item(EntCount)
                        oSSet.AddItems(objEntArr)
                        tSSet.RemoveItems(objEntArr)
                    Case Else
                        'kommt später
                End Select
                EntCount = EntCount - 1
            Loop

            EntCount = tSSet.Count - 1
            Do While EntCount >= 0
                strEntType = tSSet.Item(EntCount).ObjectName

                Select Case strEntType
                    ' Texts and attribute definitions stay behind for the later passes.
                    Case "AcDbText", "AcDbAttributeDefinition"
                        'Texte bleiben vorerst zurück
                    Case Else
                        'Grundelemente nach hinten
                        objEntArr(0) = tSSet.Item(EntCount)
                        oSSet.AddItems(objEntArr)
                        tSSet.RemoveItems(objEntArr)
                End Select
                EntCount = EntCount - 1
            Loop

            EntCount = tSSet.Count - 1
            Do While EntCount >= 0
                strEntType = tSSet.Item(EntCount).ObjectName

                Select Case strEntType
                    Case "AcDbText"
                        objEntArr(0) = tSSet.Item(EntCount)
                        oSSet.AddItems(objEntArr)
                        tSSet.RemoveItems(objEntArr)
                End Select
                EntCount = EntCount - 1
            Loop

        Else
            ' Without SortEnts, everything except attribute definitions moves over in one pass,
            ' again scanning from the end.
            EntCount = tSSet.Count - 1
            Do While EntCount >= 0
                strEntType = tSSet.Item(EntCount).ObjectName

                Select Case strEntType
                    Case "AcDbAttributeDefinition"
                    Case Else
                        'alles bis auf Attributdefinitionen  nach hinten
                        objEntArr(0) = tSSet.Item(EntCount)
                        oSSet.AddItems(objEntArr)
                        tSSet.RemoveItems(objEntArr)
                End Select
                EntCount = EntCount - 1
            Loop
        End If

        'Attribute neu sortieren laut neuer Vorgabe

        If Len(Trim(SortAttString)) = 0 Then
            'keine Sortierung vorgegeben, dann alles nach hinten
            Do While tSSet.Count > 0
                ' With no sort string, the attribute definitions follow in set order, always taken
                ' from index 0.
                objEntArr(0) = tSSet.Item(0)
                oSSet.AddItems(objEntArr)
                tSSet.RemoveItems(objEntArr)
            Loop
        Else

            Dim AttSort() As String
            AttSort = Split(SortAttString, ";")


            ' Cuts each entry down to its tag before the first brace: "NAME{}{};TYPE{}{}" becomes
            ' NAME and TYPE.
            For i = LBound(AttSort) To UBound(AttSort)
                If InStr(AttSort(i), "{") > 0 Then
                    AttSort(i) = Left(AttSort(i), InStr(AttSort(i), "{") - 1)
                End If
            Next i

            'nur nachsortieren, wenn auch sinnvolle Attribut .. z.B. BL_AttSort=";px_info"
            For i = LBound(AttSort) To UBound(AttSort)
                ' Empty entries, such as the one before a leading semicolon, are skipped. By now
                ' tSSet holds only attribute definitions in both branches, so the cast to
                ' AcadAttribute fits every item. For each tag, only the last matching definition
                ' in the set is moved.
                If Len(AttSort(i)) > 0 Then
                    EntCount = tSSet.Count - 1
                    Do While EntCount >= 0
                        If UCase(CType(tSSet.Item(EntCount), Autodesk.AutoCAD.Interop.Common.AcadAttribute).TagString) _
                            = UCase(Trim(AttSort(i))) Then
                            objEntArr(0) = tSSet.Item(EntCount)
                            oSSet.AddItems(objEntArr)
                            tSSet.RemoveItems(objEntArr)
                            Exit Do
                        End If
                        EntCount = EntCount - 1
                    Loop
                End If
            Next i
        End If

        'alles, was jetzt noch überbleibt, muss mit nach hinten

        EntCount = tSSet.Count - 1
        ' Attribute definitions not named in the sort string come last.
        Do While EntCount >= 0
            objEntArr(0) = tSSet.Item(EntCount)
            oSSet.AddItems(objEntArr)
            tSSet.RemoveItems(objEntArr)
            EntCount = EntCount - 1
        Loop


        'jetzt noch oSSet wieder zur Verfügung stellen

        Main_SortSelSet = oSSet
        oSSet = Nothing
        Err.Clear()

        On Error GoTo 0
    End Function

    ''' <summary>
    ''' holt aus einer Rahmenselektionsmenge die Einfügeposition vom Punkt mit dem Layer: TORTERIO_BLDEF_InsPoint
    ''' </summary>
    ''' <param name="RahmenSelSet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Main_GetRahmenInsertionPoint(ByRef RahmenSelSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                                       ByVal RahmenInsPointLayer As String,
                                                       Optional ByRef ReduceZtoZero As Boolean = False) As Object

        Dim objEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity
        ' Defaults to an empty array, so with no marker point the caller sees an upper bound of
        ' -1.
        Main_GetRahmenInsertionPoint = New Double() {}

        For Each objEnt In RahmenSelSet
            ' The layer comparison is case-sensitive and the first point on the layer wins; other
            ' entity types on that layer are passed over.
            If objEnt.Layer = RahmenInsPointLayer Then
                If objEnt.ObjectName = "AcDbPoint" Then
                    Dim coordpoint As Double()
                    coordpoint = CType(objEnt, Autodesk.AutoCAD.Interop.Common.AcadPoint).Coordinates
                    ' ReduceZtoZero flattens the returned point to Z = 0.
                    If ReduceZtoZero Then
                        coordpoint(2) = 0.0#
                    End If
                    Main_GetRahmenInsertionPoint = coordpoint
                    Exit For
                End If
            End If
        Next objEnt

    End Function

    ''' <summary>
    ''' prüft auf Existenz von entsprechenden markierten Entities
    ''' </summary>
    ''' <param name="RahmenSelSet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Main_GetRahmenIsMarked(ByRef RahmenSelSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                                  ByVal MarkEntsLayer As String) As Boolean

        Dim objEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity

        Main_GetRahmenIsMarked = False

        For Each objEnt In RahmenSelSet
            ' Layers are compared without case, and the first match ends the scan.
            If UCase(objEnt.Layer) = UCase(MarkEntsLayer) Then
                Main_GetRahmenIsMarked = True
                Exit For
            End If
        Next objEnt

    End Function

    ''' <summary>
    ''' Adds a solid hatch bounded by one closed contour from the set. Mode 1 takes the smallest
    ''' circle or closed polyline with an area above 0.00001; mode 2 takes the largest with an area
    ''' above 1e-10; any other value adds nothing. The hatch is placed on WipeOutLayerName.
    ''' </summary>
    Public Shared Function Main_CreateWipeOutHatch(ByRef SSet As Autodesk.AutoCAD.Interop.AcadSelectionSet,
                                                   ByVal WipeOutLayerName As String,
                                                   ByVal WipeOutAtt As Integer)

        Dim WOHatch(0) As Autodesk.AutoCAD.Interop.Common.AcadHatch
        Dim SSItem() As Autodesk.AutoCAD.Interop.Common.AcadEntity = New Autodesk.AutoCAD.Interop.Common.AcadEntity(0) {}
        Dim Area As Double
        Dim tEnts(0) As Autodesk.AutoCAD.Interop.Common.AcadEntity

        On Error Resume Next

        Dim minArea As Double
        Dim foundArea As Double
        Dim tBool As Boolean

        Acad_CreateLayer(AcadDoc, WipeOutLayerName, 0)
        minArea = 0.0000000001
        ' foundArea is the bound that mode 1 must go below, and minArea the one that mode 2 must
        ' exceed; each is tightened as better contours are found.
        foundArea = 9999999999

        If WipeOutAtt > 0 Then

            'passende geschlossene Kontur suchen
            tEnts(0) = Nothing
            For Each objEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity In SSet
                ' Cleared for each entity so that the Err.Number tests refer only to this entity's
                ' Closed and area reads.
                Err.Clear()

                tBool = False

                If UCase(objEnt.ObjectName) Like "*CIRCLE*" Then
                    tBool = True
                Else
                    ' Object names containing OLY cover the polyline kinds; Closed is read
                    ' late-bound, and an entity without that property counts as open.
                    If UCase(objEnt.ObjectName) Like "*OLY*" Then

                        'nur geschlossene Polylinien verwenden
                        tBool = CType(objEnt, Object).Closed
                        If Err.Number Then tBool = False

                    End If
                End If

                If tBool Then
                    Area = CType(objEnt, Object).area
                    If Err.Number = 0 Then
                        Select Case WipeOutAtt
                            Case 1
                                'findet die kleinste Kontur, die größer als 0.00001 ist
                                If Area < foundArea And Area > 0.00001 Then
                                    tEnts(0) = objEnt
                                    foundArea = Area
                                End If

                            Case 2
                                'findet die größte Kontur
                                If Area > minArea Then
                                    tEnts(0) = objEnt
                                    minArea = Area
                                End If

                        End Select
                    End If
                End If
            Next objEnt
            If Not tEnts(0) Is Nothing Then
                'es gibt eine Kontur zum Ausblenden, also die Hatch erzeugen
                WOHatch(0) = AcadDoc.ModelSpace.AddHatch(1, "SOLID", False)
                WOHatch(0).AppendOuterLoop(tEnts)
                WOHatch(0).Evaluate()
                WOHatch(0).Layer = WipeOutLayerName
                ' Added to SSet so that it is sorted and exported with the frame's contents.
                SSet.AddItems(WOHatch)
            End If
        End If

        SSItem(0) = Nothing

        Err.Clear()

        On Error GoTo 0

    End Function

    ''' <summary>
    ''' Maps each attribute reference's tag, compared without case, to a field of a new
    ''' TypeRahmenAtts. Unknown tags are ignored, and a later duplicate tag overwrites an earlier
    ''' one.
    ''' </summary>
    Private Shared Function GetRahmenAtts(ByRef RahmenEnt As Autodesk.AutoCAD.Interop.Common.AcadBlockReference) As TypeRahmenAtts
        'liest alle Definitionsattribute aus und gibt einen Type TypeRahmenAtts zurück

        Dim tRahmenAtts As New TypeRahmenAtts
        Dim Atts() As Object
        Dim AttRef As Autodesk.AutoCAD.Interop.Common.AcadAttributeReference
        Dim i As Integer

        'alle Attribute des Rahmenblocks auslesen
        Atts = RahmenEnt.GetAttributes
        For i = LBound(Atts) To UBound(Atts)
            AttRef = Atts(i)
            Select Case UCase(CType(AttRef, Autodesk.AutoCAD.Interop.Common.AcadAttributeReference).TagString)
                Case UCase("BLNAME")
                    tRahmenAtts.BlName = AttRef.TextString
                Case UCase("BLGROUP")

                    'Layergruppe
                    tRahmenAtts.BlGroup = AttRef.TextString
                Case UCase("BLWIPEOUT")
                    '0 = keine Ausblendung
                    '1 = kleinste geschlossene Kontur als Wipeout-Fläche benutzen
                    '2 = größte geschlossene Kontur als Wipeout-Fläche benutzen
                    tRahmenAtts.BlWipeOut = CInt(Val(AttRef.TextString))

                Case UCase("BLROTATE")
                    'im Uhrzeigersinn und in Grad um welches gedreht werden soll für die Bild-Vorschau
                    tRahmenAtts.BlRotate = Val(AttRef.TextString)

                Case UCase("BLSCALE")
                    ' The comma written by CreateDefByBlock becomes a dot because Val reads only a
                    ' dot as the decimal separator: "0,5" gives 0.5.
                    tRahmenAtts.BlScale = Val(Replace(AttRef.TextString, ",", "."))

                Case UCase("BLATTSORT")
                    'attribute definieren, die als erste in ascii aufgelistet werden sollen
                    tRahmenAtts.BlSort = AttRef.TextString

                Case UCase("BLSCALETOPLANSCALE")
                    tRahmenAtts.BlScaleToPlanscale = CInt(Val(AttRef.TextString))

                Case UCase("BLOUTPUTASCII")
                    tRahmenAtts.BlOutputToAscii = CInt(Val(AttRef.TextString))
                Case UCase("BLAUTOROTATE")
                    ' Only a value that contains a semicolon is split, through TORTERIO_STRINGPART
                    ' parts 0 and 1, into the flag and the angle; dots in the angle become commas
                    ' before CDbl, which parses by the current culture. Without a semicolon both
                    ' values stay 0.
                    If InStr(CType(Atts(i), Autodesk.AutoCAD.Interop.Common.AcadAttributeReference).TextString, ";") > 0 Then

                        tRahmenAtts.BlAutoRotate = CShort(Val(TORTERIO_STRING.TORTERIO_STRINGPART(AttRef.TextString, 0, ";")))
                        tRahmenAtts.BlAutoRotateAngle = CDbl(Replace(TORTERIO_STRING.TORTERIO_STRINGPART(AttRef.TextString, 1, ";"), ".", ","))
                    Else
                        tRahmenAtts.BlAutoRotate = 0
                        tRahmenAtts.BlAutoRotateAngle = 0.0#
                    End If

                Case UCase("BLISLABEL")
                    'blocks that are intended as label are different to prototype
                    'blocks in a way Application does not create a prototype drawing for them
                    tRahmenAtts.BlIsLabel = CShort(Val(AttRef.TextString))
                Case UCase("ATTPOSHOLD")
                    tRahmenAtts.AttPosHold = CShort(Val(AttRef.TextString))

            End Select
        Next i

        'Internes Skalieren berücksichtigen
        If BlScaleMode = 1 Then
            ' With BlScaleMode 1 the stored scale is inverted: a BLSCALE of 4 becomes 0.25.
            tRahmenAtts.BlScale = 1 / tRahmenAtts.BlScale
        End If

        Return tRahmenAtts

    End Function

    Private Sub Class_Initialize_Renamed()


    End Sub
    ''' <summary>
    ''' Instances are only needed for Main_ScaleSelSet; the constructor and the finalizer only call
    ''' the empty hook methods.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()

    End Sub
    Protected Overrides Sub Finalize()

        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

End Class
