' Converts arcs, circles, lines and 2D polylines into lightweight polylines, reverses polyline
' direction, and offsets curves. offsetCurve works through a chain of fallbacks: a direct offset,
' a retry with the OFFSETGAPTYPE system variable toggled, recursive offsetting in two half steps,
' and a straight-segment polyline rebuilt from stretch points. PolyOffset and
' PolyOffset_getOffSetToOuterSign both build on offsetCurve and use area comparisons to tell the
' outer side of a closed curve from the inner one. OFFSETGAPTYPE is the only document state
' touched; on the normal path it is put back after each retry. The caller owns every curve these
' methods return and must dispose any it does not keep. PLineWidthCorr separately edits a wide
' polyline in place to deal with the long miter spikes that appear at sharp turns.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace SolnoRel
Public Class TORTERIOAcPLine

    ''' <summary>
    ''' Liefert eine neu Polylinie aus einem Arc
    ''' </summary>
    ''' <param name="Arc">Quellelement</param>
    ''' <returns>Resultierende Polylinie</returns>
    ''' <remarks></remarks>
    Public Shared Function createLwPolyWCS(ByRef Arc As Arc) As Polyline
        ' The result stays Nothing when the arc yields no usable segment or when an exception is
        ' caught and logged.
        createLwPolyWCS = Nothing
        Try
            Dim newPoly As New Polyline
            Dim startAngle As Double = Arc.startAngle
            ' For an arc that passes through angle 0, the start angle is moved down by 2π so the
            ' included angle comes out positive. For example, start 3π/2 and end π/2 give start
            ' -π/2, an included angle of π and a bulge of tan(π/4) = 1.
            If startAngle > Arc.endAngle Then startAngle -= (2 * Math.PI)
            ' The bulge is tan(included angle / 4), so a quarter arc from 0 to π/2 gets tan(π/8) ≈
            ' 0.414. Only X and Y are copied, so the arc's Z and normal are dropped.
            newPoly.addVertexAt(0, New Point2d(Arc.startPoint.X, Arc.startPoint.Y), Math.Tan((Arc.endAngle - startAngle) / 4), 0, 0)
            newPoly.addVertexAt(1, New Point2d(Arc.endPoint.X, Arc.endPoint.Y), 0, 0, 0)
            ' A two-vertex polyline with a nonzero bulge encloses the area between the arc and its
            ' chord. A zero area therefore means the bulge added nothing usable.
            If newPoly.Area > 0 Then
                createLwPolyWCS = newPoly
            Else
                ' If the endpoints still differ, the bulge is cleared and a straight segment is
                ' returned. A degenerate arc whose endpoints coincide is disposed and Nothing is
                ' returned.
                If newPoly.startPoint.DistanceTo(newPoly.endpoint) > 0 Then
                    newPoly.setBulgeAt(0, 0)
                    createLwPolyWCS = newPoly
                Else
                    newPoly.Dispose()
                End If
            End If
        Catch ex As Exception
            ' The error is only logged and is not rethrown. Callers must test the result for
            ' Nothing.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Polylinie aus Bogen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
        End Try
    End Function 'createLwPolyWCS(arc 

    ''' <summary>
    ''' Liefert eine neu Polylinie aus einem Circle
    ''' </summary>
    ''' <param name="Circle">Quellelement</param>
    ''' <returns>Resultierende Polylinie</returns>
    ''' <remarks></remarks>
    Public Shared Function createLwPolyWCS(ByRef Circle As Circle) As Polyline
        createLwPolyWCS = Nothing
        Try
            Dim newPoly As New Polyline
            ' The two vertices are the left and right ends of the horizontal diameter, each with
            ' bulge 1 (a semicircle). For example, centre (5,5) with radius 2 gives vertices (3,5)
            ' and (7,5).
            newPoly.addVertexAt(0, New Point2d(Circle.center.X - Circle.radius, Circle.center.Y), 1, 0, 0)
            newPoly.addVertexAt(1, New Point2d(Circle.center.X + Circle.radius, Circle.center.Y), 1, 0, 0)
            ' Closing the polyline adds the segment from the right vertex back to the left one,
            ' and its bulge of 1 forms the second semicircle.
            newPoly.Closed = True
            ' A zero-radius circle puts both vertices on one point and gives zero area, so the
            ' polyline is disposed and Nothing is returned.
            If newPoly.Area > 0 Then
                createLwPolyWCS = newPoly
            Else
                newPoly.Dispose()
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Polylinie aus Kreis", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
        End Try
    End Function 'createLwPolyWCS(circle 

    ''' <summary>
    ''' Liefert eine neu Polylinie aus einer Line
    ''' </summary>
    ''' <param name="Line">Quellelement</param>
    ''' <returns>Resultierende Polylinie</returns>
    ''' <remarks></remarks>
    Public Shared Function createLwPolyWCS(ByRef Line As Line) As Polyline
        createLwPolyWCS = Nothing
        Try
            Dim newPoly As New Polyline
            ' Z is dropped from both points. No length check is made, so a zero-length line still
            ' produces a two-vertex polyline.
            newPoly.addVertexAt(0, New Point2d(Line.startPoint.X, Line.startPoint.Y), 0, 0, 0)
            newPoly.addVertexAt(1, New Point2d(Line.endPoint.X, Line.endPoint.Y), 0, 0, 0)
            createLwPolyWCS = newPoly
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Polylinie aus Linie", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
        End Try
    End Function 'createLwPolyWCS(line 

    ''' <summary>
    ''' Liefert eine neu Polylinie aus einer Polyline2d
    ''' </summary>
    ''' <param name="PLine2D">Quellelement</param>
    ''' <returns>Resultierende Polylinie</returns>
    ''' <remarks></remarks>
    Public Shared Function createLwPolyWCS(ByRef PLine2D As Polyline2D) As Polyline
        createLwPolyWCS = Nothing
        Try
            Dim newPoly As New Polyline

            ' The vertex data and bulges are read through the COM object of the 2D polyline, not
            ' through its managed vertex objects.
            Dim cadPoly As Autodesk.AutoCAD.Interop.Common.AcadPolyline = PLine2D.AcadObject
            ' The Coordinates array holds X, Y, Z triples, so 9 values give three vertices read at
            ' i = 0, 3 and 6.
            Dim coord() As Double = cadPoly.Coordinates
            For i As Integer = 0 To coord.GetUpperBound(0) Step 3
                ' i \ 3 is the integer vertex index. i / 3 is a floating division, but it is exact
                ' because i is always a multiple of 3. Vertex widths are not carried over and are
                ' set to 0.
                newPoly.addVertexAt(i \ 3, New Point2d(coord(i), coord(i + 1)), cadPoly.GetBulge(i / 3), 0, 0)
            Next
            ' The closed flag is copied, so a closed 2D polyline keeps its closing segment and
            ' that segment's bulge.
            newPoly.Closed = PLine2D.Closed

            createLwPolyWCS = newPoly
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung von Polylinie aus 2D-Polylinie", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
        End Try
    End Function 'createLwPolyWCS(poly 

    ''' <summary>
    ''' Liefert eine neu Polylinie mit umgekehrter Richtung
    ''' </summary>
    ''' <param name="SourcePoly">Quellelement</param>
    ''' <returns>Resultierende Polylinie oder Nothing im Fehlerfall</returns>
    ''' <remarks></remarks>
    Public Shared Function revertLwPoly(ByRef SourcePoly As Polyline) As Polyline
        revertLwPoly = Nothing

        Dim revPoly As Polyline = Nothing
        ' Nothing is returned for a null source or a source of zero length. The length comes from
        ' TORTERIOAcTools.CurveLength on the polyline cast to Curve.
        If Not SourcePoly Is Nothing AndAlso TORTERIOAcTools.CurveLength(CType(SourcePoly, Curve)) > 0 Then
            Try
                Dim maxVertexIndex As Integer = SourcePoly.NumberOfVertices - 1

                ' The new polyline is created with a capacity for the same number of vertices as
                ' the source.
                revPoly = New Polyline(maxVertexIndex + 1)

                ' Old vertex i becomes new vertex max - i. Its outgoing segment in the new order
                ' is the old segment from i-1 to i, so it takes that segment's bulge, negated
                ' because running an arc backwards flips its side. For example, A,B,C with bulges
                ' bA,bB,bC become C(-bB), B(-bA), A(-bC).
                For i As Integer = maxVertexIndex To 0 Step -1
                    If i = 0 Then
                        ' The last new vertex takes the negated bulge of the old last vertex. That
                        ' bulge belongs to the closing segment, which in a closed polyline now
                        ' runs from the old first vertex to the old last one.
                        revPoly.addVertexAt(maxVertexIndex - i, SourcePoly.getPoint2dAt(i), -1 * SourcePoly.getBulgeAt(maxVertexIndex), 0, 0)
                    Else
                        revPoly.addVertexAt(maxVertexIndex - i, SourcePoly.getPoint2dAt(i), -1 * SourcePoly.getBulgeAt(i - 1), 0, 0)
                    End If
                Next
                If SourcePoly.Closed Then revPoly.Closed = True

                revertLwPoly = revPoly
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reverting the Polyline", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllTypes, False, Nothing)
                ' A partly built polyline is disposed so that no unowned object survives the
                ' failure. The result then stays Nothing.
                If Not revPoly Is Nothing Then
                    revPoly.Dispose()
                    revPoly = Nothing
                End If
            End Try
        End If
    End Function 'revertPoly


    ''' <summary>
    ''' Resulted im Abstand erzeugte Kurven zur Base-Curve. Erzeugte Kurven träcnen 
    ''' den Dist ggf. mit Lücken, so das eine oder mehrere Kurven vom AcadApplication
    ''' zurückgeliefert werden können. Die nicht benötigten Kurven müssen vom 
    ''' Aufrufer zurückgegeben werden.
    ''' </summary>
    ''' <param name="AcadDoc">AcadDocument erforderlich für Kommandoaufrufe</param>
    ''' <param name="BaseCurve">Quell-Kurve</param>
    ''' <param name="Dist">Abstand zur Quell-Kurve</param>
    ''' <param name="SendErrMsg">Gibt an, ob Fehlermeldung ausgegeben werden soll (sollte dies der Fall sein, wird Rückgabewert auf Nothing gesetzt)</param>
    ''' <param name="MinResultingArea">Kurven mit kleinerer Fläche als diesem Minimum werden nicht akzeptiert (OPTIONAL, Default ist "-1" (Deaktiviert))</param>
    ''' <returns>Resultierne Kurve oder Nothing im Fehlerfall</returns>
    ''' <remarks>30.03.2018, inhaltlich nicht geändert, Rückgabetyp angepasst</remarks>
    Public Shared Function offsetCurve(ByRef AcadDoc As Document, ByRef BaseCurve As Curve, ByVal Dist As Double, ByVal SendErrMsg As Boolean, Optional ByVal recursiveDepth As Integer = 0, Optional ByVal MinResultingArea As Double = -1) As DBObjectCollection
        offsetCurve = Nothing
        ' ResultCurves is created lazily. It stays Nothing until some offset attempt returns at
        ' least one curve.
        Dim ResultCurves As DBObjectCollection = Nothing

        Using Tempres As Curve = Nothing

            Try
                'Try to call AutoCAD "offset"-command
                Dim AcadCurves As DBObjectCollection = BaseCurve.GetOffsetCurves(Dist)
                If Not AcadCurves Is Nothing AndAlso AcadCurves.Count > 0 Then
                    If ResultCurves Is Nothing Then ResultCurves = New DBObjectCollection
                    For Each curve As Curve In AcadCurves

                        ' Curves with an area below MinResultingArea are dropped. An area is never
                        ' negative, so the default of -1 lets every curve through.
                        If curve.Area >= MinResultingArea Then
                            ' For a closed base curve, only closed offset pieces are kept, so open
                            ' fragments of a failed closed offset are ignored. Open base curves
                            ' keep every piece.
                            If BaseCurve.Closed Then
                                If curve.Closed Then
                                    ResultCurves.Add(curve)
                                End If
                            Else
                                ResultCurves.Add(curve)
                            End If
                        End If

                    Next
                End If

                'If direct offset was not successfull, try setting the OffsetGapType variable to 1 and try offset again
                If ResultCurves Is Nothing OrElse ResultCurves.Count = 0 Then


                    ' This is stage 2. OFFSETGAPTYPE is switched to 1 if it was 0, and to 0 for
                    ' any other value, and then the same offset is tried again.
                    Dim AcadDocCom As Autodesk.AutoCAD.Interop.IAcadDocument
                    AcadDocCom = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                    Dim lastValue As Integer = CInt(AcadDocCom.GetVariable("OFFSETGAPTYPE"))
                    If lastValue = 0 Then
                        AcadDocCom.SetVariable("OFFSETGAPTYPE", 1)
                    Else
                        AcadDocCom.SetVariable("OFFSETGAPTYPE", 0)
                    End If
                    AcadCurves = BaseCurve.GetOffsetCurves(Dist)
                    If Not AcadCurves Is Nothing AndAlso AcadCurves.Count > 0 Then
                        If ResultCurves Is Nothing Then ResultCurves = New DBObjectCollection
                        For Each curve As Curve In AcadCurves
                            If curve.Area >= MinResultingArea Then
                                If BaseCurve.Closed Then
                                    If curve.Closed Then
                                        ResultCurves.Add(curve)
                                    End If
                                Else
                                    ResultCurves.Add(curve)
                                End If
                            End If
                        Next
                    End If
                    ' The previous OFFSETGAPTYPE value is restored as soon as the retry is done.
                    AcadDocCom.SetVariable("OFFSETGAPTYPE", lastValue)
                End If

                'If direct offset was still not successfull, try recursive stepwise offset 
                'in least 5 stepts to half the distance 
                If ResultCurves Is Nothing OrElse ResultCurves.Count = 0 Then
                    ' This is stage 3. The curve is offset by half the distance, and each
                    ' intermediate curve is offset by the other half. Each failing level splits
                    ' its distance again, down to depth 5. For example, Dist 10 becomes 5+5, then
                    ' 2.5+2.5 and so on.
                    If recursiveDepth < 5 Then
                        Dim tempCurves As DBObjectCollection = offsetCurve(AcadDoc, BaseCurve, 0.5 * Dist, SendErrMsg, recursiveDepth + 1, MinResultingArea)
                        If Not tempCurves Is Nothing AndAlso tempCurves.Count > 0 Then
                            For Each tempCurve As Curve In tempCurves
                                ' The nested calls pass recursiveDepth + 1. This limits the
                                ' recursion and keeps the stage 4 rebuild from running inside it.
                                ' Curves from this stage are filtered by area only, not by the
                                ' closed flag.
                                Dim resultingCurves As DBObjectCollection = offsetCurve(AcadDoc, tempCurve, 0.5 * Dist, SendErrMsg, recursiveDepth + 1, MinResultingArea)
                                If Not resultingCurves Is Nothing AndAlso tempCurves.Count > 0 Then
                                    AcadCurves = resultingCurves
                                    If ResultCurves Is Nothing Then ResultCurves = New DBObjectCollection
                                    For Each curve As Curve In resultingCurves
                                        If curve.Area >= MinResultingArea Then
                                            ResultCurves.Add(curve)
                                        End If
                                    Next
                                End If
                            Next
                            ' The intermediate half-step curves are disposed here because only the
                            ' second-step offsets are kept.
                            For Each tempCurve As DBObject In tempCurves
                                tempCurve.Dispose()
                            Next
                        End If

                    End If
                End If

                'if Recursion doesn't work (bad curves - e.g. broken), try generating a new Polyline and 
                'offsetting it
                If recursiveDepth = 0 AndAlso (ResultCurves Is Nothing OrElse ResultCurves.Count = 0) Then
                    Using newPline As New Polyline
                        'define, resp. redefine the base 2D poly by using the coordinates of the stretchpoints of the baseCurve
                        Dim stretchPointsColl As New Point3dCollection
                        ' Stretch points carry no bulges, so any arc segments of the base curve
                        ' become straight chords in the rebuilt polyline.
                        BaseCurve.getStretchPoints(stretchPointsColl)

                        'create a simple 2D polyline on basis of the 3d-coords resulting from stretchpoints
                        Dim StartPoint As New Point2d
                        Dim lastPoint As New Point2d
                        For i As Integer = 0 To stretchPointsColl.Count - 1
                            StartPoint = New Point2d(stretchPointsColl(i).X, stretchPointsColl(i).Y)
                            If i = 0 Then
                                newPline.addVertexAt(0, StartPoint, 0, 0, 0)
                            Else
                                ' A point within 0.00001 of the previous stretch point is skipped,
                                ' so that no zero-length segments are created.
                                If StartPoint.GetDistanceTo(lastPoint) > 0.00001 Then
                                    ' Every vertex is inserted at index 0, which reverses the
                                    ' point order of the rebuilt polyline.
                                    newPline.addVertexAt(0, StartPoint, 0, 0, 0)
                                Else
                                    Debug.Print("doppelt")
                                End If
                            End If
                            lastPoint = StartPoint
                        Next
                        ' The closed flag of the base curve is copied to the rebuilt polyline.
                        newPline.Closed = BaseCurve.Closed


                        ' The distance is negated because the rebuilt polyline runs in the
                        ' opposite direction. This keeps the offset on the same side as the
                        ' original Dist.
                        AcadCurves = newPline.GetOffsetCurves(-1 * Dist)
                        If Not AcadCurves Is Nothing AndAlso AcadCurves.Count > 0 Then
                            If ResultCurves Is Nothing Then ResultCurves = New DBObjectCollection
                            For Each curve As Curve In AcadCurves
                                If curve.Area >= MinResultingArea Then
                                    ResultCurves.Add(curve)
                                End If
                            Next
                        End If

                        'If direct offset was not successfull, try setting the OffsetGapType variable to 1 and try offset again
                        If ResultCurves Is Nothing OrElse ResultCurves.Count = 0 Then


                            ' The same OFFSETGAPTYPE toggle-and-retry as stage 2 is applied to the
                            ' rebuilt polyline.
                            Dim AcadDocCom As Autodesk.AutoCAD.Interop.IAcadDocument
                            AcadDocCom = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                            Dim lastValue As Integer = CInt(AcadDocCom.GetVariable("OFFSETGAPTYPE"))
                            If lastValue = 0 Then
                                AcadDocCom.SetVariable("OFFSETGAPTYPE", 1)
                            Else
                                AcadDocCom.SetVariable("OFFSETGAPTYPE", 0)
                            End If
                            AcadCurves = newPline.GetOffsetCurves(-1 * Dist)
                            If Not AcadCurves Is Nothing AndAlso AcadCurves.Count > 0 Then
                                If ResultCurves Is Nothing Then ResultCurves = New DBObjectCollection
                                For Each curve As Curve In AcadCurves
                                    If curve.Area >= MinResultingArea Then
                                        ResultCurves.Add(curve)
                                    End If
                                Next
                            End If
                            AcadDocCom.SetVariable("OFFSETGAPTYPE", lastValue)
                        End If


                        ' The failure test looks at whether the last offset call returned anything
                        ' at all, not at the area-filtered ResultCurves. A filtered-away result
                        ' can therefore leave an empty collection instead of Nothing.
                        If AcadCurves Is Nothing OrElse AcadCurves.Count = 0 Then
                            Dim errMsg As String = "Fehler bei AutoCAD-Offset-Rechnung (voraussichtlich Flächenpolygon zu eng für Offset)"
                            If BaseCurve.Handle.IsOne Then errMsg &= vbNewLine &
                                                                     "Handle: " & Hex(BaseCurve.Handle.Value) &
                                                                     " Dist: " & Dist.ToString
                            If SendErrMsg Then TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei AutoCAD-Offset-Rechnung (voraussichtlich Flächenpolygon zu eng für Offset)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorMessage, False, Nothing)
                            ' When stage 4 also fails, Nothing is returned. The message is logged
                            ' only if SendErrMsg is set.
                            ResultCurves = Nothing
                        End If
                    End Using
                End If

            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Offset", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllTypes, False, Nothing)
                ' Any exception makes the whole call return Nothing. Curves already collected are
                ' not disposed here.
                ResultCurves = Nothing

            End Try
        End Using
        ' The returned curves are new and are not in any database. The caller must dispose them or
        ' add them to the database.
        Return ResultCurves
    End Function

    ''' <summary>
    ''' Erzeugt einen Offset zu einer Kurve (Polyline2D, Polylinie, ...). 
    ''' </summary>
    ''' <param name="AcadDoc">AcadDocument für Offset-Rechnung notwendig</param>
    ''' <param name="Poly">Eingangselement, die verarbeitet werden soll. Polyline2D, Polylinie, sollten jedoch grundsätzlich alle Listentypen unterstützen</param>
    ''' <param name="Dist">Offset-Distanz</param>
    ''' <returns>Collection mit Offset-Elementen</returns>
    ''' <remarks>Offset = Summe aller Abstände eines Polygons voneinander. Offset entsteht durch Versatz des Eingangselements entlang eines Normalenvektors zur Kurve</remarks>
    Public Shared Function PolyOffset(ByRef AcadDoc As Document, ByRef Poly As Curve, ByVal Dist As Double, ByVal HandleAsClosedCurve As Boolean) As DBObjectCollection
        ' A null Poly returns this empty collection. A nonzero distance can replace it with
        ' Nothing when no offset side is accepted.
        Dim ResultCurves As New DBObjectCollection

        If Not Poly Is Nothing AndAlso Math.Abs(Dist) > 0 Then

            Dim prelResultCurves As DBObjectCollection = Nothing
            Dim resultCurvesA As DBObjectCollection = Nothing
            Dim resultCurvesB As DBObjectCollection = Nothing

            Try
                'Call AutoCAD "offset"-command
                'resultCurves = pos distance poution of poly
                Try
                    ' The first attempt offsets by +Dist with error messages on and no area
                    ' minimum.
                    resultCurvesA = offsetCurve(AcadDoc, Poly, Dist, True, 0, -1)
                    If HandleAsClosedCurve Then
                        If Not resultCurvesA Is Nothing AndAlso resultCurvesA.Count > 0 Then
                            ' For closed handling, positive Dist must make the area grow and
                            ' negative Dist must make it shrink. Only the first returned curve is
                            ' compared. For example, with a square of area 100 and Dist 1, a
                            ' result of about 144 is accepted and 64 is rejected.
                            If CType(resultCurvesA(0), Curve).Area > Poly.Area AndAlso Dist > 0 Then
                                prelResultCurves = resultCurvesA
                            ElseIf CType(resultCurvesA(0), Curve).Area < Poly.Area AndAlso Dist < 0 Then
                                prelResultCurves = resultCurvesA
                            Else

                            End If
                        End If
                    Else
                        ' Open curves take the +Dist result without any side check.
                        prelResultCurves = resultCurvesA
                    End If
                Catch ex As Exception
                End Try

                'versatz negative seite von polyline
                Try
                    ' Only when +Dist landed on the wrong side or failed is -Dist tried, and it is
                    ' judged by the same area rule against the sign of Dist.
                    If HandleAsClosedCurve AndAlso (prelResultCurves Is Nothing OrElse prelResultCurves.Count = 0) Then
                        ' Errors inside each attempt are swallowed, so a failed attempt only means
                        ' that its collection stays Nothing.
                        resultCurvesB = offsetCurve(AcadDoc, Poly, -1 * Dist, True, 0, -1)
                        If Not resultCurvesB Is Nothing AndAlso resultCurvesB.Count > 0 Then
                            If CType(resultCurvesB(0), Curve).Area > Poly.Area AndAlso Dist > 0 Then
                                prelResultCurves = resultCurvesB
                            ElseIf CType(resultCurvesB(0), Curve).Area < Poly.Area AndAlso Dist < 0 Then
                                prelResultCurves = resultCurvesB
                            Else

                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try

                'Alle nicht benötigten Curves dispose -> handle cleanup -> memory leak
                If Not resultCurvesA Is Nothing Then
                    ' Every curve from either attempt that was not selected is disposed. Selected
                    ' curves are left for the caller.
                    For Each resultCurve As DBObject In resultCurvesA
                        If prelResultCurves Is Nothing OrElse Not prelResultCurves.Contains(resultCurve) Then
                            resultCurve.Dispose()
                        End If
                    Next
                End If
                If Not resultCurvesB Is Nothing Then
                    For Each resultCurve As DBObject In resultCurvesB
                        If prelResultCurves Is Nothing OrElse Not prelResultCurves.Contains(resultCurve) Then
                            resultCurve.Dispose()
                        End If
                    Next
                End If

                ' If neither side passed the area test, prelResultCurves is Nothing, and so
                ' Nothing is returned.
                ResultCurves = prelResultCurves

            Catch ex2 As Exception
                ' On an unexpected error, the selected curves and both attempt collections are
                ' disposed, and the empty collection from the start is returned.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Offset failed for Polyline (Handle: " & Hex(Poly.Handle.Value) & ")", ex2, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllTypes, False, Nothing)
                If Not prelResultCurves Is Nothing AndAlso prelResultCurves.Count > 0 Then
                    For Each entityPol As DBObject In prelResultCurves
                        entityPol.Dispose()
                    Next
                End If
                If Not resultCurvesA Is Nothing AndAlso resultCurvesA.Count > 0 Then
                    For Each entityPol As DBObject In resultCurvesA
                        entityPol.Dispose()
                    Next
                End If
                If Not resultCurvesB Is Nothing AndAlso resultCurvesB.Count > 0 Then
                    For Each entityPol As DBObject In resultCurvesB
                        entityPol.Dispose()
                    Next
                End If
            Finally

            End Try
        ElseIf Not Poly Is Nothing AndAlso Math.Abs(Dist) = 0 Then
            ' A zero distance returns a copy instead of an offset. The exact runtime type is
            ' compared, so only Polyline and Polyline2D are copied, and any other curve type gives
            ' an empty collection.
            Dim PolyClassName As String = Poly.GetType.ToString
            Dim TempFlag As Boolean = PolyClassName = GetType(Polyline).ToString
            If TempFlag Then
                Dim Pline As New Polyline
                Pline.CopyFrom(Poly)
                ResultCurves.Add(Pline)
            Else
                TempFlag = PolyClassName = GetType(Polyline2D).ToString
                If TempFlag Then
                    Dim Pline2D As New Polyline2D
                    Pline2D.CopyFrom(Poly)
                    ResultCurves.Add(Pline2D)
                End If
            End If
        End If
        Return ResultCurves
    End Function

    ''' <summary>
    ''' Versorgt durch Testblockung festzustellen, nach welcher Seite die Blockung eines Elements geht
    ''' </summary>
    ''' <param name="AcadDoc">AcadDocument, benötigt für Kommando-Calls</param>
    ''' <param name="Curve">Basis-Element, dessen Blockung "nach außen" ermittelt werden soll</param>
    ''' <returns>Faktor der für die Versorgung benötigt wird</returns>
    ''' <remarks></remarks>
    Public Shared Function PolyOffset_getOffSetToOuterSign(ByRef AcadDoc As Document, ByRef Curve As Curve, ByVal TestOffsetDist As Double) As Double
        'Return Value initializing
        PolyOffset_getOffSetToOuterSign = 1

        ' Test offsets with an area below 95% of the base area are filtered out inside
        ' offsetCurve. This discards pieces that have collapsed, so they cannot decide the side.
        Dim maxTemp As Double = Curve.Area * 0.95

        Try
            Dim resFound As Boolean = False
            ' Test distances start at a tenth of TestOffsetDist and grow tenfold each round, for
            ' six rounds. With 5, the distances are 0.5, 5, 50, 500, 5000 and 50000.
            Dim TestOffset As Double = TestOffsetDist / 10 'TestOffsetDist ist immer positiv
            Dim NegativOffsetFirst As Boolean = False
            For i As Integer = 0 To 5

                ' The positive pass offsets by +|TestOffset| without error messages.
                Dim result As DBObjectCollection = offsetCurve(AcadDoc, Curve, Math.Abs(TestOffset), False, 0, maxTemp)
                Dim resultArea As Double = 0

                If Not result Is Nothing Then
                    ' When several pieces come back, the largest area among them is used.
                    If result.Count > 1 Then
                        For Each resultEnt As Curve In result
                            If resultEnt.Area > resultArea Then resultArea = resultEnt.Area
                        Next
                    ElseIf result.Count = 1 Then
                        resultArea = CType(result(0), Curve).Area
                    End If
                End If

                'PositivSeite is relevant in this case
                If Not result Is Nothing AndAlso result.Count > 0 AndAlso resultArea > 0.0 Then
                    ' If a positive offset shrinks the area, positive points inward, so -1 is
                    ' returned. Multiplying by this factor then gives an outward offset.
                    If resultArea < Curve.Area Then
                        PolyOffset_getOffSetToOuterSign = -1
                    End If
                    resFound = True
                    For Each resultEnt As DBObject In result
                        resultEnt.Dispose()
                    Next
                    Exit For
                Else
                    If Not result Is Nothing AndAlso result.Count > 0 Then
                        ' Both branches grow the test distance by the same factor of 10. Every
                        ' returned piece is disposed before the next round.
                        TestOffset *= 10
                    Else
                        TestOffset *= 10
                    End If
                    If Not result Is Nothing Then
                        For Each resultEnt As DBObject In result
                            resultEnt.Dispose()
                        Next
                    End If
                End If
            Next

            'Blockungstest "unten" (minus)
            If Not resFound Then
                'Negative Seite is relevant in this case
                TestOffset = TestOffsetDist / 10

                ' The negative pass runs only if no positive test succeeded, and it starts again
                ' from TestOffsetDist / 10.
                For i As Integer = 0 To 5
                    Dim result As DBObjectCollection = offsetCurve(AcadDoc, Curve, -1.0 * Math.Abs(TestOffset), False, 0, maxTemp)
                    Dim resultArea As Double = 0
                    If Not result Is Nothing Then
                        If result.Count > 1 Then
                            For Each resultEnt As Curve In result
                                If resultEnt.Area > resultArea Then resultArea = resultEnt.Area
                            Next
                        ElseIf result.Count = 1 Then
                            resultArea = CType(result(0), Curve).Area
                        End If
                    End If

                    If Not result Is Nothing AndAlso result.Count > 0 AndAlso resultArea > 0.0 Then
                        ' If a negative offset grows the area, negative points outward, so -1 is
                        ' returned. If it shrinks the area, the default of 1 stands.
                        If resultArea > Curve.Area Then
                            PolyOffset_getOffSetToOuterSign = -1
                        End If
                        resFound = True
                        For Each resultEnt As DBObject In result
                            resultEnt.Dispose()
                        Next
                        Exit For
                    Else
                        If Not result Is Nothing AndAlso result.Count > 0 Then
                            TestOffset *= 10
                        Else
                            TestOffset *= 10
                        End If
                        If Not result Is Nothing Then
                            For Each resultEnt As DBObject In result
                                resultEnt.Dispose()
                            Next
                        End If
                    End If
                Next
            End If

            'Bei Fehlschlag/Nicht-Ermittlung vom Defaultwert ausgehen
            If Not resFound Then
                ' If no test produced a usable area, a message is logged and 1 is assumed.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Testversatz des Basiselements (Handle: '" & Hex(Curve.Handle.Value) & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllTypes, False, Nothing)
                PolyOffset_getOffSetToOuterSign = 1
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Testversatz des Basiselements (Handle: '" & Hex(Curve.Handle.Value) & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllTypes, False, Nothing)
            PolyOffset_getOffSetToOuterSign = 1
        End Try
    End Function

    ''' <summary>
    ''' Spitzen in Poylinie entfernen
    ''' Quelle: "http://www.theswamp.org/index.php?topic=18147.0"
    ''' </summary>
    ''' <param name="PLine"></param>
    ''' <param name="MaxPeakLength"></param>
    ''' <remarks>VERSION FUNKTIONIERT</remarks>
    Public Shared Sub PLineWidthCorr(ByRef PLine As Polyline, ByVal MaxPeakLength As Double)
        ' A turn counts as a peak when the angle between the two legs at a vertex is under π/6
        ' (30°).
        Const PeakAngle As Double = Math.PI / 6   '11.04.2017
        ' Only polylines with more than two vertices and a ConstantWidth of at least 0 are
        ' processed. The vertices are changed in place.
        If Not PLine Is Nothing AndAlso PLine.NumberOfVertices > 2 AndAlso PLine.ConstantWidth >= 0.0 Then
            Dim LineIsOK As Boolean = False

            ' Only the continuous linetype, or the case described in the existing comment, is
            ' processed. Any other linetype leaves the polyline unchanged.
            If PLine.Linetype.ToUpper = "CONTINUOUS" Then
                LineIsOK = True
            ElseIf PLine.Linetype.ToUpper = "" Then
                'ByBlock -> Should be continuous
                LineIsOK = True
            Else
            End If

            If LineIsOK Then
                Dim PWidth As Double = PLine.ConstantWidth
                Dim PWidth2 As Double = PWidth / 2

                ' Vertex numbering starts at 1 because each step needs the previous vertex as P1.
                Dim vertexNum As Integer = 1
                While vertexNum <= PLine.NumberOfVertices
                    Dim P1 As Point2d
                    Dim P2 As Point2d
                    Dim P3 As Point2d
                    ' Interior vertices use their two neighbours. For a closed polyline, the last
                    ' vertex wraps to vertex 0 as P3. At vertexNum = NumberOfVertices, vertex 0 is
                    ' checked as P2 with the last and second vertices around it.
                    If vertexNum < PLine.NumberOfVertices - 1 Then
                        P1 = PLine.GetPoint2dAt(vertexNum - 1)
                        P2 = PLine.GetPoint2dAt(vertexNum + 0)
                        P3 = PLine.GetPoint2dAt(vertexNum + 1)

                    ElseIf vertexNum = PLine.NumberOfVertices - 1 AndAlso PLine.Closed Then
                        P1 = PLine.GetPoint2dAt(vertexNum - 1)
                        P2 = PLine.GetPoint2dAt(vertexNum + 0)
                        P3 = PLine.GetPoint2dAt(0)

                    ElseIf vertexNum = PLine.NumberOfVertices AndAlso PLine.Closed Then
                        P1 = PLine.GetPoint2dAt(vertexNum - 1)
                        P2 = PLine.GetPoint2dAt(0)
                        P3 = PLine.GetPoint2dAt(1)

                    Else
                        ' Open polylines end here after the last interior vertex. Closed ones end
                        ' here once vertexNum goes past the wrap-around case.
                        Exit While      '11.04.2017 -> EXIT to avoid endless loop!
                    End If

                    Dim Angle1 As Double = TORTERIOAcTools.getAngle(P2, P1)
                    Dim Angle2 As Double = TORTERIOAcTools.getAngle(P2, P3)

                    ' A difference just under +2π or just over -2π is a small angle measured the
                    ' long way round. Shifting it by 2π brings it near zero. For example, legs at
                    ' 350° and 10° give -340°, which becomes +20°.
                    Dim DiffAngle As Double = Angle2 - Angle1
                    If DiffAngle > (2 * Math.PI - PeakAngle) Then DiffAngle = -2 * Math.PI + DiffAngle
                    If DiffAngle < (-2 * Math.PI + PeakAngle) Then DiffAngle = +2 * Math.PI + DiffAngle

                    ' A peak needs the two legs to nearly fold back onto each other, with
                    ' |DiffAngle| below 30°.
                    If Math.Abs(DiffAngle) < PeakAngle Then
                        ' This is the miter length from the vertex to the spike tip. For width 2
                        ' and DiffAngle 20°, it is 1 / cos(80°) ≈ 5.76. Peaks whose spike is at
                        ' least MaxPeakLength are left as they are.
                        Dim spikeLength As Double = PWidth2 / Math.Cos((Math.PI - Math.Abs(DiffAngle)) / 2)

                        If spikeLength < MaxPeakLength Then
                            ' Taking sin for X and cos for Y of 1.5π minus the bisector angle
                            ' places P4 at spikeLength from P2, in the direction opposite the
                            ' bisector of the two legs.
                            Dim spikeAngle = 1.5 * Math.PI - (Angle1 + DiffAngle / 2)
                            Dim P4 As New Point2d(P2.X + spikeLength * Math.Sin(spikeAngle), P2.Y + spikeLength * Math.Cos(spikeAngle))

                            ' An interior vertex is removed and then replaced by three vertices,
                            ' so the loop skips 3. In the wrap-around case nothing is removed and
                            ' the three vertices are appended, so a step of 4 takes vertexNum past
                            ' the count and the loop ends.
                            Dim Index As Integer = 4
                            If vertexNum < PLine.NumberOfVertices Then
                                PLine.RemoveVertexAt(vertexNum)
                                Index = 3
                            End If

                            ' This widens the taper with the peak. For width 2 and DiffAngle 20°,
                            ' it gives 2 / cos(10°) ≈ 2.03.
                            Dim TempWidth As Double = PWidth / Math.Cos(DiffAngle / 2)
                            ' The inserted vertices give P2 to P4 a width from 0 to TempWidth and
                            ' P4 back to P2 a width from 0 to TempWidth. The last P2 restores
                            ' PWidth for the segment toward P3. After this the polyline no longer
                            ' has a single constant width.
                            PLine.AddVertexAt(vertexNum + 0, P2, 0, TempWidth, 0)
                            PLine.AddVertexAt(vertexNum + 1, P4, 0, 0, TempWidth)
                            PLine.AddVertexAt(vertexNum + 2, P2, 0, PWidth, PWidth)
                            vertexNum += Index
                        Else
                            ' Vertices that are not peaks, and peaks whose spike is too long, just
                            ' advance to the next vertex.
                            vertexNum += 1
                        End If
                    Else
                        vertexNum += 1
                    End If
                End While
            End If
        End If
    End Sub

End Class 'TORTERIOAcPLine
End Namespace
