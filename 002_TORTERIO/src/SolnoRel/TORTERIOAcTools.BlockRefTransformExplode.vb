' Helpers that explode block references into standalone entities, and that scale, move or rotate
' an insert while keeping its attribute references in step. Both explode routines append what they
' produce to the record that owns the insert and return it. Neither erases the insert itself.
' Attributes come out as plain text built from the attribute references. The transform helpers
' change one property of the block reference and then apply the matching delta matrix to each
' attribute reference, using the caller's transaction.
Option Explicit On
Imports System.Math
Imports Autodesk
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMath
Imports Autodesk.AutoCAD.ApplicationServices
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports TORTERIO.TORTERIOTools

Namespace SolnoRel
    Partial Public Class TORTERIOAcTools
        <Obsolete("Invalid usage of TransAction for BricsCAD")>
        Public Shared Function BlockRefExplode(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef BlRef As BlockReference) As DBObjectCollection
            ' Holds every entity this call appended to the owner record. When the call's own
            ' transaction is aborted, it is cleared and returned empty.
            Dim retCol As New DBObjectCollection
            If BlRef IsNot Nothing Then
                Dim lTransAct As Transaction = Nothing
                ' With no transaction passed in, one is started here and committed at the end. A
                ' caller-supplied transaction is never committed or aborted here.
                If TrAct Is Nothing Then
                    lTransAct = AcadDocDB.TransactionManager.StartTransaction
                Else
                    lTransAct = TrAct
                End If
                Try
                    Dim lExplodedList As New DBObjectCollection
                    Dim lAttRefCol As AttributeCollection = Nothing
                    ' The owner record, usually model or paper space, is opened for write so the
                    ' exploded entities land in the same space as the insert. The last argument
                    ' also allows opening it on a locked layer.
                    Dim btr As BlockTableRecord = lTransAct.GetObject(BlRef.OwnerId, OpenMode.ForWrite, True, True)
                    BlRef.Explode(lExplodedList)
                    If lExplodedList IsNot Nothing AndAlso lExplodedList.Count > 0 Then
                        ' The attribute collection is kept only when it has entries. Without one,
                        ' attribute definitions fall through to the Else branch and are appended
                        ' as definitions.
                        If BlRef.AttributeCollection IsNot Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then lAttRefCol = BlRef.AttributeCollection
                        For Each lEnt As DBObject In lExplodedList
                            ' An exact type match is used, so only attribute definitions are
                            ' swapped for text built from the matching attribute reference.
                            If lAttRefCol IsNot Nothing AndAlso lEnt.GetType.Equals(GetType(AttributeDefinition)) Then
                                Dim lAttDef As AttributeDefinition = lEnt
                                Dim lAttRef As AttributeReference = BlockRefGetAttRef(lTransAct, lAttRefCol, lAttDef.Tag, OpenMode.ForRead)
                                ' Invisible attributes, and definitions with no matching
                                ' reference, produce no text. The definition is still disposed
                                ' below.
                                If lAttRef IsNot Nothing AndAlso lAttRef.Invisible = False Then
                                    Dim lDBText As New DBText
                                    ' Text from an attribute on layer "0" takes layer and
                                    ' properties from the insert, mimicking how layer-0 block
                                    ' content follows the insert.
                                    If lAttRef.Layer.ToString <> "0" Then
                                        lDBText.SetPropertiesFrom(lAttRef)
                                    Else
                                        lDBText.SetPropertiesFrom(BlRef)
                                    End If
                                    lDBText.HorizontalMode = lAttRef.HorizontalMode
                                    lDBText.VerticalMode = lAttRef.VerticalMode
                                    ' Left-baseline text is placed by Position alone. Every other
                                    ' justification also needs AlignmentPoint, which is set first
                                    ' and then Position.
                                    If lDBText.VerticalMode = TextVerticalMode.TextBase AndAlso lDBText.HorizontalMode = TextHorizontalMode.TextLeft Then
                                        lDBText.Position = lAttRef.Position
                                    Else
                                        lDBText.AlignmentPoint = lAttRef.AlignmentPoint
                                        lDBText.Position = lAttRef.Position
                                    End If

                                    lDBText.Height = lAttRef.Height
                                    lDBText.LineWeight = lAttRef.LineWeight

                                    lDBText.Normal = lAttRef.Normal
                                    lDBText.Oblique = lAttRef.Oblique
                                    lDBText.Rotation = lAttRef.Rotation
                                    lDBText.TextString = lAttRef.TextString
                                    ' Text style assignment is delegated to AcadVersionSpecific.
                                    AcadVersionSpecific.setTextStyle(lAttRef, lDBText)
                                    lDBText.WidthFactor = lAttRef.WidthFactor
                                    lDBText.IsMirroredInX = lAttRef.IsMirroredInX
                                    lDBText.IsMirroredInY = lAttRef.IsMirroredInY
                                    btr.AppendEntity(lDBText)
                                    lTransAct.AddNewlyCreatedDBObject(lDBText, True)
                                    retCol.Add(lDBText)
                                End If
                                lAttDef.Dispose()
                            Else
                                ' Entities on layer "0" inherit the insert's properties.
                                ' ColorIndex 0 is ByBlock, so such an entity takes the insert's
                                ' color too. An explicit color is saved and restored, e.g. a red
                                ' line on layer 0 ends up on the insert's layer but stays red.
                                If CType(lEnt, Entity).Layer = "0" Then
                                    If CType(lEnt, Entity).ColorIndex = 0 Then
                                        CType(lEnt, Entity).SetPropertiesFrom(BlRef)
                                    Else
                                        Dim c As Color = CType(lEnt, Entity).Color
                                        CType(lEnt, Entity).SetPropertiesFrom(BlRef)
                                        CType(lEnt, Entity).Color = c
                                    End If
                                End If
                                btr.AppendEntity(lEnt)
                                lTransAct.AddNewlyCreatedDBObject(lEnt, True)
                                retCol.Add(lEnt)
                            End If
                        Next
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Unknown Error while Block-Explode", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    ' On failure with a transaction owned by this call, the transaction is aborted
                    ' and set to Nothing. That skips the commit below, and nothing from this call
                    ' stays in the drawing. With a caller transaction, entities already appended
                    ' remain and stay in retCol.
                    If TrAct Is Nothing AndAlso lTransAct IsNot Nothing Then
                        lTransAct.Abort()
                        lTransAct.Dispose()
                        lTransAct = Nothing
                        retCol.Clear()
                    End If
                End Try
                If TrAct Is Nothing AndAlso lTransAct IsNot Nothing Then
                    lTransAct.Commit()
                    lTransAct.Dispose()
                    lTransAct = Nothing
                End If
            End If

            Return retCol
        End Function

        Public Shared Function BlockRefExplode2(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef BlRef As BlockReference) As DBObjectCollection
            Dim retCol As New DBObjectCollection
            ' Requires a caller transaction. Any missing argument only logs a message and returns
            ' an empty collection.
            If AcadDocDB IsNot Nothing AndAlso BlRef IsNot Nothing AndAlso TrAct IsNot Nothing Then
                Try
                    Dim ObjColForExplode As New DBObjectCollection
                    BlRef.Explode(ObjColForExplode)

                    ' Maps tag to attribute reference. Tags already mapped are reported and
                    ' skipped, so the first reference with a given tag wins.
                    Dim attRefSortedDict As New SortedDictionary(Of String, AttributeReference)
                    If BlRef.AttributeCollection IsNot Nothing Then
                        For Each attRefId As ObjectId In BlRef.AttributeCollection
                            If attRefId.IsValid AndAlso Not attRefId.IsErased Then
                                Dim attRef As AttributeReference = TrAct.GetObject(attRefId, OpenMode.ForRead)
                                If attRefSortedDict.ContainsKey(attRef.Tag) Then
                                    TORTERIOAcConn.AcSendMessage("Block-insertion contains multiple attributes with same name (Block-Handle: " & "&h" & Hex(BlRef.Handle.Value) & ")", True, False, True)
                                Else
                                    attRefSortedDict.Add(attRef.Tag, attRef)
                                End If
                            End If
                        Next
                    End If
                    ' Each exploded item is cast to Entity. Non-attribute entities are passed
                    ' through unchanged, without the layer-0 property handling of BlockRefExplode.
                    For Each ent As Entity In ObjColForExplode
                        Dim attDef As AttributeDefinition = TryCast(ent, AttributeDefinition)
                        If attDef IsNot Nothing Then
                            Dim attRef As AttributeReference = Nothing
                            ' Removing the tag marks the reference as handled. What is left in the
                            ' map afterwards is references that have no definition in the exploded
                            ' content.
                            If attRefSortedDict.ContainsKey(attDef.Tag) Then
                                attRefSortedDict.Remove(attDef.Tag)
                            End If
                            ' The reference is looked up again by tag through BlockRefGetAttRef,
                            ' rather than taken from the map. Invisible references are not
                            ' filtered here.
                            attRef = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, attDef.Tag, OpenMode.ForRead)
                            If attRef IsNot Nothing Then
                                Dim static_entity As Entity = convertAttRefToText(TrAct, BlRef, attRef)
                                If static_entity IsNot Nothing Then retCol.Add(static_entity)
                            End If
                            attDef.Dispose()
                        Else
                            retCol.Add(ent)
                        End If
                    Next
                    ' Leftover references, such as attributes present only on the insert, are
                    ' converted as well, in ascending tag order.
                    If attRefSortedDict IsNot Nothing AndAlso attRefSortedDict.Count > 0 Then
                        For Each attRef As AttributeReference In attRefSortedDict.Values
                            Dim static_entity As Entity = convertAttRefToText(TrAct, BlRef, attRef)
                            If static_entity IsNot Nothing Then retCol.Add(static_entity)
                        Next
                    End If
                    ' Appending waits until every conversion has succeeded. An exception before
                    ' this point leaves nothing added to the drawing, although retCol may still
                    ' hold the unadded entities.
                    If retCol IsNot Nothing AndAlso retCol.Count > 0 Then
                        Dim MSBTR As BlockTableRecord = TrAct.GetObject(BlRef.OwnerId, OpenMode.ForWrite, True, True)
                        For Each Ent As Entity In retCol
                            MSBTR.AppendEntity(Ent)
                            TrAct.AddNewlyCreatedDBObject(Ent, True)
                        Next
                    End If
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("Unknown Error while Block-Explode", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            Else
                TORTERIOMessaging.MessageAdd2("Error while Block-Explode: not all parameters defined", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            Return retCol
        End Function

        ''' <summary>
        ''' Builds a database-independent text entity that looks like the attribute reference.
        ''' Multiline attributes become a clone of their MText. Single-line ones become a DBText
        ''' with the reference's display properties copied over.
        ''' </summary>
        Private Shared Function convertAttRefToText(ByRef TrAct As Transaction, ByRef SourceBlkRef As BlockReference, ByRef AttRef As AttributeReference) As Entity
            Dim static_entity As Entity = Nothing
            If AttRef.IsMTextAttribute Then
                static_entity = AttRef.MTextAttribute.Clone()
            Else
                Dim new_text As New DBText
                new_text.TextString = AttRef.TextString

                ' Database defaults are applied first so that the explicit copies below override
                ' them.
                new_text.SetDatabaseDefaults(AttRef.Database)
                new_text.Thickness = AttRef.Thickness
                new_text.LayerId = AttRef.LayerId

                new_text.Color = AttRef.Color
                new_text.LinetypeId = AttRef.LinetypeId
                new_text.LineWeight = AttRef.LineWeight
                new_text.Transparency = AttRef.Transparency

                new_text.Height = AttRef.Height
                new_text.Rotation = AttRef.Rotation
                new_text.Oblique = AttRef.Oblique
                new_text.TextStyleId = AttRef.TextStyleId
                new_text.IsMirroredInX = AttRef.IsMirroredInX
                new_text.IsMirroredInY = AttRef.IsMirroredInY
                new_text.HorizontalMode = AttRef.HorizontalMode
                new_text.VerticalMode = AttRef.VerticalMode
                ' Placement uses getTextPositionPoint and setPositionPoint rather than a direct
                ' copy of Position.
                Dim pntPosition As Point3d = getTextPositionPoint(AttRef)
                setPositionPoint(new_text, pntPosition)
                ' Aligned and fitted text also needs its second point.
                If new_text.HorizontalMode = TextHorizontalMode.TextAlign OrElse new_text.HorizontalMode = TextHorizontalMode.TextFit Then new_text.AlignmentPoint = AttRef.AlignmentPoint

                new_text.Normal = AttRef.Normal
                new_text.WidthFactor = AttRef.WidthFactor

                static_entity = new_text
            End If

            ' Properties set to ByBlock are resolved to the source insert's values, because the
            ' text no longer sits inside a block it could follow. Color index 0 is ByBlock. The
            ' linetype name is compared case-insensitively.
            If AttRef.ColorIndex = 0 Then static_entity.Color = SourceBlkRef.Color
            If AttRef.Linetype.ToUpper = "BYBLOCK" Then static_entity.LinetypeId = SourceBlkRef.LinetypeId

            If AttRef.LineWeight = LineWeight.ByBlock Then static_entity.LineWeight = SourceBlkRef.LineWeight
            Return static_entity
        End Function

        ''' <summary>
        ''' scale the blockreference by the new scale-factor (all 3 scale-factors) and all attributes within the insert
        ''' </summary>
        Public Shared Function BlockRefScale(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, NewScaleFactor As Double) As Boolean
            Dim bRetVal As Boolean = False
            ' A zero or negative factor, or a missing argument, returns False with no change. An
            ' unchanged scale returns True without touching anything.
            If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing AndAlso NewScaleFactor > 0 Then
                ' Only the X factor is read as the current scale, which assumes the insert was
                ' uniformly scaled.
                Dim CurrScale As Double = BlRef.ScaleFactors.X
                Dim NewScale3d As New Scale3d(NewScaleFactor, NewScaleFactor, NewScaleFactor)
                If Not CurrScale = NewScale3d.X Then
                    ' Open the block reference for write if it isn't
                    If Not BlRef.IsWriteEnabled Then BlRef = TrAct.GetObject(BlRef.ObjectId, OpenMode.ForWrite)
                    BlRef.ScaleFactors = NewScale3d
                    ' Check for attributes on the block (e.g. AREAGLII)
                    If BlRef.AttributeCollection IsNot Nothing AndAlso
                       BlRef.AttributeCollection.Count > 0 Then
                        Dim AttScaleMatrix As Matrix3d
                        ' Attributes are scaled by the ratio of new to old scale about the
                        ' insertion point. For example, going from 2 to 4 gives a factor of 2, so
                        ' an attribute 3 units from the insertion point ends up 6 units away.
                        AttScaleMatrix = Matrix3d.Scaling(NewScaleFactor / CurrScale, BlRef.Position)
                        For Each attributeId As ObjectId In BlRef.AttributeCollection
                            Dim attRef As Entity =
                                TrAct.GetObject(attributeId, OpenMode.ForWrite)
                            attRef.TransformBy(AttScaleMatrix)
                        Next
                    End If
                End If
                bRetVal = True
            End If
            Return bRetVal
        End Function

        ''' <summary>
        ''' change the scale attributes of the blockreference (by COM), the attributes of the block are not adapted
        ''' </summary>
        Public Shared Function BlockRefScaleCOM(ByRef BlRef As BlockReference, NewScaleFactor As Scale3d) As Boolean
            Dim bRetVal As Boolean = False
            Try
                ' Works through the COM object of the insert, so no transaction is used.
                Dim AcadBlkRef As Autodesk.AutoCAD.Interop.Common.AcadBlockReference = BlRef.AcadObject
                AcadBlkRef.XScaleFactor = NewScaleFactor.X
                AcadBlkRef.YScaleFactor = NewScaleFactor.Y
                AcadBlkRef.ZScaleFactor = NewScaleFactor.Z
                bRetVal = True
            Catch ex As Exception

            End Try
            Return bRetVal
        End Function
        ''' <summary>
        ''' Expects BlRef to be already open for write, since it is not upgraded here. Returns False
        ''' only when an argument is Nothing.
        ''' </summary>
        Public Shared Function BlockRefMove(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, NewInsPnt As Point3d) As Boolean
            Dim bRetVal As Boolean = False
            If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
                Dim OldInsPnt As Point3d = BlRef.Position
                ' Delta from the old to the new insertion point, e.g. moving from (10,0,0) to
                ' (15,5,0) gives (5,5,0).
                Dim MoveVector3d As New Vector3d(NewInsPnt.X - OldInsPnt.X, NewInsPnt.Y - OldInsPnt.Y, NewInsPnt.Z - OldInsPnt.Z)
                BlRef.Position = NewInsPnt
                ' Assigning Position moves only the insertion point, so each attribute reference
                ' is displaced by the same vector to keep its offset.
                If BlRef.AttributeCollection IsNot Nothing AndAlso
                   BlRef.AttributeCollection.Count > 0 Then
                    Dim MoveMatrix As Matrix3d
                    MoveMatrix = Matrix3d.Displacement(MoveVector3d)
                    For Each attributeId As ObjectId In BlRef.AttributeCollection
                        Dim attRef As Entity =
                            TrAct.GetObject(attributeId, OpenMode.ForWrite)
                        attRef.TransformBy(MoveMatrix)
                    Next
                End If
                bRetVal = True
            End If
            Return bRetVal
        End Function

        ''' <summary>
        ''' Same result as BlockRefMove. The only difference is that each attribute is opened as
        ''' AttributeReference rather than as Entity.
        ''' </summary>
        Public Shared Function BlockRefMove_noMatrix(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, NewInsPnt As Point3d) As Boolean
            Dim bRetVal As Boolean = False
            If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
                Dim OldInsPnt As Point3d = BlRef.Position
                Dim MoveVector3d As New Vector3d(NewInsPnt.X - OldInsPnt.X, NewInsPnt.Y - OldInsPnt.Y, NewInsPnt.Z - OldInsPnt.Z)
                BlRef.Position = NewInsPnt
                If BlRef.AttributeCollection IsNot Nothing AndAlso
                   BlRef.AttributeCollection.Count > 0 Then
                    Dim MoveMatrix As Matrix3d
                    MoveMatrix = Matrix3d.Displacement(MoveVector3d)
                    For Each attributeId As ObjectId In BlRef.AttributeCollection
                        Dim attRef As AttributeReference =
                                TrAct.GetObject(attributeId, OpenMode.ForWrite)
                        attRef.TransformBy(MoveMatrix)
                    Next
                End If
                bRetVal = True
            End If
            Return bRetVal
        End Function
        ''' <summary>
        ''' NewRotation is an absolute angle in radians. BlRef must already be open for write.
        ''' </summary>
        Public Shared Function BlockRefRotation(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, NewRotation As Double) As Boolean
            Dim bRetVal As Boolean = False
            If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
                Dim CurrRot As Double = BlRef.Rotation
                BlRef.Rotation = NewRotation
                If BlRef.AttributeCollection IsNot Nothing AndAlso
                BlRef.AttributeCollection.Count > 0 Then
                    Dim rotMatrix As Matrix3d
                    ' Attributes are rotated by the angle difference about the insert's Z axis
                    ' through its insertion point. For example, going from 0.5 to 1.5 rotates each
                    ' attribute by 1.0 radian around Position.
                    rotMatrix = Matrix3d.Rotation(NewRotation - CurrRot, New Vector3d(0, 0, 1), BlRef.Position)
                    For Each attributeId As ObjectId In BlRef.AttributeCollection
                        Dim attRef As Entity =
                            TrAct.GetObject(attributeId, OpenMode.ForWrite)
                        attRef.TransformBy(rotMatrix)
                    Next
                End If
                bRetVal = True
            End If
            Return bRetVal
        End Function
    End Class
End Namespace
