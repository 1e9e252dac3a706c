' Provides interactive AutoCAD drags that preview geometry while the user picks points. moveEnt
' wraps a private EntityJig that moves the real entity step by step as the cursor moves.
' MovRotScaleJig is a DrawJig with three stages: position, then angle, then scale. It draws its
' entities through one combined matrix and changes them only when transformEntities is called
' after a successful Jig. RectangleJig rubber-bands a second corner in UCS coordinates and exposes
' four corner points, which the caller turns into a closed polyline. Two command methods exercise
' the last two jigs and commit their transaction only when the drag ends OK.
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.SolnoRel
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Geometry

Namespace SolnoRel
Public Class TORTERIOAcJig

  'Jig zum Verschieben von Entities
  Public Shared Function moveEnt(ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, _
                                 ByRef AcadDocED As Autodesk.AutoCAD.EditorInput.Editor, _
                                 ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, _
                                 ByVal MoveMessage As String, _
                                 ByRef BasePnt As Autodesk.AutoCAD.Geometry.Point3d, _
                                 ByRef RetPnt As Autodesk.AutoCAD.Geometry.Point3d) As Boolean

    ' Becomes True only when Drag ends with OK. RetPnt is then set to the last sampled point;
    ' otherwise RetPnt is left untouched.
    Dim RetVal As Boolean = False

    ' Without a transaction or entity no drag happens and False is returned; AcadDocED is not
    ' checked.
    If TrAct IsNot Nothing AndAlso Ent IsNot Nothing Then
      Dim pEnt As Autodesk.AutoCAD.DatabaseServices.Entity = Ent
      ' Update transforms the entity itself, so it must be writable; a read-only reference is
      ' replaced by the entity fetched by its ObjectId ForWrite through TrAct.
      If Not pEnt.IsWriteEnabled Then
        pEnt = TORTERIOAcTools.getEntityByObjectID(TrAct, Ent.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
      End If

      ' BasePnt is both the starting point of the preview and the reference from which the first
      ' displacement is measured.
      Dim pJigMove As New EntMoveJig(pEnt, BasePnt, MoveMessage)
      ' The entity is moved in every Update during the drag, so whether its final position is kept
      ' depends on the caller committing or aborting TrAct.
      If AcadDocED.Drag(pJigMove).Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
        RetPnt = pJigMove.CurrentPnt
        RetVal = True
      End If
    End If

    Return RetVal

  End Function

  'Definition Jig
  Private Class EntMoveJig
    Inherits Autodesk.AutoCAD.EditorInput.EntityJig

    Private pMsgTxt As String = "Punkt zeigen: "
    ''' <summary>
    ''' pPreviousPnt is the point the entity has already been moved to, pRunningPnt the latest
    ''' sampled point; Update moves by their difference only.
    ''' </summary>
    Private pPreviousPnt As Autodesk.AutoCAD.Geometry.Point3d
    Private pRunningPnt As Autodesk.AutoCAD.Geometry.Point3d

    Public Sub New(ByRef Ent As Autodesk.AutoCAD.DatabaseServices.Entity, _
                   ByVal BasePnt As Autodesk.AutoCAD.Geometry.Point3d, _
                   ByVal MsgTxt As String)

      MyBase.New(Ent)

      ' Nothing or an empty string keeps the default prompt.
      If MsgTxt IsNot Nothing AndAlso MsgTxt.Length > 0 Then pMsgTxt = MsgTxt
      pPreviousPnt = BasePnt
      pRunningPnt = BasePnt
    End Sub

    Protected Overrides Function Sampler(prompts As Autodesk.AutoCAD.EditorInput.JigPrompts) As Autodesk.AutoCAD.EditorInput.SamplerStatus


      Dim ppr As Autodesk.AutoCAD.EditorInput.PromptPointResult 'AcquirePointResult

      ppr = AcadVersionSpecific.getMoveJigSampled(prompts, (Autodesk.AutoCAD.EditorInput.UserInputControls.Accept3dCoordinates Or
                                                            Autodesk.AutoCAD.EditorInput.UserInputControls.NoNegativeResponseAccepted Or
                                                            Autodesk.AutoCAD.EditorInput.UserInputControls.NoZeroResponseAccepted), pMsgTxt)

      ' Exact Point3d comparison; an unchanged point returns NoChange so Update and redraw are
      ' skipped.
      If pRunningPnt = ppr.Value Then
        Return SamplerStatus.NoChange
      Else
        pRunningPnt = ppr.Value
        Return SamplerStatus.OK
      End If

    End Function

    Protected Overrides Function Update() As Boolean

      Dim retVal As Boolean = True

      Try
        'Ent trotzdem immer transfomieren um billige "Reinigung" zu erreichen
        Dim dispMatrix As Autodesk.AutoCAD.Geometry.Matrix3d = Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(AcadVersionSpecific.TORTERIOGetVectorTo(pPreviousPnt, pRunningPnt))
        Entity.TransformBy(dispMatrix)
        ' Must follow the transform; otherwise every later Update would re-apply the whole offset
        ' from the base point.
        pPreviousPnt = pRunningPnt
      Catch ex As Exception
        ' pPreviousPnt is not advanced on failure, so the next Update applies the full remaining
        ' difference.
        retVal = False
      End Try

      Return retVal

    End Function

    ''' <summary>
    ''' After a successful drag this is the point the entity was moved to.
    ''' </summary>
    Public ReadOnly Property CurrentPnt As Autodesk.AutoCAD.Geometry.Point3d
      Get
        Return pRunningPnt
      End Get
    End Property

  End Class

  <CommandMethod("TestMoveRotationScaleJig")>
  Public Shared Sub TestMoveRotationScaleJig_Method()

    Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = TORTERIO.SolnoRel.TORTERIOAcConn.AcadDocument_Current
    Dim AcEd As Autodesk.AutoCAD.EditorInput.Editor = acDoc.Editor

    ' Selection, base point, one jig over every selected entity; the transaction commits only when
    ' all jig stages complete.
    Try
      'ggf. global
      Dim SelRes As Autodesk.AutoCAD.EditorInput.PromptSelectionResult = AcEd.GetSelection()


      If SelRes.Status = PromptStatus.OK Then


        Dim PntOpt As New Autodesk.AutoCAD.EditorInput.PromptPointOptions("" & vbLf & "Base" & ChrW(160) & "point:")


        Dim PntRes As Autodesk.AutoCAD.EditorInput.PromptPointResult = AcEd.GetPoint(PntOpt)

        If PntRes.Status = PromptStatus.OK Then

          ' Both the rotation and scale stages are enabled.
          Dim myJig As New MovRotScaleJig(PntRes.Value, True, True)


          Dim Trans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction
          For Each oid As ObjectId In SelRes.Value.GetObjectIds()
            ' Opened ForWrite because transformEntities changes these entities after the jig
            ' finishes.
            Dim EntBoundary As Autodesk.AutoCAD.DatabaseServices.Entity = Trans.GetObject(oid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
            myJig.addEntity(EntBoundary)
          Next
          ' The jig only previews. The entities change in transformEntities just before Commit,
          ' and Abort leaves them as they were.
          If myJig.Jig() Then
            myJig.transformEntities()
            Trans.Commit()
          Else
            Trans.Abort()
          End If

        End If
      End If

    Catch ex As Exception
      ' Any exception is printed to the command line instead of propagating to AutoCAD.
      AcEd.WriteMessage(ex.ToString)
    End Try

  End Sub
  <CommandMethod("TestRectangDrawJig")>
  Public Shared Sub TestRectangDrawJig_Method()

    Try
      Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
      Dim OptPnt As New Autodesk.AutoCAD.EditorInput.PromptPointOptions("" & vbLf & "Corner1:")

      Dim PntRes As Autodesk.AutoCAD.EditorInput.PromptPointResult
      PntRes = acDoc.Editor.GetPoint(OptPnt)

      ' Escaping at the first corner ends the command before any transaction is started.
      If PntRes.Status <> PromptStatus.OK Then Exit Sub

      Dim Jig As New RectangleJig(acDoc, PntRes.Value, "Punkt 2: ")
      If acDoc.Editor.Drag(Jig).Status <> PromptStatus.OK Then Exit Sub

      ' Zeichnen als Polylinie
      Using ACtrans As Autodesk.AutoCAD.DatabaseServices.Transaction = acDoc.Database.TransactionManager.StartTransaction

        ' Opens the current space, model or layout, so the polyline lands where the user is
        ' working.
        Dim btr As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = ACtrans.GetObject(acDoc.Database.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

        Dim PL As New Autodesk.AutoCAD.DatabaseServices.Polyline
        PL.SetDatabaseDefaults()
        Dim I As Integer

        ' Corners are in UCS coordinates; only X and Y become vertices, so the polyline is built
        ' in its default plane and placed by the UCS transform below.
        For I = 0 To Jig.RectangPnts.Count - 1
          Dim Pnt As Autodesk.AutoCAD.Geometry.Point3d = Jig.RectangPnts.Item(I)
          Dim Pnt2d As New Autodesk.AutoCAD.Geometry.Point2d(Pnt.X, Pnt.Y)
          ' Bulge 0 gives straight segments; start and end width both come from the drawing's
          ' PLINEWID setting.
          PL.AddVertexAt(I, Pnt2d, 0, acDoc.Database.Plinewid, acDoc.Database.Plinewid)
        Next

        PL.Closed = True
        ' Sampler stored the second corner with the UCS inverse applied, so transforming by UCS
        ' puts the rectangle where the preview showed it.
        PL.TransformBy(Jig.UCS)
        btr.AppendEntity(PL)
        ' The entity is appended to the block first, then registered with the transaction, so it
        ' is saved on Commit.
        ACtrans.AddNewlyCreatedDBObject(PL, True)
        ACtrans.Commit()

      End Using

    Catch ex As Exception
      Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(ex.ToString())
    End Try

  End Sub

  'Jig zum Bewegen Drehen und Skalieren
  Public Class MovRotScaleJig
    Inherits DrawJig
    ''' <summary>
    ''' Stays Nothing until addEntity is called; WorldDraw and transformEntities iterate it, so at
    ''' least one entity must be added before Jig.
    ''' </summary>
    Private pEntities As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = Nothing
    Private pBasePosition As Point3d
    Private pNewPosition As Point3d = Point3d.Origin
    Private pNewRotationRAD As Double = 0
    Private pNewScale As Double = 1
    Private pAskForAngle As Boolean = True
    Private pAskForScale As Boolean = True

    ''' <summary>
    ''' Current stage: 1 position, 2 angle, 3 scale. The value 4 means all stages completed. It is
    ''' only ever increased.
    ''' </summary>
    Private pJigType As Integer = 1
    Private Const pJigTypeMax As Integer = 3

    Private pMsgTextPosition As String = "Punkt zeigen: "
    Private pMsgTextRotation As String = "Drehung: "
    Private pMsgTextScaling As String = "Skalierung: "


    Public Sub New(ByVal basePosition As Point3d, Optional ByVal askForAngle As Boolean = True,
                   Optional ByVal askForScale As Boolean = True)
      ' Converts the picked UCS point to world coordinates. The new position starts equal to it,
      ' so the first preview shows no displacement.
      pBasePosition = basePosition.TransformBy(UCS) ' keep the base position in WorldCS
      pNewPosition = pBasePosition
      pNewRotationRAD = 0
      pNewScale = 1
      pAskForAngle = askForAngle
      pAskForScale = askForScale
    End Sub

    'Property definitions needed for CommandFlowJigs...
    Property BasePosition() As Point3d
      Get
        Return pBasePosition
      End Get
      Set(ByVal val As Point3d)
        pBasePosition = val
      End Set
    End Property

    Property NewPosition() As Point3d
      Get
        Return pNewPosition
      End Get
      Set(ByVal val As Point3d)
        pNewPosition = val
      End Set
    End Property

    Property NewRotationRAD() As Double
      Get
        Return pNewRotationRAD
      End Get
      Set(ByVal val As Double)
        pNewRotationRAD = val
      End Set
    End Property

    Property NewScale() As Double
      Get
        Return pNewScale
      End Get
      Set(ByVal val As Double)
        ' Negative values throw; zero passes the check.
        If val >= 0 Then
          pNewScale = val
        Else
          Throw New Exception("Scaling of <= 0 is not allowed")
        End If
      End Set
    End Property

    ''Gibt das aktuelle Benutzerkoordinatensystem (UCS) zurück
    Public ReadOnly Property UCS() As Autodesk.AutoCAD.Geometry.Matrix3d
      Get
        ' Read anew on each access, so Transformation and the constructor use whatever UCS the
        ' current editor has at that moment.
        Return TORTERIOAcConn.AcadDocEditor_Current.CurrentUserCoordinateSystem
      End Get
    End Property

    ''' <summary>
    ''' Built as S·R·D, so a point is displaced first, then rotated and scaled about the new
    ''' position. Example: base (0,0,0), new (10,0,0), angle 0, scale 2: (1,0,0) moves to (11,0,0),
    ''' then scales to (12,0,0).
    ''' </summary>
    Public ReadOnly Property Transformation() As Matrix3d
      Get
        'Perform the various basic transformations required...
        Dim actualTransformation As Matrix3d = Matrix3d.Scaling(pNewScale, pNewPosition)
        ' The world Z axis transformed by the UCS gives the UCS normal, so rotation happens in the
        ' UCS plane.
        actualTransformation = actualTransformation.PostMultiplyBy(Matrix3d.Rotation(pNewRotationRAD, Vector3d.ZAxis.TransformBy(UCS), pNewPosition))
        actualTransformation = actualTransformation.PostMultiplyBy(Matrix3d.Displacement(pBasePosition.GetVectorTo(pNewPosition)))
        Return actualTransformation
      End Get
    End Property

    Public Sub addEntity(ByVal Ent As Entity)
      If pEntities Is Nothing Then pEntities = New List(Of Entity)
      pEntities.Add(Ent)
    End Sub

    Public Sub transformEntities()
      ' Computed once, so every entity gets the same matrix; all entities must be open for write.
      Dim actualTransformation As Matrix3d = Transformation


      For Each myEnt As Entity In pEntities
        myEnt.TransformBy(actualTransformation)
      Next

    End Sub

    Public Function Jig() As Boolean

      Dim RetVal As Boolean = True

      Try

        Dim pr As PromptResult

        Do
          ' Each Drag runs Sampler and WorldDraw for the current pJigType only.
          pr = TORTERIOAcConn.AcadDocEditor_Current.Drag(Me)

          ' A keyword result changes nothing and repeats the same stage.
          If pr.Status = PromptStatus.Keyword Then

          ElseIf pr.Status <> PromptStatus.Cancel AndAlso pr.Status <> PromptStatus.Error Then
            ' Each Drag call covers one stage (1 position, 2 angle, 3 scale). A completed stage
            ' moves on to the next; Cancel and Error stay at the stage and end the loop.
            pJigType += 1

          End If

        Loop While pr.Status <> PromptStatus.Cancel AndAlso
                                pr.Status <> PromptStatus.Error AndAlso
                                pJigType <= pJigTypeMax

        ' Only a run that passed all three stages reports True; Cancel or Error leaves pJigType at
        ' 3 or lower.
        If pJigType = (pJigTypeMax + 1) Then
          RetVal = True
        Else
          RetVal = False
        End If


      Catch ex As Exception
        ' Any exception during dragging counts as an unfinished jig.
        RetVal = False
      End Try

      Return RetVal

    End Function

    ' Overrides from DrawJig...
    Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
      ' Entities are drawn through a pushed model transform, so the preview moves without
      ' modifying them; Pop restores the stack for later drawing.
      Dim actualTransformation As Matrix3d = Transformation

      Dim myWorldGeom As WorldGeometry = draw.Geometry
      If Not myWorldGeom Is Nothing Then

        myWorldGeom.PushModelTransform(actualTransformation)
        For Each myEnt As Entity In pEntities
          myWorldGeom.Draw(myEnt)
        Next
        myWorldGeom.PopModelTransform()

      End If
      Return True
    End Function

    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus

      Dim RetVal As SamplerStatus = SamplerStatus.OK
      Dim rposd As PromptPointResult
      Select Case pJigType
        Case 1
          Dim jigOpts As JigPromptPointOptions = New JigPromptPointOptions("" & vbLf & pMsgTextPosition)
          ' Input follows dynamic UCS and ortho mode.
          jigOpts.UserInputControls = (UserInputControls.GovernedByUCSDetect Or UserInputControls.GovernedByOrthoMode)

          'Get the point
          rposd = prompts.AcquirePoint(jigOpts)
          ' Returning Cancel ends the current Drag with a Cancel status, which stops the Jig loop.
          If rposd.Status = PromptStatus.Cancel OrElse rposd.Status = PromptStatus.Error Then
            'User aborted...
            RetVal = SamplerStatus.Cancel
          Else
            'See if anything changed...
            'The fuzz factor should be considered here, not just .equals()
            If rposd.Value.Equals(pNewPosition) Then
              ' Exact equality: an identical point skips redraw, while any tiny move redraws.
              RetVal = SamplerStatus.NoChange
            Else
              pNewPosition = rposd.Value
              RetVal = SamplerStatus.OK
            End If

          End If

        Case 2
          ' When rotation is not asked, the stage returns OK without a prompt and the rotation
          ' keeps its current value.
          If pAskForAngle Then
            Dim jigOpts As JigPromptAngleOptions = New JigPromptAngleOptions("" & vbLf & pMsgTextRotation)
            jigOpts.UseBasePoint = True
            ' The angle is measured around the new position, the same point Transformation rotates
            ' about.
            jigOpts.BasePoint = pNewPosition
            jigOpts.UserInputControls = (UserInputControls.GovernedByUCSDetect Or UserInputControls.NullResponseAccepted Or UserInputControls.GovernedByOrthoMode)

            'Get the angle
            Dim ProRd As PromptDoubleResult
            ProRd = prompts.AcquireAngle(jigOpts)
            If ProRd.Status = PromptStatus.Cancel OrElse ProRd.Status = PromptStatus.Error Then
              'User aborted...
              RetVal = SamplerStatus.Cancel
            ElseIf ProRd.Status = PromptStatus.None Then
              'Null response accepted
              pNewRotationRAD = 0
              ' Reporting OK lets the stage complete with zero rotation.
              RetVal = SamplerStatus.OK
            Else
              ' Same angle as before returns NoChange to avoid a redraw.
              If ProRd.Value.Equals(pNewRotationRAD) Then
                RetVal = SamplerStatus.NoChange
              Else
                pNewRotationRAD = ProRd.Value
                RetVal = SamplerStatus.OK
              End If

            End If
          Else
            ' Skipped stage: the scale is left unchanged in this branch's counterpart below as
            ' well.
            RetVal = SamplerStatus.OK
          End If

        Case 3
          'Now ask for scale?
          If pAskForScale Then
            Dim jigOpts As JigPromptDistanceOptions = New JigPromptDistanceOptions("" & vbLf & pMsgTextScaling)
            jigOpts.UseBasePoint = True
            ' The distance from the new position is used directly as the scale factor; picking 2
            ' units away scales by 2 about that point.
            jigOpts.BasePoint = pNewPosition
            jigOpts.UserInputControls = (UserInputControls.GovernedByUCSDetect Or UserInputControls.NullResponseAccepted Or UserInputControls.GovernedByOrthoMode)

            'Get the distance
            Dim ProRd As PromptDoubleResult
            ProRd = prompts.AcquireDistance(jigOpts)
            If ProRd.Status = PromptStatus.Cancel OrElse ProRd.Status = PromptStatus.Error Then
              'User aborted...
              RetVal = SamplerStatus.Cancel
            ElseIf ProRd.Status = PromptStatus.None Then
              'Null response accepted
              pNewScale = 1
              RetVal = SamplerStatus.OK
            Else
              ' Same distance as before returns NoChange.
              If ProRd.Value.Equals(pNewScale) Then
                RetVal = SamplerStatus.NoChange
              Else
                pNewScale = ProRd.Value
                RetVal = SamplerStatus.OK
              End If

            End If
          Else
            RetVal = SamplerStatus.OK
          End If

      End Select

      Return RetVal
    End Function

  End Class

  ''Klasse die ein Rechteckzeichnen mit Jig ermöglicht
  Public Class RectangleJig
    Inherits DrawJig

    ''' <summary>
    ''' pPnt1 is used exactly as the caller passes it; pPnt2 is stored in UCS coordinates by
    ''' Sampler.
    ''' </summary>
    Private pPnt1 As Point3d
    Private pPnt2 As Point3d
    Private pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
    ''' <summary>
    ''' Holds the last Sampler result and stays NoChange until the first sample.
    ''' </summary>
    Private pReturnStatus As SamplerStatus = SamplerStatus.NoChange

    ''' <summary>
    ''' Shared, so a message passed to any constructor replaces the prompt for all later instances.
    ''' </summary>
    Private Shared pMsgStrPnt2 As String = "Punkt 2: "

    Public Sub New(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                   ByRef PntBase As Autodesk.AutoCAD.Geometry.Point3d,
                   ByRef MsgStrPnt2 As String)

      pAcadDoc = AcadDoc
      pPnt1 = PntBase
      ' Nothing, empty or whitespace-only text keeps the current prompt.
      If Not String.IsNullOrWhiteSpace(MsgStrPnt2) Then pMsgStrPnt2 = MsgStrPnt2

    End Sub

    Public Property Pnt1() As Point3d
      Get
        Return pPnt1
      End Get
      Set(ByVal val As Point3d)
        pPnt1 = val
      End Set
    End Property

    Public Property Pnt2() As Point3d
      Get
        Return pPnt2
      End Get
      Set(ByVal val As Point3d)
        pPnt2 = val
      End Set
    End Property

    Public ReadOnly Property ReturnStatus As SamplerStatus
      Get
        Return pReturnStatus
      End Get
    End Property

    ''Gibt das aktuelle Benutzerkoordinatensystem (UCS) zurück
    Public ReadOnly Property UCS() As Autodesk.AutoCAD.Geometry.Matrix3d
      Get
        Return pAcadDoc.Editor.CurrentUserCoordinateSystem
      End Get
    End Property

    Public ReadOnly Property RectangPnts() As Point3dCollection
      Get
        ' Corners in loop order: pPnt1 (0,0) and pPnt2 (4,3) give (0,0), (0,3), (4,3), (4,0). The
        ' two mixed corners get Z 0.
        Return New Point3dCollection(New Point3d() {pPnt1, New Point3d(pPnt1.X, pPnt2.Y, 0), pPnt2, New Point3d(pPnt2.X, pPnt1.Y, 0)})
      End Get
    End Property

    ' Overrides from DrawJig...
    Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
      Dim myWorldGeom As WorldGeometry = draw.Geometry
      If Not myWorldGeom Is Nothing Then

        ' The corners are UCS coordinates, so they are drawn through the UCS matrix to appear in
        ' world space.
        myWorldGeom.PushModelTransform(UCS)
        myWorldGeom.Polygon(RectangPnts)
        myWorldGeom.PopModelTransform()

      End If
      Return True
    End Function

    Protected Overrides Function Sampler(ByVal Prompts As JigPrompts) As SamplerStatus

      Dim RetVal As SamplerStatus

      Dim PntOpt As New JigPromptPointOptions("" & vbLf & pMsgStrPnt2)
      ' No base point is set, so no rubber-band line is drawn from the first corner; the polygon
      ' alone shows the shape.
      PntOpt.UseBasePoint = False

      Dim ProRes As PromptPointResult

      ProRes = Prompts.AcquirePoint(PntOpt)

      If ProRes.Status = PromptStatus.Cancel OrElse ProRes.Status = PromptStatus.Error Then
        RetVal = SamplerStatus.Cancel

      Else
        ' The acquired point is in world coordinates; the inverse UCS brings it into UCS so the
        ' rectangle edges follow the UCS axes.
        Dim pntTransformed = ProRes.Value.TransformBy(UCS.Inverse)

        ' Moves within 1e-9 count as no change and avoid a redraw.
        If Not pPnt2.IsEqualTo(pntTransformed, New Tolerance(0.000000001, 0.000000001)) Then
          pPnt2 = pntTransformed
          RetVal = SamplerStatus.OK
        Else
          RetVal = SamplerStatus.NoChange

        End If
      End If

      'Speichern...
      pReturnStatus = RetVal
      ' The same status is kept in pReturnStatus for the ReturnStatus property.
      Return RetVal

    End Function

  End Class

End Class
End Namespace
