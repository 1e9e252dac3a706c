' Selects block references by area and attribute values. selectBlockRefsByArea turns a closed
' curve into an MPolygon_TORTERIO boundary and gathers candidate references by block and layer
' name through TORTERIOAcTools. It keeps each non-proxy reference whose insertion point passes
' isInside2D and whose attributes pass checkAttMatchFilter. That check compares tags and texts
' through the wildcard-aware checkMatchingStr. getEntLast separately wraps the internal EntLast
' call.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Interop
Imports System.Runtime.InteropServices
Imports TORTERIO.SolnoRel.TORTERIOAcConn
Imports System.Windows.Forms
Imports System.Math
Imports TORTERIO.TORTERIOMessaging
Imports TORTERIO.TORTERIOStringLib

Namespace SolnoRel
    Public Class TORTERIOAcSelect

        Public Shared Function selectBlockRefsByArea(ByRef AcadDoc As Document,
                                                     ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction,
                                                     ByRef CurveObj As Autodesk.AutoCAD.DatabaseServices.Curve,
                                                     ByVal BlNames As String,
                                                     ByVal BlLayerNames As String,
                                                     ByVal AttFilter() As String) As ObjectIdCollection
            ' The result starts empty. Any empty collection, including the one left by invalid
            ' input, is disposed at the end and Nothing is returned, so callers get Nothing both
            ' for no matches and for unusable arguments.
            selectBlockRefsByArea = New ObjectIdCollection

            Dim tmpOK As Boolean = True

            ' An open curve, or a missing document, transaction or curve, stops the search before
            ' any boundary is built.
            If tmpOK Then tmpOK = (Not AcadDoc Is Nothing AndAlso
                                   Not TrAct Is Nothing AndAlso
                                   Not CurveObj Is Nothing AndAlso
                                   CurveObj.Closed)

            Dim pMPoly As TORTERIO.SolnoRel.MPolygon_TORTERIO = Nothing

            If tmpOK Then
                pMPoly = New MPolygon_TORTERIO(CurveObj)

                tmpOK = Not pMPoly Is Nothing
            End If

            If tmpOK Then
                Dim pBlRefSelSet As SelectionSet

                pBlRefSelSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor,
                                                                       BlNames,
                                                                       BlLayerNames,
                                                                       True,
                                                                       False,
                                                                       "")

                If Not pBlRefSelSet Is Nothing AndAlso
                   pBlRefSelSet.GetObjectIds().Length > 0 Then
                    For Each SelObjId As ObjectId In pBlRefSelSet.GetObjectIds()
                        If SelObjId.IsValid AndAlso
                           Not SelObjId.IsErased Then
                            ' Each id from the selection set is cast straight to BlockReference,
                            ' so the set is expected to hold only block references.
                            Dim pBlRef As BlockReference = TrAct.GetObject(SelObjId, OpenMode.ForRead)

                            If Not pBlRef.IsAProxy Then
                                ' Only the insertion point is tested, with 0.1 passed to
                                ' isInside2D. A block whose geometry crosses the boundary is still
                                ' selected if its insertion point lies inside.
                                If pMPoly.isInside2D(pBlRef.Position, 0.1) Then
                                    If checkAttMatchFilter(TrAct, pBlRef, AttFilter) Then
                                        selectBlockRefsByArea.Add(pBlRef.ObjectId)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    tmpOK = False
                End If
            End If

            If Not selectBlockRefsByArea Is Nothing AndAlso selectBlockRefsByArea.Count = 0 Then
                selectBlockRefsByArea.Dispose()
                selectBlockRefsByArea = Nothing
            End If
        End Function


        ''' <summary>
        ''' A block without attributes passes only when no filter is given, and a block with
        ''' attributes fails when there are no filters. Otherwise every filter must agree with the
        ''' attributes.
        ''' </summary>
        Private Shared Function checkAttMatchFilter(ByRef TrAct As Transaction,
                                                    ByRef BlRef As BlockReference,
                                                    ByVal BlockAttFilters() As String) As Boolean
            checkAttMatchFilter = False

            If (BlRef.AttributeCollection Is Nothing OrElse
                BlRef.AttributeCollection.Count = 0) AndAlso
               (BlockAttFilters Is Nothing OrElse
                BlockAttFilters.GetLength(0) = 0) Then
                checkAttMatchFilter = True
            ElseIf (BlRef.AttributeCollection Is Nothing OrElse
                    BlRef.AttributeCollection.Count = 0) Then
                checkAttMatchFilter = False
            ElseIf (BlockAttFilters Is Nothing OrElse
                    BlockAttFilters.GetLength(0) = 0) Then
                checkAttMatchFilter = False
            Else
                Dim pResult As Boolean = True

                For Each strAttFil As String In BlockAttFilters
                    ' Each filter is expected as TAG;VALUE, where part 0 is matched against the
                    ' attribute tag and part 1 against its text.
                    Dim tmpAttFil() As String = strAttFil.Split(";")

                    For Each ObjIDAtt As ObjectId In BlRef.AttributeCollection
                        If ObjIDAtt.IsValid AndAlso
                           Not ObjIDAtt.IsErased Then
                            Dim pAttRef As AttributeReference = TrAct.GetObject(ObjIDAtt, OpenMode.ForRead)

                            If Not pAttRef Is Nothing Then
                                Dim tmpAttTag As String = pAttRef.Tag.ToUpper().Trim()
                                Dim tmpAttText As String = pAttRef.TextString.ToUpper().Trim()

                                ' An attribute is checked only if its tag matches the filter tag,
                                ' so a filter matching no tag passes. For example, with filter
                                ' TYP*;A? and attribute TYPE = AB, the tag matches and AB is Like
                                ' A?, so the block passes; with text ABC it fails.
                                If checkMatchingStr(tmpAttTag, tmpAttFil(0)) Then
                                    If Not checkMatchingStr(tmpAttText, tmpAttFil(1)) Then
                                        pResult = False
                                    End If
                                End If
                            End If
                        End If

                        ' The first mismatch ends both loops, since pResult is never set back to
                        ' True.
                        If Not pResult Then
                            Exit For
                        End If
                    Next

                    If Not pResult Then
                        Exit For
                    End If
                Next

                checkAttMatchFilter = pResult
            End If
        End Function


        ''' <summary>
        ''' The comparison is trimmed and case-insensitive. Whichever string holds * or ? serves as
        ''' the Like pattern, with Str1 checked first; otherwise plain equality is used. Once a side
        ''' is a pattern, Like also treats # and bracket lists specially.
        ''' </summary>
        Private Shared Function checkMatchingStr(ByVal Str1 As String,
                                                 ByVal Str2 As String) As Boolean
            checkMatchingStr = False

            Dim tmpStr01 As String = Str1.Trim().ToUpper()
            Dim tmpStr02 As String = Str2.Trim().ToUpper()

            'With Wildcards
            If tmpStr01.Contains("*") OrElse
               tmpStr01.Contains("?") Then
                checkMatchingStr = tmpStr02 Like tmpStr01
            ElseIf tmpStr02.Contains("*") OrElse
                   tmpStr02.Contains("?") Then
                checkMatchingStr = tmpStr01 Like tmpStr02
            Else
                checkMatchingStr = (tmpStr01 = tmpStr02)
            End If
        End Function


        ''' <summary>
        ''' Returns the last ObjectId in AutoCAD current database
        ''' </summary>
        ''' <returns>The last ONID in the Database</returns>
        ''' <remarks></remarks>
        Public Shared Function getEntLast() As ObjectId
            getEntLast = ObjectId.Null

            ' Any exception from EntLast is swallowed, so ObjectId.Null means either no entity or
            ' a failed call.
            Try
                getEntLast = Autodesk.AutoCAD.Internal.Utils.EntLast()
            Catch ex As System.Exception
                getEntLast = ObjectId.Null
            End Try
        End Function
    End Class
End Namespace
