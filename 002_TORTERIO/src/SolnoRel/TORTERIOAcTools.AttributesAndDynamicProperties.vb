Imports TORTERIO.TORTERIOTools.TORTERIOStrTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop.Common
Imports System.Runtime.InteropServices

Namespace SolnoRel

    Partial Public Class TORTERIOAcTools


        ''' <summary>
        ''' Gibt die Referenz zu einem Attribut (tagstring) eines Inserts zurück
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="AttColl">Eine AttributsSammlung</param>
        ''' <param name="TagString">Der Name des Attributes, dessen WErt gelesen werden soll</param>
        ''' <param name="OpenMode">der zu verwendende Open-Modus, Standard = read</param>
        ''' <returns>Die Attributreferenz</returns>
        Public Shared Function BlockRefGetAttRefLike(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, _
                                ByVal TagString As String, _
                                Optional ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) As Autodesk.AutoCAD.DatabaseServices.AttributeReference 'P:Found()


            ' With Resume Next no error leaves this function. When nothing matches, or an error
            ' stops the search, the result is Nothing.
            On Error Resume Next
            Dim outref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = Nothing

            Dim TagStringUp As String = TagString.Trim.ToUpper
            If Not TrAct Is Nothing AndAlso _
               Not AttColl Is Nothing AndAlso _
               AttColl.Count > 0 AndAlso _
               TagString.Trim.Length > 0 Then

                For Each AttID As ObjectId In AttColl
                    If AttID.IsValid Then
                        ' The two True arguments open erased attributes too and allow opening on
                        ' locked layers, so ForWrite still works when the layer is locked.
                        Dim AttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference _
                            = TrAct.GetObject(AttID, OpenMode, True, True)
                        If Not AttRef Is Nothing Then
                            ' Like applies VB wildcards (*, ?, #, [..]) from TagString to the tag.
                            ' Both sides are trimmed and upper-cased, so the match ignores case.
                            ' The first match in collection order wins.
                            If AttRef.Tag.Trim.ToUpper Like TagStringUp Then
                                outref = AttRef
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

            Return outref

            On Error GoTo 0

        End Function


        ''' <summary>
        ''' Gibt die Referenz zu einem Attribut (Index) eines Inserts zurück
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="AttColl">Eine AttributsSammlung</param>
        ''' <param name="AttIndex">Index der gewünschten ATT-Referenz</param>
        ''' <param name="OpenMode">der zu verwendende Open-Modus, Standard = read</param>
        ''' <returns>Die Attributreferenz</returns>
        Public Shared Function BlockRefGetAttRef(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, _
                ByVal AttIndex As Integer, _
                Optional ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) As Autodesk.AutoCAD.DatabaseServices.AttributeReference 'P:Found()
            ' Errors are not raised. The caller gets Nothing when the index is out of range or the
            ' object cannot be opened.
            On Error Resume Next
            Dim outref As Autodesk.AutoCAD.DatabaseServices.AttributeReference = Nothing
            If Not TrAct Is Nothing AndAlso _
               Not AttColl Is Nothing AndAlso _
               AttColl.Count > AttIndex Then

                ' The index is zero-based. The Count check above only limits the upper end.
                Dim AttID As ObjectId = AttColl(AttIndex)
                If AttID.IsValid Then
                    Dim AttRef As Autodesk.AutoCAD.DatabaseServices.AttributeReference = TrAct.GetObject(AttID, OpenMode, True, True)
                    If Not AttRef Is Nothing Then outref = AttRef

                End If
            End If
            Return outref
            On Error GoTo 0
        End Function
        ''' <summary>
        ''' Gibt den Wert eines Attributes (tagstring) eines Inserts zurück
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="AttColl">Eine AttributsSammlung</param>
        ''' <param name="TagString">Der Name des Attributes, dessen WErt gelesen werden soll</param>
        ''' <returns>Ein String</returns>
        Public Shared Function BlockRefGetAttValue(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                               ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, _
                               ByVal TagString As String) As String

            ' An empty string is returned both when the attribute is missing and when its value is
            ' empty, so callers cannot tell those two cases apart.
            On Error Resume Next
            Dim outvalue As String = ""

            If Not TrAct Is Nothing AndAlso _
               Not AttColl Is Nothing AndAlso _
               AttColl.Count > 0 AndAlso _
               TagString.Trim.Length > 0 Then
                Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference _
                    = BlockRefGetAttRef(TrAct, AttColl, TagString)
                If Not attref Is Nothing Then outvalue = attref.TextString
            End If
            Return outvalue
            On Error GoTo 0
        End Function

        ''' <summary>
        ''' Gibt den Wert eines Attributes (tagstring)(like) eines Inserts zurück
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="AttColl">Eine AttributsSammlung</param>
        ''' <param name="TagString">Der Name des Attributes, dessen WErt gelesen werden soll</param>
        ''' <returns>Ein String</returns>
        Public Shared Function BlockRefGetAttValueLike(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                               ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, _
                               ByVal TagString As String) As String

            On Error Resume Next
            Dim outvalue As String = ""

            If Not TrAct Is Nothing AndAlso _
               Not AttColl Is Nothing AndAlso _
               AttColl.Count > 0 AndAlso _
               TagString.Trim.Length > 0 Then
                Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference _
                    = BlockRefGetAttRefLike(TrAct, AttColl, TagString)
                If Not attref Is Nothing Then outvalue = attref.TextString
            End If
            Return outvalue
            On Error GoTo 0
        End Function


        ''' <summary>
        ''' Setzt den Wert eines Attributes eines Inserts
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="AttColl">Eine AttributsSammlung</param>
        ''' <param name="TagString">Der Name des Attributes, dessen WErt gelesen werden soll</param>
        ''' <param name="NewValue">Der Namensstring, auf den das Attribut gesetzt wird</param>
        ''' <param name="recalcPosition">Optional, ob die neue Position automatisch berechnet werden soll</param>
        ''' <returns>Ein boolean, der über den Erfolg des Versuchs das  Attribut # zu konvertieren</returns>
        Public Shared Function BlockRefSetAttValue(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                           ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, _
                           ByVal TagString As String, _
                           ByVal NewValue As String, _
                           Optional ByVal recalcPosition As Boolean = False, _
                           Optional ByVal doRedraw As Boolean = False) As Boolean

            Dim outbool As Boolean = False
            Try
                If Not TrAct Is Nothing AndAlso _
               Not AttColl Is Nothing AndAlso _
               AttColl.Count > 0 AndAlso _
               TagString.Trim.Length > 0 Then
                    Dim attref As Autodesk.AutoCAD.DatabaseServices.AttributeReference _
                        = BlockRefGetAttRef(TrAct, AttColl, TagString, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    ' The comparison is exact and case-sensitive. When the text already equals
                    ' NewValue nothing is written, and the ElseIf below still reports success.
                    If Not attref Is Nothing AndAlso Not attref.TextString = NewValue Then
                        ' The upper-case text is the one in place while the extents are measured
                        ' below. The line after the Select puts back NewValue as given.
                        attref.TextString = NewValue.ToUpper
                        ' Repositioning is skipped for empty or blank values, so an attribute that
                        ' is cleared keeps its old position.
                        If recalcPosition AndAlso NewValue.Trim.Length > 0 Then
                            Dim Pnt1 As Point3d, Pnt2 As Point3d
                            Call getObjectExtents((attref), Pnt1, Pnt2)
                            Dim breite As Double = Pnt2.X - Pnt1.X
                            Dim höhe As Double = Pnt2.Y - Pnt1.Y

                            ' The alignment is read through the COM object of the attribute. Only
                            ' the Middle, MiddleCenter and MiddleLeft cases move the text, and
                            ' every other alignment keeps its position.
                            Select Case CType(attref.AcadObject, AcadAttributeReference).Alignment
                                Case AcAlignment.acAlignmentAligned
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentBottomCenter
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentBottomLeft
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentBottomRight
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentCenter
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentFit
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentLeft
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentMiddle
                                    '' um die Hälfte nach links und unten verschieben!
                                    attref.Position() = New Point3d(attref.AlignmentPoint.X - breite / 2, _
                                                                    attref.AlignmentPoint.Y - höhe / 2, _
                                                                    attref.AlignmentPoint.Z)
                                ' The text is centred on the alignment point. With an alignment
                                ' point of (10,5), a width of 4 and a height of 2, Position
                                ' becomes (8,4).
                                Case AcAlignment.acAlignmentMiddleCenter
                                    '' um die Hälfte nach links und unten verschieben!
                                    attref.Position() = New Point3d(attref.AlignmentPoint.X - breite / 2, _
                                                                    attref.AlignmentPoint.Y - höhe / 2, _
                                                                    attref.AlignmentPoint.Z)
                                ' Only the vertical half of the height is taken off, because the
                                ' left edge is already at the alignment point.
                                Case AcAlignment.acAlignmentMiddleLeft
                                    '' nur nach unten verschieben
                                    attref.Position() = New Point3d(attref.AlignmentPoint.X, _
                                                                    attref.AlignmentPoint.Y - höhe / 2, _
                                                                    attref.AlignmentPoint.Z)
                                Case AcAlignment.acAlignmentMiddleRight
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentRight
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentTopCenter
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentTopLeft
                                    '' nichts ändern!
                                Case AcAlignment.acAlignmentTopRight
                                    '' nichts ändern!
                            End Select
                        End If
                        attref.TextString = NewValue
                        If doRedraw Then attref.Draw()
                        outbool = True
                    ElseIf Not attref Is Nothing Then
                        outbool = True
                    End If
                End If
            Catch ex As Exception
                outbool = False
            End Try
            Return outbool

        End Function

        ''' <summary>
        ''' versetzt einen dynamischen Block in einen bestimmten Wert für eine bestimmte dynamische Eigenschaft
        ''' </summary>
        Public Shared Function BlockRefSetDynamicPropValue(ByRef BlRef As BlockReference, _
                                                      ByVal PropName As String, _
                                                      ByVal PropValue As Object, _
                                                      Optional ByVal createTransAction As Boolean = False) As Boolean
            Dim outbool As Boolean = False

            Dim trAct As Transaction = Nothing

            Try
                ' The name is upper-cased but not trimmed, unlike the reader below, so surrounding
                ' spaces in PropName prevent a match.
                Dim DynProp As String = PropName.ToUpper
                Dim dynPropColl As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection
                If Not dynPropColl Is Nothing AndAlso dynPropColl.Count > 0 Then

                    Dim blRefWork As BlockReference = BlRef
                    ' With its own transaction the reference is reopened for write. Without one,
                    ' the caller must already have BlRef open for write, or the value assignment
                    ' throws.
                    If createTransAction Then
                        Try
                            trAct = BlRef.Database.TransactionManager.StartTransaction()
                            blRefWork = trAct.GetObject(BlRef.ObjectId, OpenMode.ForWrite)
                        Catch ex As Exception
                            If Not trAct Is Nothing Then trAct.Dispose() : trAct = Nothing
                            Throw
                        End Try
                    End If
                    ' The collection is read again from the object that is actually written, so
                    ' the changes go to the reopened reference.
                    dynPropColl = blRefWork.DynamicBlockReferencePropertyCollection
                    For Each dynProp2 As DynamicBlockReferenceProperty In dynPropColl
                        If dynProp2.PropertyName.ToUpper = DynProp Then
                            If Not dynProp2.ReadOnly Then
                                ' Values are compared as text. An equal value is not reassigned
                                ' but still counts as success. A read-only property returns False,
                                ' and the search stops at the first name that matches.
                                If dynProp2.Value.ToString <> PropValue.ToString Then

                                    If IsNumeric(dynProp2.Value) Then
                                        ' Val reads only the leading number and always uses "." as
                                        ' the decimal separator, so "12.5mm" becomes 12.5 and
                                        ' "12,5" becomes 12. The result is a Double, which keeps
                                        ' numeric properties numeric.
                                        dynProp2.Value = Val(PropValue)
                                    Else
                                        dynProp2.Value = PropValue
                                    End If
                                End If
                                outbool = True
                            End If
                            Exit For
                        End If
                    Next

                    ' A commit happens only for a transaction started here. A caller's transaction
                    ' is left for the caller to commit.
                    If Not trAct Is Nothing Then
                        trAct.Commit()
                        trAct.Dispose() : trAct = Nothing
                    End If

                End If

            Catch ex As Exception
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Dynamischen Blockeigenschaft '" & _
                                                           PropName & "'", ex, MsgTypes.gst_MsgTypes2_Error_MsgBox, False, Nothing)
            Finally
                ' Disposing without a commit discards what was done in this transaction. This is
                ' how the error path rolls back.
                If Not trAct Is Nothing Then trAct.Dispose() : trAct = Nothing
            End Try

            Return outbool

        End Function

        ''' <summary>
        ''' liest einen Wert einer dynamischen Blockeigenschaft aus einem dynamischen Block
        ''' </summary>
        ''' <param name="BlRef">der BlockReference</param>
        ''' <param name="PropName">die dyn. Eigenschaft</param>
        ''' <returns>ein Object/String, der den Wert enthält</returns>
        Public Shared Function BlockRefGetDynamicPropValue(ByRef BlRef As BlockReference, _
                        ByVal PropName As String) As Object

            Dim outValue As Object = Nothing
            Try
                ' Both the stored name and PropName are trimmed and upper-cased, so case and
                ' surrounding spaces do not matter. The first match is returned.
                Dim PropNameComp As String = PropName.ToUpper.Trim
                Dim dynPropColl As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection
                If Not dynPropColl Is Nothing AndAlso dynPropColl.Count > 0 Then
                    For Each dynProp As DynamicBlockReferenceProperty In dynPropColl
                        ' Debug.Print is compiled only into debug builds.
                        Debug.Print(dynProp.PropertyName)

                        If dynProp.PropertyName.ToUpper.Trim = PropNameComp Then
                            outValue = dynProp.Value
                            Exit For
                        End If
                    Next
                End If

            Catch ex As Exception
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Lesen der Dynamischen Blockeigenschaft '" & _
                                                           PropName & "'", ex, MsgTypes.gst_MsgTypes2_Error_MsgBox, False, Nothing)
            End Try
            ' Nothing is returned when the block has no dynamic properties or no property has that
            ' name.
            Return outValue
        End Function
        ''' <summary>
        ''' wandelt den Block in einem dyn. Block in einen statischen Block um
        ''' </summary>
        ''' <param name="AcadDocDB">Die aktuelle Datenbank</param>
        ''' <param name="BlRef">Die Blockreferenz, die konvertiert werden soll</param>
        ''' <param name="NewBlockName">Der Name des Blocks, in den umgewandelt wird</param>
        ''' <returns>Boolean</returns>
        Public Shared Function BlockDefConvertToStatic(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, _
                                                 ByRef BlRef As Autodesk.AutoCAD.DatabaseServices.BlockReference,
                                                 ByVal NewBlockName As String) As Boolean
            Dim outbool As Boolean = True

            Dim trAct As Transaction = Nothing

            Try
                ' The reference is converted before the transaction starts. The new definition is
                ' looked up by NewBlockName afterwards.
                BlRef.ConvertToStaticBlock(NewBlockName)
                '' brauch noch eine neue Transaktion, da ist der Originalblock schon weg!

                trAct = AcadDocDB.TransactionManager.StartTransaction()
                '' in diesem Zusammenhang muss ich die Blöcke auseinander nehmen und die nicht 
                '' mehr sichtbaren rauslöschen
                Dim blRecID As ObjectId = BlockRecTableID(trAct, AcadDocDB, NewBlockName, False)
                Dim blRec As BlockTableRecord = trAct.GetObject(blRecID, OpenMode.ForWrite)

                ' Every entity whose Visible flag is False is erased from the new static
                ' definition, so only the shown geometry remains.
                For Each entId As ObjectId In blRec
                    Dim ent As Entity = trAct.GetObject(entId, OpenMode.ForWrite)
                    If Not ent.Visible Then
                        ent.Erase(True)
                    End If
                Next

                trAct.Commit()

            Catch ex As Exception
                outbool = False
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & _
                                                           NewBlockName & "')", ex, MsgTypes.gst_MsgTypes2_Error_Strg, False, Nothing)
            Finally
                If Not trAct Is Nothing Then trAct.Dispose() : trAct = Nothing
            End Try
            Return outbool
        End Function
        ''' <summary>
        ''' wandelt den Block in einem dyn. Block in einen statischen Block um
        ''' </summary>
        ''' <param name="AcadDocDB">Die aktuelle Datenbank</param>
        ''' <param name="BlRefID">Die Blockreference, die konvertiert werden soll</param>
        ''' <param name="NewBlockName">Der Name des Blocks, in den umgewandelt wird</param>
        ''' <returns>Boolean</returns>
        Public Shared Function BlockDefConvertToStatic(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, _
                                                 ByRef BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId,
                                                 ByVal NewBlockName As String,
                                                 ByVal deleteOriginalBlRef As Boolean) As Boolean
            Dim outbool As Boolean = True
            Dim trAct As Transaction = Nothing

            Try
                '' brauch eine neue Transaktion

                trAct = AcadDocDB.TransactionManager.StartTransaction()
                ' The reference is opened for read only. It is upgraded just before it is erased.
                Dim BlRef As BlockReference = trAct.GetObject(BlRefID, OpenMode.ForRead)
                BlRef.ConvertToStaticBlock(NewBlockName)

                '' in diesem Zusammenhang muss ich die Blöcke auseinander nehmen und die nicht 
                '' mehr sichtbaren rauslöschen
                Dim blRecID As ObjectId = BlockRecTableID(trAct, AcadDocDB, NewBlockName, False)
                Dim blRec As BlockTableRecord = trAct.GetObject(blRecID, OpenMode.ForWrite)

                For Each entId As ObjectId In blRec
                    Dim ent As Entity = trAct.GetObject(entId, OpenMode.ForWrite)
                    If Not ent.Visible Then
                        ent.Erase(True)
                    End If
                Next

                ' The erase and the cleanup of hidden entities are kept only if Commit is reached.
                ' After an exception, Finally disposes the uncommitted transaction.
                If deleteOriginalBlRef Then
                    '' Original Block Referenz löschen
                    BlRef.UpgradeOpen()
                    BlRef.Erase()
                End If
                trAct.Commit()

            Catch ex As Exception
                outbool = False
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & _
                                                           NewBlockName & "')", ex, MsgTypes.gst_MsgTypes2_Error_Strg, False, Nothing)
            Finally
                If Not trAct Is Nothing Then trAct.Dispose() : trAct = Nothing
            End Try
            Return outbool
        End Function

        ''' <summary>
        ''' Gibt zu einem Blockinsert am Objekt #objectID die AttDef mit Tag TagString
        ''' </summary>
        ''' <param name="TrAct">Die aktuelle Transaktion</param>
        ''' <param name="BlRefObjID">Die ObjectID des Blockinserts</param>
        ''' <param name="TagString">Der Name des gewünschten Attributes</param>
        ''' <param name="OpenMode">Der zu verwendende Open-Modus, Standard = read</param>
        ''' <returns>Die Attributdefinition</returns>
        Public Shared Function BlockRefGetAttDef( _
                        ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                        ByVal BlRefObjID As ObjectId, _
                        ByVal TagString As String, _
                        Optional ByVal OpenMode As Autodesk.AutoCAD.DatabaseServices.OpenMode = Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) As Autodesk.AutoCAD.DatabaseServices.AttributeDefinition 'P:Found()

            Dim outInitial As AttributeDefinition = Nothing

            If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased _
                AndAlso TagString.Trim.Length > 0 Then

                Try
                    Dim BlRef As BlockReference = TrAct.GetObject(BlRefObjID, OpenMode.ForRead)
                    Dim blRec As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)

                    For Each objID As ObjectId In blRec
                        ' Filtering on the DXF class name skips opening every entity of the block.
                        ' Erased and invalid IDs are skipped as well.
                        If objID.IsValid AndAlso Not objID.IsErased AndAlso objID.ObjectClass.DxfName = "ATTDEF" Then

                            Dim attDef As AttributeDefinition = TrAct.GetObject(objID, OpenMode.ForRead)
                            ' Tags are compared without regard to case, but they are not trimmed.
                            If attDef.Tag.ToUpper = TagString.ToUpper Then

                                ' Each entity is first opened for read to compare tags. Only the
                                ' matching one is opened again in the requested mode.
                                outInitial = TrAct.GetObject(objID, OpenMode)

                                Exit For
                            End If

                        End If
                    Next

                Catch ex As Exception

                End Try
            End If

            Return outInitial

        End Function

        ''' <summary>
        ''' explodes a hatch to a collection of lines
        ''' </summary>
        <Obsolete("Invalid usage of TransAction for BricsCAD")>
        Public Shared Function HatchExplode(ByRef TrAct As Transaction, _
                                            ByRef AcadDocDB As Database, _
                                            ByRef Hatch As Hatch) As DBObjectCollection

            Dim outColl As New DBObjectCollection


            If Not Hatch Is Nothing Then
                Dim defTrans As Transaction = Nothing
                If TrAct Is Nothing Then
                    defTrans = AcadDocDB.TransactionManager.StartTransaction()
                Else : defTrans = TrAct
                End If


                Try
                    Dim tmpColl As New DBObjectCollection
                    Dim attColl As AttributeCollection = Nothing
                    ' The owner, normally the space that holds the hatch, is opened for write even
                    ' when it is erased or on a locked layer, because the pieces are appended to
                    ' it.
                    Dim btr As BlockTableRecord = defTrans.GetObject(Hatch.OwnerId, OpenMode.ForWrite, True, True)
                    ' Explode leaves the hatch in place and fills tmpColl with new objects that
                    ' are not yet in the database.
                    Hatch.Explode(tmpColl)

                    If Not tmpColl Is Nothing AndAlso tmpColl.Count > 0 Then
                        For Each dbObj As DBObject In tmpColl
                            ' Each piece must be appended to the owner and registered with the
                            ' transaction, or it would never become part of the drawing.
                            btr.AppendEntity(dbObj)
                            defTrans.AddNewlyCreatedDBObject(dbObj, True)
                            outColl.Add(dbObj)
                        Next
                    End If

                Catch ex As Exception

                End Try

                ' Only a transaction created here is committed. When the caller passes one, the
                ' pieces exist only after the caller commits.
                If TrAct Is Nothing AndAlso Not defTrans Is Nothing Then
                    defTrans.Commit() : defTrans.Dispose()
                    defTrans = Nothing
                End If
            End If
            ' The collection is never Nothing. After an error it may hold only the pieces appended
            ' before the failure.
            Return outColl
        End Function
        ''' <summary>
        ''' Gibt die Länge der Linie aus
        ''' </summary>
        ''' <param name="Line">ByRef ByRef Das Objekt, dessen Länge gemessen wird</param>
        ''' <returns>Ein Double mit der Längenangabe in EINHEITEN</returns>
        Public Shared Function LineGetLength(ByRef Line As Autodesk.AutoCAD.DatabaseServices.Line) As Double
            Dim outLength As Double = 0.0
            If Not Line Is Nothing Then outLength = Line.StartPoint.DistanceTo(Line.EndPoint)
            Return outLength
        End Function

        ''' <summary>
        ''' Setzt die Länge der Linie
        ''' </summary>
        ''' <param name="Line">Die Linie, deren länge verändert werden soll</param>
        ''' <param name="NewLength">Der neue Längenwert</param>
        ''' <returns>Ein boolean mit der Info ob die Operation erfolgrich ist</returns>
        Public Shared Overloads Function LineSetLength(ByRef Line As Autodesk.AutoCAD.DatabaseServices.Line, _
                                             ByVal NewLength As Double) As Boolean
            Dim outBool As Boolean = False
            If Not Line Is Nothing AndAlso NewLength > 0.0 Then
                Try
                    ' The end point is scaled about the start point, so the direction stays the
                    ' same. For a start at (0,0), an end at (4,0) and NewLength 10, the factor is
                    ' 2.5 and the end becomes (10,0).
                    Line.EndPoint = Line.EndPoint.ScaleBy( _
                    NewLength / LineGetLength(Line), Line.StartPoint)
                    outBool = True
                Catch ex As Exception

                End Try
            End If
            Return outBool
        End Function

        ''' <summary>
        ''' Skaliert eine Linie auf die gewünschte Länge.
        ''' </summary>
        ''' <param name="Pnt1">ByRef ByRef Der erste Punkt der Linie</param>
        ''' <param name="Pnt2">ByRef ByRef Der Zweite PUnk der Linie</param>
        ''' <param name="NewLength">Die neue Länge der Linie</param>
        ''' <returns>ein Punkt als Point3d</returns>
        Public Shared Overloads Function LineSetLength(ByRef Pnt1 As Point3d, _
                          ByRef Pnt2 As Point3d, _
                          ByVal NewLength As Double) As Point3d

            Dim outPnt As Point3d

            ' When the points coincide or NewLength is not positive, the result is the default
            ' Point3d, which is (0,0,0).
            If Pnt1.DistanceTo(Pnt2) > 0.0 AndAlso NewLength > 0.0 Then

                Try
                    ' This returns the moved second point and leaves Pnt1 and Pnt2 unchanged. For
                    ' Pnt1 (1,1), Pnt2 (1,3) and NewLength 6, the result is (1,7).
                    outPnt = Pnt2.ScaleBy( _
                    NewLength / Pnt1.DistanceTo(Pnt2), Pnt1)

                Catch ex As Exception

                End Try
            End If

            Return outPnt

        End Function
        ''' <summary>
        ''' Gibt den Winkel aus, den eine Gerade (Pnt1, Pnt2) mit der X-Achse 
        ''' einschließt in RAD
        ''' </summary>
        ''' <param name="Pnt1">Der erste Punkt </param>
        ''' <param name="Pnt2">Der zweite Punkt</param>
        ''' <returns>Der Wert des Winkels im Bogenmaß, 0&lt;=x&lt;2*PI</returns>
        Public Shared Overloads Function getAngle(ByVal Pnt1 As Point3d, _
                              ByVal Pnt2 As Point3d) As Double
            Dim outAng As Double = 0.0
            Dim deltaX As Double = Pnt2.X - Pnt1.X
            Dim deltaY As Double = Pnt2.Y - Pnt1.Y
            If deltaY <> 0.0 Then
                If deltaX = 0.0 Then
                    '' Ordinate
                    outAng = Math.Sign(deltaY) * System.Math.PI / 2
                Else
                    ' The quadrant is built from the absolute slope. For (0,0) to (-1,-1): Atan(1)
                    ' = PI/4, deltaX < 0 gives 3*PI/4, deltaY < 0 gives -3*PI/4, and the loop
                    ' below turns that into 5*PI/4.
                    outAng = Math.Atan(Math.Abs(deltaY / deltaX))

                    If deltaX < 0.0 Then 'II und III
                        outAng = System.Math.PI - outAng
                    End If

                    If deltaY < 0.0 Then ' III und IV
                        outAng = -outAng
                    End If
                End If
            Else
                '' Abszisse
                If deltaX < 0.0 Then outAng = System.Math.PI
            End If

            ' This shifts negative results into [0, 2*PI), so angles below the X axis come back as
            ' values greater than PI, never as negative ones.
            While outAng < 0
                outAng = outAng + 2 * System.Math.PI
            End While
            While outAng > 2 * System.Math.PI
                outAng = outAng - 2 * System.Math.PI
            End While


            Return outAng
        End Function
        ''' <summary>
        ''' Gibt den Winkel aus, den eine Gerade (Pnt1, Pnt2) mit der X-Achse 
        ''' einschließt in RAD
        ''' </summary>
        ''' <param name="Pnt1">Der erste Punkt </param>
        ''' <param name="Pnt2">Der zweite Punkt</param>
        ''' <returns>Der Wert des Winkels im Bogenmaß, 0&lt;=x&lt;2*PI</returns>
        Public Shared Overloads Function getAngle(ByVal Pnt1 As Point2d, _
                      ByVal Pnt2 As Point2d) As Double
            Dim outAng As Double = 0.0
            Dim deltaX As Double = Pnt2.X - Pnt1.X
            Dim deltaY As Double = Pnt2.Y - Pnt1.Y
            If deltaY <> 0.0 Then
                If deltaX = 0.0 Then
                    '' Ordinate
                    outAng = Math.Sign(deltaY) * System.Math.PI / 2
                Else
                    ' This is the same quadrant logic as the Point3d overload, and only X and Y
                    ' take part. For (0,0) to (0,-2) the vertical branch gives -PI/2, which the
                    ' loop turns into 3*PI/2.
                    outAng = Math.Atan(Math.Abs(deltaY / deltaX))

                    If deltaX < 0.0 Then 'II und III
                        outAng = System.Math.PI - outAng
                    End If

                    If deltaY < 0.0 Then ' III und IV
                        outAng = -outAng
                    End If
                End If
            Else
                '' Abszisse
                If deltaX < 0.0 Then outAng = System.Math.PI
            End If

            While outAng < 0
                outAng = outAng + 2 * System.Math.PI
            End While
            While outAng > 2 * System.Math.PI
                outAng = outAng - 2 * System.Math.PI
            End While


            Return outAng
        End Function
        Public Shared Overloads Function getAngle(ByVal Pnt1() As Double, _
                    ByVal Pnt2() As Double) As Double
            Dim outAng As Double = 0.0

            ' An upper bound of 1 means two elements. If either array has exactly two, both are
            ' read as 2D and any Z is ignored. Otherwise both arrays need at least three elements.
            If Pnt1.GetUpperBound(0) = 1 OrElse Pnt2.GetUpperBound(0) = 1 Then
                outAng = getAngle(New Point2d(Pnt1(0), Pnt1(1)), _
                                  New Point2d(Pnt2(0), Pnt2(1)))
            Else
                outAng = getAngle(New Point3d(Pnt1(0), Pnt1(1), Pnt1(2)), _
                              New Point3d(Pnt2(0), Pnt2(1), Pnt2(2)))
            End If

            Return outAng
        End Function

        ''' <summary>
        ''' gibt die Differenz eines Winkls Ang2-Ang1 zurück
        ''' </summary>
        ''' <param name="Ang1">Der erste Winkel (RAD)</param>
        ''' <param name="Ang2">Der zweite Winkel (RAD)</param>
        ''' <returns>ein Double, Differenz im RAD</returns>
        Public Shared Function getAngleDiff(ByVal Ang1 As Double, ByVal Ang2 As Double) As Double
            Dim outValue As Double
            Dim maxRad As Double = 2 * System.Math.PI
            While Ang1 < 0
                Ang1 = Ang1 + maxRad
            End While
            While Ang1 > maxRad
                Ang1 = Ang1 - maxRad
            End While
            While Ang2 < 0
                Ang2 = Ang2 + maxRad
            End While
            While Ang2 > maxRad
                Ang2 = Ang2 - maxRad
            End While

            ' Both angles have been wrapped into 0..2*PI, so the raw difference lies between -2*PI
            ' and 2*PI.
            outValue = Ang2 - Ang1

            ' These lines fold the difference into -PI..PI so the shorter turn is returned. For
            ' Ang1 = 350 deg (6.109) and Ang2 = 10 deg (0.175), the raw -5.934 becomes +0.349,
            ' which is +20 deg.
            If outValue < -System.Math.PI Then outValue += maxRad
            If outValue > System.Math.PI Then outValue -= maxRad
            Return outValue
        End Function

        Public Shared Function getLayerNameFromObject(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                                      ByVal ObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As String

            Dim layerName As String = ""
            ' An empty string is returned for an invalid ID, an object that cannot be opened as an
            ' entity, or an error.
            If ObjID.IsValid Then
                Try
                    Dim ent As Entity = TORTERIOAcTools.getEntityByObjectID(TrAct, ObjID, OpenMode.ForRead)
                    If Not ent Is Nothing Then layerName = getLayerNameFromObject(TrAct, ent)
                Catch ex As Exception

                End Try
            End If
            Return layerName
        End Function

        Public Shared Function getLayerNameFromObject(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                                      ByVal Ent As Autodesk.AutoCAD.DatabaseServices.Entity) As String

            Dim layerName As String = ""
            ' An entity without a valid layer ID gives an empty string instead of a layer name.
            If Not Ent Is Nothing AndAlso Ent.LayerId.IsValid Then
                layerName = Ent.Layer
            End If
            Return layerName
        End Function


    End Class

End Namespace
