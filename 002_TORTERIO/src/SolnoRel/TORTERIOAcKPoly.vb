' Draws sagging chain lines (catenaries) in AutoCAD. createKPoly asks for a point count and then
' builds spans one after another through getPolyToPoint. For each span, getPolyToPoint asks for a
' target length, calls getKettenLinie and thins the returned points into one growing polyline in
' model space. getKettenLinie checks the input and passes the span to MathChain.getChain, which
' fits cosh curve parameters through shared fields and samples the curve at whole horizontal
' steps. getKettenLinie2 fits to a target sag instead of a length, and the Point3d overload maps a
' span onto its vertical plane and back.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace SolnoRel
Public Class TORTERIOAcKPoly
    ''' <summary>
    ''' Fits y = a + cosh(k(x - b)) / k through two points so that the arc between them has a given
    ''' length, or a given sag at the horizontal midpoint, and returns sampled points of that curve.
    ''' </summary>
    Private Class MathChain
        ''' <summary>
        ''' Iteration cap shared by preCompute, compute_b and compute_k; when it is reached they
        ''' return their last estimate and raise no error.
        ''' </summary>
        Private Const NMax As Long = 200000
        ''' <summary>
        ''' Convergence limit, in normalized units, for both the secant steps and the change of b
        ''' and k between preCompute rounds.
        ''' </summary>
        Private Const Tolerance As Double = 0.00000001
        Private Const CalcOnMidPoint As Boolean = True
        '--
        Private Shared pk As Double = 0
        Private Shared pb As Double = 0
        Private Shared X1 As Double = 0
        Private Shared X2 As Double = 0
        Private Shared Y1 As Double = 0
        Private Shared Y2 As Double = 0
        Private Shared DestLen As Double = 0
        '--

        Friend Shared Function getChain(ByVal Pnt1 As Point2d, ByVal Pnt2 As Point2d, _
                                        ByVal SegSize As Double, ByVal DestLength As Double, _
                                        ByVal DestHeightDiff As Double) As Point2dCollection

            Dim ret As New Point2dCollection

            pk = 1
            pb = 0

            X1 = Pnt1.X
            X2 = Pnt2.X
            Y1 = Pnt1.Y
            Y2 = Pnt2.Y

            ' Gives SegSize the sign of the span direction so the sampling loop steps from X1
            ' toward X2 either way.
            If X2 < X1 Then
                SegSize = Abs(SegSize) * -1
            Else
                SegSize = Abs(SegSize)
            End If

            Dim y As Double
            Dim lMaxLoop As Integer = 200

            'Größen von DestLen auf Höhenunterschied anpassen
            If DestHeightDiff > 0 Then
                ' Sag mode searches for the arc length that yields the wanted sag. It starts 20%
                ' longer than the straight distance and rebuilds the curve each round, comparing
                ' the vertical chord-to-curve gap at the horizontal midpoint with DestHeightDiff.
                ' A gap that is too small grows the extra length by 10%, and one that is too large
                ' shrinks it by 10%, until the gap is within 0.01 or 200 rounds pass. Example: a
                ' straight distance of 100 tries 120 first, then 122 if the sag is still too
                ' small.
                Dim lMaxErr As Double = 0.01
                Dim pLenBase As Double = Pnt1.GetDistanceTo(Pnt2)
                Dim PLenAddLast As Double = pLenBase * 0.2
                ' Inverse chord slope; with Y1 = Y2 the Double division gives infinity, so the
                ' chord height below reduces to Y1.
                Dim dFact As Double = (X2 - X1) / (Y2 - Y1)
                Do While lMaxLoop > 0
                    DestLen = pLenBase + PLenAddLast
                    '--
                    pk = 1
                    pb = 0
                    preCompute()
                    '--
                    'auf Punkt X1 rechnen, für B berechnen
                    y = Y1 - chainSub(X1, 0, pb, pk)
                    '--
                    Dim pHDiff As Double = 0
                    'Höhenunterschied berechnen
                    Dim pPntMid As Boolean = True
                    Dim dxMid As Double
                    Dim dyMid As Double
                    Dim dyMidCalc As Double
                    dxMid = (X1 + X2) / 2
                    dyMidCalc = chainSub(dxMid, y, pb, pk)
                    ' Chord height at dxMid, which works out to (Y1 + Y2) / 2.
                    dyMid = (dxMid - X1) / dFact + Y1
                    pHDiff = Abs(dyMid - dyMidCalc)
                    If Abs(pHDiff - DestHeightDiff) < lMaxErr Then Exit Do
                    If pHDiff - DestHeightDiff < 0 Then
                        PLenAddLast = PLenAddLast * 1.1
                    Else
                        PLenAddLast = PLenAddLast * 0.9
                    End If '+
                    lMaxLoop = lMaxLoop - 1
                Loop
            Else
                ' Length mode fits DestLength directly; lMaxLoop stays at 200, so the check below
                ' passes.
                DestLen = DestLength
            End If '+

            ' lMaxLoop reaches 0 only when the sag search ran out of rounds, and the result then
            ' stays empty. Otherwise the fit is redone with the final DestLen, and the offset is
            ' chosen so the curve passes through point 1.
            If lMaxLoop > 0 Then
                pk = 1
                pb = 0
                preCompute()

                'auf Punkt X1 rechnen, für B berechnen
                y = Y1 - chainSub(X1, 0, pb, pk)

                ' The limit is padded by half a step so rounding cannot drop the sample at X2, and
                ' a negative step runs the loop downward. Example: X1 = 0, X2 = 50 and SegSize 2.5
                ' give a limit of 51.25 and 21 points from 0 to 50.
                For pReal As Double = X1 To X2 + SegSize / 2 Step SegSize
                    ret.Add(New Point2d(pReal, chainSub(pReal, y, pb, pk)))
                Next
            Else
                MessageAdd2("Durchhang nicht berechenbar", Nothing, MsgTypes.All, False, Nothing)
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Catenary with its vertex at x = b, curvature k and vertical offset a; the fitted height
        ''' difference makes a curve through point 1 also end at point 2.
        ''' </summary>
        Private Shared Function chainSub(ByVal x As Double, ByVal a As Double, ByVal b As Double, ByVal k As Double) As Double
            Return a + Cosh(k * (x - b)) / k
        End Function

        ''' <summary>
        ''' Solves in normalized coordinates where the span runs from -1 at X1 to 1 at X2 (c is half
        ''' the horizontal span, negative from right to left; heights and lengths are scaled by its
        ''' size), alternating between b and k until neither moves by more than Tolerance. It reads pk
        ''' and pb as the starting guess, so callers reset them to 1 and 0 first.
        ''' </summary>
        Private Shared Sub preCompute()
            Dim c As Double = (X2 - X1) / 2
            Dim y As Double = (Y2 - Y1) / Abs(c)
            Dim b, k As Double
            Dim i As Long
            ' Both b and k are computed from the previous pb and pk, not from each other's new
            ' value; if NMax rounds pass without convergence, the last b and k are used anyway.
            While i < NMax
                b = compute_b(pk, pb, y)
                k = compute_k(pk, pb, DestLen / Abs(c))
                If Abs(pb - b) < Tolerance And Abs(pk - k) < Tolerance Then Exit While
                pb = b
                pk = k
                i = i + 1
            End While

            'X und Y von grad auf königslinie skalieren
            pb = (X1 + X2) / 2 + b * c
            pk = k / Abs(c)
        End Sub

        ''' <summary>
        ''' Secant root search for fc in b with k fixed, seeded with b and b + 1; it stops when a
        ''' step falls below Tolerance or after NMax steps, and returns the last estimate.
        ''' </summary>
        Private Shared Function compute_b(ByVal k As Double, ByVal b As Double, ByVal y As Double) As Double
            'modSecant
            'based on secant method
            Dim refb As Double 'f0 bestimmt xn-1, u0 und f0 xn
            refb = b + 1
            Dim f0 As Double = fc(k, b, y)
            Dim u0 As Double = fc(k, refb, y)
            Dim i As Long
            While Abs(refb - b) > Tolerance And i < NMax
                Dim x As Double = b - f0 * (refb - b) / (u0 - f0)
                u0 = f0
                refb = b
                b = x
                f0 = fc(k, b, y)
                i = i + 1
            End While
            Return b
        End Function

        ''' <summary>
        ''' Same secant search for fs in k with b fixed, seeded with k and k + 1.
        ''' </summary>
        Private Shared Function compute_k(ByVal k As Double, ByVal b As Double, ByVal l As Double) As Double
            'modSecant
            'based on secant method
            Dim refk As Double 'f0 bestimmt xn-1, u0 und f0 xn
            refk = k + 1
            Dim f0 As Double = fs(k, b, l)
            Dim u0 As Double = fs(refk, b, l)
            Dim i As Long
            While Abs(refk - k) > Tolerance And i < NMax
                Dim x As Double = k - f0 * (refk - k) / (u0 - f0)
                ' fs is even in k, so mirroring a negative estimate keeps the residual while
                ' keeping k positive, which makes cosh(...)/k open upward as a sag.
                If x < 0 Then x = -x
                u0 = f0
                refk = k
                k = x
                f0 = fs(k, b, l)
                i = i + 1
            End While
            Return k
        End Function

        ''' <summary>
        ''' Normalized height difference of cosh(k(x - b))/k between x = 1 and x = -1, minus the
        ''' wanted difference y; it is zero when the curve ends at the right height.
        ''' </summary>
        Private Shared Function fc(ByVal k As Double, ByVal b As Double, ByVal y As Double) As Double
            Return (Cosh(k * (1 - b)) - Cosh(k * (-1 - b))) / k - y
        End Function

        ''' <summary>
        ''' Arc length of cosh(k(x - b))/k from -1 to 1, which is the integral of cosh(k(x - b)),
        ''' minus the wanted length l.
        ''' </summary>
        Private Shared Function fs(ByVal k As Double, ByVal b As Double, ByVal l As Double) As Double
            Return (Sinh(k * (1 - b)) - Sinh(k * (-1 - b))) / k - l
        End Function

    End Class


    ''' <summary>
    ''' Points per span asked for in createKPoly; it is kept between commands as the prompt default.
    ''' </summary>
    Private Shared pSegCount As Integer = 20
    ''' <summary>
    ''' getPolyToPoint keeps an interior point only when its turn exceeds the minimum turn plus the
    ''' turn range times this factor.
    ''' </summary>
    Private Shared pSegCleanFactor As Double = 10 'bei Faktor 5 bleiben zu viele Punkte übrig, bei Faktor 10 bleiben zuwenige Punkte erhalten
    ''' <summary>
    ''' Ratio of the last accepted target length to its straight distance; it is 0 until the first
    ''' span, and afterwards it proposes the same ratio as the default length.
    ''' </summary>
    Private Shared pLastLengthFactor As Double = 0

    Public Shared Sub createKPoly(ByRef AcadDoc As Document)

        Dim pLastMsgID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(MsgTypes.All)

        If Not AcadDoc Is Nothing Then
            Dim Trans As Transaction = Nothing
            Dim pBlk As BlockTableRecord = Nothing
            Dim pKPline As Polyline = Nothing
            Try
                Dim pintopts = New PromptIntegerOptions("Anzahl Berechnungspunkte je Segment")
                pintopts.AllowArbitraryInput = False
                pintopts.AllowNegative = False
                pintopts.AllowNone = False
                pintopts.AllowZero = False
                pintopts.DefaultValue = pSegCount
                Dim pintres As PromptIntegerResult = AcadDoc.Editor.GetInteger(pintopts)
                If pintres.Status = PromptStatus.OK Then
                    pSegCount = pintres.Value
                    Dim pPnt1 As New Point3d
                    Dim pPnt2 As New Point3d
                    Dim pNull As Boolean = False
                    If TORTERIOAcTools.getPoint(AcadDoc.Editor, "Punkt 1 der Kettenlinie: ", pPnt1) Then
                        ' One transaction covers all spans, so they are committed together once
                        ' the user stops. An exception skips Commit, and disposing the uncommitted
                        ' transaction in Finally discards everything drawn.
                        Trans = AcadDoc.TransactionManager.StartTransaction
                        pBlk = TORTERIOAcTools.getModelSpace(Trans, AcadDoc.Database, OpenMode.ForWrite)
                        ' Each round adds one span. Its vertices are appended to the single
                        ' polyline, which is added to model space and the transaction only the
                        ' first time. The polyline is redrawn so the user sees progress. A Nothing
                        ' result (no point, a rejected length or a failed calculation) ends the
                        ' loop.
                        Do
                            Dim pTempPoly As Polyline = getPolyToPoint(AcadDoc, pPnt1, "Punkt 2 der Kettenlinie: ")
                            If Not pTempPoly Is Nothing Then
                                If pKPline Is Nothing Then pKPline = New Polyline
                                If Not pKPline.IsWriteEnabled Then pKPline.UpgradeOpen()
                                For v As Integer = 0 To pTempPoly.NumberOfVertices - 1
                                    pKPline.AddVertexAt(pKPline.NumberOfVertices, pTempPoly.GetPoint2dAt(v), 0, 0, 0)
                                Next
                                If Not pKPline.IsTransactionResident Then
                                    pBlk.AppendEntity(pKPline)
                                    Trans.AddNewlyCreatedDBObject(pKPline, True)
                                End If
                                pKPline.Draw()
                                ' The next span starts from the vertex actually drawn rather than
                                ' from the picked point.
                                pPnt1 = pKPline.GetPoint3dAt(pKPline.NumberOfVertices - 1)
                            Else
                                Exit Do
                            End If
                        Loop
                        Trans.Commit()
                    End If
                End If
            Catch ex As Exception
                MessageAdd2("Unbekannter Fehler aufgetreten", ex, MsgTypes.All, False, Nothing)
            Finally
                If Not Trans Is Nothing Then
                    Trans.Dispose()
                    Trans = Nothing
                End If
            End Try
        Else
            MessageAdd2("No Document specified", Nothing, MsgTypes.All, False, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Turn angle at each interior point between the incoming and outgoing directions, folded into
    ''' 0..π; directions 0.1 and 6.2 differ by 6.1, which folds to about 0.18. With fewer than three
    ''' points the loop does not run, and the minimum stays Double.MaxValue.
    ''' </summary>
    Private Shared Sub getAngleMinMax(ByRef PntColl As Point2dCollection, ByRef RetAngleMin As Double, ByRef RetAngleMax As Double)
        RetAngleMax = 0
        RetAngleMin = Double.MaxValue
        For i As Integer = 1 To PntColl.Count - 2
            Dim a1 As Double = PntColl(i - 1).GetVectorTo(PntColl(i)).Angle
            Dim a2 As Double = PntColl(i).GetVectorTo(PntColl(i + 1)).Angle
            Dim pAng As Double = Abs(a1 - a2)
            If pAng > PI Then pAng = Abs((2 * PI) - pAng)
            If pAng > RetAngleMax Then RetAngleMax = pAng
            If pAng < RetAngleMin Then RetAngleMin = pAng
        Next
    End Sub

    ''' <summary>
    ''' Builds the polyline for one span from Pnt1 by asking for the end point and target length,
    ''' computing the chain and thinning its points. It returns Nothing whenever a step is cancelled
    ''' or rejected, which createKPoly takes as the end of input.
    ''' </summary>
    Private Shared Function getPolyToPoint(ByRef AcadDoc As Document, ByVal Pnt1 As Point3d, ByVal Msg As String) As Polyline
        Dim ret As Polyline = Nothing
        Dim pPnt2 As New Point3d(Pnt1)
        Dim pNull As Boolean = False
        TORTERIOAcTools.getPoint(AcadDoc.Editor, Msg, pPnt2, pNull, -1, True)
        ' Goes on only when the point helper leaves pNull True; otherwise Nothing is returned
        ' without a message.
        If pNull Then
            Dim pLenBase As Double = Pnt1.DistanceTo(pPnt2)
            If pLenBase > 0 Then
                Dim pdblopts = New PromptDoubleOptions("Ziellänge (gestreckt: " & Format(pLenBase, "0.00") & "): ")
                ' The default keeps the ratio of the previous span; a ratio of 1.1 on a 50 unit
                ' span proposes 55.
                If pLastLengthFactor > 0 Then pdblopts.DefaultValue = pLenBase * pLastLengthFactor
                pdblopts.AllowArbitraryInput = False
                pdblopts.AllowNegative = False
                pdblopts.AllowNone = False
                pdblopts.AllowZero = False
                Dim pdblres As PromptDoubleResult = AcadDoc.Editor.GetDouble(pdblopts)
                If Not pdblres Is Nothing AndAlso pdblres.Status = PromptStatus.OK Then
                    ' A chain can sag only when it is longer than the straight distance; an equal
                    ' or shorter length ends the command.
                    If pdblres.Value > pLenBase Then
                        pLastLengthFactor = (pdblres.Value / pLenBase)
                        Dim pLastPnt As New Point2d
                        ' Segments of about target length / pSegCount; getKettenLinie divides the
                        ' horizontal span into whole steps, so the chain ends at point 2.
                        Dim pColl As Point2dCollection = getKettenLinie(New Point2d(Pnt1.X, Pnt1.Y), New Point2d(pPnt2.X, pPnt2.Y), pdblres.Value, pdblres.Value / pSegCount)
                        If Not pColl Is Nothing AndAlso pColl.Count > 2 Then
                            Dim pAngMin As Double = 0
                            Dim pAngMax As Double = 0
                            getAngleMinMax(pColl, pAngMin, pAngMax)
                            ' Interior points are compared against this limit using the turn
                            ' measured from the last kept point, so skipped turns add up until the
                            ' curve has bent enough. Example: a minimum of 0.001 and a maximum of
                            ' 0.003 rad give a limit of 0.021 rad.
                            Dim pAngLimit As Double = pAngMin + (pAngMax - pAngMin) * pSegCleanFactor

                            Dim pPline As New Polyline
                            Dim pCount As Integer = 0
                            For Each P As Point2d In pColl
                                ' First and last points are always kept, so the polyline ends
                                ' exactly at the span ends.
                                If pCount = 0 Then
                                    pPline.AddVertexAt(pPline.NumberOfVertices, P, 0, 0, 0)
                                    pLastPnt = P
                                ElseIf pCount = pColl.Count - 1 Then
                                    pPline.AddVertexAt(pPline.NumberOfVertices, P, 0, 0, 0)
                                    pLastPnt = P
                                Else
                                    Dim a1 As Double = pLastPnt.GetVectorTo(pColl(pCount)).Angle
                                    Dim a2 As Double = pColl(pCount).GetVectorTo(pColl(pCount + 1)).Angle
                                    Dim pAng As Double = Abs(a1 - a2)
                                    If pAng > PI Then
                                        pAng = Abs((2 * PI) - pAng)
                                    End If
                                    If pAng > pAngLimit Then
                                        pPline.AddVertexAt(pPline.NumberOfVertices, P, 0, 0, 0)
                                        pLastPnt = P
                                    End If
                                End If
                                Pnt1 = pPnt2
                                pCount += 1
                            Next
                            ret = pPline
                        Else
                            MessageAdd2("Fehler: Berechnung lieferte ungültiges Ergebnis (zu wenige Punkte), Abbruch", Nothing, MsgTypes.All, False, Nothing)
                        End If
                    Else
                        MessageAdd2("Fehler: gestreckte Länge > Ziellänge, Abbruch", Nothing, MsgTypes.All, False, Nothing)
                    End If
                End If
            Else
                MessageAdd2("Punkt 1 und 2 liegen an der gleichen Position, Abbruch", Nothing, MsgTypes.All, False, Nothing)
            End If
        End If
        Return ret
    End Function

#Region "Math"

    ''' <summary>
    ''' Solves the span in its vertical plane, with horizontal distance as X and Z difference as Y,
    ''' then turns each point back along the plan direction. Example: (0,0,0) to (30,40,10) is
    ''' solved from (0,0) to (50,10), and a curve point (25, -3) maps to (15, 20, -3). A result with
    ''' fewer than two points gives an empty collection.
    ''' </summary>
    Public Shared Function getKettenLinie(ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d, ByVal DestLength As Double, ByVal SegSize As Double) As Point3dCollection
        Dim ret As New Point3dCollection
        Dim pRealLength As Double = Sqrt((Pnt2.X - Pnt1.X) ^ 2 + (Pnt2.Y - Pnt1.Y) ^ 2)
        Dim cBegin As New Point2d(0, 0)
        Dim cEnd As New Point2d(pRealLength, Pnt2.Z - Pnt1.Z)
        Dim cKathenLine As Point2dCollection = getKettenLinie(cBegin, cEnd, DestLength, SegSize)
        If Not cKathenLine Is Nothing AndAlso cKathenLine.Count > 1 Then
            ' Plan direction of the span, measured in the world XY plane.
            Dim pAngle As Double = Pnt1.GetVectorTo(Pnt2).AngleOnPlane(New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1)))
            For Each P As Point2d In cKathenLine
                ret.Add(New Point3d(Pnt1.X + ((P.X) * Cos(pAngle)), Pnt1.Y + ((P.X) * Sin(pAngle)), Pnt1.Z + P.Y))
            Next
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Checks the input and fits a chain of total length DestLength, where an equal length gives
    ''' just the two end points. A shorter length, a zero or vertical span, or a non-positive
    ''' SegSize gives an empty collection and a message.
    ''' </summary>
    Public Shared Function getKettenLinie(ByVal Pnt1 As Point2d, ByVal Pnt2 As Point2d, ByVal DestLength As Double, ByVal SegSize As Double) As Point2dCollection
        Dim ret As New Point2dCollection
        Dim pTotalLength As Double = Pnt1.GetDistanceTo(Pnt2)
        If pTotalLength > 0 Then
            If SegSize > 0 Then
                ' Splits the horizontal span into whole steps so the last sample falls on Pnt2.
                ' Example: a straight length of 100 with dx 80 and SegSize 5.5 gives Int(18.18) +
                ' 1 = 19 steps of about 4.21.
                Dim pSegWidth As Double = Abs(Pnt2.X - Pnt1.X) / (Int(pTotalLength / SegSize) + 1)
                If pSegWidth > 0 Then
                    If DestLength > pTotalLength Then
                        Try
                            ' Exceptions from the solver are reported, and the empty collection is
                            ' returned.
                            ret = MathChain.getChain(Pnt1, Pnt2, pSegWidth, DestLength, 0)
                        Catch ex As Exception
                            MessageAdd2("Durchhang Berechnungsfehler", ex, MsgTypes.All, False, Nothing)
                        End Try
                    ElseIf DestLength = pTotalLength Then
                        ret.Add(Pnt1)
                        ret.Add(Pnt2)
                    Else
                        MessageAdd2("Durchhang für Ziellänge < gestreckte Länge nicht berechenbar (3)", Nothing, MsgTypes.All, False, Nothing)
                    End If
                Else
                    MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (1)", Nothing, MsgTypes.All, False, Nothing)
                End If
            Else
                MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (2)", Nothing, MsgTypes.All, False, Nothing)
            End If
        Else
            MessageAdd2("Durchhang für Länge <= 0 nicht berechenbar", Nothing, MsgTypes.All, False, Nothing)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same checks as getKettenLinie, but the curve is fitted to a sag DestHeightDiff below the
    ''' chord at the horizontal midpoint; a zero or negative sag gives the straight two-point line.
    ''' </summary>
    Public Shared Function getKettenLinie2(ByVal Pnt1 As Point2d, ByVal Pnt2 As Point2d, ByVal DestHeightDiff As Double, ByVal SegSize As Double) As Point2dCollection
        Dim ret As New Point2dCollection
        Dim pTotalLength As Double = Pnt1.GetDistanceTo(Pnt2)
        If pTotalLength > 0 Then
            If SegSize > 0 Then
                Dim pSegWidth As Double = Abs(Pnt2.X - Pnt1.X) / (Int(pTotalLength / SegSize) + 1)
                If pSegWidth > 0 Then
                    If DestHeightDiff > 0 Then
                        Try
                            ret = MathChain.getChain(Pnt1, Pnt2, pSegWidth, 0, DestHeightDiff)
                        Catch ex As Exception
                            MessageAdd2("Durchhang Berechnungsfehler", ex, MsgTypes.All, False, Nothing)
                        End Try
                    ElseIf DestHeightDiff <= 0 Then
                        ret.Add(Pnt1)
                        ret.Add(Pnt2)
                    Else
                        MessageAdd2("Durchhang für Ziellänge < gestreckte Länge nicht berechenbar (3)", Nothing, MsgTypes.All, False, Nothing)
                    End If
                Else
                    MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (1)", Nothing, MsgTypes.All, False, Nothing)
                End If
            Else
                MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (2)", Nothing, MsgTypes.All, False, Nothing)
            End If
        Else
            MessageAdd2("Durchhang für Länge <= 0 nicht berechenbar", Nothing, MsgTypes.All, False, Nothing)
        End If
        Return ret
    End Function
#End Region

End Class
End Namespace
