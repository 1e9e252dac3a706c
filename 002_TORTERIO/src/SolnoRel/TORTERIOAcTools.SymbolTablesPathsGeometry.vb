' Helpers for AutoCAD drawings that look up symbol table records by name or list their names, do
' polar and plane geometry, convert points between the current UCS and WCS, and collect external
' reference file paths. The five lookup functions for layers, linetypes, text styles, dimension
' styles and blocks all hand off to getSymbolTabRec, which runs inside the caller's transaction,
' so a returned record is only usable while that transaction lasts. The two name-list functions
' start and dispose a transaction of their own when given Nothing. Many methods swallow exceptions
' and return an empty or default result, while several log through TORTERIOMessaging instead.
' Intersection, vector and transparency work is passed on to AcadVersionSpecific.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace SolnoRel
Partial Public Class TORTERIOAcTools

    ''' <summary>
    ''' Returns the names of the layers that are not erased, in table order, as a 1-based VB
    ''' Collection. When TrAct is Nothing a local transaction is started and later disposed without
    ''' a commit; nothing is changed because every object is opened for read. Any exception ends the
    ''' loop silently, and the names gathered so far are returned.
    ''' </summary>
    Public Shared Function getLayerNameList(ByRef TrAct As Transaction, ByRef AcadDocDB As Database) As Collection

        Dim RetColl As New Collection
        Dim LocTrAct As Transaction = Nothing
        If TrAct Is Nothing Then LocTrAct = AcadDocDB.TransactionManager.StartTransaction Else LocTrAct = TrAct

        Try
            ' The table is opened with openErased and forceOpenOnLockedLayer both True. Erased
            ' entries are therefore enumerated too, and must be filtered out below by both the id
            ' and the opened record.
            Dim LyrTable As LayerTable = LocTrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead, True, True)
            For Each LyrId As ObjectId In LyrTable
                If LyrId.IsValid AndAlso Not LyrId.IsErased Then
                    Dim LyrDef As LayerTableRecord = LocTrAct.GetObject(LyrId, OpenMode.ForRead, False, True)
                    If Not LyrDef Is Nothing AndAlso Not LyrDef.IsErased Then
                        RetColl.Add(LyrDef.Name)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        ' Only a transaction started here is disposed; a caller-supplied one stays open for
        ' further use.
        If TrAct Is Nothing Then
            LocTrAct.Dispose()
            LocTrAct = Nothing
        End If

        Return RetColl
    End Function

    ''' <summary>
    ''' Opens one layer by name in the given mode through getSymbolTabRec. Unlike the list
    ''' functions, it needs a live transaction. It returns Nothing when TrAct, the database or the
    ''' name is missing, or when the name is blank after trimming.
    ''' </summary>
    Public Shared Function getLayerDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
        , LayerName As String _
        , OpenMode As OpenMode _
         ) As LayerTableRecord
        Dim RetLayerDef As LayerTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then
            Try
                Dim RetVal As SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.LayerTableId, LayerName, OpenMode)
                If Not RetVal Is Nothing Then
                    ' The assignment narrows SymbolTableRecord to LayerTableRecord at run time; if
                    ' the conversion fails, the exception is caught and Nothing is returned.
                    RetLayerDef = RetVal
                End If
            Catch ex As Exception
            End Try
        End If

        Return RetLayerDef
    End Function

    ''' <summary>
    ''' Same pattern as getLayerNameList, applied to the linetype table, with an extra filter for
    ''' xref-dependent entries.
    ''' </summary>
    Public Shared Function getLinetypesNameList(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ExcludeXRefs As Boolean) As Collection
        Dim RetColl As New Collection
        Dim LocTrAct As Transaction = Nothing
        If TrAct Is Nothing Then LocTrAct = AcadDocDB.TransactionManager.StartTransaction Else LocTrAct = TrAct

        Try
            Dim ltypTable As LinetypeTable = LocTrAct.GetObject(AcadDocDB.LinetypeTableId, OpenMode.ForRead, True, True)
            For Each LyrId As ObjectId In ltypTable
                If LyrId.IsValid AndAlso Not LyrId.IsErased Then
                    Dim LtypDef As LinetypeTableRecord = LocTrAct.GetObject(LyrId, OpenMode.ForRead, False, True)
                    If Not LtypDef Is Nothing AndAlso Not LtypDef.IsErased Then
                        ' Linetypes flagged IsDependent come from an attached xref and are left
                        ' out only when ExcludeXRefs is True; every other non-erased linetype is
                        ' always listed.
                        If LtypDef.IsDependent Then
                            If Not ExcludeXRefs Then RetColl.Add(LtypDef.Name)
                        Else
                            RetColl.Add(LtypDef.Name)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
        End Try

        If TrAct Is Nothing Then
            LocTrAct.Dispose()
            LocTrAct = Nothing
        End If

        Return RetColl
    End Function

    ''' <summary>
    ''' Linetype counterpart of getLayerDef, with the same preconditions; Nothing is returned on any
    ''' failure.
    ''' </summary>
    Public Shared Function getLinetypeDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
         , LinetypeName As String _
         , OpenMode As OpenMode _
         ) As LinetypeTableRecord
        Dim RetLineTypeDef As LinetypeTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not LinetypeName Is Nothing AndAlso LinetypeName.Trim.Length > 0 Then
            Try
                Dim RetVal As SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.LinetypeTableId, LinetypeName, OpenMode)
                If Not RetVal Is Nothing Then
                    RetLineTypeDef = RetVal
                End If
            Catch ex As Exception
            End Try
        End If

        Return RetLineTypeDef
    End Function

    ''' <summary>
    ''' Text style counterpart of getLayerDef, with the same preconditions and the same Nothing
    ''' result on failure.
    ''' </summary>
    Public Shared Function getTextStyleDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
        , TextStyleName As String _
        , OpenMode As OpenMode _
         ) As TextStyleTableRecord
        Dim RetTextStyleDef As TextStyleTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not TextStyleName Is Nothing AndAlso TextStyleName.Trim.Length > 0 Then
            Try
                Dim RetVal As SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.TextStyleTableId, TextStyleName, OpenMode)
                If Not RetVal Is Nothing Then
                    RetTextStyleDef = RetVal
                End If
            Catch ex As Exception
            End Try
        End If

        Return RetTextStyleDef
    End Function

    ''' <summary>
    ''' Dimension style counterpart of getLayerDef, with the same preconditions and the same Nothing
    ''' result on failure.
    ''' </summary>
    Public Shared Function getDimStyleDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
        , DimStyleName As String _
        , OpenMode As OpenMode _
        ) As DimStyleTableRecord
        Dim RetDimStyleDef As DimStyleTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not DimStyleName Is Nothing AndAlso DimStyleName.Trim.Length > 0 Then
            Try
                Dim RetVal As SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.DimStyleTableId, DimStyleName, OpenMode)
                If Not RetVal Is Nothing Then
                    RetDimStyleDef = RetVal
                End If
            Catch ex As Exception
            End Try
        End If

        Return RetDimStyleDef
    End Function

    ''' <summary>
    ''' Block counterpart of getLayerDef. The block table also holds the layout blocks such as model
    ''' space, so those names resolve here too.
    ''' </summary>
    Public Shared Function getBlockDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
        , BlockName As String _
        , OpenMode As OpenMode _
         ) As BlockTableRecord
        Dim RetBlDef As BlockTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not BlockName Is Nothing AndAlso BlockName.Trim.Length > 0 Then
            Try
                Dim RetVal As SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.BlockTableId, BlockName, OpenMode)
                If Not RetVal Is Nothing Then
                    RetBlDef = RetVal
                End If
            Catch ex As Exception
            End Try
        End If
        Return RetBlDef
    End Function

    ''' <summary>
    ''' Core lookup behind every get…Def function. The trimmed name is checked with Has and resolved
    ''' with the indexer. When that id is erased, every non-erased record is scanned, and the first
    ''' one whose upper-cased name equals the upper-cased input is opened in the requested mode.
    ''' Returns Nothing when the name is absent, the preconditions fail or anything throws.
    ''' </summary>
    Public Shared Function getSymbolTabRec(ByRef TrAct As Transaction, ByRef AcadDocDB As Database _
        , ByRef SymbTableID As ObjectId _
        , SymbolRecName As String _
        , OpenMode As OpenMode _
        ) As SymbolTableRecord
        Dim RetSymbTabRec As SymbolTableRecord = Nothing
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not SymbolRecName Is Nothing AndAlso SymbolRecName.Trim.Length > 0 Then
            Try
                'ref https://adndevblog.typepad.com/autocad/2012/05/how-to-test-case-sensitivity-of-autocad-symboltables.html
                Dim SymbolTab As SymbolTable = TrAct.GetObject(SymbTableID, OpenMode.ForRead)
                If SymbolTab.Has(SymbolRecName.Trim) Then
                    Dim StId As ObjectId = SymbolTab(SymbolRecName.Trim)
                    If StId.IsValid AndAlso Not StId.IsErased Then
                        Dim StDef As SymbolTableRecord = TrAct.GetObject(StId, OpenMode)
                        If Not StDef Is Nothing Then
                            RetSymbTabRec = StDef
                        End If
                    ElseIf StId.IsErased Then
                        'wenn case sensitive falsch -> probieren 
                        For Each SymTabRecId As ObjectId In SymbolTab
                            If SymTabRecId.IsValid AndAlso Not SymTabRecId.IsErased Then
                                ' Each candidate is opened for read just to compare names; only
                                ' the match is reopened in the requested mode, through the same
                                ' transaction.
                                Dim StDef As SymbolTableRecord = TrAct.GetObject(SymTabRecId, OpenMode.ForRead)
                                ' Example: the input "wall" matches a live record named "WALL".
                                If StDef.Name.ToUpper = SymbolRecName.ToUpper Then
                                    RetSymbTabRec = TrAct.GetObject(SymTabRecId, OpenMode)
                                    Exit For
                                End If
                            End If
                        Next

                    End If
                End If
            Catch ex As Exception
            End Try
        End If

        Return RetSymbTabRec
    End Function

    ''' <summary>
    ''' Offsets Pnt by Dist in the direction Angle, given in radians counterclockwise from the X
    ''' axis, and keeps Z. Example: (1,2,5) with Dist 2 and Angle π/2 gives about (1,4,5); the
    ''' cosine of π/2 leaves a tiny rounding residue in X.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt As Point3d, Dist As Double _
                                   , Angle As Double _
                                   ) As Point3d
        Dim PolPnt As New Point3d(Pnt.X + System.Math.Cos(Angle) * Dist _
                            , Pnt.Y + System.Math.Sin(Angle) * Dist _
                            , Pnt.Z)
        Return PolPnt
    End Function

    ''' <summary>
    ''' 2D version of the same formula, with no Z to carry over.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt As Point2d, Dist As Double _
                                   , Angle As Double _
                                   ) As Point2d
        Dim PolPnt As New Point2d(Pnt.X + System.Math.Cos(Angle) * Dist _
                            , Pnt.Y + System.Math.Sin(Angle) * Dist _
                            )
        Return PolPnt
    End Function

    ''' <summary>
    ''' The result always has three elements. Z is copied only when Pnt has an index 2, so the
    ''' two-element input {1,2} with Dist 3 and Angle 0 gives {4,2,0}.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt() As Double, Dist As Double _
                                   , Angle As Double _
                                   ) As Double()
        Dim PolPnt(2) As Double
        PolPnt(0) = Pnt(0) + System.Math.Cos(Angle) * Dist
        PolPnt(1) = Pnt(1) + System.Math.Sin(Angle) * Dist
        If Pnt.GetUpperBound(0) > 1 Then PolPnt(2) = Pnt(2)
        Return PolPnt
    End Function

    ''' <summary>
    ''' Maps a point from the document's current UCS to WCS by applying the editor's
    ''' CurrentUserCoordinateSystem matrix. Example: for a UCS whose origin is moved to (10,0,0)
    ''' without rotation, UCS (1,1,0) becomes WCS (11,1,0). On failure the error is logged and the
    ''' input comes back unchanged, so a caller sees the same result as with an identity UCS.
    ''' </summary>
    Public Shared Function getWcsPoint(ByRef AcadDoc As Document _
        , UcsPoint As Point3d _
        ) As Point3d
        Dim RetPnt As Point3d = Nothing
        RetPnt = New Point3d
        Try
            'Zuerst Punkt aus BKS in WKS 
            Dim UcsMatrix As Matrix3d = AcadDoc.Editor.CurrentUserCoordinateSystem
            RetPnt = UcsPoint.TransformBy(UcsMatrix)
        Catch ex As Exception
            'wenn es nicht klapt gleichen punkt zurückgeben
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Umrechnung BKS ==> WKS", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            RetPnt = UcsPoint
        End Try
        Return RetPnt
    End Function

    ''' <summary>
    ''' Reverse of getWcsPoint: the inverted UCS matrix maps world coordinates back into the current
    ''' UCS. With the same shifted UCS, WCS (11,1,0) gives (1,1,0). A failure again logs a message
    ''' and returns the input.
    ''' </summary>
    Public Shared Function getUcsPoint(ByRef AcadDoc As Document _
        , WcsPoint As Point3d _
        ) As Point3d
        Dim RetPnt As Point3d = Nothing
        RetPnt = New Point3d
        Try
            'Punkt aus WKS in BKS 
            Dim UcsMatrix As Matrix3d = AcadDoc.Editor.CurrentUserCoordinateSystem.Inverse
            RetPnt = WcsPoint.TransformBy(UcsMatrix)
        Catch ex As Exception
            'wenn es nicht klapt gleichen punkt zurückgeben
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Umrechnung WKS ==> BKS", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            RetPnt = WcsPoint
        End Try
        Return RetPnt
    End Function

    ''' <summary>
    ''' Linear search for the member of PntColl closest to Pnt by 3D distance. Ties keep the earlier
    ''' point, because only a strictly smaller distance replaces it. Example: Pnt (0,0,0) with the
    ''' points (3,4,0), (0,5,0) and (1,1,0) gives (1,1,0), at about 1.414. A Nothing or empty
    ''' collection returns the default Point3d (0,0,0), which looks the same as a real hit at the
    ''' origin.
    ''' </summary>
    Public Shared Function getNearestPointInCollection(ByRef Pnt As Point3d, ByRef PntColl As Point3dCollection) As Point3d
        Dim NrsPnt As Point3d = Nothing
        Dim FirstTime As Boolean = True
        ' The -1 is only a placeholder: the FirstTime flag makes the first point set MinDist, so
        ' no distance is ever compared against -1.
        Dim MinDist As Double = -1
        If PntColl IsNot Nothing AndAlso PntColl.Count > 0 Then
            Try
                For Each CurPnt As Point3d In PntColl
                    If FirstTime Then
                        NrsPnt = CurPnt
                        MinDist = Pnt.DistanceTo(CurPnt)
                        FirstTime = False
                    Else
                        Dim CurDist As Double = Pnt.DistanceTo(CurPnt)
                        If CurDist < MinDist Then
                            NrsPnt = CurPnt
                            MinDist = CurDist
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
        Return NrsPnt
    End Function

    ''' <summary>
    ''' Hands both curves and ExtendType, which selects which operands may be extended, on to
    ''' AcadVersionSpecific unchanged.
    ''' </summary>
    Public Shared Function getIntersectPoints(ByRef Curve As Curve, ByRef IntersectWithCurve As Curve, ByRef ExtendType As Intersect) As Point3dCollection
        Dim RetColl As Point3dCollection = AcadVersionSpecific.getIntersectPoints(Curve, IntersectWithCurve, ExtendType)
        Return RetColl
    End Function

    ''' <summary>
    ''' Overload that also takes a projection plane, passed on unchanged.
    ''' </summary>
    Public Shared Function getIntersectPoints(ByRef Curve As Curve, ByRef IntersectWithCurve As Curve, ByRef ExtendType As Intersect, ByRef ProjectionPlane As Plane) As Point3dCollection
        Dim RetColl As Point3dCollection = AcadVersionSpecific.getIntersectPoints(Curve, IntersectWithCurve, ExtendType, ProjectionPlane)
        Return RetColl
    End Function

    ''' <summary>
    ''' Entity overload, passed on unchanged.
    ''' </summary>
    Public Shared Function getIntersectPoints(ByRef Ent As Entity, ByRef IntersectWithEnt As Entity, ByRef ExtendType As Intersect) As Point3dCollection
        Dim RetColl As Point3dCollection = AcadVersionSpecific.getIntersectPoints(Ent, IntersectWithEnt, ExtendType)
        Return RetColl
    End Function

    ''' <summary>
    ''' Finds the point on the curve whose XY lies closest to Pnt, ignoring height. With direction
    ''' (0,0,1), GetClosestPointTo measures distance in the XY projection but returns the point on
    ''' the real curve, Z included. False keeps the curve unextended. Example: a line from (0,0,0)
    ''' to (10,0,10) with Pnt (5,3) gives (5,0,5). On failure the origin is returned.
    ''' </summary>
    Public Shared Function getPntatXY(ByRef Ent As Curve, Pnt As Point2d) As Point3d
        Dim RetPnt As Point3d = Point3d.Origin
        Try
            Dim ClosestPnt As Point3d = Ent.GetClosestPointTo(New Point3d(Pnt.X, Pnt.Y, 0.0), New Vector3d(0, 0, 1), False)
            RetPnt = ClosestPnt
        Catch ex As Exception
            RetPnt = Point3d.Origin
        End Try
        Return RetPnt
    End Function

    ''' <summary>
    ''' Interpolates the height of the plane through three points at (xG,yG). It solves G − P1 =
    ''' v·(P2 − P1) + u·(P3 − P1) in XY for u and v, then applies the same weights to Z. Example: P1
    ''' (0,0,0), P2 (1,0,1), P3 (0,1,2) and G (0.5,0.5) give denominator −1, u 0.5, v 0.5 and Z = 0
    ''' + 1·0.5 + 2·0.5 = 1.5.
    ''' </summary>
    Public Shared Function TORTERIOMath_ZfromPlane(X1 As Double, Y1 As Double, z1 As Double _
                                             , X2 As Double, Y2 As Double, z2 As Double _
                                             , x3 As Double, y3 As Double, z3 As Double _
                                              , xG As Double, yG As Double _
                                             ) As Double
        Dim RetVal As Double = 0.0
        Dim u As Double, v As Double

        ' This is the 2D cross product of P3−P1 and P2−P1. Zero means the three points are
        ' collinear or coincident in XY, so the plane can't be solved; a message is logged and 0.0
        ' is returned.
        If (x3 - X1) * (Y2 - Y1) - (y3 - Y1) * (X2 - X1) = 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ebenenberechnung nicht möglich, Punkte liegen auf einer Linie oder sind ident", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        Else
            ' u comes from Cramer's rule on the 2×2 system, with the same cross product as
            ' denominator.
            u = ((xG - X1) * (Y2 - Y1) - (yG - Y1) * (X2 - X1)) / ((x3 - X1) * (Y2 - Y1) - (y3 - Y1) * (X2 - X1))
            ' The X branch is taken when X2 differs from X1, else the Y branch when Y2 differs from
            ' Y1. Otherwise the message is logged and v stays 0.
            If X2 - X1 <> 0 Then
                v = (xG - X1 - (x3 - X1) * u) / (X2 - X1)
            Else
                If Y2 - Y1 <> 0 Then
                    v = (yG - Y1 - (y3 - Y1) * u) / (Y2 - Y1)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ebenenberechnung nicht möglich, Punkte liegen auf einer Linie oder sind ident", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                End If
            End If

            RetVal = z1 + (z2 - z1) * v + (z3 - z1) * u
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Point3d variant: builds a plane through P1 spanned by P2−P1 and P3−P1, then projects Px onto
    ''' it along −Z. Only Px's X and Y matter, and the projected point's Z is the plane height
    ''' there. With the example points above and Px (0.5,0.5,9), it also yields 1.5.
    ''' </summary>
    Public Shared Function TORTERIOMath_ZfromPlane(P1 As Point3d, P2 As Point3d, P3 As Point3d, Px As Point3d) As Double
        Dim v1 As New Vector3d((P2.X - P1.X), (P2.Y - P1.Y), (P2.Z - P1.Z))
        Dim v2 As New Vector3d((P3.X - P1.X), (P3.Y - P1.Y), (P3.Z - P1.Z))

        Return Px.Project(New Plane(P1, v1, v2), New Vector3d(0, 0, -1)).Z
    End Function

    ''' <summary>
    ''' Lists the xref file paths of a drawing on disk. The file is read into a side database,
    ''' created without a default drawing and without a document, and scanned by the Database
    ''' overload. RetFullFileNames is replaced only when the scan succeeds and finds at least one
    ''' path; otherwise the caller's collection stays as passed in. Returns False, with a logged
    ''' message, when the file is missing or anything throws.
    ''' </summary>
    Public Shared Function getXRefFullnamesInDwg(DwgName As String, ByRef RetFullFileNames As Collection) As Boolean
        Dim RetVal As Boolean = True
        Dim CurFullFilenames As New Collection
        Try
            If My.Computer.FileSystem.FileExists(DwgName) Then
                Dim LocDBase As New Database(False, True)
                ' FileShare.ReadWrite lets the drawing be read even while another process has it
                ' open.
                LocDBase.ReadDwgFile(DwgName, IO.FileShare.ReadWrite, False, Nothing)
                If Not LocDBase Is Nothing Then
                    RetVal = getXRefFullnamesInDwg(LocDBase, CurFullFilenames)
                    If RetVal AndAlso CurFullFilenames IsNot Nothing AndAlso CurFullFilenames.Count > 0 Then
                        RetFullFileNames = CurFullFilenames
                    End If
                    If Not LocDBase Is Nothing Then
                        ' The side database is disposed once the path strings have been copied
                        ' out, since nothing returned refers to it.
                        LocDBase.Dispose()
                        LocDBase = Nothing
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening file " & vbCrLf & DwgName, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
                RetVal = False
            End If
        Catch ex As Exception
            RetVal = False
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("unknown Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Scans every block definition in a transaction of its own, disposed in Finally, and collects
    ''' the PathName of each xref or overlay. RetFullFileNames is assigned only when at least one
    ''' path was found. On an exception a message is logged, False is returned and the caller's
    ''' collection is not replaced.
    ''' </summary>
    Public Shared Function getXRefFullnamesInDwg(ByRef AcadDocDB As Database, ByRef RetFullFileNames As Collection) As Boolean
        Dim RetVal As Boolean = True
        Dim CurFullFilenames As New Collection
        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction
            Dim BlockT As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
            For Each CurBlkRecId As ObjectId In BlockT
                Dim CurBlk As BlockTableRecord = TrAct.GetObject(CurBlkRecId, OpenMode.ForRead)
                If CurBlk.IsFromExternalReference OrElse CurBlk.IsFromOverlayReference Then
                    Dim PathName As String = CurBlk.PathName
                    ' Paths starting with \\ or whose third character is a colon are kept as
                    ' stored; every other path is joined to the host drawing's folder via
                    ' getDirName. Example: a stored "sub\x.dwg" in "C:\p\a.dwg" becomes
                    ' "C:\p\sub\x.dwg".
                    If PathName.StartsWith("\\") OrElse PathName.Substring(2, 1) = ":" Then
                        CurFullFilenames.Add(PathName)
                    Else
                        CurFullFilenames.Add(IO.Path.Combine(getDirName(AcadDocDB.Filename), PathName))
                    End If
                End If
            Next
            If CurFullFilenames.Count > 0 Then
                RetFullFileNames = CurFullFilenames
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error scanning file for XRef's" & vbCrLf & AcadDocDB.Filename, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMsg, False, Nothing)
            RetVal = False
            CurFullFilenames = Nothing
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads the block definition behind BlRef through getObjectByObjectID and returns its
    ''' IsFromExternalReference flag. True therefore means the reference inserts an attached xref.
    ''' Any failure, including a Nothing definition, gives False.
    ''' </summary>
    Public Shared Function isReferenced(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        Dim RetVal As Boolean = False
        Try
            Dim BlDef As BlockTableRecord = getObjectByObjectID(TrAct, BlRef.BlockTableRecord, OpenMode.ForRead)
            If Not BlDef Is Nothing Then
                RetVal = BlDef.IsFromExternalReference
            End If
        Catch ex As Exception

        End Try

        Return RetVal
    End Function

    Public Shared Function getDirName(FullFileName As String) As String
        Dim RetVal As String = ""
        If FullFileName.Length > 0 Then
            ' A literal backslash and the platform separator are both treated as folder
            ' boundaries.
            If FullFileName.IndexOfAny({"\"c, IO.Path.DirectorySeparatorChar}) >= 0 Then
                ' Returns the text before the last backslash or path separator, without it.
                ' Example: "C:\a\b.dwg" gives "C:\a". Input with neither is returned whole,
                ' and an empty string returns "".
                RetVal = Left(FullFileName, FullFileName.LastIndexOfAny({"\"c, IO.Path.DirectorySeparatorChar}))
            Else
                RetVal = FullFileName
            End If
        End If

        Return RetVal
    End Function

    Public Shared Function getFileName(FullFileName As String, WithExtension As Boolean) As String
        ' Mid is 1-based, so LastIndexOfAny + 2 starts just after the last backslash or path
        ' separator. With neither it starts at 1 and the whole string is taken. Example:
        ' "C:\a\b.DWG" with WithExtension False gives "b".
        Dim RetVal As String = Mid(FullFileName, FullFileName.LastIndexOfAny({"\"c, IO.Path.DirectorySeparatorChar}) + 2)
        If Not WithExtension Then
            ' The extension test is case-insensitive through ToUpper, so ".dwg" and ".Dwg" are
            ' stripped too. Any other extension, such as ".dxf", is kept even when WithExtension
            ' is False.
            If RetVal.ToUpper.EndsWith(".DWG") Then
                RetVal = Left(RetVal, RetVal.Length - 4)
            End If
        End If
        Return RetVal
    End Function

    'with z if available
    Public Shared Function TORTERIOGetVectorTo(ByRef FromPnt As Point3d, ByRef ToPnt As Point3d) As Vector3d
        ' Pass-through to AcadVersionSpecific; its vector is returned unchanged.
        Return AcadVersionSpecific.TORTERIOGetVectorTo(FromPnt, ToPnt)
    End Function

    ''' <summary>
    ''' Hands Ent and Transparency to AcadVersionSpecific and returns its Boolean result unchanged.
    ''' </summary>
    Public Shared Function setEntTransparency(ByRef Ent As Entity, Transparency As Int16) As Boolean
        Return AcadVersionSpecific.setEntTransparency(Ent, Transparency)
    End Function

End Class
End Namespace
