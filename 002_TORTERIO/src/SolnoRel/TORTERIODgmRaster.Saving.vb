' Stores a raster terrain model in the drawing database: a named block definition holds the
' model's data as xrecords in its extension dictionary, and one block reference in model space
' places it. getDgmBlRefID finds, replaces or creates that definition and its reference and
' refreshes the cached block transform; createDgmBlockDef adds an empty definition and writes
' general properties to it. setPoints checks its input, stores deduplicated points and radii, then
' marks the grid stale and recomputes. saveDgmDetails_Grid flattens a grid array into its own
' xrecord and writes the grid size into the properties record. Every method works inside the
' caller's transaction and reports failures through the messaging module instead of throwing.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices.Filters
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
    Partial Public Class TORTERIODgmRaster

        ''' <summary>
        ''' Keys of the xrecords kept in the extension dictionary of the terrain block definition;
        ''' properties, points, radii and grid points each have their own key, so one can be
        ''' rewritten without touching the others.
        ''' </summary>
        Private Const XRecName_Properties As String = "TORTERIODgmRaster_Properties"
        Private Const XRecName_Points As String = "TORTERIODgmRaster_Points"
        Private Const XRecName_PointRadii As String = "TORTERIODgmRaster_PointRadii"
        Private Const XRecName_GridPoints As String = "TORTERIODgmRaster_GridPoints"


        '==========================================================================================================================
        '==========================================================================================================================

        Public Sub eraseDGM(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction)
            ' Removes the terrain from the drawing: every live reference to the stored definition
            ' is erased before the definition itself, then the stored reference id is erased
            ' unless the loop already did so. Any exception is logged and swallowed, and pIsValid
            ' is cleared only when all steps got through.
            Try
                If pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False Then
                    Dim DgmBlockDef As BlockTableRecord
                    DgmBlockDef = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)

                    Dim DgmBlockRefs As ObjectIdCollection
                    ' The returned collection may be Nothing, hence the check below.
                    DgmBlockRefs = DgmBlockDef.GetBlockReferenceIds(True, True)
                    If DgmBlockRefs Is Nothing = False Then
                        For Each BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In DgmBlockRefs
                            ' Erased ids are skipped because opening an erased object for write
                            ' throws, which would jump to the Catch and leave the definition and
                            ' the stored reference in place.
                            If BlRefID.IsValid = True AndAlso BlRefID.IsErased = False Then
                                Dim prEnt = TrAct.GetObject(BlRefID, OpenMode.ForWrite)
                                prEnt.Erase()
                            End If
                        Next
                    End If
                    ' The definition goes after its references so that no live insertion is left
                    ' pointing at it.
                    DgmBlockDef.Erase()
                End If

                If pDgmBlockRefID.IsValid = True AndAlso pDgmBlockRefID.IsErased = False Then
                    Dim prEnt = TrAct.GetObject(pDgmBlockRefID, OpenMode.ForWrite)
                    prEnt.Erase()
                End If

                pIsValid = False
            Catch ex As Exception
                Call TORTERIOMessaging.MessageAdd2("Error during DGM-Base deletion", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the id of the model-space reference that places the terrain block, filling
        ''' pDgmBlockDefID, pDgmBlockRefID and pDgmBlockRefTransform on the way. A live stored
        ''' reference is reused unless replaceIfExisting is set. Otherwise the definition is looked
        ''' up by the name from getDgmBlockName, erased with its references when replacing, and
        ''' created when missing and allowed; a reference is then reused or inserted at pDgmBasePnt
        ''' on pDgmLayerName. Errors are logged and the stored id, possibly Null, is returned.
        ''' </summary>
        Private Function getDgmBlRefID(ByRef AcadDocDB As Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, createIfMissing As Boolean, replaceIfExisting As Boolean) As Autodesk.AutoCAD.DatabaseServices.ObjectId
            If pDgmBlockRefID.IsValid = True AndAlso pDgmBlockRefID.IsErased = False AndAlso replaceIfExisting = False Then
                'In this case, just refresh the variable pDgmBlockRefTransform:
                Dim AcBlRef As BlockReference
                AcBlRef = TrAct.GetObject(pDgmBlockRefID, OpenMode.ForRead)
                ' Only the cached transform is refreshed here; the definition and reference ids
                ' stay as they are.
                pDgmBlockRefTransform = AcBlRef.BlockTransform

            ElseIf createIfMissing = True OrElse replaceIfExisting = True Then
                ' With createIfMissing False this branch runs only for replaceIfExisting, and it
                ' then just erases any existing block of that name and returns Null. Both cached
                ' ids are reset first so that every later step derives them from the block table
                ' and no stale id survives.
                Try
                    'CHECK if DgmBlockRef is existing as an xrecord inside the DgmBlockDef:
                    pDgmBlockDefID = ObjectId.Null
                    pDgmBlockRefID = ObjectId.Null

                    Dim DgmBlockDefName As String = getDgmBlockName()

                    Dim AcBlTable As BlockTable
                    AcBlTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
                    If AcBlTable.Has(DgmBlockDefName) = True Then
                        If replaceIfExisting = True Then
                            'delete the existing deck now. the deck and the blockreference must exist together.
                            Dim Ac_DgmBlockDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                            ' After this erase pDgmBlockDefID stays Null, so the check below
                            ' creates a fresh definition when createIfMissing is set.
                            Ac_DgmBlockDef = TrAct.GetObject(AcBlTable(DgmBlockDefName), OpenMode.ForWrite)

                            For Each BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId In Ac_DgmBlockDef.GetBlockReferenceIds(True, True)
                                If BlRefID.IsValid = True AndAlso BlRefID.IsErased = False Then
                                    Dim prEnt = TrAct.GetObject(BlRefID, OpenMode.ForWrite)
                                    prEnt.Erase()
                                End If
                            Next

                            Ac_DgmBlockDef.Erase()
                        Else
                            pDgmBlockDefID = AcBlTable(DgmBlockDefName)
                        End If
                    End If

                    If pDgmBlockDefID.IsValid = False OrElse pDgmBlockDefID.IsErased = True Then
                        If createIfMissing = True Then
                            ' createDgmBlockDef sets pDgmBlockDefID itself and leaves it Null on
                            ' failure, so the checks below see the same state either way.
                            pDgmBlockDefID = createDgmBlockDef(AcadDocDB, TrAct, DgmBlockDefName)
                        End If
                    End If

                    'Get the correct block reference (needs to be created first):
                    '************************************************************************************************
                    Dim DgmRefBlDef As BlockTableRecord = Nothing
                    ' A reference is only searched for or created when creation is allowed.
                    If (pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False) AndAlso createIfMissing = True Then
                        DgmRefBlDef = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                        Dim AllBLRefIDs As ObjectIdCollection = DgmRefBlDef.GetBlockReferenceIds(True, True)

                        ' A single reference is taken without checking it; if it turns out to be
                        ' erased, the creation step below inserts a new one.
                        If AllBLRefIDs IsNot Nothing AndAlso AllBLRefIDs.Count = 1 Then
                            pDgmBlockRefID = AllBLRefIDs.Item(0)
                        ElseIf AllBLRefIDs IsNot Nothing AndAlso AllBLRefIDs.Count >= 1 Then
                            'there are more than one blrefs. this is not normal ...
                            'now, find out how many active blrefs there are and how many deleted blrefs there are..
                            Dim iActive As Integer = 0
                            ' Counts the live references and keeps the first live one in
                            ' DeletedRefID. Example: ids [erased, A, B] give iActive = 2, a
                            ' warning and A as the reference; [erased, A] gives A with no message;
                            ' all erased gives Null, so a new reference is created below.
                            Dim DeletedRefID As ObjectId = ObjectId.Null
                            For Each BlRefID As ObjectId In AllBLRefIDs
                                If BlRefID.IsValid = True AndAlso BlRefID.IsErased = False Then
                                    If DeletedRefID.IsValid = False Then
                                        DeletedRefID = BlRefID
                                    End If
                                    iActive += 1
                                End If
                            Next
                            If iActive > 1 Then
                                Call TORTERIOMessaging.MessageAdd2("Error: multiple block-insertions exist for same surface, please delete the block-insertions which are not on correct coordinates.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                pDgmBlockRefID = DeletedRefID
                            ElseIf iActive = 0 Then
                                pDgmBlockRefID = ObjectId.Null
                            Else
                                pDgmBlockRefID = DeletedRefID
                            End If

                        End If

                        ' A new insertion is needed when the definition exists but no live
                        ' reference was found, for example for a freshly created definition with
                        ' no references yet.
                        If pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False AndAlso (pDgmBlockRefID.IsValid = False OrElse pDgmBlockRefID.IsErased = True) Then
                            'create new blockreference:
                            Dim AcBLTRMsp As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                            Dim AcDBlRef As New BlockReference(pDgmBasePnt, DgmRefBlDef.ObjectId)
                            Dim AcLayID As ObjectId = TORTERIOAcTools.createLayer(TrAct, AcadDocDB, pDgmLayerName, 7, -1, 0, "", True, True, 0)
                            ' If createLayer yields no valid layer id, the drawing's current layer
                            ' is used instead.
                            If AcLayID.IsValid = False Then AcLayID = AcadDocDB.Clayer
                            AcDBlRef.LayerId = AcLayID
                            ' The reference is appended to model space before
                            ' AddNewlyCreatedDBObject, so the transaction takes over an object
                            ' that already belongs to the database; its ObjectId is only valid
                            ' after appending.
                            AcBLTRMsp.AppendEntity(AcDBlRef)
                            TrAct.AddNewlyCreatedDBObject(AcDBlRef, True)
                            pDgmBlockRefID = AcDBlRef.ObjectId
                        End If
                    End If

                    'Get Block-Ref Transformation: this is not saved.
                    If pDgmBlockRefID.IsValid = True AndAlso pDgmBlockRefID.IsErased = False Then
                        Dim AcBlRef As BlockReference
                        AcBlRef = TrAct.GetObject(pDgmBlockRefID, OpenMode.ForRead)
                        pDgmBlockRefTransform = AcBlRef.BlockTransform
                    End If

                Catch ex As Exception
                    Call TORTERIOMessaging.MessageAdd2("Error during DGM-Base creation", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            Else
                ' With no live stored reference, no replace and no creation requested, the block is
                ' not looked up by name and Null is returned.
                pDgmBlockRefID = ObjectId.Null
            End If
            Return pDgmBlockRefID
        End Function

        ''' <summary>
        ''' Adds an empty block definition named BlockName to the block table, records its id in
        ''' pDgmBlockDefID and then writes the general properties, so the definition carries
        ''' property data from the start. On any exception, such as a name already in the table, the
        ''' message is logged and Null is returned with pDgmBlockDefID cleared.
        ''' </summary>
        Private Function createDgmBlockDef(ByRef AcadDocDB As Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal BlockName As String) As ObjectId
            createDgmBlockDef = ObjectId.Null
            Try
                Dim AcTRBlTbl As BlockTable
                AcTRBlTbl = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForWrite)
                If AcTRBlTbl.IsWriteEnabled = False Then AcTRBlTbl = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForWrite)
                Dim AcTRBlDef As New BlockTableRecord
                AcTRBlDef.Name = BlockName
                AcTRBlTbl.Add(AcTRBlDef)
                TrAct.AddNewlyCreatedDBObject(AcTRBlDef, True)
                pDgmBlockDefID = AcTRBlDef.ObjectId
                createDgmBlockDef = pDgmBlockDefID
                Call saveDgmDetails_GeneralProps(TrAct)
            Catch ex As Exception
                Call TORTERIOMessaging.MessageAdd2("Error creating DGMBlockDef", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                pDgmBlockDefID = ObjectId.Null
                createDgmBlockDef = ObjectId.Null
            End Try
        End Function


        ''' <summary>
        ''' Stores new input points and optional radii on the terrain and rebuilds it. On success
        ''' the outline is optionally regenerated, the grid is marked invalid and updateDgm_ALL
        ''' recomputes the raster; the return value only reports whether the points were saved.
        ''' </summary>
        Public Function setPoints(ByRef AcadDocDB As Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                       ByRef PntColl As Point3dCollection, ByRef RadiusColl As DoubleCollection,
                       createNewOutlineAutomatically As Boolean, OutlineLayer As String) As Boolean

            setPoints = False 'Return Value
            Dim AcadDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument

            Try
                Dim AreLengthOfRadiusArrayCorrect As Boolean = True
                ' A Nothing or empty RadiusColl means no radii and passes, so every stored radius
                ' becomes 0; only a non-empty collection of a different length rejects the call.
                ' Example: 5 points with 0 radii pass, 5 points with 4 radii fail.
                If RadiusColl IsNot Nothing AndAlso RadiusColl.Count > 0 Then
                    'check if lengths of both arrays are the same:
                    If RadiusColl.Count <> PntColl.Count Then
                        AreLengthOfRadiusArrayCorrect = False
                    End If
                End If

                If AreLengthOfRadiusArrayCorrect = True Then
                    'Save Details:
                    setPoints = saveDgmDetails_Points(TrAct, PntColl, RadiusColl)

                    If setPoints = True Then
                        'Create new outline if desired:
                        If createNewOutlineAutomatically = True Then
                            Me.getDgmOutline(TrAct, False, "", OutlineLayer, True, True)
                        End If

                        'Grid-Values are not valid anymore:
                        IsValid_GridXY = False

                        'Recalculate Raster:
                        Call updateDgm_ALL(TrAct)
                    End If
                Else
                    ' RadiusColl is non-empty on this path, so its Count can go into the message.
                    Call TORTERIOMessaging.MessageAdd2("Different number of points and radii: " & PntColl.Count & " points, " & RadiusColl.Count & " radii.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    setPoints = False
                End If
            Catch ex As Exception
                Call TORTERIOMessaging.MessageAdd2("Unkown error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                setPoints = False
            End Try
        End Function

        ''' <summary>
        ''' Writes points (group code 10) and radii (group code 1040) into two parallel xrecords.
        ''' Any point whose XY position repeats an earlier one is dropped together with its radius,
        ''' so index k of both records belongs to the same point. A Nothing PntColl writes two empty
        ''' records, clearing earlier data. Returns False with a logged message if the definition is
        ''' missing or an exception occurs.
        ''' </summary>
        Private Function saveDgmDetails_Points(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByRef PntColl As Point3dCollection,
                                               ByVal RadiusColl As DoubleCollection) As Boolean
            saveDgmDetails_Points = True
            If pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False Then
                Try
                    Dim Ac_DgmBlockDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                    Ac_DgmBlockDef = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                    ' The extension dictionary is created on the first save; it has to exist
                    ' before it can be opened below.
                    If Ac_DgmBlockDef.ExtensionDictionary.IsValid = False Then Ac_DgmBlockDef.CreateExtensionDictionary()
                    Dim Ac_DgmBlockDefExtDict As DBDictionary = TrAct.GetObject(Ac_DgmBlockDef.ExtensionDictionary, OpenMode.ForWrite)

                    'BILDE TYPEDVALUES:
                    Dim TypedValuesPnts() As TypedValue = {}
                    Dim TypedValuesRadii() As TypedValue = {}

                    If PntColl Is Nothing Then
                    Else
                        Dim UsedPnts As New Point2dCollection

                        ReDim TypedValuesPnts(PntColl.Count - 1)
                        ReDim TypedValuesRadii(PntColl.Count - 1)
                        Dim c As Integer = 0
                        Dim c_ignored As Integer = 0
                        For i = 0 To PntColl.Count - 1
                            Dim PntCurr As Geometry.Point3d = PntColl.Item(i)
                            ' Duplicates are judged on the projection onto the XY plane, so points
                            ' with equal X and Y but different Z count as the same, and the first
                            ' one wins.
                            Dim Pnt2D As Geometry.Point2d = PntCurr.Convert2d(New Geometry.Plane)
                            If UsedPnts.Contains(Pnt2D) = False Then
                                Dim rCurr As Double = 0.0
                                If RadiusColl IsNot Nothing AndAlso RadiusColl.Count > 0 Then
                                    ' The radius is read by the point's original index i, not by
                                    ' c, so radii stay paired with their points even after earlier
                                    ' duplicates were skipped; negative radii are clamped to 0.
                                    rCurr = Val(RadiusColl.Item(i))
                                    If rCurr < 0 Then rCurr = 0.0
                                End If
                                TypedValuesPnts(c) = New TypedValue(10, PntCurr)
                                TypedValuesRadii(c) = New TypedValue(1040, rCurr)
                                c += 1
                                UsedPnts.Add(Pnt2D)
                            Else
                                Call TORTERIOMessaging.MessageAdd2("Double/mutiple points at X/Y:" & Format(PntCurr.X, "0.000") & "/" & Format(PntCurr.Y, "0.000") & "...ignored", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                c_ignored += 1
                            End If
                        Next

                        If c_ignored > 0 Then
                            ' The arrays were sized for all points and filled from the front, so
                            ' cutting off c_ignored slots leaves exactly the c kept entries.
                            ' Example: 4 points with 1 duplicate give c = 3 and arrays of length
                            ' 3.
                            ReDim Preserve TypedValuesPnts(PntColl.Count - c_ignored - 1)
                            ReDim Preserve TypedValuesRadii(PntColl.Count - c_ignored - 1)
                            Call TORTERIOMessaging.MessageAdd2("Double/multiple points ignored: " & c_ignored.ToString, Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If

                        UsedPnts.Clear()
                        UsedPnts = Nothing
                    End If

                    Dim ResBufPnts As New ResultBuffer(TypedValuesPnts)
                    Dim ResBufRadii As New ResultBuffer(TypedValuesRadii)
                    Dim AcXRPnts As New Xrecord
                    Dim AcXRRadii As New Xrecord
                    ' SetAt under the fixed keys replaces records saved earlier under the same
                    ' names, so each call overwrites the stored points and radii instead of adding
                    ' to them.
                    Ac_DgmBlockDefExtDict.SetAt(XRecName_Points, AcXRPnts)
                    Ac_DgmBlockDefExtDict.SetAt(XRecName_PointRadii, AcXRRadii)
                    ' The new xrecords, now owned by the dictionary, are registered with the
                    ' transaction so they are committed or rolled back with it.
                    TrAct.AddNewlyCreatedDBObject(AcXRPnts, True)
                    TrAct.AddNewlyCreatedDBObject(AcXRRadii, True)
                    AcXRPnts.Data = ResBufPnts
                    AcXRRadii.Data = ResBufRadii

                Catch ex As Exception
                    Call TORTERIOMessaging.MessageAdd2("Error saving properties to surface", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    saveDgmDetails_Points = False
                End Try
            Else
                Call TORTERIOMessaging.MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                saveDgmDetails_Points = False
            End If
        End Function

        ''' <summary>
        ''' Stores a two-dimensional array of grid points as one flat xrecord, writes the grid size
        ''' into the properties record and updates pArrLenX and pArrLenY to match. Returns False
        ''' with a logged message for a missing definition, a Nothing or empty array, or any
        ''' exception.
        ''' </summary>
        Private Function saveDgmDetails_Grid(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal GridPntArr(,) As Geometry.Point3d) As Boolean
            saveDgmDetails_Grid = True
            If pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False Then
                Try
                    Dim Ac_DgmBlockDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                    Ac_DgmBlockDef = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                    If Ac_DgmBlockDef.ExtensionDictionary.IsValid = False Then Ac_DgmBlockDef.CreateExtensionDictionary()
                    Dim Ac_DgmBlockDefExtDict As DBDictionary = TrAct.GetObject(Ac_DgmBlockDef.ExtensionDictionary, OpenMode.ForWrite)

                    If GridPntArr Is Nothing = False AndAlso GridPntArr.Length > 0 Then
                        Dim PntNULL As New Geometry.Point3d(0.0, 0.0, 0.0)
                        ' Dimension 0 is the X count and dimension 1 the Y count; both are needed
                        ' to rebuild the 2D array from the flat list.
                        Dim N_X As Integer = GridPntArr.GetLength(0)
                        Dim N_Y As Integer = GridPntArr.GetLength(1)

                        Dim TypedValues(N_X * N_Y - 1) As TypedValue


                        For iX = 0 To N_X - 1
                            ' Points are written in blocks of N_Y per X index: entry (iX, iY)
                            ' lands at iX * N_Y + iY. Example: with N_X = 3 and N_Y = 4, point (2,
                            ' 1) is entry 9 of 12.
                            Dim i0 As Integer = iX * N_Y
                            For iY = 0 To N_Y - 1
                                Dim PntActual As Geometry.Point3d = GridPntArr(iX, iY)
                                TypedValues(i0 + iY) = New TypedValue(10, PntActual)
                            Next
                        Next

                        ' The properties record keeps the grid size at positions 1 and 2 as group
                        ' code 400 values, and its other positions stay as they are. It needs at
                        ' least three entries, otherwise SetValue throws and the method returns
                        ' False.
                        Dim AcDbR_DgmBlockExt As Xrecord = TrAct.GetObject(Ac_DgmBlockDefExtDict.GetAt(XRecName_Properties), OpenMode.ForWrite)
                        If AcDbR_DgmBlockExt IsNot Nothing Then
                            ' If the record has no data, the size is not written, yet the grid
                            ' points below are still saved and the method reports success.
                            If AcDbR_DgmBlockExt.Data IsNot Nothing Then
                                Dim TypedValuesSize() As TypedValue = AcDbR_DgmBlockExt.Data.AsArray
                                TypedValuesSize.SetValue(New TypedValue(400, N_X), 1)
                                TypedValuesSize.SetValue(New TypedValue(400, N_Y), 2)
                                Dim ResBufSize As New ResultBuffer(TypedValuesSize)
                                AcDbR_DgmBlockExt.Data = ResBufSize
                            End If
                        End If

                        Dim ResultBuff As New ResultBuffer(TypedValues)
                        Dim AcXrec As New Xrecord
                        ' Replaces any grid-points xrecord from an earlier save under the same
                        ' key.
                        Ac_DgmBlockDefExtDict.SetAt(XRecName_GridPoints, AcXrec)
                        TrAct.AddNewlyCreatedDBObject(AcXrec, True)
                        AcXrec.Data = ResultBuff

                        'Aktualisieren:
                        pArrLenX = Convert.ToInt16(N_X)
                        ' Convert.ToInt16 here and on the line above throws an OverflowException
                        ' for a dimension above 32767; the Catch then returns False although both
                        ' xrecords were already changed in the transaction.
                        pArrLenY = Convert.ToInt16(N_Y)

                        saveDgmDetails_Grid = True
                    Else
                        Call TORTERIOMessaging.MessageAdd2("Grid point array could not be saved to block, was empty", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        saveDgmDetails_Grid = False
                    End If
                Catch ex As Exception
                    Call TORTERIOMessaging.MessageAdd2("Grid point array could not be saved to block, an error occured.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    saveDgmDetails_Grid = False
                End Try
            Else
                Call TORTERIOMessaging.MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                saveDgmDetails_Grid = False
            End If
        End Function

        ''' <summary>
        ''' Same storage as the Point3d overload, but each element is a myArrayPnt and only its Pnt
        ''' is written.
        ''' </summary>
        Private Function saveDgmDetails_Grid(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal GridPntArr(,) As myArrayPnt) As Boolean
            saveDgmDetails_Grid = True

            If pDgmBlockDefID.IsValid = True AndAlso pDgmBlockDefID.IsErased = False Then
                Try
                    Dim Ac_DgmBlockDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                    Ac_DgmBlockDef = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                    If Ac_DgmBlockDef.ExtensionDictionary.IsValid = False Then Ac_DgmBlockDef.CreateExtensionDictionary()
                    Dim Ac_DgmBlockDefExtDict As DBDictionary = TrAct.GetObject(Ac_DgmBlockDef.ExtensionDictionary, OpenMode.ForWrite)

                    If GridPntArr Is Nothing = False AndAlso GridPntArr.Length > 0 Then
                        Dim PntNULL As New Geometry.Point3d(0.0, 0.0, 0.0)
                        Dim N_X As Integer = GridPntArr.GetLength(0)
                        Dim N_Y As Integer = GridPntArr.GetLength(1)

                        Dim TypedValues(N_X * N_Y - 1) As TypedValue


                        For iX = 0 To N_X - 1
                            Dim i0 As Integer = iX * N_Y
                            For iY = 0 To N_Y - 1
                                Dim GridPointCurrent As myArrayPnt = GridPntArr(iX, iY)
                                ' Pnt is stored in the same iX * N_Y + iY order as in the other
                                ' overload, so both produce identical records for the same
                                ' positions.
                                TypedValues(i0 + iY) = New TypedValue(10, GridPointCurrent.Pnt)
                                If GridPointCurrent.Pnt.Y <> 0 AndAlso Double.IsNaN(GridPointCurrent.Pnt.Z) = True Then
                                    Debug.Print("")
                                End If
                            Next
                        Next

                        ' The properties record is opened for write here, and its data is
                        ' assigned back.
                        Dim AcDbR_DgmBlockExt As Xrecord = TrAct.GetObject(Ac_DgmBlockDefExtDict.GetAt(XRecName_Properties), OpenMode.ForWrite)
                        If AcDbR_DgmBlockExt IsNot Nothing Then
                            If AcDbR_DgmBlockExt.Data IsNot Nothing Then
                                Dim TypedValuesSize() As TypedValue = AcDbR_DgmBlockExt.Data.AsArray
                                ' Positions 1 and 2 get N_X and N_Y just as in the other overload,
                                ' so the stored size reads the same whichever overload saved the
                                ' grid.
                                TypedValuesSize.SetValue(New TypedValue(400, N_X), 1)
                                TypedValuesSize.SetValue(New TypedValue(400, N_Y), 2)
                                Dim ResBufSize As New ResultBuffer(TypedValuesSize)
                                AcDbR_DgmBlockExt.Data = ResBufSize
                            End If
                        End If

                        Dim ResultBuff As New ResultBuffer(TypedValues)
                        Dim AcXrec As New Xrecord
                        ' Replaces the grid-points xrecord from any earlier save under the same
                        ' key.
                        Ac_DgmBlockDefExtDict.SetAt(XRecName_GridPoints, AcXrec)
                        TrAct.AddNewlyCreatedDBObject(AcXrec, True)
                        AcXrec.Data = ResultBuff

                        'Aktualisieren:
                        pArrLenX = Convert.ToInt16(N_X)
                        ' As in the other overload, a dimension above 32767 overflows here and the
                        ' method returns False after the records were already written.
                        pArrLenY = Convert.ToInt16(N_Y)

                        saveDgmDetails_Grid = True
                    Else
                        Call TORTERIOMessaging.MessageAdd2("Grid point array could not be saved to block, was empty", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        saveDgmDetails_Grid = False
                    End If
                Catch ex As Exception
                    Call TORTERIOMessaging.MessageAdd2("Grid point array could not be saved to block, an error occured.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    saveDgmDetails_Grid = False
                End Try
            Else
                Call TORTERIOMessaging.MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                saveDgmDetails_Grid = False
            End If
        End Function

    End Class
End Namespace
