' Prepares a drawing for plotting and saving by refreshing title-block attributes and filling FMS
' attributes on selected blocks from the drawing's file name and folder names. Initialize
' subscribes to document activation. DocChanged hooks BeginSave and CommandWillStart on the active
' document, so a PLOT command or the start of a save both run DoPlotVorb. DoPlotVorb does all its
' work in one transaction under a document lock: it unlocks layers, rewrites attributes through
' the helper methods, locks the layers again and commits. saveDoc is the only shared state; it
' tells DoPlotVorb which document is being saved.
Imports System.Runtime.InteropServices
Imports TORTERIO.SolnoRel
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports System.Collections.Specialized
Imports BricscadApp

Public Class cMain
    Implements Teigha.Runtime.IExtensionApplication
    Private AcadAppCom As BricscadApp.AcadApplication
    ''' <summary>
    ''' Holds a value only while startSave runs, so DoPlotVorb updates the drawing being saved
    ''' rather than whichever one is active. It is Nothing at every other time, and DoPlotVorb then
    ''' uses the active document.
    ''' </summary>
    Private saveDoc As Document = Nothing


    ''' <summary>
    ''' The handler is subscribed first, and then DocChanged is called directly for the document
    ''' that is already open when the module loads, because no DocumentActivated event arrives for
    ''' it.
    ''' </summary>
    Public Sub Initialize() Implements Teigha.Runtime.IExtensionApplication.Initialize
        AddHandler Bricscad.ApplicationServices.Application.DocumentManager.DocumentActivated, AddressOf DocChanged
        AcadAppCom = Bricscad.ApplicationServices.Application.AcadApplication
        DocChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Ignores its arguments and always works on MdiActiveDocument. Removing each handler before
    ''' adding it keeps one subscription per document, even though activation repeats. Without the
    ''' removal, each reactivation would add another handler and DoPlotVorb would run several times
    ''' per PLOT. Exceptions are swallowed, so a failed hook leaves the document without handlers
    ''' and reports nothing.
    ''' </summary>
    Public Sub DocChanged(sender As Object, e As Bricscad.ApplicationServices.DocumentCollectionEventArgs)
        Try
            Dim d As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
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
    ''' Declared as a Function with no return type, so it returns Nothing. The comparison is on the
    ''' upper-cased global name, so PLOT is matched in any casing, and no other command is matched.
    ''' </summary>
    Public Function CommandWillstart(sender As Object, e As Bricscad.ApplicationServices.CommandEventArgs)
        If e.GlobalCommandName.ToUpper = "PLOT" Then DoPlotVorb()
    End Function


    ''' <summary>
    ''' Asks get_auto_string for a value for each attribute of the reference and writes it only when
    ''' the result is not empty, so tags with no automatic value keep their text. Errors that occur
    ''' before the first On Error GoTo 0 jump to label 1 and return. After that statement has run,
    ''' exceptions go up to the Try in DoPlotVorb.
    ''' </summary>
    Private Sub attrib_aktuell_einzel(ByVal blk As Teigha.DatabaseServices.BlockReference,
                                             ByVal ta As Teigha.DatabaseServices.Transaction, doc As Bricscad.ApplicationServices.Document)

        On Error GoTo 1
        Dim attid As ObjectId

        Dim str As String = ""

        For Each attid In blk.AttributeCollection
            Dim acAttRef As AttributeReference = ta.GetObject(attid, OpenMode.ForWrite)
            str = str & "  Tag: " & acAttRef.Tag _
            & "   Value: " & acAttRef.TextString & "    "


            On Error GoTo 0
            Dim Stringout As String = get_auto_string(ta, doc, acAttRef.Tag, acAttRef.TextString, blk)

            If Stringout <> String.Empty Then
                acAttRef.TextString = Stringout
            End If

        Next
