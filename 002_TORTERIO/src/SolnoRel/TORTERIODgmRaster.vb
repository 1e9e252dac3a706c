' Holds the settings of a raster model kept in the drawing as a block reference, and copies them
' between its private fields and an Xrecord in the block definition's extension dictionary. Two
' constructors build a new model from a point collection, and a third rebuilds one from an
' existing block reference through readDgmDetails_GeneralProperties. setDefaults overwrites the
' settings in memory, and saveDgmDetails_GeneralProps writes them back in the same slot order that
' the reader expects. Failures are reported through MessageAdd2 and returned as False rather than
' thrown, except where a caller asks for exceptions.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.Runtime

Namespace SolnoRel
Partial Public Class TORTERIODgmRaster
    ''' <summary>
    ''' Block names are checked with isDgmBlockNameValid in both the reading constructor and
    ''' readDgmDetails_GeneralProperties, so a block whose name does not pass that check is never
    ''' read as a model.
    ''' </summary>
    Public Const DgmBlockPrefix = "TORTERIODgmRaster_"  'Need all DGM blocknames to start with this prefix
    Private Const DgmPntTolerance As Double = 0.00001
    Private pDgmName As String = "" 'A dgm can be named X times within a drawing..but not recommended
    Private pDgmBasePnt As Point3d = Point3d.Origin
    Private pDgmLayerName As String = "TORTERIODgm_DGM"  'Layer for the dgm block reference
    Private pDgmOutlineLayer As String = "TORTERIODgm_Outline"   'Layer for the optional dgm outline
    Private pDgmBlockDefID As ObjectId = ObjectId.Null
    Private pDgmBlockRefID As ObjectId = ObjectId.Null
    Private pDgmBlockRefTransform As Matrix3d = New Matrix3d
    ''' <summary>
    ''' -1 marks array dimensions that are not known yet; real values arrive from slots 1 and 2 of
    ''' the stored record.
    ''' </summary>
    Private pArrLenX As Short = -1
    Private pArrLenY As Short = -1
    Private pShowTriang As Boolean = True
    Private pShowContour As Boolean = True
    Private pShowColors As Boolean = False
    Private pDgmSmoothing As Boolean = False
    ''' <summary>
    ''' -1 marks an unset spacing; setDefaults copies any value given here, including negatives.
    ''' </summary>
    Private pContourDistMinor As Double = -1
    Private pContourDistMajor As Double = -1
    Private pShowBorderObj As Boolean = True    'If True then a bounding rectangle or triangle (outline) will be drawn 
    ''' <summary>
    ''' Saved as handle text in slot 8 and rebuilt by parsing that text as base 16.
    ''' </summary>
    Private pOutlineObjHandle As Handle = New Handle  'Handle of a bounding rectangle or triangle (outline)
    Private pAngRad As Double = 0   'Angle of dgm datapoint matrix in radians
    Private pGridSize As Double = -1   'Size of grid units. 
    Private pPointsForZEval As Integer = 5  'Number of points used for calculating Z of datagridsquares
    Private pPointsInfluenceRadius As Double = 0 'A radius (correctly named distance) for limiting datapoints influence on z-values in raster
    Private pDgmFaceLayerName As String = "TORTERIODgm_Faces"    'Layer for the face-entities in the optional dgm graphics
    Private pDgmContourMnrLayerName As String = "TORTERIODgm_ContourMnr" 'Layer for the minor contour-entities in the optional dgm graphics
    Private pDgmContourMjrLayerName As String = "TORTERIODgm_ContourMjr" 'Layer for the major contour-entities in the optional dgm graphics
    Private pDgmContourMnrLayerNamePrevious As String = "" 'layername for previous dgm contours (deleted later)
    Private pDgmContourMjrLayerNamePrevious As String = ""  'layername for previous dgm contours (deleted later)
    Private pMultithreading As Boolean = True 'Should multithreading be used in grid calculations?
    Private pGridColMax As Drawing.Color = System.Drawing.Color.Yellow
    Private pGridColMin As Drawing.Color = System.Drawing.Color.Red
    ''' <summary>
    ''' The six multipliers are saved in slots 15 to 20 and read back in the same order; setDefaults
    ''' ignores negative values, so a caller can pass -1 to keep one.
    ''' </summary>
    Private pWeightMult0 As Double = 16 '*16 influence further out for top value
    Private pWeightMult1 As Double = 8
    Private pWeightMult2 As Double = 6
    Private pWeightMult3 As Double = 4
    Private pWeightMult4 As Double = 2
    Private pWeightMult5 As Double = 0 '=No influence from outer data points..but may decrease contoursmooth
    ''' <summary>
    ''' ACI 256 is ByLayer.
    ''' </summary>
    Private Shared colorTriangleDefault As Color = Color.FromColorIndex(ColorMethod.ByAci, 256)
    Private pIsValid_GridXY As Boolean = False
    Private pIsValid_GridZ As Boolean = False
    Private pIsValid_Smoothing As Boolean = False
    Private pIsValid_Rectang As Boolean = False
    Private pIsValid_Triangle As Boolean = False
    Private pIsValid_Contours As Boolean = False
    Private pIsValid_Colors As Boolean = False
    ''' <summary>
    ''' Set only by the constructors; isValidDgm uses it as the whole answer.
    ''' </summary>
    Private pIsValid As Boolean = False
    Private pShowErrMsg As Boolean = True

    ''' <summary>
    ''' Uses only the document's Database, then follows the same steps as the Database overload
    ''' below.
    ''' </summary>
    Public Sub New(ByRef AcadDoc As Document, ByRef TrAct As Transaction, DgmName As String, DgmBasePnt As Point3d, DgmLayer As String, OutlineLayerName As String, ByRef PntColl As Point3dCollection, ByRef RadiusColl As DoubleCollection)
        Dim AcadDocDB As Database = AcadDoc.Database
        pDgmName = DgmName
        pDgmBasePnt = DgmBasePnt
        ' Blank or whitespace-only names keep the default layer names; other names are trimmed.
        If Not String.IsNullOrWhiteSpace(DgmLayer) Then pDgmLayerName = DgmLayer.Trim()
        If Not String.IsNullOrWhiteSpace(OutlineLayerName) Then pDgmOutlineLayer = OutlineLayerName.Trim()
        getDgmBlRefID(AcadDocDB, TrAct, True, True)
        ' With a Nothing or empty collection, setPoints is skipped and pIsValid is not assigned
        ' here.
        If PntColl IsNot Nothing AndAlso PntColl.Count > 0 Then pIsValid = setPoints(AcadDocDB, TrAct, PntColl, RadiusColl, True, OutlineLayerName)
    End Sub

    Public Sub New(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, DgmName As String, DgmBasePnt As Point3d, DgmLayer As String, OutlineLayerName As String, ByRef PntColl As Point3dCollection, ByRef RadiusColl As DoubleCollection)
        pDgmName = DgmName
        pDgmBasePnt = DgmBasePnt
        If Not String.IsNullOrWhiteSpace(DgmLayer) Then pDgmLayerName = DgmLayer.Trim()
        If Not String.IsNullOrWhiteSpace(OutlineLayerName) Then pDgmOutlineLayer = OutlineLayerName.Trim()
        getDgmBlRefID(AcadDocDB, TrAct, True, True)
        If PntColl IsNot Nothing AndAlso PntColl.Count > 0 Then pIsValid = setPoints(AcadDocDB, TrAct, PntColl, RadiusColl, True, OutlineLayerName)
    End Sub

    ''' <summary>
    ''' Rebuilds a model from a block reference already in the drawing; with ThrowErrorIfNotValid
    ''' False it never throws and only leaves pIsValid False.
    ''' </summary>
    Public Sub New(ByRef TrAct As Transaction, ByRef BlRefID As ObjectId, ThrowErrorIfNotValid As Boolean)
        Try
            ' CType throws if the id is not a BlockReference; the Catch below turns that into an
            ' invalid model.
            Dim BlRef As BlockReference = CType(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
            If isDgmBlockNameValid(BlRef.Name) AndAlso readDgmDetails_GeneralProperties(TrAct, BlRef, ThrowErrorIfNotValid) Then
                pIsValid = True
            Else
                pIsValid = False
                If ThrowErrorIfNotValid Then Throw New System.Exception("Not a valid BlockRef")
            End If
        Catch ex As System.Exception
            ' Any exception, including the one thrown just above, is replaced by this generic one,
            ' so the caller sees only this message and not the original cause.
            If ThrowErrorIfNotValid Then Throw New System.Exception("Not a valid BlockRef")
            pIsValid = False
        End Try
    End Sub

    Public Shared Function isValidDgm(ByRef TrAct As Transaction, BlRefID As ObjectId) As Boolean
        Dim result As Boolean = False
        Try
            ' Passing False keeps the constructor from throwing and makes the reader report its
            ' problems as warnings instead of critical messages.
            Dim Dgm As New TORTERIODgmRaster(TrAct, BlRefID, False)
            ' New never returns Nothing, so the result rests only on pIsValid.
            result = Dgm IsNot Nothing AndAlso Dgm.pIsValid
        Catch ex As System.Exception
            result = False
        End Try
        Return result
    End Function

    Public Shared Function getDgmByName(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, DgmName As String) As TORTERIODgmRaster
        Throw New System.Exception("Not implemented yet")
    End Function

    Public Shared Function getDgmNameList(ByRef AcadDocDB As Database, ByRef TrAct As Transaction) As List(Of String)
        Throw New System.Exception("Not implemented yet")
    End Function

    ''' <summary>
    ''' Each setting is assigned independently; there is no cross-check, for example between minor
    ''' and major contour distance.
    ''' </summary>
    Public Function setDefaults(DgmName As String, DgmLayerName As String, DgmOutlineLayerName As String, FaceLayerName As String, ContLayerNameMnr As String, ContLayerNameMjr As String, DGMSmoothing As Boolean, ShowTriang As Boolean, ShowColors As Boolean, ShowContour As Boolean, Multithreading As Boolean, GridSize As Double, DgmAngRad As Double, DatapointsEvalCount As Integer, DatapointsInflRadius As Double, FaceColorMax As Drawing.Color, FaceColorMin As Drawing.Color, ContDistMnr As Double, ContDistMjr As Double, SmoothMult0 As Double, SmoothMult1 As Double, SmoothMult2 As Double, SmoothMult3 As Double, SmoothMult4 As Double, SmoothMult5 As Double) As Boolean
        Dim result As Boolean = True
        Try
            ' Unlike the constructors, names are not trimmed, and a whitespace-only name is
            ' accepted.
            If Not String.IsNullOrEmpty(DgmName) Then pDgmName = DgmName
            If Not String.IsNullOrEmpty(DgmLayerName) Then pDgmLayerName = DgmLayerName
            If Not String.IsNullOrEmpty(DgmOutlineLayerName) Then pDgmOutlineLayer = DgmOutlineLayerName
            If Not String.IsNullOrEmpty(FaceLayerName) Then pDgmFaceLayerName = FaceLayerName
            If Not String.IsNullOrEmpty(ContLayerNameMnr) Then pDgmContourMnrLayerName = ContLayerNameMnr
            If Not String.IsNullOrEmpty(ContLayerNameMjr) Then pDgmContourMjrLayerName = ContLayerNameMjr
            pDgmSmoothing = DGMSmoothing
            pShowTriang = ShowTriang
            pShowColors = ShowColors
            pShowContour = ShowContour
            pMultithreading = Multithreading
            ' GridSize and DatapointsEvalCount must be above 0 and DatapointsInflRadius at least
            ' 0; otherwise the current value is kept.
            If GridSize > 0 Then pGridSize = GridSize
            ' The angle, the colours and both contour distances have no guard and are always
            ' overwritten.
            pAngRad = DgmAngRad
            If DatapointsEvalCount > 0 Then pPointsForZEval = DatapointsEvalCount
            If DatapointsInflRadius >= 0 Then pPointsInfluenceRadius = DatapointsInflRadius
            pGridColMax = FaceColorMax
            pGridColMin = FaceColorMin
            pContourDistMinor = ContDistMnr
            pContourDistMajor = ContDistMjr
            If SmoothMult0 >= 0 Then pWeightMult0 = SmoothMult0
            If SmoothMult1 >= 0 Then pWeightMult1 = SmoothMult1
            If SmoothMult2 >= 0 Then pWeightMult2 = SmoothMult2
            If SmoothMult3 >= 0 Then pWeightMult3 = SmoothMult3
            If SmoothMult4 >= 0 Then pWeightMult4 = SmoothMult4
            If SmoothMult5 >= 0 Then pWeightMult5 = SmoothMult5
        Catch ex As System.Exception
            MessageAdd2("Unknown error setting DgmRaster defaults", Nothing, MsgTypes.Critical, False, Nothing)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads every setting from the Xrecord; evalErrorAsCritical only decides whether messages are
    ''' Critical or Warning.
    ''' </summary>
    Private Function readDgmDetails_GeneralProperties(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, evalErrorAsCritical As Boolean) As Boolean
        Dim result As Boolean = False
        Dim MsgType As MsgTypes = MsgTypes.Critical
        If Not evalErrorAsCritical Then MsgType = MsgTypes.Warning
        If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing AndAlso isDgmBlockNameValid(BlRef.Name) Then
            Try
                Dim BlDef As BlockTableRecord = TryCast(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                If BlDef IsNot Nothing Then
                    If BlDef.ExtensionDictionary.IsValid Then
                        ' Assigned before the record is found, so even a failed read changes the
                        ' layer name to that of the reference.
                        pDgmLayerName = BlRef.Layer
                        Dim ExtDict As DBDictionary = CType(TrAct.GetObject(BlDef.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
                        ' If the dictionary has no entry under this name, the function returns
                        ' False without a message.
                        If ExtDict IsNot Nothing AndAlso ExtDict.GetAt(XRecName_Properties).IsValid Then
                            Dim XRec As Xrecord = CType(TrAct.GetObject(ExtDict.GetAt(XRecName_Properties), OpenMode.ForRead), Xrecord)
                            If XRec IsNot Nothing Then
                                If XRec.Data IsNot Nothing Then
                                    ' The ids are set before parsing begins; if a later conversion
                                    ' throws, the Catch returns False but the ids and any fields
                                    ' already parsed stay changed.
                                    pDgmBlockRefID = BlRef.ObjectId
                                    pDgmBlockDefID = BlDef.ObjectId
                                    ' Slot 0 holds the record name and is skipped; slots 1 to 27
                                    ' map to fields in the order saveDgmDetails_GeneralProps
                                    ' writes them, so a new setting must use the same index on
                                    ' both sides.
                                    Dim Vals As TypedValue() = XRec.Data.AsArray()
                                    pArrLenX = CShort(Vals(1).Value.ToString())
                                    pArrLenY = CShort(Vals(2).Value.ToString())
                                    pShowTriang = CBool(Vals(3).Value.ToString())
                                    pShowContour = CBool(Vals(4).Value.ToString())
                                    ' Val always uses a period as the decimal sign, so a comma is
                                    ' swapped first: "2,5" becomes "2.5" and gives 2.5. Val
                                    ' returns 0 for text that is not numeric instead of throwing.
                                    pContourDistMinor = Val(Vals(5).Value.ToString().Replace(",", "."))
                                    pContourDistMajor = Val(Vals(6).Value.ToString().Replace(",", "."))
                                    pShowBorderObj = CBool(Vals(7).Value.ToString())
                                    ' Parsed as hex: text "1A3" gives 419.
                                    pOutlineObjHandle = New Handle(Convert.ToInt64(Vals(8).Value.ToString(), 16))
                                    pAngRad = Val(Vals(9).Value.ToString().Replace(",", "."))
                                    pGridSize = Val(Vals(10).Value.ToString().Replace(",", "."))
                                    pDgmName = Vals(11).Value.ToString()
                                    ' The colour is stored as a signed ARGB integer, alpha
                                    ' included; Yellow is FFFFFF00 in hex, which is -256, and
                                    ' FromArgb(-256) gives Yellow again.
                                    pGridColMax = System.Drawing.Color.FromArgb(CInt(Vals(12).Value))
                                    pGridColMin = System.Drawing.Color.FromArgb(CInt(Vals(13).Value))
                                    pDgmSmoothing = CBool(Vals(14).Value.ToString())
                                    pWeightMult0 = Val(Vals(15).Value.ToString().Replace(",", "."))
                                    pWeightMult1 = Val(Vals(16).Value.ToString().Replace(",", "."))
                                    pWeightMult2 = Val(Vals(17).Value.ToString().Replace(",", "."))
                                    pWeightMult3 = Val(Vals(18).Value.ToString().Replace(",", "."))
                                    pWeightMult4 = Val(Vals(19).Value.ToString().Replace(",", "."))
                                    pWeightMult5 = Val(Vals(20).Value.ToString().Replace(",", "."))
                                    pShowColors = CBool(Vals(21).Value.ToString())
                                    pDgmOutlineLayer = Vals(22).Value.ToString()
                                    pDgmFaceLayerName = Vals(23).Value.ToString()
                                    pDgmContourMnrLayerName = Vals(24).Value.ToString()
                                    pDgmContourMjrLayerName = Vals(25).Value.ToString()
                                    pPointsForZEval = CInt(Vals(26).Value)
                                    pPointsInfluenceRadius = Val(Vals(27).Value.ToString().Replace(",", "."))
                                    ' Success requires only a non-blank name; no other value is
                                    ' range-checked.
                                    result = Not String.IsNullOrWhiteSpace(pDgmName)
                                Else
                                    MessageAdd2("Block reference has no DGM properties stored under '" & XRecName_Properties & "'.", Nothing, MsgType, False, Nothing)
                                End If
                            Else
                                MessageAdd2("Block reference has no DGM properties stored under '" & XRecName_Properties & "'.", Nothing, MsgType, False, Nothing)
                            End If
                        End If
                    Else
                        MessageAdd2("Block reference extension dictionary is invalid.", Nothing, MsgType, False, Nothing)
                    End If
                Else
                    MessageAdd2("Block definition for '" & BlRef.BlockName & "' not found.", Nothing, MsgType, False, Nothing)
                End If
            Catch ex As System.Exception
                MessageAdd2("Failed to read DGM properties for '" & BlRef.BlockName & "'.", Nothing, MsgType, False, Nothing)
            End Try
        Else
            MessageAdd2("Blockreference '" & BlRef.BlockName & "' was nothing or not valid.", Nothing, MsgType, False, Nothing)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Moves the reference to pDgmLayerName if needed, then replaces the properties Xrecord on the
    ''' definition.
    ''' </summary>
    Private Function saveDgmDetails_GeneralProps(ByRef TrAct As Transaction) As Boolean
        Dim result As Boolean = True
        If pDgmBlockRefID.IsValid AndAlso Not pDgmBlockRefID.IsErased Then
            Try
                Dim BlRef As BlockReference = CType(TrAct.GetObject(pDgmBlockRefID, OpenMode.ForRead), BlockReference)
                If BlRef.Layer <> pDgmLayerName Then
                    ' The reference is only moved if createLayer returns a valid id; otherwise it
                    ' stays on its current layer without a message.
                    Dim LayerID As ObjectId = TORTERIOAcTools.createLayer(TrAct, BlRef.Database, pDgmLayerName, 7, -1, 0, "", True, True, 0)
                    If LayerID.IsValid Then
                        ' The reference was opened ForRead, so it must be upgraded before its
                        ' layer can change.
                        BlRef.UpgradeOpen()
                        BlRef.LayerId = LayerID
                    End If
                End If
            Catch ex As System.Exception
                MessageAdd2("Error saving properties to surface (A)", ex, MsgTypes.Critical, False, Nothing)
                result = False
            End Try
        End If
        ' Runs even if the layer step failed; the result is False if either step fails.
        If pDgmBlockDefID.IsValid AndAlso Not pDgmBlockDefID.IsErased Then
            Try
                Dim BlDef As BlockTableRecord = CType(TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite), BlockTableRecord)
                ' The dictionary is created on the first save of a definition that has none.
                If Not BlDef.ExtensionDictionary.IsValid Then BlDef.CreateExtensionDictionary()
                Dim ExtDict As DBDictionary = CType(TrAct.GetObject(BlDef.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
                ' Vals(27) declares 28 elements, indices 0 to 27, matching the slots the reader
                ' uses.
                Dim Vals(27) As TypedValue
                Vals(0) = New TypedValue(1000, XRecName_Properties)
                ' Group code 400 holds a 16-bit integer, which fits the Short array lengths.
                Vals(1) = New TypedValue(400, pArrLenX)
                Vals(2) = New TypedValue(400, pArrLenY)
                ' Several slots take their values from properties such as ShowTriang rather than
                ' from the fields directly.
                Vals(3) = New TypedValue(290, ShowTriang)
                Vals(4) = New TypedValue(290, ShowContour)
                Vals(5) = New TypedValue(1040, ContourDistMnr)
                Vals(6) = New TypedValue(1040, ContourDistMjr)
                Vals(7) = New TypedValue(290, ShowBorderObj)
                ' Code 1005 stores a handle, which the reader gets back as hex text.
                Vals(8) = New TypedValue(1005, OutlineObjHandle)
                Vals(9) = New TypedValue(1040, AngRad)
                Vals(10) = New TypedValue(1040, GridSize)
                Vals(11) = New TypedValue(1000, DgmName)
                ' Code 420 holds a 32-bit integer, so the signed ARGB value from ToArgb fits
                ' unchanged.
                Vals(12) = New TypedValue(420, GridColorMax.ToArgb())
                Vals(13) = New TypedValue(420, GridColorMin.ToArgb())
                Vals(14) = New TypedValue(290, DGMSmoothing)
                Vals(15) = New TypedValue(1040, SmoothingMult0)
                Vals(16) = New TypedValue(1040, SmoothingMult1)
                Vals(17) = New TypedValue(1040, SmoothingMult2)
                Vals(18) = New TypedValue(1040, SmoothingMult3)
                Vals(19) = New TypedValue(1040, SmoothingMult4)
                Vals(20) = New TypedValue(1040, SmoothingMult5)
                Vals(21) = New TypedValue(290, ShowColors)
                Vals(22) = New TypedValue(1000, pDgmOutlineLayer)
                Vals(23) = New TypedValue(1000, pDgmFaceLayerName)
                Vals(24) = New TypedValue(1000, pDgmContourMnrLayerName)
                Vals(25) = New TypedValue(1000, pDgmContourMjrLayerName)
                Vals(26) = New TypedValue(400, pPointsForZEval)
                Vals(27) = New TypedValue(1040, pPointsInfluenceRadius)
                Dim RB As New ResultBuffer(Vals)
                Dim XRec As New Xrecord
                ' SetAt under the same key replaces the record stored from an earlier save, so
                ' each save writes a fresh Xrecord rather than editing the old one.
                ExtDict.SetAt(XRecName_Properties, XRec)
                ' Registering the new record with the transaction ties it to the commit or abort
                ' of that transaction.
                TrAct.AddNewlyCreatedDBObject(XRec, True)
                ' Data is assigned after the record is added; the new record is still open for
                ' write, so the assignment is allowed.
                XRec.Data = RB
            Catch ex As System.Exception
                MessageAdd2("Error saving properties to surface (B)", ex, MsgTypes.Critical, False, Nothing)
                result = False
            End Try
        Else
            MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, MsgTypes.Critical, False, Nothing)
            result = False
        End If
        Return result
    End Function

End Class
End Namespace
