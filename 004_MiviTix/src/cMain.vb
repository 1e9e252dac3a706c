' An AutoCAD extension that fills title-block attributes of a drawing from its file path, layout
' names and index blocks, before each PLOT command and at the start of each save. Initialize hooks
' document activation, and DocChanged attaches the save and command handlers to whichever document
' becomes active; both routes end in DoPlotVorb. DoPlotVorb opens one transaction and a document
' lock and unlocks all locked layers. It refreshes attributes on table blocks through
' attrib_aktuell_einzel and get_auto_string, then creates and fills FMS attributes on transfer
' blocks that share a space with a table block. The saveDoc field carries the saving document into
' DoPlotVorb and is cleared afterwards; layers are relocked and the transaction committed only if
' no exception occurs.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports TORTERIO.SolnoRel.TORTERIOAcTools

''' <summary>
''' AutoCAD loads this class as the extension application entry point, so Initialize runs once when
''' the assembly loads.
''' </summary>
Public Class cMain
    Implements IExtensionApplication

    ''' <summary>
    ''' COM view of the running AutoCAD application, captured in Initialize.
    ''' </summary>
    Private AcadAppCom As Autodesk.AutoCAD.Interop.AcadApplication
    ''' <summary>
    ''' Set only while startSave runs, so that DoPlotVorb edits the database being saved instead of
    ''' the active document; it is Nothing at all other times.
    ''' </summary>
    Private saveDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing


    ''' <summary>
    ''' Runs once on load. The DocumentActivated handler covers later document switches. The direct
    ''' call to DocChanged attaches handlers to the document already active at that moment, which
    ''' would otherwise get none until another switch.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        AddHandler DocumentManager.DocumentActivated, AddressOf DocChanged

        AcadAppCom = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication

        Call DocChanged(Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' Ignores its arguments and always works on MdiActiveDocument. Each handler is removed before
    ''' it is added, which keeps one subscription per document even when the same document is
    ''' activated many times, so DoPlotVorb does not run twice per save or plot. With no active
    ''' document nothing happens, and any exception is swallowed.
    ''' </summary>
    Public Sub DocChanged(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        Try
            Dim d As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

            If d IsNot Nothing Then
                RemoveHandler d.Database.BeginSave, AddressOf startSave
                AddHandler d.Database.BeginSave, AddressOf startSave
                RemoveHandler d.CommandWillStart, AddressOf CommandWillstart
                AddHandler d.CommandWillStart, AddressOf CommandWillstart
            End If

        Catch ex As System.Exception

        End Try
    End Sub


    ''' <summary>
    ''' Runs before every command of a hooked document. The comparison on the upper-cased global
    ''' name means only PLOT triggers the preparation, so attribute values are updated before the
    ''' plot command itself runs.
    ''' </summary>
    Public Function CommandWillstart(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
        If e.GlobalCommandName.ToUpper = "PLOT" Then DoPlotVorb()
    End Function

    ''' <summary>
    ''' Refreshes each attribute of one block from get_auto_string; an empty result leaves that
    ''' attribute's text as it was. The attributes are opened for write inside the caller's
    ''' transaction, so nothing is kept unless DoPlotVorb commits.
    ''' </summary>
    Private Sub attrib_aktuell_einzel(ByVal blk As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal doc As Autodesk.AutoCAD.ApplicationServices.Document)
        On Error GoTo L0
        Dim ErrText As String = ""
        For Each attobid As Autodesk.AutoCAD.DatabaseServices.ObjectId In blk.AttributeCollection
            Dim attref As AttributeReference = ta.GetObject(attobid, OpenMode.ForWrite)
            ErrText = ErrText & "  Tag: " & attref.Tag & "   Value: " & attref.TextString & "    "
            ' The handler to L0 covers only the first pass up to here. An error opening the first
            ' attribute ends the method silently, while any later error propagates to DoPlotVorb
            ' and its message box.
            On Error GoTo 0
            Dim autStr As String = get_auto_string(ta, doc, attref.Tag, attref.TextString, blk)
            If autStr <> String.Empty Then attref.TextString = autStr
        Next
L0:
    End Sub

    ''' <summary>
    ''' Database.BeginSave passes the database as sender, and GetDocument maps it back to its
    ''' document, which need not be the active one. The Finally clears saveDoc even if DoPlotVorb
    ''' throws, so a later PLOT works on the active document again.
    ''' </summary>
    Public Sub startSave(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.DatabaseServices.DatabaseIOEventArgs)
        saveDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.GetDocument(CType(sender, Database))
        Try
            Call DoPlotVorb()
        Finally
            saveDoc = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Parts parsed from the file name. A field that is not set stays Nothing, which VB string
    ''' comparison treats as equal to String.Empty, so DoPlotVorb's defaults apply.
    ''' </summary>
    Private Structure KMFileNameInfos
        Dim ObjNr As String
        Dim PlanNr As String
        Dim PlanArt As String
    End Structure

    ''' <summary>
    ''' Parses the part of the name before the first hyphen, split on underscores. A name with no
    ''' hyphen, a hyphen at index 0, or more than three parts returns Nothing. Two parts are read as
    ''' object and plan only when the first part has exactly three characters. For example
    ''' "001_A12_GR-01" gives ObjNr "001", PlanNr "A12" and PlanArt "GR"; "EG12_GR-01" gives PlanNr
    ''' "EG12" and PlanArt "GR"; "A12-01" gives PlanNr "A12".
    ''' </summary>
    Private Function GetFieldInfoFromFileName(ByVal fileName As String) As KMFileNameInfos?
        If fileName <> String.Empty AndAlso fileName.IndexOf("-") > 0 Then
            Dim nameparts As String() = fileName.Substring(0, fileName.IndexOf("-")).Split("_")
            Select Case nameparts.Count
                Case 1 ' Planname=Objektname
                    Return New KMFileNameInfos() With {.PlanNr = fileName.Substring(0, fileName.IndexOf("-"))}
                Case 2 ' Planname=Objekt_Plan oder Plan_PlanArt
                    If nameparts(0).Length = 3 Then Return New KMFileNameInfos() With {.ObjNr = nameparts(0), .PlanNr = nameparts(1)} Else Return New KMFileNameInfos() With {.PlanNr = nameparts(0), .PlanArt = nameparts(1)}
                Case 3 ' Planname=Objekt_Plan_PlanArt
                    Return New KMFileNameInfos() With {.ObjNr = nameparts(0), .PlanNr = nameparts(1), .PlanArt = nameparts(2)}
            End Select
        End If

        ' Returning Nothing from a nullable structure gives HasValue False, which DoPlotVorb
        ' checks before reading any field.
        Return Nothing
    End Function

    ''' <summary>
    ''' Fachlich
    ''' 1. Automatische Attributeübernahme
    ''' 2. Attribute ergänzen bzw. aktualisieren
    ''' 3. Attributwerte setzen/korrigieren
    ''' </summary>

    Public Sub DoPlotVorb()
        ' Both are declared outside the Try so that the Catch can dispose them if any later step
        ' throws.
        Dim ta As Transaction = Nothing
        Dim dl As DocumentLock = Nothing
        Try
            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = If(saveDoc, Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument)
            ' The transaction is started before the lock. Disposing it without Commit in the Catch
            ' rolls back every change made here, including the layer unlocking, so layers that
            ' were locked stay locked without ReLockLayers.
            ta = doc.Database.TransactionManager.StartTransaction
            dl = doc.LockDocument

            ' Unlocking lets blocks on locked layers be opened for write; the returned names are
            ' the ones ReLockLayers relocks.
            Dim LockedLayers As Specialized.StringCollection = UnLockLayers(doc, ta)

            Dim ed As Editor = doc.Editor

            ' Transfer blocks are selected through the editor by the two given block names. The
            ' collection is opened for write because AddRKVatts appends attributes to these blocks
            ' and their values are set below.
            Dim BlockReferenzen As SelectionSet = SolnoRel.TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, "HB_AL_UEBERNAHME", "B_HB_AL_UEBE_B", False, False, "")
            Dim bdo As DBObjectCollection = Nothing
            If BlockReferenzen IsNot Nothing AndAlso BlockReferenzen.Count > 0 Then bdo = SolnoRel.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(BlockReferenzen, ta, OpenMode.ForWrite)

            ' Table blocks whose names match the wildcard; each one is refreshed first and then
            ' used as the source of PROJEKTNR for the transfer blocks.
            Dim Tabellen As ObjectIdCollection = SolnoRel.TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(doc, "*_NORM_*", "*")

            If Tabellen IsNot Nothing AndAlso Tabellen.Count > 0 Then
                For Each tbl As ObjectId In Tabellen
                    ' Tabelle holen
                    Dim bl As BlockReference = ta.GetObject(tbl, OpenMode.ForWrite)

                    ' This call must come before the transfer blocks are filled, because
                    ' PROJEKTNR, read from this block below, is recalculated here from the folder
                    ' name.
                    attrib_aktuell_einzel(bl, ta, doc)

                    If bdo IsNot Nothing AndAlso bdo.Count > 0 Then
                        ' Each transfer block is paired with every table block in the same owning
                        ' space. If several tables share one space, the block is filled once per
                        ' table and the values from the last table remain.
                        For Each ent As Entity In bdo
                            If TypeOf ent Is BlockReference Then
                                Dim entblk As BlockReference = CType(ent, BlockReference)
                                Dim btr As BlockTableRecord = ta.GetObject(bl.BlockTableRecord, OpenMode.ForRead)
                                If bl.OwnerId = entblk.OwnerId Then
                                    ' The external-reference check is made on the table's block
                                    ' definition, not on the transfer block's.
                                    If btr.IsFromExternalReference = False Then
                                        'vorschlag: alle RKV-Attribute anlegen
                                        bl = bl
                                        ' Creates any missing FMS attributes first, so the writes
                                        ' that follow have a target.
                                        AddRKVatts(entblk, ta, doc)
                                        ' Dateiname in Objektname und Plan aufloesen und in Attribute schreiben
                                        Dim fileName As KMFileNameInfos? = GetFieldInfoFromFileName(IO.Path.GetFileNameWithoutExtension(doc.Name))
                                        ' Worked through for a drawing
                                        ' X:\ORG\P123-Haus\001_A12_GR-01.dwg: ObjektNummer is
                                        ' "001", PlanNummer "A12" and PlanArt "_GR". Without a
                                        ' parsed object number, the default "001" is used.
                                        Dim ObjektNummer As String = If(fileName.HasValue AndAlso fileName.Value.ObjNr <> String.Empty, fileName.Value.ObjNr, "001")
                                        Dim PlanNummer As String = If(fileName.HasValue AndAlso fileName.Value.PlanNr <> String.Empty, fileName.Value.PlanNr, "")
                                        Dim PlanArt As String = If(fileName.HasValue AndAlso fileName.Value.PlanArt <> String.Empty, "_" & fileName.Value.PlanArt, "")
                                        Dim Planordner As String = IO.Path.GetDirectoryName(doc.Name)
                                        ' Keeps the last folder segment, then the text after its
                                        ' first hyphen, so "P123-Haus" becomes "Haus". A folder
                                        ' name without a hyphen is kept whole, since IndexOf
                                        ' returns -1 and Substring then starts at 0.
                                        Planordner = Planordner.Substring(Planordner.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
                                        Planordner = Planordner.Substring(Planordner.IndexOf("-") + 1)

                                        ' With the example above, and given that PROJEKTNR holds
                                        ' "P123", FMSLIEGID gets "P123", FMSLIEGNAME "P123_Haus",
                                        ' FMSOBJNAME "P123_001_Haus", FMSPLANNAMEID "A12_GR" and
                                        ' DWFNAME "P123-001_A12_GR-01".
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSANLEGEN", "JA", False, False)
                                        ' FMSLIEGENSCHAFT = PROJEKTNR
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSLIEGID", BlockRefGetAttValue(ta, bl.AttributeCollection, "PROJEKTNR"), False, False)
                                        ' FMSLIEGENSCHAFTSNAME = PROJEKTNR_Planordner
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSLIEGNAME", BlockRefGetAttValue(ta, bl.AttributeCollection, "PROJEKTNR") & "_" & Planordner, False, False)
                                        ' FMSOBJECT  = Ergebnis von Auswertung Filename
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSOBJID", ObjektNummer, False, False)
                                        ' FMSOBJNAME = PROJEKTNR_Objektnr_Planordner.
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSOBJNAME", BlockRefGetAttValue(ta, bl.AttributeCollection, "PROJEKTNR") & "_" & ObjektNummer & "_" & Planordner, False, False)
                                        ' FMSPLANNAME = Filename
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSPLANNAME", IO.Path.GetFileNameWithoutExtension(doc.Name), False, False)
                                        ' FMSPLANNAMEID = Ergebnis Plannummer von Filename
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSPLANNAMEID", PlanNummer & PlanArt, False, False)
                                        ' FMSPLANART    = "GESCHOSSPLAN"
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSPLANART", "GESCHOSSPLAN", False, False)
                                        ' DWFNAME       = Projektnummer-dateiname
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "DWFNAME", BlockRefGetAttValue(ta, bl.AttributeCollection, "PROJEKTNR") & "-" & IO.Path.GetFileNameWithoutExtension(doc.Name), False, False)
                                        'FMSORGNAME ist das Laufwerk 
                                        Dim fmsorgname As String = IO.Path.GetDirectoryName(doc.Name)
                                        ' Takes the name of the grandparent folder: for the
                                        ' example, "X:\ORG\P123-Haus" goes up to "X:\ORG" and the
                                        ' last segment "ORG" is kept. A drawing name without a
                                        ' directory leaves an empty string here instead of
                                        ' failing.
                                        If Not String.IsNullOrEmpty(fmsorgname) Then fmsorgname = IO.Path.GetDirectoryName(fmsorgname)
                                        If fmsorgname Is Nothing Then fmsorgname = ""
                                        fmsorgname = fmsorgname.Substring(fmsorgname.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSORGNAME", fmsorgname, False, False)
                                        ' The same path string is stored in FMSPFAD and
                                        ' EXPORTSUBFOLDER. It begins with the FMSORGNAME value,
                                        ' followed by the PROJEKTNR_Planordner name.
                                        Dim fmspfad As String = fmsorgname & "\" & BlockRefGetAttValue(ta, bl.AttributeCollection, "PROJEKTNR") & "_" & Planordner & "\\PLANARCHIV\BESTANDSPLAENE\"
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "FMSPFAD", fmspfad, False, False)
                                        ' EXPORTSUBFOLDER   = fmspfad
                                        BlockRefSetAttValue(ta, entblk.AttributeCollection, "EXPORTSUBFOLDER", fmspfad, False, False)
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' Reached only when no exception occurred; the relocking happens in the same
            ' transaction that is committed next.
            ReLockLayers(doc, ta, LockedLayers)

            ta.Commit()
            ta.Dispose()

            dl.Dispose()
        Catch ex As System.Exception
            If ta IsNot Nothing Then ta.Dispose()
            If dl IsNot Nothing Then dl.Dispose()

            ' Errors are shown to the user and not rethrown, so a failure here does not stop the
            ' save or plot that triggered the run.
            MsgBox("Es ist ein Fehler in der Plotvorbereitung aufgetreten." & vbCrLf & vbCrLf & ex.ToString, MsgBoxStyle.Critical, "Fehler bei Plotvorbereitung")
        End Try
    End Sub

    ''' <summary>
    ''' Checks ten FMS tags and appends an empty attribute for each tag the block lacks; existing
    ''' attributes are left untouched. DWFNAME and EXPORTSUBFOLDER, which DoPlotVorb also writes,
    ''' are not in this list. An exception silently skips the remaining checks.
    ''' </summary>
    Private Sub AddRKVatts(ByVal blk As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal acaddoc As Autodesk.AutoCAD.ApplicationServices.Document)
        Try
            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSANLEGEN", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSANLEGEN")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSLIEGID", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSLIEGID")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSLIEGNAME", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSLIEGNAME")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSOBJID", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSOBJID")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSOBJNAME", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSOBJNAME")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANNAME", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSPLANNAME")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANART", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSPLANART")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSORGNAME", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSORGNAME")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPFAD", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSPFAD")
            End If

            If BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANNAMEID", OpenMode.ForRead) Is Nothing Then
                'ja - neu anlegen
                Addattribute(ta, acaddoc, blk, "FMSPLANNAMEID")
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    Private Sub Addattribute(ByVal ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal acaddoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal blk As Autodesk.AutoCAD.DatabaseServices.BlockReference, ByVal Attname As String)
        ' The new attribute has no attribute definition behind it. It starts at the block's
        ' insertion point with a fixed height and no rotation, and createLayer supplies its layer
        ' by the given name.
        Dim attref As AttributeReference = New AttributeReference(blk.Position, "", Attname, ObjectId.Null)
        attref.Rotation = 0
        attref.LayerId = createLayer(ta, acaddoc.Database, "--ALUEBFM-T---------", 7, -1, 0, "", True, True, 0)
        attref.Height = 10
        attref.WidthFactor = 1
        attref.TextString = ""
        ' Appending needs the block reference to be open for write. The new object must then be
        ' registered with the transaction so that it is saved on commit and discarded on abort.
        blk.AttributeCollection.AppendAttribute(attref)
        ta.AddNewlyCreatedDBObject(attref, True)
    End Sub
    ''' <summary>
    ''' Maps a tag name, compared in upper case, to a value computed from the drawing. Unknown tags,
    ''' empty results and any exception give an empty string, which attrib_aktuell_einzel treats as
    ''' "leave unchanged".
    ''' </summary>
    Private Function get_auto_string(ByVal ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal doc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal tag As String, ByVal text As String, ByVal blk As BlockReference) As String

        Dim ite As Integer
        Dim subs As String

        get_auto_string = ""
        Try
            Select Case StrConv(tag, VbStrConv.Uppercase)
                Case "MASSTAB"
                    ' The layout is taken from the space that owns the block, so the scale follows
                    ' the name of the layout the block sits in.
                    Dim blktbl As BlockTableRecord = ta.GetObject(blk.OwnerId, OpenMode.ForRead)
                    Dim lay As Layout = ta.GetObject(blktbl.LayoutId, OpenMode.ForRead)
                    subs = ""
                    ' Collects the trailing digits of the layout name one character at a time,
                    ' growing the suffix while its next character is between "0" and "9". For
                    ' example "A3_100" gives "100" and so "1:100". A name with no trailing digit
                    ' gives an empty string, so the attribute keeps its text.
                    While ((Len(subs) < Len(lay.LayoutName)) And (Strings.Left(Strings.Right(lay.LayoutName, Len(subs) + 1), 1) >= "0") And (Strings.Left(Strings.Right(lay.LayoutName, Len(subs) + 1), 1) <= "9"))
                        subs = Strings.Right(lay.LayoutName, Len(subs) + 1)
                    End While
                    If subs <> "" Then get_auto_string = "1:" & subs
                Case "DRUCKDAT"
                    ' Today's date in day.month.year form.
                    get_auto_string = Format(Now, "dd.MM.yyyy")
                Case "LFDNRKM"
                    ' The file name up to its first hyphen, so "001_A12_GR-01" gives "001_A12_GR";
                    ' a name with no hyphen is returned whole.
                    get_auto_string = System.IO.Path.GetFileNameWithoutExtension(doc.Name)
                    If InStr(1, get_auto_string, "-") > 0 Then
                        get_auto_string = Strings.Left(get_auto_string, InStr(1, get_auto_string, "-") - 1)
                    End If
                Case "PROJEKTNR"
                    get_auto_string = doc.Name
                    get_auto_string = IO.Path.GetDirectoryName(get_auto_string)
                    ' The last folder segment before its first hyphen, so "P123-Haus" gives
                    ' "P123". A folder name with no hyphen yields an empty string, so the
                    ' attribute keeps its text.
                    get_auto_string = get_auto_string.Substring(get_auto_string.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
                    If get_auto_string.Contains("-") Then get_auto_string = get_auto_string.Split("-")(0) Else get_auto_string = ""
                Case "TECHABT" 'Abteilung index
                    ' The name of the folder two levels above the file, which is "ORG" in the
                    ' example used in DoPlotVorb.
                    get_auto_string = IO.Path.GetDirectoryName(doc.Name)
                    get_auto_string = IO.Path.GetDirectoryName(get_auto_string)
                    get_auto_string = get_auto_string.Substring(get_auto_string.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
                Case "INDEX", "DATUMGEZ" 'Datum index
                    ' Looks at index blocks in the same space as blk. Across all of them, refDat
                    ' ends as the latest date found in a tag starting with DATUM, and the last two
                    ' characters of that tag select the matching INDEX tag. For example, if
                    ' DATUM02 holds the latest date, INDEX02's text becomes the INDEX result and
                    ' that date the DATUMGEZ result.
                    Dim Tabellen As ObjectIdCollection = SolnoRel.TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(doc, "*INDEX*", "*")
                    If Tabellen IsNot Nothing AndAlso Tabellen.Count > 0 Then
                        ' A floor value, so only later dates are taken; if none is found, DATUMGEZ
                        ' returns this string.
                        Dim refDat As String = "01.01.1900"
                        Dim LfdNr As String = ""
                        For ite = 0 To Tabellen.Count - 1
                            Dim bl As BlockReference = ta.GetObject(Tabellen(ite), OpenMode.ForRead)
                            subs = ""
                            If bl.OwnerId = blk.OwnerId Then
                                For Each attref As Autodesk.AutoCAD.DatabaseServices.ObjectId In bl.AttributeCollection
                                    Dim attt As AttributeReference = ta.GetObject(attref, OpenMode.ForRead)
                                    If Strings.Left(attt.Tag, 5) = "DATUM" And (IsDate(attt.TextString)) Then
                                        ' refDat is compared as a date, so it may keep any
                                        ' form that IsDate accepts.
                                        If CType(attt.TextString, Date) > CType(refDat, Date) Then
                                            refDat = attt.TextString
                                            subs = Right(attt.Tag, 2)
                                        End If
                                    End If
                                Next
                                For Each attref As Autodesk.AutoCAD.DatabaseServices.ObjectId In bl.AttributeCollection
                                    Dim attt As AttributeReference = ta.GetObject(attref, OpenMode.ForRead)
                                    If attt.Tag = "INDEX" & subs Then LfdNr = attt.TextString
                                Next
                            End If

                        Next
                        ' The same scan serves both tags: INDEX returns the index text found, and
                        ' DATUMGEZ returns the date string.
                        If tag.ToUpper = "INDEX" Then get_auto_string = LfdNr Else get_auto_string = refDat
                    End If
            End Select
        Catch ex As System.Exception
            get_auto_string = ""
        End Try
        If get_auto_string = "" Then
        Else
            get_auto_string = get_auto_string
        End If
    End Function
    ''' <summary>
    ''' Reads one property of the attribute tagged stname in atts and formats it with stformat; if
    ''' several attributes carry the tag, the last one wins. Left-aligned text uses Position and any
    ''' other alignment uses AlignmentPoint, since the alignment point is the anchor for those. A
    ''' missing tag or an unknown property name returns a readable message instead of throwing.
    ''' </summary>
    Private Function get_auto_string_Attrib(ByVal ta As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal stname As String, ByVal stwert As String, ByVal stformat As String, ByVal atts As AttributeCollection) As String
        Dim att As AttributeReference = Nothing
        For Each attref As Autodesk.AutoCAD.DatabaseServices.ObjectId In atts
            Dim attt As AttributeReference = ta.GetObject(attref, OpenMode.ForWrite)
            If attt.Tag = stname Then att = attt
        Next
        If att Is Nothing Then
            Return " Attribut <" & stname & "> nicht gefunden "
        End If

        Dim x, y, z As Double
        If att.HorizontalMode = TextHorizontalMode.TextLeft Then
            x = att.Position.X
            y = att.Position.Y
            z = att.Position.Z
        Else
            x = att.AlignmentPoint.X
            y = att.AlignmentPoint.Y
            z = att.AlignmentPoint.Z
        End If
        Select Case StrConv(stwert, VbStrConv.Uppercase)
            Case "X"
                get_auto_string_Attrib = Format(x, stformat)
            Case "Y"
                get_auto_string_Attrib = Format(y, stformat)
            Case "Z"
                get_auto_string_Attrib = Format(z, stformat)
            Case "ROT"
                get_auto_string_Attrib = Format(att.Rotation, stformat)
            Case "HEIGHT"
                get_auto_string_Attrib = Format(att.Height, stformat)
            Case "STYLE"
                get_auto_string_Attrib = Format(att.TextStyleName, stformat)
            Case "WERT"
                get_auto_string_Attrib = Format(att.TextString, stformat)
            Case "NAME"
                get_auto_string_Attrib = Format(att.Tag, stformat)
            Case "LAYER"
                get_auto_string_Attrib = Format(att.Layer, stformat)
            Case "COLOR"
                get_auto_string_Attrib = Format(att.Color, stformat)
            Case "LINETYPE"
                get_auto_string_Attrib = Format(att.Linetype, stformat)
            Case "LINEWEIGHT"
                get_auto_string_Attrib = Format(att.LineWeight, stformat)
            Case "LINETYPESCALE"
                get_auto_string_Attrib = Format(att.LinetypeScale, stformat)
            Case Else
                Return " Attributwert <" & stwert & "> nicht erkannt "
        End Select
    End Function
    ''' <summary>
    ''' Follows the same pattern for the block reference itself. It reads position, rotation, scale
    ''' factors or display properties, selected by upper-cased name and formatted with stformat; an
    ''' unknown name returns a message string.
    ''' </summary>
    Private Function get_auto_string_Block(ByVal stwert As String, ByVal stformat As String, ByRef bl As BlockReference) As String
        Dim p As Point3d
        p = bl.Position
        Select Case StrConv(stwert, VbStrConv.Uppercase)
            Case "X"
                Return Format(p.X, stformat)
            Case "Y"
                Return Format(p.Y, stformat)
            Case "Z"
                Return Format(p.Z, stformat)
            Case "ROT"
                Return Format(bl.Rotation, stformat)
            Case "SCALEX"
                Return Format(bl.ScaleFactors.X, stformat)
            Case "SCALEY"
                Return Format(bl.ScaleFactors.Y, stformat)
            Case "SCALEZ"
                Return Format(bl.ScaleFactors.Z, stformat)
            Case "NAME"
                Return Format(bl.Name, stformat)
            Case "LAYER"
                Return Format(bl.Layer, stformat)
            Case "COLOR"
                Return Format(bl.Color, stformat)
            Case "LINETYPE"
                Return Format(bl.Linetype, stformat)
            Case "LINEWEIGHT"
                Return Format(bl.LineWeight, stformat)
            Case "LINETYPESCALE"
                Return Format(bl.LinetypeScale, stformat)
            Case Else
                Return " Blockwert <" & stwert & "> nicht erkannt "
        End Select

    End Function
    ''' <summary>
    ''' Nothing is undone on unload, so the event handlers stay attached for the session.
    ''' </summary>
    Public Sub Terminate() Implements IExtensionApplication.Terminate

    End Sub

    ''' <summary>
    ''' Unlocks every locked layer so that entities on it can be opened for write, and returns the
    ''' layer names for ReLockLayers. A layer that cannot be opened is skipped and remains as it
    ''' was.
    ''' </summary>
    Public Function UnLockLayers(doc As Document, ta As Transaction) As System.Collections.Specialized.StringCollection
        Dim t As LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)

        Dim lockedLayers As New System.Collections.Specialized.StringCollection()

        For Each l As ObjectId In t
            Try
                Dim ltr As LayerTableRecord = CType(ta.GetObject(l, OpenMode.ForWrite), LayerTableRecord)
                If ltr.IsLocked Then
                    ltr.IsLocked = False
                    lockedLayers.Add(ltr.Name)
                End If
            Catch ex As System.Exception

            End Try
        Next

        Return lockedLayers
    End Function

    ''' <summary>
    ''' Relocks, by name, only the layers that UnLockLayers recorded, so a layer created during the
    ''' run, such as the one from createLayer, stays unlocked. The list must come from UnLockLayers
    ''' called in the same transaction.
    ''' </summary>
    Public Sub ReLockLayers(doc As Document, ta As Transaction, LockedLayers As System.Collections.Specialized.StringCollection)
        Dim t As LayerTable = CType(ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite), LayerTable)
        For Each l As ObjectId In t
            Try
                Dim ltr As LayerTableRecord = CType(ta.GetObject(l, OpenMode.ForWrite), LayerTableRecord)
                If LockedLayers.Contains(ltr.Name) Then ltr.IsLocked = True
            Catch ex As System.Exception

            End Try
        Next
    End Sub

End Class
