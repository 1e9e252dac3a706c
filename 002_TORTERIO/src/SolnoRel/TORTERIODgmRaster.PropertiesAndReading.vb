' Reads a terrain model that is stored inside a block definition back out of the drawing, and
' exposes the model's settings as editable properties. Each read function finds the block
' reference with getDgmBlRefID and opens its block definition in the caller's transaction. It then
' pulls either Xrecord data from the definition's extension dictionary (scattered points with
' radii, or the rectangular grid) or entities drawn in the definition (faces, contour polylines).
' Property setters check their input and clear the private IsValid_ flags, which cascade so that
' later stages are marked stale. They then call PropertyValueChanged, and the numeric and
' smoothing setters roll back if that call logs new messages.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.ComponentModel

Namespace SolnoRel
Partial Public Class TORTERIODgmRaster

#Region "IsValid Variables"
#End Region

#Region "Privates"

    ''' <summary>
    ''' Builds a point-to-radius map from two parallel Xrecords in the block definition's extension
    ''' dictionary, pairing entry i of the points record with entry i of the radii record. Because
    ''' the map is keyed by point, a point that occurs twice keeps only the radius of its last
    ''' occurrence. Any exception inside the Try is swallowed, so the caller gets whatever pairs
    ''' were added before the failure, or an empty map.
    ''' </summary>
    Private Function readDgmPoints(ByRef TrAct As Transaction, ByRef DB As Database) As Dictionary(Of Point3d, Double)
        Dim ret As New Dictionary(Of Point3d, Double)

        'the points should be stored as xrecord with pnt3d as xrec.data.value
        'pnt3d values saved in xrecord "XRecName_Points",
        'radii  values saved in xrecord XRecName_PointRadii

        Dim blRefID As ObjectId = getDgmBlRefID(DB, TrAct, False, False)
        ' An invalid or erased reference only logs a message with every message type flag set, and
        ' an empty map is returned.
        If blRefID.IsValid AndAlso Not blRefID.IsErased Then
            'mythly block reference is open
            Dim bl As BlockReference = TrAct.GetObject(blRefID, OpenMode.ForWrite)

            If (Not TrAct Is Nothing) AndAlso (Not bl Is Nothing) Then
                'Get block reference
                Try

                    Dim ACBlkTblRec As BlockTableRecord = TryCast(TrAct.GetObject(bl.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not ACBlkTblRec Is Nothing Then
                        If ACBlkTblRec.ExtensionDictionary.IsValid Then
                            Dim myDict As DBDictionary = TrAct.GetObject(ACBlkTblRec.ExtensionDictionary, OpenMode.ForRead)
                            ' Both Xrecords must be present; if either is missing nothing is read
                            ' and the map stays empty.
                            If (Not myDict Is Nothing) AndAlso (myDict.GetAt(XRecName_Points).IsValid AndAlso myDict.GetAt(XRecName_PointRadii).IsValid) Then

                                Dim PntDataID As ObjectId = myDict.GetAt(XRecName_Points)
                                Dim RadiiDataID As ObjectId = myDict.GetAt(XRecName_PointRadii)

                                Dim PntDataXRec As Xrecord = TrAct.GetObject(PntDataID, OpenMode.ForRead)
                                Dim RadiiDataXrec As Xrecord = TrAct.GetObject(RadiiDataID, OpenMode.ForRead)

                                If (Not PntDataXRec Is Nothing) AndAlso (Not RadiiDataXrec Is Nothing) Then
                                    'PntDataXRec stores 3dPnts as tvPoint
                                    'RadiiDataXrec stores radii as RealX type
                                    If (Not PntDataXRec.Data Is Nothing) AndAlso (Not RadiiDataXrec.Data Is Nothing) Then
                                        Dim ResultBufferPnts As ResultBuffer = PntDataXRec.Data
                                        Dim ResultBufferRadii As ResultBuffer = RadiiDataXrec.Data
                                        Dim tvalsPnts() As TypedValue = ResultBufferPnts.AsArray
                                        Dim tvalsRadii() As TypedValue = ResultBufferRadii.AsArray

                                        ' The loop runs over the points array and indexes the
                                        ' radii array with the same counter. If the radii record
                                        ' is shorter, the out-of-range access lands in the Catch,
                                        ' and the pairs read up to that index are kept.
                                        For i As Integer = 0 To tvalsPnts.Length - 1
                                            'here the real square grid will be read, including points that will appear
                                            'more than once in the grid (this is intended)
                                            ret(CType(tvalsPnts(i).Value, Point3d)) =
                                                    Val(tvalsRadii(i).Value)
                                        Next
                                    End If
                                End If

                            Else
                                'poorly validated
                            End If
                        End If
                    End If

                Catch ex As Exception
                    'do nothing
                End Try
            End If
        Else
            TORTERIOMessaging.MessageAdd2("Block reference was invalid or erased.",
                                     Nothing,
                                     MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox,
                                     False,
                                     Nothing)

        End If

        ' Never Nothing; an empty dictionary signals that nothing could be read.
        Return ret

    End Function

    ''' <summary>
    ''' Rebuilds the two-dimensional grid from a single flat Xrecord of points, using the current
    ''' pArrLenX and pArrLenY as its dimensions. Returns Nothing when the dimensions are not both
    ''' positive, when the record or its data is missing, when the reference is invalid, or when any
    ''' exception occurs, so callers must check for Nothing.
    ''' </summary>
    Private Function readDgmGrid(ByRef TrAct As Transaction, ByRef DB As Database) As myArrayPnt(,)
        Dim ret(,) As myArrayPnt = Nothing
        ' With either dimension at zero ret stays Nothing, the fill loops below run zero times,
        ' and Nothing is returned.
        If pArrLenX > 0 AndAlso pArrLenY > 0 Then
            ReDim ret(pArrLenX - 1, pArrLenY - 1)
        End If

        Dim blRefID As ObjectId = getDgmBlRefID(DB, TrAct, False, False)
        If blRefID.IsValid AndAlso Not blRefID.IsErased Then
            'mythly block reference is open
            Dim bl As BlockReference = TrAct.GetObject(blRefID, OpenMode.ForWrite)

            If (Not TrAct Is Nothing) AndAlso (Not bl Is Nothing) Then
                'Get block reference
                Try

                    Dim ACBlkTblRec As BlockTableRecord = TryCast(TrAct.GetObject(bl.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not ACBlkTblRec Is Nothing Then
                        If ACBlkTblRec.ExtensionDictionary.IsValid Then
                            Dim myDict As DBDictionary = TrAct.GetObject(ACBlkTblRec.ExtensionDictionary, OpenMode.ForRead)
                            ' Contains is checked first so that a drawing without a stored grid
                            ' falls through to the Nothing result instead of reading an invalid
                            ' id.
                            If myDict.Contains(XRecName_GridPoints) Then

                                Dim GridPointsID As ObjectId = myDict.GetAt(XRecName_GridPoints)
                                Dim GridPointsXRec As Xrecord = TrAct.GetObject(GridPointsID, OpenMode.ForRead)

                                If (Not GridPointsXRec Is Nothing) Then
                                    'PntDataXRec stores 3dPnts as tvPoint
                                    'RadiiDataXrec stores radii as RealX type
                                    If (Not GridPointsXRec.Data Is Nothing) Then
                                        Dim ResultBufferPnts As ResultBuffer = GridPointsXRec.Data
                                        Dim tvalsPnts() As TypedValue = ResultBufferPnts.AsArray

                                        'fill grid ret(,) with points from XRec Grid
                                        Dim i As Integer = 0
                                        ' The flat array is read in x-major order: element i maps
                                        ' to (x, y) with i = x * pArrLenY + y. For example, with
                                        ' pArrLenY = 2, element 3 becomes (1, 1). A stored array
                                        ' shorter than pArrLenX * pArrLenY raises inside the Try
                                        ' and makes the whole result Nothing.
                                        For x As Integer = 0 To pArrLenX - 1
                                            Dim ix As Integer = x * pArrLenY
                                            For y As Integer = 0 To pArrLenY - 1
                                                Dim tv As TypedValue = tvalsPnts(i)
                                                Dim pnt As Point3d = CType(tv.Value, Point3d)
                                                ' A point stored exactly at the origin is read as an
                                                ' empty grid cell, so the cell is kept but flagged
                                                ' as not valid.
                                                Dim ValidPnt As Boolean = Not pnt.IsEqualTo(Point3d.Origin)
                                                Dim myPnt As New myArrayPnt(pnt, ValidPnt, x, y)
                                                ret.SetValue(myPnt, x, y)
                                                i = i + 1
                                            Next
                                        Next

                                    Else
                                        'nix gspeichert
                                        ret = Nothing
                                    End If
                                Else
                                    ' Any missing piece discards the pre-sized array, so an empty
                                    ' grid is never returned as if it were real data.
                                    ret = Nothing
                                End If


                            Else
                                'kein Grid drin -> nix machen
                                ret = Nothing
                            End If
                        End If
                    End If

                Catch ex As Exception
                    'do nothing
                    ret = Nothing
                End Try
            End If
        Else
            TORTERIOMessaging.MessageAdd2("Block reference was invalid or erased.",
                                     Nothing,
                                     MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox,
                                     False,
                                     Nothing)
            ret = Nothing
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Collects every entity in the block definition whose runtime type is exactly Face, opened for
    ''' write in the caller's transaction so the caller can change or erase them. Failures are
    ''' swallowed and the collection gathered so far is returned, which may be empty.
    ''' </summary>
    Private Function readDgmFaces(ByRef TrAct As Transaction, ByRef DB As Database) As DBObjectCollection
        Dim ret As New DBObjectCollection
        Dim blRefID As ObjectId = getDgmBlRefID(DB, TrAct, False, False)

        If blRefID.IsValid AndAlso Not blRefID.IsErased Then
            'mythly block reference is open
            Dim bl As BlockReference = TrAct.GetObject(blRefID, OpenMode.ForWrite)

            If (Not TrAct Is Nothing) AndAlso (Not bl Is Nothing) Then
                'Get block reference
                Try
                    Dim ACBlkTblRec As BlockTableRecord = TryCast(TrAct.GetObject(bl.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not ACBlkTblRec Is Nothing Then
                        For Each id As ObjectId In ACBlkTblRec
                            ' The last argument forces the object open even when it sits on a
                            ' locked layer, so faces on locked layers are still collected.
                            Dim dbobj As DBObject = TrAct.GetObject(id, OpenMode.ForWrite, False, True)
                            ' Exact type comparison, so types derived from Face are not included.
                            If dbobj.GetType.Equals(GetType(Face)) Then
                                'found one
                                ret.Add(dbobj)
                            End If
                        Next
                    End If

                Catch ex As Exception
                    'do nothing
                End Try
            End If
        Else
            TORTERIOMessaging.MessageAdd2("Block reference was invalid or erased.",
                                     Nothing,
                                     MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox,
                                     False,
                                     Nothing)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Collects the contour polylines in the block definition, opened for write. A polyline counts
    ''' only if its type is exactly Polyline and its layer matches one of the four contour layer
    ''' names. Errors are swallowed and whatever was gathered so far is returned.
    ''' </summary>
    Private Function readDgmContours(ByRef TrAct As Transaction, ByRef DB As Database) As DBObjectCollection
        Dim ret As New DBObjectCollection

        Dim blRefID As ObjectId = getDgmBlRefID(DB, TrAct, False, False)

        If blRefID.IsValid AndAlso Not blRefID.IsErased Then
            'mythly block reference is open
            Dim bl As BlockReference = TrAct.GetObject(blRefID, OpenMode.ForWrite)

            If (Not TrAct Is Nothing) AndAlso (Not bl Is Nothing) Then
                'Get block reference
                Try
                    Dim ACBlkTblRec As BlockTableRecord = TryCast(TrAct.GetObject(bl.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not ACBlkTblRec Is Nothing Then
                        For Each id As ObjectId In ACBlkTblRec
                            Dim dbobj As DBObject = TrAct.GetObject(id, OpenMode.ForWrite)
                            If dbobj.GetType.Equals(GetType(Polyline)) Then
                                'found one, check if it's a DGM-Object
                                Dim pln As Polyline = dbobj
                                ' The previous layer names are checked too, so after ContourLayMnr
                                ' or ContourLayMjr renames a layer, the polylines still drawn on
                                ' the old layer are found as well.
                                If pln.Layer = pDgmContourMjrLayerName OrElse
                                    pln.Layer = pDgmContourMnrLayerName OrElse
                                    pln.Layer = pDgmContourMjrLayerNamePrevious OrElse
                                    pln.Layer = pDgmContourMnrLayerNamePrevious Then
                                    ret.Add(pln)
                                End If
                            End If
                        Next
                    End If

                Catch ex As Exception
                    'do nothing
                End Try
            End If
        Else
            TORTERIOMessaging.MessageAdd2("Block reference was invalid or erased.",
                                     Nothing,
                                     MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox,
                                     False,
                                     Nothing)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns True as soon as two non-Nothing grid points with different Z are found; an
    ''' all-Nothing or single-level grid returns False.
    ''' </summary>
    Private Function hasDifferentZLevels(ByVal PntGrid As myArrayPnt(,)) As Boolean
        Dim ret As Boolean = False
        Dim z1 As Double = 0

        For Each v As myArrayPnt In PntGrid

            If v IsNot Nothing Then
                Dim zt As Double = v.Pnt.Z

                ' A Z of exactly 0 counts as no reference level yet, so zeros are skipped until a
                ' non-zero Z is met. For example, Z values 0, 5, 5 give False, while 5, 0 gives
                ' True.
                If z1 = 0 Then
                    z1 = zt
                Else
                    If zt <> z1 Then
                        'look like different levels, hurray!
                        ret = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Decides whether a four-vertex Face is really a triangle by counting its distinct vertices.
    ''' Anything that is not a Face yields False.
    ''' </summary>
    Private Function faceIsTriangle(ByVal Face As DBObject) As Boolean
        Dim ret As Boolean = False
        Dim fc As Face = TryCast(Face, Face)
        Dim verts As Point3dCollection = New Point3dCollection

        If fc IsNot Nothing Then
            ' Four vertices with one repeated, such as A, B, C, C, leave three distinct points;
            ' four distinct points give 4, and two repeats give fewer than 3.
            For i = 0 To 3
                If Not verts.Contains(fc.GetVertexAt(i)) Then
                    verts.Add(fc.GetVertexAt(i))
                End If
            Next
            If verts.Count = 3 Then
                ret = True
            Else
                ret = False
            End If
        End If

        Return ret
    End Function

#End Region

#Region "Properties + Events"

    ''' <summary>
    ''' When True, the setters below display the messages logged during a failed
    ''' PropertyValueChanged before they restore the old value.
    ''' </summary>
    <Category("Div")>
    Public Property showErrMsg As Boolean
        Get
            Return pShowErrMsg
        End Get
        Set(value As Boolean)
            pShowErrMsg = value
        End Set
    End Property

    Public ReadOnly Property DgmName() As String
        Get
            Return pDgmName
        End Get
    End Property

    ''' <summary>
    ''' Whitespace, Nothing or an unchanged name is ignored without any message. The
    ''' disallowed-character test runs on the trimmed text, but the untrimmed value is the one
    ''' stored.
    ''' </summary>
    <DisplayName("DGM Layername")>
    <Description("DGM Layername")>
    Public Property DGMLayername() As String
        Get
            Return pDgmLayerName
        End Get
        Set(ByVal value As String)
            'change the value
            If Not String.IsNullOrWhiteSpace(value) AndAlso value <> pDgmLayerName Then
                If Not (value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) >= 0) Then
                    pDgmLayerName = value
                    Me.PropertyValueChanged("DGMLAYERNAME")
                Else
                    MsgBox("Invalid 'DGM Layername' value, contains invalid characters")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored flag only; it is not recomputed from the IsValid_ stage flags below.
    ''' </summary>
    <[ReadOnly](True)>
    <DisplayName("is valid")>
    <Description("Zeigt an, ob dieser Block gültige DGM-Daten enthält.")>
    Public ReadOnly Property isValid As Boolean
        Get
            Return pIsValid
        End Get
    End Property

    ''' <summary>
    ''' The array dimensions that readDgmGrid uses to size and fill the grid.
    ''' </summary>
    <Category("Div")>
    Public ReadOnly Property ArrLenX() As Int16
        Get
            Return pArrLenX
        End Get
    End Property

    <Category("Div")>
    Public ReadOnly Property ArrLeny() As Int16
        Get
            Return pArrLenY
        End Get
    End Property

#Region "IsValid Properties"
    ''' <summary>
    ''' True only when an outline handle is set and it resolves to a live, non-erased object in the
    ''' database of the document getAcadDoc returns. Nothing is cached, so the check runs on every
    ''' read.
    ''' </summary>
    Private ReadOnly Property IsValid_Outline As Boolean
        Get
            Dim ret As Boolean = False
            If OutlineObjHandle <> Nothing Then
                If getAcadDoc() IsNot Nothing Then
                    ' createIfNotFound is False, so an unknown handle does not create a new id.
                    Dim outlineObjID As ObjectId = getAcadDoc().Database.GetObjectId(False, OutlineObjHandle, 0)
                    ret = outlineObjID.IsValid AndAlso Not outlineObjID.IsErased
                End If
            End If

            Return ret

        End Get
    End Property

    ''' <summary>
    ''' Head of the invalidation chain: GridXY clears GridZ, GridZ clears Smoothing, Smoothing
    ''' clears Rectang and Colors, Rectang clears Triangle and Colors, and Triangle clears Contours.
    ''' Each setter reacts only to an actual change, so the cascade stops at the first flag that is
    ''' already False. Setting a flag to True also clears the flags after it.
    ''' </summary>
    Private Property IsValid_GridXY As Boolean
        Get
            Return pIsValid_GridXY
        End Get
        Set(value As Boolean)
            If value <> pIsValid_GridXY Then
                pIsValid_GridXY = value
                IsValid_GridZ = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears Smoothing, and through it the rest of the chain, whenever this value changes.
    ''' </summary>
    Private Property IsValid_GridZ As Boolean
        Get
            Return pIsValid_GridZ
        End Get
        Set(value As Boolean)
            If value <> pIsValid_GridZ Then
                pIsValid_GridZ = value
                IsValid_Smoothing = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears both later stages that depend on smoothing: the rectangle stage and colors.
    ''' </summary>
    Private Property IsValid_Smoothing As Boolean
        Get
            Return pIsValid_Smoothing
        End Get
        Set(value As Boolean)
            If value <> pIsValid_Smoothing Then
                pIsValid_Smoothing = value
                IsValid_Rectang = False
                IsValid_Colors = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the triangle stage and colors.
    ''' </summary>
    Private Property IsValid_Rectang As Boolean
        Get
            Return pIsValid_Rectang
        End Get
        Set(value As Boolean)
            If value <> pIsValid_Rectang Then
                pIsValid_Rectang = value
                IsValid_Triangle = False
                IsValid_Colors = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the backing field directly, which matches the Contours setter since that setter has
    ''' no further effect.
    ''' </summary>
    Private Property IsValid_Triangle As Boolean
        Get
            Return pIsValid_Triangle
        End Get
        Set(value As Boolean)
            If value <> pIsValid_Triangle Then
                pIsValid_Triangle = value
                pIsValid_Contours = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' End of the chain: changing this flag invalidates nothing further.
    ''' </summary>
    Private Property IsValid_Contours As Boolean
        Get
            Return pIsValid_Contours
        End Get
        Set(value As Boolean)
            If value <> pIsValid_Contours Then
                pIsValid_Contours = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' End of the chain, reached from both Smoothing and Rectang.
    ''' </summary>
    Private Property IsValid_Colors As Boolean
        Get
            Return pIsValid_Colors
        End Get
        Set(value As Boolean)
            If value <> pIsValid_Colors Then
                pIsValid_Colors = value
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Gets or sets both contour intervals as one two-element array, major at index 0 and minor at
    ''' index 1. The getter builds a new array each time, so changing the returned array does not
    ''' change the settings.
    ''' </summary>
    <DisplayName("Höhenlinien - Intervalle")>
    <Description("Höhenlinien - Intervalle Haupt- und Nebenhöhenlinien")>
    Public Property ContourDistALL As Double()
        Get
            Return New Double() {pContourDistMajor, pContourDistMinor}
        End Get
        Set(ByVal value As Double())
            ' An array with fewer than two elements throws here, before any state changes.
            If Not (value(0) = pContourDistMajor AndAlso value(1) = pContourDistMinor) Then
                ' The ID of the latest logged message is taken before the change. Any message
                ' added while PropertyValueChanged runs is then treated as a failure.
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                If value(0) <= 0 OrElse value(1) <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervalle' value, has to be > 0.")
                Else
                    'change the value
                    IsValid_Contours = False
                    Dim v0 As Double = pContourDistMajor
                    Dim v1 As Double = pContourDistMinor
                    pContourDistMajor = value(0)
                    pContourDistMinor = value(1)
                    PropertyValueChanged("CONTOURDISTALL")

                    If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                        'error occured, restore valuesD
                        If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                        ' Both fields are restored and the change is raised again, so listeners
                        ' rebuild their output with the old intervals.
                        pContourDistMajor = v0
                        pContourDistMinor = v1
                        value = {v0, v1}
                        PropertyValueChanged("CONTOURDISTALL")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Minor contour interval, which must be greater than 0. It follows the same log-then-rollback
    ''' pattern as ContourDistALL but raises its own change key.
    ''' </summary>
    <DisplayName("Höhenlinien - Intervall Nebenhöhenlinien")>
    <Description("Höhenlinien - Intervall Nebenhöhenlinien")>
    Public Property ContourDistMnr As Double
        Get
            Return pContourDistMinor
        End Get
        Set(ByVal value As Double)
            If Not (value = pContourDistMinor) Then
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                If value <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervall Nebenhöhenlinien' value, has to be > 0.")
                Else
                    'change the value
                    IsValid_Contours = False
                    Dim v As Double = pContourDistMinor
                    pContourDistMinor = value
                    PropertyValueChanged("CONTOURDISTMNR")

                    If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                        'error occured, restore values
                        If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                        pContourDistMinor = v
                        value = v
                        PropertyValueChanged("CONTOURDISTMNR")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Major contour interval, which must be greater than 0. It uses the same validation and
    ''' rollback as the minor interval.
    ''' </summary>
    <DisplayName("Höhenlinien - Intervall Haupthöhenlinien")>
    <Description("Höhenlinien - Intervall Haupthöhenlinien")>
    Public Property ContourDistMjr As Double
        Get
            Return pContourDistMajor
        End Get
        Set(ByVal value As Double)
            If Not (value = pContourDistMajor) Then
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                If value <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervall Haupthöhenlinien' value, has to be > 0.")
                Else
                    'change the value
                    IsValid_Contours = False
                    Dim v As Double = pContourDistMajor
                    pContourDistMajor = value
                    PropertyValueChanged("CONTOURDISTMJR")

                    If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                        'error occured, restore values
                        If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                        pContourDistMajor = v
                        value = v
                        PropertyValueChanged("CONTOURDISTMJR")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like DGMLayername, but the old name is kept in the Previous field before it is replaced.
    ''' </summary>
    <DisplayName("Höhenlinien - Layer Nebenhöhenlinien")>
    <Description("Höhenlinien - Layer Nebenhöhenlinien")>
    Public Property ContourLayMnr() As String
        Get
            Return pDgmContourMnrLayerName
        End Get
        Set(ByVal value As String)
            'change the value
            If Not String.IsNullOrWhiteSpace(value) AndAlso value <> pDgmContourMnrLayerName Then
                If Not (value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) >= 0) Then
                    ' Saving the old name lets readDgmContours still find polylines on the old
                    ' layer after the rename.
                    pDgmContourMnrLayerNamePrevious = pDgmContourMnrLayerName
                    pDgmContourMnrLayerName = value
                    Me.PropertyValueChanged("CONTOURMNRLAYERNAME")
                Else
                    MsgBox("Invalid 'Höhenlinienlayer - Nebenhöhenlinien' value, contains invalid characters")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirror of ContourLayMnr for the major contour layer and its Previous field.
    ''' </summary>
    <DisplayName("Höhenlinien - Layer Haupthöhenlinien")>
    <Description("Höhenlinien - Layer Haupthöhenlinien")>
    Public Property ContourLayMjr() As String
        Get
            Return pDgmContourMjrLayerName
        End Get
        Set(ByVal value As String)
            'change the value
            If Not String.IsNullOrWhiteSpace(value) AndAlso value <> pDgmContourMjrLayerName Then
                If Not (value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) >= 0) Then
                    pDgmContourMjrLayerNamePrevious = pDgmContourMjrLayerName
                    pDgmContourMjrLayerName = value
                    Me.PropertyValueChanged("CONTOURMJRLAYERNAME")
                Else
                    MsgBox("Invalid 'Höhenlinienlayer - Haupthöhenlinien' value, contains invalid characters")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of nearby data points used to compute a grid Z. Values of 0 or less are rejected with
    ''' a message box, and the rollback works the same way as for the contour intervals.
    ''' </summary>
    <DisplayName("Punktanzahl für Raster Z-Eval")>
    <Description("Anzahl der Datenpunkte rund um einen Rasterpunkt, die für Raster Z-Wert auszuwerten sind")>
    Public Property PointsForZEval As Integer
        Get
            Return pPointsForZEval
        End Get
        Set(ByVal value As Integer)
            If Not (value = pPointsForZEval) Then
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                If Not value > 0 Then
                    MsgBox("Invalid 'Punktanzahl für Raster Z-Eval' value, must be > 0.")
                Else
                    'change the value
                    IsValid_Contours = False
                    Dim v As Integer = pPointsForZEval
                    pPointsForZEval = value
                    ' Raises the GRIDSIZE key rather than a key of its own, so listeners react to
                    ' it as a grid-size change.
                    PropertyValueChanged("GRIDSIZE")

                    If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                        'error occured, restore values
                        If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                        pPointsForZEval = v
                        value = v
                        PropertyValueChanged("GRIDSIZE")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maximum distance of data points used to compute a grid Z. Zero is accepted and only negative
    ''' values are rejected; it also raises GRIDSIZE.
    ''' </summary>
    <DisplayName("Maximalabstand für Raster Z-Eval")>
    <Description("Maximalabstand der Datenpunkte von Rasterpunkt, um Raster Z-Wert auszuwerten")>
    Public Property PointInfluenceRadius As Double
        Get
            Return pPointsInfluenceRadius
        End Get
        Set(ByVal value As Double)
            If Not (value = pPointsInfluenceRadius) Then
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                If value < 0 Then
                    MsgBox("Invalid 'Maximalabstand für Rater Z-Eval' value, must be => 0.")
                Else
                    'change the value
                    IsValid_Contours = False
                    Dim v As Double = pPointsInfluenceRadius
                    pPointsInfluenceRadius = value
                    PropertyValueChanged("GRIDSIZE")

                    If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                        'error occured, restore values
                        If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                        pPointsInfluenceRadius = v
                        value = v
                        PropertyValueChanged("GRIDSIZE")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only stores the flag: no invalidation and no change notification happen here.
    ''' </summary>
    Private Property ShowBorderObj() As Boolean
        Get
            Return pShowBorderObj
        End Get
        Set(ByVal value As Boolean)
            If Not (value = pShowBorderObj) Then
                'switsch true <-> false

                pShowBorderObj = value

            End If

        End Set
    End Property

    ''' <summary>
    ''' Turns surface smoothing on or off. There is no range to check, but the change is rolled back
    ''' if PropertyValueChanged logs new messages.
    ''' </summary>
    <DisplayName("Glättung")>
    <Description("Oberfläche glätten aktivieren (optischer Effekt, kein technischer, höhere Berechnungszeit)")>
    Public Property DGMSmoothing() As Boolean
        Get
            Return pDgmSmoothing
        End Get
        Set(ByVal value As Boolean)
            If Not (value = pDgmSmoothing) Then
                'switsch true <-> false
                IsValid_GridZ = False
                Dim old As Boolean = pDgmSmoothing
                Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox)
                pDgmSmoothing = value
                PropertyValueChanged("DGMSMOOTHING")
                If lastMsgID < TORTERIOMessaging.MessagesLastID(MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox) Then
                    'error occured, restore values
                    If showErrMsg Then TORTERIOMessaging.MessagesShow(lastMsgID, MsgTypes.mInfo + MsgTypes.mError + MsgTypes.mWarning + MsgTypes.mDebug + MsgTypes.mGeneric + MsgTypes.mAllDlg + MsgTypes.mAllNonDlg + MsgTypes.mAllMsgBox, Nothing, False, False, False)

                    pDgmSmoothing = old
                    value = old
                    PropertyValueChanged("DGMSMOOTHING")
                End If
            End If
        End Set
    End Property

#End Region

End Class
End Namespace
