' Maintains and queries AutoCAD block definitions and the attribute references of block
' references. It can replace a definition's content with cloned entities from another definition,
' measure a definition's extents, resolve a block name to a block in the drawing or a drawing file
' on disk, test whether a block exists, reposition attributes, and look up an attribute reference
' by tag. Most methods work inside the caller's transaction. BlockExistsInDatabase and
' BlockRefUpdateAttPositions start their own transaction when passed Nothing, and only the
' attribute routine commits it. Failures are reported through MessageAdd2 or swallowed, and the
' method then returns its default value.
#Region "Imports"

Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application

#End Region

#Region "Namespaces"

Namespace SolnoRel
    Partial Public Class TORTERIOAcTools

#Region "Blocks/BlockDefinitions/Attributes: Replace"

        ''' <summary>
        ''' Empties the destination definition, or creates it if it is missing, and then fills it
        ''' with clones of every entity in the source definition, all within the caller's
        ''' transaction. The destination is cleared before the source is looked up. If the source
        ''' name is unknown, the destination is left empty or newly created, and whether that sticks
        ''' depends on the caller committing or aborting TrAct.
        ''' </summary>
        Public Shared Function BlockDefReplace(
                    ByRef TrAct As Transaction,
                    ByRef AcadDocDB As Database,
                    SourceBlockName As String,
                    DestBlockName As String
                ) As Boolean
            Dim success As Boolean = False
            Try
                If Not AcadDocDB Is Nothing AndAlso Not TrAct Is Nothing Then
                    If Not SourceBlockName Is Nothing AndAlso SourceBlockName.Length > 0 Then
                        If Not DestBlockName Is Nothing AndAlso DestBlockName.Length > 0 Then
                            ' The block table is opened for write because a new destination record
                            ' may have to be added to it.
                            Dim acBlkTbl As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForWrite)

                            Dim acBlkDest As BlockTableRecord = Nothing
                            Try
                                ' The block table indexer throws when the name is not defined.
                                ' That exception is caught, so acBlkDest stays Nothing and the
                                ' creation branch below runs.
                                acBlkDest = TrAct.GetObject(acBlkTbl(DestBlockName), OpenMode.ForWrite)
                            Catch ex As System.Exception
                                ' Blockdefinition enthält noch keinen Bestand
                            End Try
                            If Not acBlkDest Is Nothing Then
                                ' Inhalt löschen::: --------------------------------------------------------------------------

                                For Each item As ObjectId In acBlkDest
                                    ' Each existing entity is erased individually, so the record
                                    ' stays in place and keeps its name and ObjectId for existing
                                    ' references.
                                    Dim ent As DBObject = TrAct.GetObject(item, OpenMode.ForWrite)
                                    ent.Erase()
                                Next
                            Else
                                ' A new record only gets its name. It has to be added to the table
                                ' before AddNewlyCreatedDBObject registers it with the
                                ' transaction.
                                acBlkDest = New BlockTableRecord()
                                acBlkDest.Name = DestBlockName
                                acBlkTbl.Add(acBlkDest)
                                TrAct.AddNewlyCreatedDBObject(acBlkDest, True)
                            End If

                            ' Neue Definition anhängen: ------- ----------------------------------------------------------

                            Dim acBlkSrc As BlockTableRecord = Nothing
                            Try
                                ' An unknown source name throws from the indexer, and that is
                                ' reported as a missing source definition.
                                acBlkSrc = TrAct.GetObject(acBlkTbl(SourceBlockName), OpenMode.ForWrite)

                                For Each id As ObjectId In acBlkSrc
                                    Dim item As Entity = getEntityByObjectID(TrAct, id, OpenMode.ForRead)
                                    ' Each entity is read through getEntityByObjectID and cloned
                                    ' in memory, so the source definition itself is not changed.
                                    ' The clone becomes a new object owned by the destination.
                                    Dim ent As Entity = item.Clone
                                    acBlkDest.AppendEntity(ent)
                                    TrAct.AddNewlyCreatedDBObject(ent, True)
                                Next
                                ' Success is set only after every source entity has been copied.
                                ' Any earlier exit leaves it False.
                                success = True
                            Catch ex As System.Exception
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Quellblockdefinition existiert nicht", ex)
                            End Try
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Ziel-Blockname an Funktion übergeben")
                        End If
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Quell-Blockname an Funktion übergeben")
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Document an Funktion übergeben")
                End If
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockdefinition/-update aufgetreten", ex)
            End Try
            Return success
        End Function

#End Region

#Region "Blocks/BlockDefinitions/Attributes: Palette"

        ''' <summary>
        ''' Opens the definition by id through getObjectByObjectID and delegates to the
        ''' BlockTableRecord overload. Returns Nothing if opening or measuring throws.
        ''' </summary>
        Public Shared Function BlockDefExtents(
                    ByRef TrAct As Transaction,
                    ByRef BlDefID As ObjectId,
                    IncludeAttDefs As Boolean
                ) As Point3d()
            Dim retPTs As Point3d() = Nothing
            Try
                Dim BlDef As BlockTableRecord = getObjectByObjectID(TrAct, BlDefID, OpenMode.ForRead)
                retPTs = BlockDefExtents(TrAct, BlDef, IncludeAttDefs)
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex)
            End Try
            Return retPTs
        End Function

        Public Shared Function BlockDefExtents(
                    ByRef TrAct As Transaction,
                    ByRef BlDef As BlockTableRecord,
                    IncludeAttDefs As Boolean
                ) As Point3d()

            ' Measuring is left entirely to AcadVersionSpecific. Callers such as BlockDefExtents2
            ' expect a two-point array here.
            Return AcadVersionSpecific.BlockDefExtents(TrAct, BlDef, IncludeAttDefs)

        End Function

        ''' <summary>
        ''' Measures a definition by inserting a temporary reference at the origin of model space
        ''' and reading its geometric extents. On success it returns {min, max}; on any failure it
        ''' returns an empty array.
        ''' </summary>
        Public Shared Function BlockDefExtents(
                    ByRef AcadDocDB As Database,
                    BlDefID As ObjectId
                ) As Point3d()
            Dim retPts() As Point3d = New Point3d(-1) {}
            Dim myTrans As Transaction = Nothing
            Dim modSpaceBTR As BlockTableRecord = Nothing
            Dim BlRef As BlockReference = Nothing
            Try
                ' This uses a private transaction that is never committed. Disposing it in Finally
                ' aborts it, so the temporary reference never persists in model space.
                myTrans = AcadDocDB.TransactionManager.StartTransaction
                modSpaceBTR = getModelSpace(myTrans, AcadDocDB, OpenMode.ForWrite)

                BlRef = New BlockReference(New Point3d(), BlDefID)
                modSpaceBTR.AppendEntity(BlRef)
                myTrans.AddNewlyCreatedDBObject(BlRef, True)

                ' Converting to a static block makes the extents reflect the reference's current
                ' geometry rather than a dynamic representation.
                BlRef.ConvertToStaticBlock()

                ' Because the insertion point is the origin, the extents are expressed in the
                ' definition's own coordinates.
                retPts = New Point3d() {BlRef.GeometricExtents.MinPoint, BlRef.GeometricExtents.MaxPoint}

                BlRef.Erase()
                BlRef.Dispose()

            Catch ex As System.Exception
            Finally
                If Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
            End Try
            Return retPts
        End Function

        ''' <summary>
        ''' Wraps the point-array result in an Extents3d. If the measurement does not yield exactly
        ''' two points, or if it throws, a default Extents3d is returned. isErrorCritical only
        ''' decides whether the message is posted as an error or as a warning.
        ''' </summary>
        Public Shared Function BlockDefExtents2(
                    ByRef TrAct As Transaction,
                    ByRef BlDefID As ObjectId,
                    IncludeAttDefs As Boolean,
                    Optional isErrorCritical As Boolean = True
                ) As Extents3d
            Dim retExt As Extents3d
            retExt = New Extents3d
            Try
                Dim BlDef As BlockTableRecord = getObjectByObjectID(TrAct, BlDefID, OpenMode.ForRead)
                Dim Pts() As Point3d = BlockDefExtents(TrAct, BlDef, IncludeAttDefs)
                ' The check for exactly two points guards against Nothing and against the empty
                ' array that other measuring paths can produce.
                If Not Pts Is Nothing AndAlso Pts.GetLength(0) = 2 Then
                    retExt = New Extents3d(Pts(0), Pts(1))
                Else
                    If isErrorCritical Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                    End If
                End If
            Catch ex As System.Exception
                If isErrorCritical Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warning)
                End If
            End Try
            Return retExt
        End Function

        ''' <summary>
        ''' Convenience overload that passes the document's database on to the Database overload.
        ''' </summary>
        Public Shared Function BlockNameToFullName(
                    ByRef TrAct As Transaction,
                    ByRef AcadDoc As Document,
                    BlockName As String,
                    Paths As String(),
                    SearchSubDirs As Boolean) As String
            Return BlockNameToFullName(TrAct, AcadDoc.Database, BlockName, Paths, SearchSubDirs)
        End Function

        ''' <summary>
        ''' Resolves a block name, with or without a folder and a .dwg ending. If a block of that
        ''' base name already exists in the database, the block name is returned. Otherwise the full
        ''' path of the first matching drawing file under the search roots is returned. If neither
        ''' is found, an empty string is returned.
        ''' </summary>
        Public Shared Function BlockNameToFullName(
                    ByRef TrAct As Transaction,
                    ByRef AcadDocDB As Database,
                    BlockName As String,
                    Paths As String(),
                    SearchSubDirs As Boolean) As String
            Dim retStr = ""

            ' An empty name skips all lookups and yields "".
            If BlockName.Length > 0 Then
                Dim BNU As String = ""
                BNU = BlockName.ToUpper
                ' The extension is stripped so that the name can be compared with block table
                ' entries. For example, "Sub\Valve.dwg" becomes "SUB\VALVE".
                If BNU.ToUpper.EndsWith(".DWG") Then
                    BNU = Left(BNU, BNU.Length - 4)
                End If
                ' For the database lookup only the part that TORTERIO_StringPart returns for index
                ' -1 is used, and only when the name contains a backslash.
                Dim shType1Name As String = BNU
                If Not shType1Name.IndexOf("\"c) < 0 Then
                    shType1Name = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BNU, -1, "\")
                End If

                ' When this succeeds, the result is an upper-cased block name and not a file path,
                ' so callers receive either kind of string.
                If BlockExistsInDatabase(TrAct, AcadDocDB, shType1Name) Then
                    retStr = shType1Name
                Else
                    ' The extension is added back for the file search. "SUB\VALVE" becomes
                    ' "SUB\VALVE.DWG", and the split below turns this into subfolder "Sub" and
                    ' file "VALVE.DWG".
                    BNU = (BNU & ".dwg").ToUpper

                    Dim shType2Subpath As String = ""
                    ' Splits a relative name, for example "Sub\Valve" becomes subfolder "Sub" (in
                    ' the caller's case) and file "VALVE.DWG". The subfolder is then looked up
                    ' under each search root.
                    If Not BNU.IndexOf("\"c) < 0 Then
                        shType2Subpath = Left(BlockName, BNU.LastIndexOf("\"c))
                        BNU = BNU.Substring(BNU.LastIndexOf("\"c) + 1)
                    End If

                    ' Roots are tried in array order, and the first root that yields a match wins.
                    If Not Paths Is Nothing AndAlso Paths.GetLength(0) > 0 Then
                        For i As Integer = 0 To Paths.GetUpperBound(0)
                            Dim shPath As String = Paths(i)
                            ' Only the root itself is checked for existence. If the combined
                            ' subfolder is missing, GetFiles throws, the empty Catch swallows it,
                            ' and the next root is tried.
                            If My.Computer.FileSystem.DirectoryExists(shPath) Then

                                Try
                                    Dim colFiles As ReadOnlyCollection(Of String)
                                    ' SearchSubDirs decides whether files below the subfolder are
                                    ' included or only its top level is searched.
                                    If SearchSubDirs Then
                                        colFiles = My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.CombinePath(shPath, shType2Subpath),
                                                                                       FileIO.SearchOption.SearchAllSubDirectories)
                                    Else
                                        colFiles = My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.CombinePath(shPath, shType2Subpath),
                                                                                       FileIO.SearchOption.SearchTopLevelOnly)
                                    End If

                                    If Not colFiles Is Nothing AndAlso colFiles.Count > 0 Then
                                        For Each sDwg As String In colFiles
                                            ' Slashes are normalised and a leading backslash is
                                            ' prepended before the case-insensitive suffix test.
                                            ' This way "C:\B\VALVE.DWG" matches "\VALVE.DWG" but
                                            ' "C:\B\MYVALVE.DWG" does not.
                                            If ("\" & sDwg.Replace("/", "\")).ToUpper.EndsWith("\" & BNU) Then
                                                retStr = sDwg
                                                Exit For
                                            End If
                                        Next
                                    Else

                                    End If
                                Catch ex As System.Exception
                                End Try
                                ' This stops scanning further roots once a file has been found in
                                ' the current one.
                                If retStr.Length > 0 Then
                                    Exit For
                                End If
                            End If
                        Next i
                    End If
                End If
            End If

            Return retStr
        End Function

        ''' <summary>
        ''' Convenience overload that checks the document's database.
        ''' </summary>
        Public Shared Function BlockExistsInDocument(
                    ByRef TrAct As Transaction,
                    ByRef AcadDoc As Document,
                    BlockName As String) As Boolean
            Return BlockExistsInDatabase(TrAct, AcadDoc.Database, BlockName)
        End Function

        ''' <summary>
        ''' Tests whether the block table contains the name, after upper-casing it and stripping a
        ''' trailing ".DWG". Any exception, including a Nothing name, results in False.
        ''' </summary>
        Public Shared Function BlockExistsInDatabase(
                    ByRef TrAct As Transaction,
                    ByRef AcadDocDB As Database,
                    BlockName As String) As Boolean
            Dim retBool As Boolean = False
            Dim myTrans As Transaction = Nothing
            Try
                Dim BNU As String = ""
                BNU = BlockName.ToUpper
                If BNU.ToUpper.EndsWith(".DWG") Then
                    BNU = Left(BNU, BNU.Length - 4)
                End If

                ' Passing Nothing for TrAct makes the method use a private transaction. It only
                ' reads, so that transaction is disposed without a commit.
                If TrAct Is Nothing Then
                    myTrans = AcadDocDB.TransactionManager.StartTransaction
                Else
                    myTrans = TrAct
                End If

                Dim DBblockTbl As BlockTable = myTrans.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
                If DBblockTbl.Has(BNU) Then
                    retBool = True
                End If

            Catch ex As System.Exception
            Finally
                ' Only a transaction created here is disposed. The caller's transaction is left
                ' open for the caller.
                If TrAct Is Nothing AndAlso Not myTrans Is Nothing Then
                    myTrans.Dispose()
                    myTrans = Nothing
                End If
            End Try
            Return retBool
        End Function

        ''' <summary>
        ''' Recomputes the placement of each attribute reference on a block reference after
        ''' alignment-relevant changes. The result is True on every path, including failures, so the
        ''' return value does not signal success.
        ''' </summary>
        Public Shared Function BlockRefUpdateAttPositions(
                    ByRef TrAct As Transaction,
                    ByRef BlRef As BlockReference) As Boolean
            Dim retBool As Boolean = True
            Dim myTrans As Transaction = Nothing
            ' A reference without attributes needs no work and returns before any transaction is
            ' started.
            If BlRef Is Nothing OrElse BlRef.AttributeCollection Is Nothing OrElse
                    BlRef.AttributeCollection.Count <= 0 Then Return retBool
            Try
                ' A private transaction is used when TrAct is Nothing. Unlike the read-only
                ' helpers, it is committed in Finally, because the positions written here must
                ' persist.
                If TrAct Is Nothing Then
                    myTrans = BlRef.Database.TransactionManager.StartTransaction
                Else
                    myTrans = TrAct
                End If
                For Each id As System.Object In BlRef.AttributeCollection
                    Dim attId = CType(id, ObjectId)
                    ' Invalid or erased attribute ids are skipped so that GetObject is not called
                    ' on them.
                    If attId.IsValid AndAlso Not attId.IsErased Then
                        Dim attRef = CType(myTrans.GetObject(attId, OpenMode.ForWrite), AttributeReference)
                        attRef.HorizontalMode = attRef.HorizontalMode
                        Try
                            ' AdjustAlignment recomputes the text geometry from the alignment
                            ' settings. If it throws, a manual correction is attempted for
                            ' unrotated attributes only.
                            attRef.AdjustAlignment(attRef.Database)
                        Catch ex As System.Exception
                            ' The manual correction applies only when the alignment point equals
                            ' the position, which is the case where the stored position has not
                            ' been derived from the alignment yet.
                            If attRef.Rotation = 0 Then
                                Dim Pos As Point3d = attRef.Position
                                Dim bCalcsOk = False
                                If attRef.AlignmentPoint = attRef.Position Then
                                    If attRef.HorizontalMode <> TextHorizontalMode.TextLeft Then
                                        Select Case attRef.HorizontalMode
                                            Case TextHorizontalMode.TextAlign
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextCenter
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextFit
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextLeft
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextMid
                                                ' TextMid shifts the text left by half its extent
                                                ' width. For example, a width of 10 and a position X
                                                ' of 50 give X = 45.
                                                Dim Width As Double = attRef.GeometricExtents.MaxPoint.X - attRef.GeometricExtents.MinPoint.X
                                                Pos = New Point3d(Pos.X - Width / 2, Pos.Y, Pos.Z)
                                                bCalcsOk = True
                                            Case TextHorizontalMode.TextRight
                                                Debug.Print("TODO")
                                        End Select
                                    End If

                                    If attRef.VerticalMode <> TextVerticalMode.TextBottom Then
                                        Select Case attRef.VerticalMode
                                            Case TextVerticalMode.TextBase
                                                ' TextBase shifts the text down by half its extent
                                                ' height. For example, a height of 4 and a position
                                                ' Y of 20 give Y = 18.
                                                Dim Height As Double = attRef.GeometricExtents.MaxPoint.Y - attRef.GeometricExtents.MinPoint.Y
                                                Pos = New Point3d(Pos.X, Pos.Y - Height / 2, Pos.Z)
                                                bCalcsOk = True
                                            Case TextVerticalMode.TextBottom
                                                Debug.Print("TODO")
                                            Case TextVerticalMode.TextTop
                                                Debug.Print("TODO")
                                            Case TextVerticalMode.TextVerticalMid
                                                Debug.Print("TODO")
                                        End Select
                                    End If

                                    ' The position is written only if one of the computed cases
                                    ' applied, so unhandled modes keep their stored position.
                                    If bCalcsOk Then
                                        attRef.Position = Pos
                                    End If
                                End If
                            Else
                            End If
                        End Try
                    End If
                Next


            Catch ex As System.Exception
            Finally
                ' Commit is attempted first, and a failed commit is ignored, so that Dispose still
                ' runs on the private transaction.
                If TrAct Is Nothing AndAlso Not myTrans Is Nothing Then
                    Try
                        myTrans.Commit()
                    Catch ex As System.Exception
                    End Try

                    myTrans.Dispose()
                    myTrans = Nothing
                End If
            End Try
            Return retBool
        End Function

#Region "Blocks/BlockDefinitions/Attributes: BlRef.GetAttRef"

        ''' <summary>
        ''' Opens the block reference for read and searches its attributes by tag through the
        ''' collection overload. Returns Nothing for an invalid or erased id, a blank tag, a missing
        ''' transaction, or any exception.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(
                    ByRef TrAct As Transaction,
                    BlRefObjID As ObjectId,
                    TagString As String,
                    Optional OpenMode As OpenMode = OpenMode.ForRead
                ) As AttributeReference
            Dim retAttRef As AttributeReference = Nothing
            ' Attributes are opened with the requested OpenMode further down, but the reference
            ' itself only needs read access.
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased AndAlso
                    TagString.Trim.Length > 0 Then
                Try
                    Dim ent As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrAct.GetObject(BlRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)

                    If Not ent.AttributeCollection Is Nothing Then
                        retAttRef = BlockRefGetAttRef(TrAct, ent.AttributeCollection, TagString, OpenMode)
                    End If

                Catch ex As System.Exception
                End Try

            End If
            Return retAttRef
        End Function

        ''' <summary>
        ''' Same guards as the tag lookup, except that selection is by position and is delegated to
        ''' the collection overload that takes an index.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(
                    ByRef TrAct As Transaction,
                    BlRefObjID As ObjectId,
                    AttIndex As Integer,
                    Optional OpenMode As OpenMode = OpenMode.ForRead
                ) As AttributeReference
            Dim retAttRef As AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
                Try
                    Dim ent As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrAct.GetObject(BlRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If Not ent.AttributeCollection Is Nothing Then
                        retAttRef = BlockRefGetAttRef(TrAct, ent.AttributeCollection, AttIndex, OpenMode)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            Return retAttRef
        End Function
        ''' <summary>
        ''' Returns the first attribute whose tag matches TagString after trimming both and ignoring
        ''' case. The collection may yield AttributeReference objects or ObjectIds, and both are
        ''' handled.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(
                    ByRef TrAct As Transaction,
                    ByRef AttColl As AttributeCollection,
                    TagString As String,
                    Optional OpenMode As OpenMode = OpenMode.ForRead
                ) As AttributeReference
            ' With Resume Next, an error on one element continues at the next statement instead of
            ' propagating. Callers therefore get Nothing rather than an exception when nothing
            ' matches.
            On Error Resume Next

            Dim retAttRef As AttributeReference = Nothing

            ' The tag is normalised once so the comparison inside the loop only has to normalise
            ' each attribute's tag. For example, " pos " matches an attribute tagged "POS".
            Dim TagStringUpper As String = TagString.Trim.ToUpper

            If Not TrAct Is Nothing AndAlso
                   Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
                For Each id As System.Object In AttColl
                    ' The exact runtime type is compared, so only plain AttributeReference objects
                    ' take this branch.
                    If id.GetType.Equals(GetType(AttributeReference)) Then
                        ' Drawing is still open:
                        Dim AttRef As AttributeReference = CType(id, AttributeReference)
                        If Not AttRef Is Nothing AndAlso
                               AttRef.Tag.Trim.ToUpper = TagStringUpper Then
                            retAttRef = AttRef
                            Exit For
                        End If
                    Else
                        ' Drawing probably closed and reopened:
                        Dim attId = CType(id, ObjectId)
                        If attId.IsValid Then
                            ' The two True arguments let GetObject open erased attributes and
                            ' attributes on locked layers, in the OpenMode the caller requested.
                            Dim attRef = CType(TrAct.GetObject(attId, OpenMode, True, True), AttributeReference)
                            If Not attRef Is Nothing AndAlso
                                   attRef.Tag.Trim.ToUpper = TagStringUpper Then
                                retAttRef = attRef
                                Exit For
                            End If
                        End If

                    End If
                Next
            End If

            Return retAttRef
            On Error GoTo 0
        End Function

#End Region

        ''' <summary>
        ''' Like the id-based tag lookup, but the matching rule belongs to the collection overload
        ''' of BlockRefGetAttRefLike. No blank-tag check is done here.
        ''' </summary>
        Public Shared Function BlockRefGetAttRefLike(
                    ByRef TrAct As Transaction,
                    BlRefObjID As ObjectId,
                    TagString As String,
                    Optional OpenMode As OpenMode = OpenMode.ForRead
                ) As AttributeReference
            Dim retAttRef As AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
                Try
                    Dim ent As Autodesk.AutoCAD.DatabaseServices.BlockReference = TrAct.GetObject(BlRefObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If Not ent.AttributeCollection Is Nothing Then
                        retAttRef = BlockRefGetAttRefLike(TrAct, ent.AttributeCollection, TagString, OpenMode)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            Return retAttRef
        End Function

#End Region

    End Class
End Namespace

#End Region