1:

        Return
    End Sub
    ''' <summary>
    ''' Finds the Document that owns the database being saved. The Finally clears saveDoc, so later
    ''' PLOT calls fall back to the active document even if DoPlotVorb throws.
    ''' </summary>
    Public Sub startSave(ByVal sender As Object, ByVal e As DatabaseIOEventArgs)
        saveDoc = Bricscad.ApplicationServices.Application.DocumentManager.GetDocument(CType(sender, Database))
        Try
            DoPlotVorb() 'speichern anhalten selbst sinnlos ?
        Finally
            saveDoc = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Holds the fields taken from the part of a file name before its first hyphen. Fields that are
    ''' never assigned stay Nothing, and VB's = treats Nothing as equal to String.Empty, which is
    ''' how the callers detect a missing field.
    ''' </summary>
    Private Structure KMFileNameInfos
        Public ObjNr As String
        Public PlanNr As String
        Public PlanArt As String
    End Structure
    ''' <summary>
    ''' Returns a value only when the name contains a hyphen after its first character. Only the
    ''' text before the first hyphen is split on underscores. For example, 035_001_DI-07002_Suedring
    ''' gives 035_001_DI, which has three fields: ObjNr 035, PlanNr 001 and PlanArt DI. Four or more
    ''' fields, or no hyphen, return an empty nullable, so HasValue is False.
    ''' </summary>
    Private Function GetFieldInfoFromFileName(fileName As String) As KMFileNameInfos?

        ' full FlName = 35_001_DI_07002-314_Suedring.dwg
        '               001  035_001_DI.dwg
        '               353_001.dwg
        'eigentlich: [KmObNr]_[KmPlanNr]_[KmPlanArt]-[KmProjektNr]_[Zusatz].dwg
        'KmPlanArt (optional):    z.B. DI, 02 oder 03

        If Not fileName = String.Empty AndAlso fileName.IndexOf("-") > 0 Then
            Dim mStr = fileName.Substring(0, fileName.IndexOf("-"))
            Dim fields() = mStr.Split({"_"c})


            Select Case fields.Length
                Case 1 '001
                    Return New KMFileNameInfos With {.PlanNr = mStr}

                Case 2 'nn_001, 001_002, 001_DI
                    ' A first field of exactly three characters is taken as the object number. So
                    ' 035_001 gives ObjNr 035 and PlanNr 001, and 001_DI gives ObjNr 001 and
                    ' PlanNr DI. A first field of any other length, as in 35_DI, gives PlanNr 35
                    ' and PlanArt DI.
                    If fields(0).Length = 3 Then 'Objnr 001 da
                        Return New KMFileNameInfos With {.ObjNr = fields(0), .PlanNr = fields(1)}
                    Else '001_002, 001_DI
                        Return New KMFileNameInfos With {.PlanNr = fields(0), .PlanArt = fields(1)}
                    End If

                Case 3
                    Return New KMFileNameInfos With {.ObjNr = fields(0), .PlanNr = fields(1), .PlanArt = fields(2)}

            End Select

        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Updates the title blocks on layouts, named like *_NORM_*, and copies derived values into
    ''' each selected block that shares an owner with a title block. On success it commits the
    ''' transaction. On any exception it disposes the transaction without committing, which rolls
    ''' back every change including the layer unlocking, and then shows the error text.
    ''' </summary>
    Public Sub DoPlotVorb()

        Dim ta As Transaction = Nothing
        Dim lock As DocumentLock = Nothing
        Try

            ' A document that is being saved takes precedence over the active document.
            Dim acaddoc As Document = If(saveDoc, Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument)
            ta = acaddoc.Database.TransactionManager.StartTransaction()
            lock = acaddoc.LockDocument()

            ' Entities on locked layers cannot be opened for write. The names returned here are
            ' exactly the layers that were unlocked, so that ReLockLayers restores only those.
            Dim lockedLayers As Specialized.StringCollection = UnLockLayers(acaddoc, ta) 'gesperrte Layer für Plot freigeben


            Dim ed As Bricscad.EditorInput.Editor = acaddoc.Editor
            Dim objs As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, "HB_AL_UEBERNAHME", "B_HB_AL_UEBE_B", False, False, "")  'Flächen, nur falls im Plan vorhanden
            Dim col As DBObjectCollection = Nothing
            ' col stays Nothing when no matching block is found, and the inner loop below is then
            ' skipped for every title block.
            If objs IsNot Nothing AndAlso objs.Count > 0 Then col = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(objs, ta, OpenMode.ForWrite)

            Dim BlockCol As ObjectIdCollection = TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(acaddoc, "*_NORM_*", "*")

            If BlockCol IsNot Nothing AndAlso BlockCol.Count > 0 Then


                For Each blockId As ObjectId In BlockCol

                    ' Refreshing the title block first means that the PROJEKTNR value read below
                    ' already holds the value derived from the folder name.
                    Dim blch As Teigha.DatabaseServices.BlockReference = ta.GetObject(blockId, OpenMode.ForWrite)

                    attrib_aktuell_einzel(blch, ta, acaddoc)


                    If col IsNot Nothing AndAlso col.Count > 0 Then

                        For Each blk As Teigha.DatabaseServices.Entity In col

                            If TypeOf blk Is BlockReference Then 'grundsätzlcih name auch erlauben ?

                                Dim blCoverd As BlockReference = blk
                                ' This is the title block's definition. It is used only to skip
                                ' title blocks that come from an external reference.
                                Dim blt As BlockTableRecord = ta.GetObject(blch.BlockTableRecord, OpenMode.ForRead)

                                ' Equal OwnerId means both references sit in the same space or
                                ' layout block. A selected block is filled only from a title block
                                ' on its own layout.
                                If blch.OwnerId = blCoverd.OwnerId Then  ' block teilt profiledef
                                    If Not blt.IsFromExternalReference Then 'soll auch nicht von xref kommen

                                        blch = blch

                                        ' Creates any missing FMS tag first, so that each FMS
                                        ' attribute written below exists on the reference. DWFNAME
                                        ' and EXPORTSUBFOLDER are not among the tags that
                                        ' AddRKVatts creates.
                                        AddRKVatts(blCoverd, ta, acaddoc)

                                        Dim fieldInfo = GetFieldInfoFromFileName(System.IO.Path.GetFileNameWithoutExtension(acaddoc.Name))
                                        ' Falls back to 001 when the file name has no object
                                        ' number. planArt carries a leading underscore, so planNr
                                        ' & planArt gives 001_DI, or just 001 when there is no
                                        ' plan type.
                                        Dim objNr = If(fieldInfo.HasValue AndAlso Not fieldInfo.Value.ObjNr = String.Empty, fieldInfo.Value.ObjNr, "001")
                                        Dim planNr = If(fieldInfo.HasValue AndAlso Not fieldInfo.Value.PlanNr = String.Empty, fieldInfo.Value.PlanNr, "")
                                        Dim planArt = If(fieldInfo.HasValue AndAlso Not fieldInfo.Value.PlanArt = String.Empty, "_" & fieldInfo.Value.PlanArt, "")

                                        Dim folderStr As String = System.IO.Path.GetDirectoryName(acaddoc.Name)
                                        ' Keeps the name of the drawing's folder after its first
                                        ' hyphen. For example, ...\07002-Suedring\plan.dwg gives
                                        ' Suedring. With no hyphen, IndexOf returns -1, so the
                                        ' whole folder name is kept.
                                        folderStr = folderStr.Substring(folderStr.LastIndexOf("\") + 1)
                                        folderStr = folderStr.Substring(folderStr.IndexOf("-") + 1)

                                        With CType(blCoverd, BlockReference)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSANLEGEN", "JA", False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSLIEGID", TORTERIOAcTools.BlockRefGetAttValue(ta, blch.AttributeCollection, "PROJEKTNR"), False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSLIEGNAME", TORTERIOAcTools.BlockRefGetAttValue(ta, blch.AttributeCollection, "PROJEKTNR") & "_" & folderStr, False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSOBJID", objNr, False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSOBJNAME", TORTERIOAcTools.BlockRefGetAttValue(ta, blch.AttributeCollection, "PROJEKTNR") & "_" & objNr & "_" & folderStr, False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSPLANNAME", System.IO.Path.GetFileNameWithoutExtension(acaddoc.Name), False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSPLANNAMEID", planNr & planArt, False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSPLANART", "GESCHOSSPLAN", False, False)

                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "DWFNAME", TORTERIOAcTools.BlockRefGetAttValue(ta, blch.AttributeCollection, "PROJEKTNR") & "-" & System.IO.Path.GetFileNameWithoutExtension(acaddoc.Name), False, False) 'oder was ist hier gewollt ?

                                            Dim orgName As String = System.IO.Path.GetDirectoryName(acaddoc.Name)
                                            ' orgName becomes the name of the grandparent folder.
                                            ' For example, C:\Org\07002-Suedring\plan.dwg becomes
                                            ' C:\Org\07002-Suedring, then C:\Org, then Org. A
                                            ' missing directory gives an empty string instead of
                                            ' an exception.
                                            If Not String.IsNullOrEmpty(orgName) Then orgName = System.IO.Path.GetDirectoryName(orgName)
                                            If orgName Is Nothing Then orgName = ""
                                            orgName = orgName.Substring(orgName.LastIndexOf("\") + 1)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSORGNAME", orgName, False, False)

                                            ' With Org, PROJEKTNR 07002 and Suedring this gives
                                            ' Org\07002_Suedring\\PLANARCHIV\BESTANDSPLAENE\. VB
                                            ' strings have no escapes, so both backslashes stay as
                                            ' written. The same value is written to both FMSPFAD
                                            ' and EXPORTSUBFOLDER.
                                            Dim pfad As String = orgName & "\" & TORTERIOAcTools.BlockRefGetAttValue(ta, blch.AttributeCollection, "PROJEKTNR") & "_" & folderStr & "\\PLANARCHIV\BESTANDSPLAENE\"
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "FMSPFAD", pfad, False, False)
                                            TORTERIOAcTools.BlockRefSetAttValue(ta, .AttributeCollection, "EXPORTSUBFOLDER", pfad, False, False)


                                        End With

                                    End If
                                End If
                            End If
                        Next
                    End If
                Next


            End If

            ' Relocking happens inside the same transaction before Commit, so the restored lock
            ' state is saved together with the attribute changes.
            ReLockLayers(acaddoc, ta, lockedLayers)


            ta.Commit()
            ta.Dispose()
            ' The transaction is disposed before the lock is released, so the document stays
            ' locked until the changes are final.
            lock.Dispose()


            Return
        Catch ex As System.Exception
            If ta IsNot Nothing Then ta.Dispose()
            If lock IsNot Nothing Then lock.Dispose()
            MsgBox("Es ist ein Fehler in der Plotvorbereitung aufgetreten." & vbCrLf & vbCrLf & ex.ToString, vbCritical, "Fehler bei Plotvorbereitung")
        End Try


    End Sub


    ''' <summary>
    ''' Adds each of the ten FMS tags that the reference lacks, as an empty attribute. An exception
    ''' stops the remaining checks, but attributes already appended remain in the transaction.
    ''' </summary>
    Private Sub AddRKVatts(ByVal blk As Teigha.DatabaseServices.BlockReference,
                                      ByVal ta As Teigha.DatabaseServices.Transaction,
                                      ByVal acaddoc As Bricscad.ApplicationServices.Document)

        Try

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSANLEGEN", OpenMode.ForRead) Is Nothing Then _
               Addattribute(ta, acaddoc, blk, "FMSANLEGEN")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSLIEGID", OpenMode.ForRead) Is Nothing Then _
                Addattribute(ta, acaddoc, blk, "FMSLIEGID")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSLIEGNAME", OpenMode.ForRead) Is Nothing Then _
                Addattribute(ta, acaddoc, blk, "FMSLIEGNAME")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSOBJID", OpenMode.ForRead) Is Nothing Then _
               Addattribute(ta, acaddoc, blk, "FMSOBJID")


            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSOBJNAME", OpenMode.ForRead) Is Nothing Then _
                Addattribute(ta, acaddoc, blk, "FMSOBJNAME")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANNAME", OpenMode.ForRead) Is Nothing Then _
               Addattribute(ta, acaddoc, blk, "FMSPLANNAME")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANART", OpenMode.ForRead) Is Nothing Then _
                Addattribute(ta, acaddoc, blk, "FMSPLANART")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSORGNAME", OpenMode.ForRead) Is Nothing Then _
               Addattribute(ta, acaddoc, blk, "FMSORGNAME")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPFAD", OpenMode.ForRead) Is Nothing Then _
               Addattribute(ta, acaddoc, blk, "FMSPFAD")

            If TORTERIOAcTools.BlockRefGetAttRef(ta, blk.AttributeCollection, "FMSPLANNAMEID", OpenMode.ForRead) Is Nothing Then _
                Addattribute(ta, acaddoc, blk, "FMSPLANNAMEID")

        Catch ex As System.Exception
        End Try


    End Sub


    ''' <summary>
    ''' Builds an attribute reference with no definition, at the block's insertion point, with
    ''' height 10, on a layer returned by createLayer. It is appended to the block before
    ''' AddNewlyCreatedDBObject so that the transaction tracks it. The reference must already be
    ''' open for write, which DoPlotVorb ensures by opening col ForWrite.
    ''' </summary>
    Private Sub Addattribute(ByVal ta As Teigha.DatabaseServices.Transaction,
                                        ByVal acaddoc As Bricscad.ApplicationServices.Document,
                                        ByVal blk As Teigha.DatabaseServices.BlockReference, Attname As String)

        Dim AcAttRef As New Teigha.DatabaseServices.AttributeReference(blk.Position, "", Attname, ObjectId.Null)


        AcAttRef.Rotation = 0
        With AcAttRef
            .LayerId = TORTERIOAcTools.createLayer(ta, acaddoc.Database, "--ALUEBFM-T---------", 7, -1, 0, "", True, True, 0)
            .Height = 10
            .WidthFactor = 1
            .TextString = ""
            blk.AttributeCollection.AppendAttribute(AcAttRef)
            ta.AddNewlyCreatedDBObject(AcAttRef, True)
        End With


    End Sub
    ''' <summary>
    ''' Maps an attribute tag, in any casing, to its automatic value. Unknown tags and any exception
    ''' give an empty string, which attrib_aktuell_einzel treats as "leave the text unchanged".
    ''' </summary>
    Private Function get_auto_string(ta As Transaction, doc As Document, tag As String, text As String, blk As Teigha.DatabaseServices.BlockReference) As String

        Dim str_out As String = ""

        Try

            Select Case StrConv(tag, VbStrConv.Uppercase)

                Case "MASSTAB"
                    ' Masstab
                    Dim acBlkTblRec As BlockTableRecord
                    ' The owner of the title block is the layout's block table record, so its
                    ' LayoutId leads to the layout whose name holds the scale.
                    acBlkTblRec = ta.GetObject(blk.OwnerId, OpenMode.ForRead)
                    Dim lay As Layout = ta.GetObject(acBlkTblRec.LayoutId, OpenMode.ForRead)


                    Dim strMassst As String = ""
                    ' Masstab vom Layoutnamen abschneiden.
                    While Len(strMassst) < Len(lay.LayoutName) AndAlso Mid(lay.LayoutName, Len(lay.LayoutName) - Len(strMassst), 1) >= "0" AndAlso Mid(lay.LayoutName, Len(lay.LayoutName) - Len(strMassst), 1) <= "9"
                        strMassst = Right(lay.LayoutName, Len(strMassst) + 1)
                    End While

                    If strMassst <> "" Then str_out = "1:" & strMassst

                Case "DRUCKDAT"
                    ' The print date is the current date formatted dd.MM.yyyy.
                    str_out = Format(Now(), "dd.MM.yyyy")


                Case "LFDNRKM"
                    str_out = System.IO.Path.GetFileNameWithoutExtension(doc.Name)
                    ' The file name up to its first hyphen. For example, 035_001_DI-07002_Suedring
                    ' gives 035_001_DI. A name with no hyphen is returned whole.
                    If InStr(1, str_out, "-", CompareMethod.Binary) > 0 Then str_out = Left(str_out, InStr(1, str_out, "-", CompareMethod.Binary) - 1)

                Case "PROJEKTNR"
                    str_out = doc.Name
                    Dim sstr_out As String = System.IO.Path.GetDirectoryName(str_out)
                    ' The name of the drawing's own folder. Its part before the first hyphen
                    ' becomes the project number, so 07002-Suedring gives 07002. A folder without
                    ' a hyphen gives an empty result, and the attribute is left unchanged.
                    str_out = sstr_out.Substring(sstr_out.LastIndexOf("\") + 1)

                    If str_out.Contains("-") Then
                        str_out = str_out.Split("-"c)(0)
                    Else
                        str_out = ""
                    End If

                Case "TECHABT"

                    Dim sstr_out As String = System.IO.Path.GetDirectoryName(doc.Name)
                    sstr_out = System.IO.Path.GetDirectoryName(sstr_out)
                    ' The grandparent folder name, derived in the same way as FMSORGNAME in
                    ' DoPlotVorb.
                    str_out = sstr_out.Substring(sstr_out.LastIndexOf("\") + 1)


                Case "INDEX", "DATUMGEZ"
                    Dim Index As Integer
                    ' Looks only at references named like *INDEX* on layouts that share the title
                    ' block's owner. It picks the latest date found in any attribute whose tag
                    ' starts with DATUM.
                    Dim BlockIDs As ObjectIdCollection = TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(doc, "*INDEX*", "*")


                    If BlockIDs IsNot Nothing AndAlso BlockIDs.Count > 0 Then

                        ' Starts at 01.01.1900, so only later dates count. Without one, DATUMGEZ
                        ' receives 01.01.1900 and INDEX stays empty. maxDate is later parsed by
                        ' character position, so a date stored from an attribute must be laid out
                        ' as dd.MM.yyyy, or the handler returns an empty string.
                        Dim maxDate As String = "01.01.1900"
                        Dim maxindex As String = ""
                        For Index = 0 To BlockIDs.Count - 1
                            Dim bl As BlockReference = ta.GetObject(BlockIDs(Index), OpenMode.ForRead)
                            'mit attributfeld datum vergleichen
                            Dim IndexZaehler As String = ""

                            If bl.OwnerId = blk.OwnerId Then

                                For Each attRefId As ObjectId In bl.AttributeCollection

                                    Dim attRef As AttributeReference = ta.GetObject(attRefId, OpenMode.ForRead)

                                    If Left(attRef.Tag, 5) = "DATUM" And IsDate(CType(attRef, DBText).TextString) Then
                                        If CDate(CType(attRef, DBText).TextString) > New Date(maxDate.Substring(6, 4), maxDate.Substring(3, 2), maxDate.Substring(0, 2)) Then
                                            maxDate = CType(attRef, DBText).TextString
                                            ' The last two characters of the winning DATUM tag
                                            ' select the matching index tag. For example, DATUM03
                                            ' leads to INDEX03 in the second loop.
                                            IndexZaehler = Right(attRef.Tag, 2)

                                        End If
                                    End If

                                Next

                                'mit datum dann indexwert ziehen
                                For Each attRefId As ObjectId In bl.AttributeCollection

                                    Dim attRef As AttributeReference = ta.GetObject(attRefId, OpenMode.ForRead)
                                    If attRef.Tag = "INDEX" & IndexZaehler Then
                                        maxindex = CType(attRef, DBText).TextString
                                    End If

                                Next


                            End If
                        Next


                        ' Both tags share the scan, and the original tag decides which of the two
                        ' results is returned.
                        If tag.ToUpper = "INDEX" Then
                            str_out = maxindex
                        Else
                            str_out = maxDate
                        End If

                    End If

            End Select
        Catch ex As System.Exception
            str_out = ""
        End Try

        If str_out = "" Then
        Else
            str_out = str_out


        End If

        Return str_out

    End Function
    ''' <summary>
    ''' Finds the attribute by exact, case-sensitive tag, and the last match wins. It returns a
    ''' formatted property selected by stwert, in any casing. Left-aligned text is located by
    ''' Position and any other alignment by AlignmentPoint. A missing tag or an unknown selector
    ''' returns a message string instead of a value.
    ''' </summary>
    Private Function get_auto_string_Attrib(ByVal ta As Transaction, ByVal stname As String,
                                              ByVal stwert As String, ByVal stformat As String,
                                              ByVal atts As AttributeCollection) As String
        Dim Koord_x, Koord_y, Koord_z As Double
        Dim Attriref As AttributeReference = Nothing

        ' Attributwert ermitteln
        For Each attrefId As ObjectId In atts

            Dim attref As AttributeReference = ta.GetObject(attrefId, OpenMode.ForWrite)
            If attref.Tag = stname Then Attriref = attref
        Next

        If Attriref Is Nothing Then
            get_auto_string_Attrib = " Attribut <" + stname + "> nicht gefunden "
        Else
            ' Koordinaten des Attributes  ermitteln

            If Attriref.HorizontalMode = TextHorizontalMode.TextLeft Then
                Koord_x = Attriref.Position.X
                Koord_y = Attriref.Position.Y
                Koord_z = Attriref.Position.Z
            Else
                Koord_x = Attriref.AlignmentPoint.X
                Koord_y = Attriref.AlignmentPoint.Y
                Koord_z = Attriref.AlignmentPoint.Z
            End If

            Select Case StrConv(stwert, VbStrConv.Uppercase)

                Case "X"
                    get_auto_string_Attrib = Format$(Koord_x, stformat)

                Case "Y"
                    get_auto_string_Attrib = Format$(Koord_y, stformat)

                Case "Z"
                    get_auto_string_Attrib = Format$(Koord_z, stformat)


                Case "ROT"
                    get_auto_string_Attrib = Format$(Attriref.Rotation, stformat)

                Case "HEIGHT"
                    get_auto_string_Attrib = Format$(Attriref.Height, stformat)

                Case "STYLE"
                    get_auto_string_Attrib = Format$(Attriref.TextStyleName, stformat)

                Case "WERT"
                    get_auto_string_Attrib = Format$(Attriref.TextString, stformat)

                Case "NAME"
                    get_auto_string_Attrib = Format$(Attriref.Tag, stformat)

                Case "LAYER"
                    get_auto_string_Attrib = Format$(Attriref.Layer, stformat)

                Case "COLOR"
                    get_auto_string_Attrib = Format$(Attriref.Color, stformat)


                Case "LINETYPE"
                    get_auto_string_Attrib = Format$(Attriref.Linetype, stformat)

                Case "LINEWEIGHT"
                    get_auto_string_Attrib = Format$(Attriref.LineWeight, stformat)

                Case "LINETYPESCALE"
                    get_auto_string_Attrib = Format$(Attriref.LinetypeScale, stformat)


                Case Else
                    get_auto_string_Attrib = " Attributwert <" + stwert + "> nicht erkannt "

            End Select

        End If

    End Function
    ''' <summary>
    ''' Formats a property of the block reference selected by stwert, in any casing. Coordinates
    ''' come from the insertion point. An unknown selector returns a message string.
    ''' </summary>
    Private Function get_auto_string_Block(ByVal stwert As String, ByVal stformat As String,
                                            ByRef bl As BlockReference) As String
        Dim Koord As Teigha.Geometry.Point3d


        Koord = bl.Position

        Select Case StrConv(stwert, VbStrConv.Uppercase)

            Case "X"
                Return Format$(Koord.X, stformat)

            Case "Y"
                Return Format$(Koord.Y, stformat)

            Case "Z"
                Return Format$(Koord.Z, stformat)

            Case "ROT"

                Return Format$(bl.Rotation, stformat)

            Case "SCALEX"
                Return Format$(bl.ScaleFactors.X, stformat)

            Case "SCALEY"
                Return Format$(bl.ScaleFactors.Y, stformat)

            Case "SCALEZ"
                Return Format$(bl.ScaleFactors.Z, stformat)


            Case "NAME"
                Return Format$(bl.Name, stformat)

            Case "LAYER"
                Return Format$(bl.Layer, stformat)

            Case "COLOR"
                Return Format$(bl.Color, stformat)

            Case "LINETYPE"
                Return Format$(bl.Linetype, stformat)

            Case "LINEWEIGHT"
                Return Format$(bl.LineWeight, stformat)

            Case "LINETYPESCALE"
                Return Format$(bl.LinetypeScale, stformat)

            Case Else
                Return " Blockwert <" + stwert + "> nicht erkannt "

        End Select


    End Function


    Public Sub Terminate() Implements Teigha.Runtime.IExtensionApplication.Terminate

    End Sub
    ''' <summary>
    ''' Opens every layer for write and clears its lock flag, recording each name it unlocked. A
    ''' layer that fails to open is skipped and not recorded, so ReLockLayers leaves it alone.
    ''' </summary>
    Function UnLockLayers(doc As Document, ta As Transaction) As Specialized.StringCollection
        'Layer aufschalten und Zustand speichern, damit für Flächenplot nötige Layer plottbar
        Dim lt As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)
        Dim out As New Specialized.StringCollection


        For Each tblRecId As ObjectId In lt
            Try
                Dim lyr As LayerTableRecord = ta.GetObject(tblRecId, OpenMode.ForWrite)

                If lyr.IsLocked Then
                    lyr.IsLocked = False
                    out.Add(lyr.Name)
                End If
            Catch ex As System.Exception
            End Try

        Next

        Return out

    End Function
    ''' <summary>
    ''' Locks again only the layers whose names are in the list. Layers that were unlocked before
    ''' DoPlotVorb, or that were created during it, stay unlocked. Per-layer failures are swallowed.
    ''' </summary>
    Sub ReLockLayers(doc As Document, ta As Transaction, LockedLayers As Specialized.StringCollection)
        'Layer Sperren auf Ursprungszustand
        Dim lt As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite)

        For Each tblRecId As ObjectId In lt
            Try
                Dim lyr As LayerTableRecord = ta.GetObject(tblRecId, OpenMode.ForWrite)

                If LockedLayers.Contains(lyr.Name) Then _
                    lyr.IsLocked = True

            Catch ex As System.Exception
            End Try

        Next
    End Sub
End Class
