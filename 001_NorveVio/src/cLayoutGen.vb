' Defines interactive drawing-editor commands that edit block references and their attributes. The
' edits are: swapping two attributes' positions, swapping a fixed pair of tagged attributes inside
' a block, dragging an attribute, scaling a block from two points, moving a block's insertion
' point, and copying text into an attribute. Every command first checks the registration property,
' then loops: it starts a transaction, prompts for picks through the private selection helpers,
' edits the opened objects and commits, until a pick fails or is cancelled. The selection helpers
' open entities ForWrite inside the caller's transaction, so edits persist only when the caller
' commits. AttMove shares the dragged attribute and the two cursor fields with the jig overrides,
' and it must set them before calling Editor.Drag.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.RegUpdate.Registration
Imports TORTERIO.SolnoRel

''' <summary>
''' Inherits DrawJig so AttMove can pass this instance to Editor.Drag, which then calls Sampler and
''' WorldDraw repeatedly while the user moves the cursor.
''' </summary>
Public Class cLayoutGen
    Inherits DrawJig

    ''' <summary>
    ''' Queries the registration helper with the executing assembly file's last write time,
    ''' formatted as eight digits year-month-day, and caches the answer in m_IsRegisterd.
    ''' </summary>
    Private ReadOnly Property IsRegisterd As Boolean
        Get
            ' Only a cached False triggers a query, so a True result is never re-checked, and a
            ' failed check is repeated on every later access.
            If m_IsRegisterd = False Then
                Dim fi As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
                m_IsRegisterd = Registration.TORTERIO_isregistered("NorveVio", "30", "5", fi.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)
            End If
            Return m_IsRegisterd
        End Get
    End Property

    ''' <summary>
    ''' Last cursor point handled by the jig. AttMove seeds it with the attribute's position, so the
    ''' first displacement is measured from the attribute itself.
    ''' </summary>
    Private m_PreviousCursorPosition As Point3d
    ''' <summary>
    ''' Cursor point from the latest Sampler call. It is compared with the previous point to decide
    ''' whether anything needs to move.
    ''' </summary>
    Private m_CurrentCursorPosition As Point3d
    ''' <summary>
    ''' Attribute being dragged. It is non-null only while AttMove's Editor.Drag call runs;
    ''' otherwise Sampler and WorldDraw leave everything untouched.
    ''' </summary>
    Private m_Att2Drag As AttributeReference
    Private m_IsRegisterd As Boolean = False

    ''' <summary>
    ''' Reading the property runs the registration check when the object is created, so the cached
    ''' result is ready before the first command body tests it.
    ''' </summary>
    Public Sub New()

        Dim dummy As Boolean = Me.IsRegisterd
    End Sub

    ''' <summary>
    ''' Repeatedly asks for two attributes and swaps their insertion and alignment points. The loop
    ''' ends as soon as either pick is not an attribute reference.
    ''' </summary>
    <CommandMethod("AttPosChange", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub AttPosChange()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                ' Each pass gets its own transaction, so every completed swap is committed on its
                ' own, and the pass that ends the loop is disposed without touching earlier swaps.
                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    ' Both picks are opened ForWrite in the same transaction. Picking the same
                    ' attribute twice swaps it with itself and leaves it unchanged.
                    Dim att1 As AttributeReference = GetAttribut(ta:=ta, doc:=doc)
                    Dim att2 As AttributeReference = GetAttribut(ta:=ta, doc:=doc)

                    If att1 IsNot Nothing AndAlso att2 IsNot Nothing Then

                        ' Temporary copy for the swap. Alignment points are swapped too, so
                        ' justified attributes actually change places.
                        Dim dummy As Point3d = att1.Position

                        att1.Position = att2.Position
                        att2.Position = dummy

                        Dim dummy2 As Point3d = att1.AlignmentPoint
                        att1.AlignmentPoint = att2.AlignmentPoint
                        att2.AlignmentPoint = dummy2
                        ' Commit makes the swap permanent before the next pass starts a fresh
                        ' transaction.
                        ta.Commit()
                        ta.Dispose()
                    Else
                        ta.Dispose()
                        cont = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                ' Shows a German error message, three blank lines, then the exception text. The
                ' Finally block still runs afterwards.
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                m_Att2Drag = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks for a block reference, swaps the positions and alignment points of its attributes
    ''' tagged ZU_RAUM_ID_AUSSEN and ZU_RAUM_ID_INNEN, and marks the block's insertion point with a
    ''' small circle. It repeats until the pick is not a block or the block has no attributes.
    ''' </summary>
    <CommandMethod("Zu_Raum_Change", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub Zu_Raum_Change()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    Dim block As BlockReference = GetBlock(ta:=ta, doc:=doc)

                    ' The Count check excludes only blocks with no attributes at all. A block that
                    ' has attributes but lacks one of the two tags is not filtered here.
                    If block IsNot Nothing AndAlso block.AttributeCollection.Count > 0 Then

                        Dim Raum_ID_Aussen As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(ta, block.AttributeCollection, "ZU_RAUM_ID_AUSSEN", OpenMode.ForWrite)
                        Dim Raum_ID_Innen As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(ta, block.AttributeCollection, "ZU_RAUM_ID_INNEN", OpenMode.ForWrite)
                        ' The layer ObjectId returned by the helper is assigned to the marker
                        ' circle below, keeping the markers on their own layer.
                        Dim objid As ObjectId = TORTERIOAcTools.createLayer(ta, doc.Database, "__TORTERIO_ZU_RAUM_CHANGE", 3, -1, 0.0, "", True, True, 0)

                        Dim dummy As Point3d = Raum_ID_Aussen.Position

                        Raum_ID_Aussen.Position = Raum_ID_Innen.Position
                        Raum_ID_Innen.Position = dummy

                        Dim dummy2 As Point3d = Raum_ID_Aussen.AlignmentPoint
                        Raum_ID_Aussen.AlignmentPoint = Raum_ID_Innen.AlignmentPoint
                        Raum_ID_Innen.AlignmentPoint = dummy2

                        ' The circle is centred on the block's insertion point, lies in the XY
                        ' plane (normal along Z) and has radius 0.5 drawing units. It is always
                        ' appended to model space.
                        Dim cir As New Circle(block.Position, New Vector3d(0, 0, 1), 0.5)
                        Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite)

                        cir.LayerId = objid

                        ms.AppendEntity(cir)
                        ' Registering the new circle with the transaction is needed for it to be
                        ' committed together with the attribute swap.
                        ta.AddNewlyCreatedDBObject(cir, True)

                        ta.Commit()
                        ta.Dispose()
                    Else
                        ta.Dispose()
                        cont = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                m_Att2Drag = Nothing
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Asks for an attribute and lets the user drag it with this jig. Each confirmed drag is
    ''' committed, and a cancelled drag or a failed pick ends the command.
    ''' </summary>
    <CommandMethod("AttMove", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub AttMove()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    m_Att2Drag = GetAttribut(ta:=ta, doc:=doc)

                    If m_Att2Drag IsNot Nothing Then
                        ' Seeding the previous point with the attribute's position makes the
                        ' attribute land exactly on the cursor. For example, with the attribute at
                        ' (10,5,0) and the cursor at (12,8,0), Sampler moves it by (2,3,0).
                        m_PreviousCursorPosition = m_Att2Drag.Position
                        ' Reset to the origin. The first Sampler call overwrites it before it is
                        ' used.
                        m_CurrentCursorPosition = New Point3d

                        ' Drag calls Sampler and WorldDraw until the user clicks or cancels. The
                        ' attribute is transformed in place during the drag, so Commit keeps the
                        ' last sampled position and Dispose without Commit discards the movement.
                        Dim dragStatus As PromptStatus = Core.Application.DocumentManager.MdiActiveDocument.Editor.Drag(Me).Status
                        ' Cleared right after the drag so that no later jig callback can move or
                        ' draw this attribute.
                        m_Att2Drag = Nothing

                        If dragStatus = PromptStatus.OK Then
                            ta.Commit()
                            ta.Dispose()
                        Else
                            ta.Dispose()
                            cont = False
                        End If
                    Else
                        ta.Dispose()
                        cont = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                m_Att2Drag = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks for a block, a start point and an end point, then scales the block per axis by the
    ''' ratio of the end point's offset from the insertion point to the start point's offset.
    ''' Repeats until a pick or prompt fails.
    ''' </summary>
    <CommandMethod("BlkScale", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub BlkScale()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Dim block As BlockReference = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    block = GetBlock(ta:=ta, doc:=doc)

                    If block IsNot Nothing Then
                        ' This overload returns the raw prompt result, so both Nothing and a
                        ' non-OK status have to be checked.
                        Dim ptRes1 As PromptPointResult = GetPoint(doc, ta, New PromptPointOptions("Geben Sie den Startpunkg an."))
                        If ptRes1 IsNot Nothing AndAlso ptRes1.Status = PromptStatus.OK Then
                            Dim pt1 As Point3d = ptRes1.Value

                            Dim option2 As PromptPointOptions = New PromptPointOptions("Geben Sie den Endpunkt an.")
                            ' The dashed rubber-band line runs from the start point to the cursor
                            ' while the end point is being picked.
                            option2.UseDashedLine = True
                            option2.UseBasePoint = True
                            option2.BasePoint = pt1
                            Dim ptRes2 As PromptPointResult = GetPoint(doc, ta, option2)

                            If ptRes2 IsNot Nothing AndAlso ptRes2.Status = PromptStatus.OK Then
                                Dim pt2 As Point3d = ptRes2.Value

                                Dim DiffBlkPt1x As Double = block.Position.X - pt1.X
                                Dim DiffBlkPt1y As Double = block.Position.Y - pt1.Y
                                Dim DiffBlkPt1z As Double = block.Position.Z - pt1.Z

                                Dim DiffBlkPt2x As Double = block.Position.X - pt2.X
                                Dim DiffBlkPt2y As Double = block.Position.Y - pt2.Y
                                Dim DiffBlkPt2z As Double = block.Position.Z - pt2.Z

                                ' Example: block at (0,0,0), start (2,4,0), end (4,2,0) gives
                                ' offsets (-2,-4,0) and (-4,-2,0), so the ratios are 2, 0.5 and
                                ' 0/0. GetClearDouble turns that NaN into 1. A start point on the
                                ' block's coordinate (division by zero) or an end point on it
                                ' (ratio zero) also gives 1 for that axis.
                                Dim ScaleX As Double = GetClearDouble(doub:=DiffBlkPt2x / DiffBlkPt1x)
                                Dim ScaleY As Double = GetClearDouble(doub:=DiffBlkPt2y / DiffBlkPt1y)
                                Dim ScaleZ As Double = GetClearDouble(doub:=DiffBlkPt2z / DiffBlkPt1z)

                                ' The ratio multiplies the existing factor, so scaling is
                                ' relative. A NaN, infinite or zero product keeps the block's
                                ' current factor for that axis.
                                ScaleX = GetClearDouble(doub:=ScaleX * block.ScaleFactors.X, defaultValue:=block.ScaleFactors.X)
                                ScaleY = GetClearDouble(doub:=ScaleY * block.ScaleFactors.Y, defaultValue:=block.ScaleFactors.Y)
                                ScaleZ = GetClearDouble(doub:=ScaleZ * block.ScaleFactors.Z, defaultValue:=block.ScaleFactors.Z)

                                block.ScaleFactors = New Scale3d(ScaleX, ScaleY, ScaleZ)

                                ta.Commit()
                                ta.Dispose()
                                ' Cleared so the next pass works only on a newly picked block.
                                block = Nothing
                            Else
                                ta.Dispose()
                                cont = False
                            End If
                        Else
                            ta.Dispose()
                            cont = False
                        End If
                    Else
                        ta.Dispose()
                        cont = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                MsgBox("Es ist ein Fehler beim Skalieren des Blockes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                block = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks for a block and a new point, then sets the block reference's insertion point to that
    ''' point. A dashed line from the current insertion point guides the pick. Repeats until a pick
    ''' fails.
    ''' </summary>
    <CommandMethod("BlkBaseMove", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub BlkBaseMove()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Dim block As BlockReference = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    block = GetBlock(ta:=ta, doc:=doc)

                    If block IsNot Nothing Then

                        Dim option1 As PromptPointOptions = New PromptPointOptions("Geben Sie den den neuen Basispunkt an.")
                        option1.UseDashedLine = True
                        option1.UseBasePoint = True
                        option1.BasePoint = block.Position
                        Dim ptRes1 As PromptPointResult = GetPoint(doc, ta, option1)

                        If ptRes1 IsNot Nothing AndAlso ptRes1.Status = PromptStatus.OK Then
                            Dim pt1 As Point3d = ptRes1.Value

                            ' Only the reference's Position changes; the block definition is not
                            ' edited.
                            block.Position = pt1

                            ta.Commit()
                            ta.Dispose()
                            block = Nothing
                        Else
                            ta.Dispose()
                            cont = False
                        End If
                    Else
                        ta.Dispose()
                        cont = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                MsgBox("Es ist ein Fehler beim Verschieben des Blockbasispunktes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                block = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies text from a picked text-like object into a picked attribute reference, repeating
    ''' until a pick fails or has the wrong type.
    ''' </summary>
    <CommandMethod("TXT2Att", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub TXT2Att()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doclock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Dim block As BlockReference = Nothing

            Try
                Dim cont As Boolean = True

                doc = Core.Application.DocumentManager.MdiActiveDocument

                While cont

                    ta = doc.Database.TransactionManager.StartTransaction

                    ' A nested pick lets the source be text inside a block as well as a top-level
                    ' object.
                    Dim sourceTextobj As PromptEntityResult = doc.Editor.GetNestedEntity("Quellobjekt wählen")
                    If sourceTextobj.Status = PromptStatus.OK Then

                        Dim textobj As Entity = ta.GetObject(sourceTextobj.ObjectId, OpenMode.ForRead)

                        ' DBText, MText and attribute definitions are accepted as sources; any
                        ' other type ends the loop.
                        If TypeOf textobj Is DBText OrElse TypeOf textobj Is MText OrElse TypeOf textobj Is AttributeDefinition Then

                            Dim destAttRef As PromptNestedEntityResult = doc.Editor.GetNestedEntity("Zielattribut wählen")
                            If destAttRef.Status = PromptStatus.OK Then
                                ' The target is opened ForWrite before its type is checked, so the
                                ' assignment below needs no upgrade of the open mode.
                                Dim destentity As Entity = ta.GetObject(destAttRef.ObjectId, OpenMode.ForWrite)
                                If TypeOf destentity Is AttributeReference Then
                                    Dim attRef As AttributeReference = destentity

                                    If TypeOf textobj Is AttributeDefinition Then
                                        ' For an attribute definition the tag is copied, not its
                                        ' default value.
                                        attRef.TextString = DirectCast(textobj, AttributeDefinition).Tag
                                    ElseIf TypeOf textobj Is DBText Then
                                        attRef.TextString = DirectCast(textobj, DBText).TextString
                                    ElseIf TypeOf textobj Is MText Then
                                        ' MText.Text gives the content without the formatting
                                        ' codes that Contents would include.
                                        attRef.TextString = DirectCast(textobj, MText).Text
                                    End If
                                Else
                                    cont = False
                                End If
                            End If
                        Else
                            cont = False
                        End If
                    Else
                        cont = False
                    End If

                    ' The loop ends only on paths that made no edit, so committing only while cont
                    ' is True loses no change.
                    If cont Then
                        ta.Commit()
                        ta.Dispose()
                    Else
                        ta.Dispose()
                    End If

                End While

            Catch ex As Exception
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                MsgBox("Es ist ein Fehler beim kopieren des Textes aufgetreten." + vbNewLine + vbNewLine + vbNewLine & ex.Message)
            Finally
                If ta IsNot Nothing Then ta.Dispose()
                If doclock IsNot Nothing Then doclock.Dispose()
                block = Nothing
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Returns the picked entity if it is a block reference, otherwise Nothing. Nothing is also
    ''' returned for a cancelled pick or any exception, and callers treat it as the signal to stop.
    ''' </summary>
    Private Function GetBlock(ByVal ta As Transaction, ByVal doc As Document) As BlockReference

        Dim block As BlockReference = Nothing

        Try
            Dim selEnt As Entity = SelectElement(doc, ta, "Wählen Sie einen Block aus.")

            If selEnt IsNot Nothing Then
                If TypeOf selEnt Is BlockReference Then
                    block = selEnt
                End If
            End If
        Catch ex As Exception
        End Try

        Return block
    End Function

    ''' <summary>
    ''' Uses the nested pick because an attribute reference sits inside a block reference; a plain
    ''' pick would return the block. Returns Nothing for anything that is not an attribute
    ''' reference.
    ''' </summary>
    Private Function GetAttribut(ByVal ta As Transaction, ByVal doc As Document) As AttributeReference

        Dim attr As AttributeReference = Nothing

        Try
            Dim selEnt As Entity = SelectDetailElement(doc, ta, "Wählen Sie ein Attribut aus.")

            If selEnt IsNot Nothing Then
                If TypeOf selEnt Is AttributeReference Then
                    attr = selEnt
                End If
            End If
        Catch ex As Exception
        End Try

        Return attr
    End Function

    ''' <summary>
    ''' Returns the picked point. If the prompt is not OK, or doc or ta is Nothing, it returns the
    ''' default Point3d (the origin), which cannot be told apart from a real pick at the origin.
    ''' </summary>
    Private Function GetPoint(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie einen Punkt aus.") As Autodesk.AutoCAD.Geometry.Point3d
        Dim pnt As Autodesk.AutoCAD.Geometry.Point3d
        Dim ptRes As PromptPointResult

        Try
            If doc IsNot Nothing And ta IsNot Nothing Then

                ' Gives the drawing view the input focus before prompting. PostCommandPrompt
                ' afterwards redisplays the command prompt.
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()

                ptRes = doc.Editor.GetPoint(message)

                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()

                If ptRes IsNot Nothing Then
                    If ptRes.Status = PromptStatus.OK Then
                        pnt = ptRes.Value
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return pnt
    End Function

    ''' <summary>
    ''' Returns the editor's result unchanged, including cancelled or failed statuses. Nothing is
    ''' returned only when doc or ta is Nothing or the prompt throws.
    ''' </summary>
    Private Function GetPoint(ByVal doc As Document, ByVal ta As Transaction, ByVal options As PromptPointOptions) As PromptPointResult

        Try
            If doc IsNot Nothing And ta IsNot Nothing Then

                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()

                Dim ptRes As PromptPointResult = doc.Editor.GetPoint(options)

                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()

                Return ptRes
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A cancelled pick yields the null ObjectId, which equals New ObjectId, so no object is
    ''' opened. Entities are opened ForWrite so callers can edit them directly in their transaction.
    ''' </summary>
    Private Function SelectElement(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie ein Element aus.") As Entity
        Dim ent As Entity = Nothing

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()

                Dim selId As PromptEntityResult = doc.Editor.GetEntity(message)

                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()

                If selId.ObjectId <> New ObjectId Then
                    ent = ta.GetObject(selId.ObjectId, OpenMode.ForWrite)
                End If
            End If

        Catch ex As Exception
        End Try

        Return ent
    End Function

    ''' <summary>
    ''' Same as SelectElement, but GetNestedEntity returns the innermost picked entity, such as an
    ''' attribute reference or an entity inside a block, instead of the top-level block reference.
    ''' </summary>
    Private Function SelectDetailElement(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie ein Element aus.") As Entity
        Dim ent As Entity = Nothing

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()

                Dim selId As PromptNestedEntityResult = doc.Editor.GetNestedEntity(message)

                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()

                If selId.ObjectId <> New ObjectId Then
                    ent = ta.GetObject(selId.ObjectId, OpenMode.ForWrite)
                End If
            End If

        Catch ex As Exception
        End Try

        Return ent
    End Function

    ''' <summary>
    ''' Replaces NaN, positive or negative infinity, and zero with defaultValue. For example, 0/0
    ''' becomes 1 by default, while 2.5 passes through unchanged.
    ''' </summary>
    Private Function GetClearDouble(ByVal doub As Double, Optional ByVal defaultValue As Double = 1) As Double
        Dim retDbl As Double = doub
        If Double.IsNaN(doub) = True Or Double.IsInfinity(doub) = True Or doub = 0 Then
            retDbl = defaultValue
        End If
        Return retDbl
    End Function

#Region "Jig Member"

    ''' <summary>
    ''' Reads the cursor. If it has not moved, it returns NoChange and nothing is redrawn; otherwise
    ''' it moves the dragged attribute by the cursor's step since the previous sample.
    ''' </summary>
    Protected Overrides Function Sampler(ByVal prompts As Autodesk.AutoCAD.EditorInput.JigPrompts) _
            As Autodesk.AutoCAD.EditorInput.SamplerStatus

        Dim PointResult As PromptPointResult = prompts.AcquirePoint()
        m_CurrentCursorPosition = PointResult.Value

        If CursorHasMoved() Then
            ' GetVectorTo points from current to previous, so its negation is the forward step.
            ' For example, previous (10,5,0) and current (12,8,0) give (-2,-3,0), negated to
            ' (2,3,0).
            Dim Displacement As Vector3d = m_CurrentCursorPosition.GetVectorTo(m_PreviousCursorPosition)

            If m_Att2Drag IsNot Nothing Then
                m_Att2Drag.TransformBy(Matrix3d.Displacement(Displacement.Negate))
            End If

            ' Storing the current point makes every sample an increment, so the steps add up to
            ' the total offset from the attribute's starting position.
            m_PreviousCursorPosition = m_CurrentCursorPosition
            Return Autodesk.AutoCAD.EditorInput.SamplerStatus.OK
        Else
            Return Autodesk.AutoCAD.EditorInput.SamplerStatus.NoChange
        End If

    End Function

    ''' <summary>
    ''' Draws the dragged attribute at its current transformed position. Returning True tells the
    ''' editor the drawing is complete.
    ''' </summary>
    Protected Overrides Function WorldDraw(ByVal draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
        If m_Att2Drag IsNot Nothing Then
            draw.Geometry.Draw(m_Att2Drag)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares the two points using Point3d equality; when they are equal, Sampler reports no
    ''' change.
    ''' </summary>
    Private Function CursorHasMoved() As Boolean
        Return Not (m_CurrentCursorPosition = m_PreviousCursorPosition)
    End Function

    ''' <summary>
    ''' Planar distance that ignores Z. For example, (0,0,5) and (3,4,9) are 5 apart.
    ''' </summary>
    Private Function Dist2D(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
        Return Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

#End Region

End Class
