' Builds a closed boundary polyline around a point the user picks, using the curves visible in the
' current view. createBPoly runs the steps in order: pick the point, get the view corners, select
' the entities crossing the view, explode them into simple curves, then let BPolyData cut each
' curve at its intersections into BPolySegment pieces shared by BPolyPoint nodes. Dangling pieces
' are switched off. findOutline then walks the remaining network from the nodes nearest the pick,
' always turning to the next segment counterclockwise, until it closes a polyline that contains
' the point. Helper curves that never reach the database are disposed through the myFinalize
' chain, which createBPoly calls in its Finally block.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace SolnoRel
Public Class TORTERIOAcBPoly

    ''' <summary>
    ''' Runs the whole command inside one transaction. The transaction is committed only when
    ''' findOutline returns a curve, so on every other path the Finally block disposes it
    ''' uncommitted and nothing is written. Failures from the point prompt or the view lookup arrive
    ''' as exceptions and end up in the Catch as a message.
    ''' </summary>
    Public Shared Sub createBPoly(ByRef AcadDoc As Document)
        Dim lastMessageID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        If AcadDoc Is Nothing = False Then
            Dim TrAct As Transaction = Nothing
            Dim BaseData As BPolyData = Nothing
            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction()

                Dim InnerPoint As Point3d = getInnerPoint(AcadDoc, "Punkt in Fläche zeigen: ", "Ungültiger Punkt oder Punktwahl abgebrochen")
                ' The four world corners of the visible screen area form the crossing polygon for
                ' the selection below, so only entities at least partly in view can become
                ' boundaries.
                Dim ActiveViewPortCoords As Point3dCollection = getActiveViewPortCorners(AcadDoc, TrAct, "Ungültige Koordinatenermittlung der Limits der aktuellen Ansicht")
                ' Model space is opened for write because the new polyline is appended to it at
                ' the end.
                Dim localSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)

                ' Both filters are wildcards, so every entity type on every layer is taken; a
                ' Nothing result means nothing was selectable.
                Dim BaseSelection As ObjectIdCollection = getBaseSelection(AcadDoc, TrAct, ActiveViewPortCoords, "*", "*")
                If BaseSelection Is Nothing = False AndAlso BaseSelection.Count > 0 Then
                    BaseData = prepareBaseSelection(AcadDoc, TrAct, BaseSelection)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Grenzelemente wählbar")
                End If

                ' isReady runs the one-time segment split and pruning; findOutline relies on that
                ' result and checks it again.
                If BaseData Is Nothing = False AndAlso BaseData.isReady Then
                    Dim newEnt As Curve = findOutline(AcadDoc, TrAct, InnerPoint, BaseData)
                    If newEnt Is Nothing = False Then
                        ' The new polyline is handed to model space and registered with the
                        ' transaction before Commit, so the commit writes it to the drawing.
                        localSpace.AppendEntity(newEnt)
                        TrAct.AddNewlyCreatedDBObject(newEnt, True)
                        TrAct.Commit()
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Grenzpolylinie nicht erstellbar")
                    End If
                Else
                    'Eval nicht machbar
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Geometrieelemente konnten nicht aufbereitet werden")
                End If


            Catch ex As Exception
                ' Exceptions thrown by getInnerPoint and getActiveViewPortCorners carry their own
                ' German text and are reported here together with the exception.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex)
            Finally
                ' Disposes the helper curves that BaseData holds outside the database; the new
                ' outline is not among them, since findOutline builds it as a separate Polyline.
                If BaseData Is Nothing = False Then
                    BaseData.myFinalize()
                    BaseData = Nothing
                End If

                ' Disposing a transaction that was not committed aborts it, so nothing from a
                ' failed run stays in the drawing.
                If TrAct Is Nothing = False Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Document specified")
        End If
    End Sub

    ''' <summary>
    ''' Tries junction nodes in order of growing distance from InnerPoint. From each node it walks
    ''' the segment network, always taking the next counterclockwise segment, until the walk returns
    ''' to its first vertex. The first closed walk that the MPolygon_TORTERIO test reports as
    ''' containing InnerPoint is returned; Nothing means no node produced one. Exceptions, such as a
    ''' vertex key missing from the point collection, propagate to the caller.
    ''' </summary>
    Public Shared Function findOutline(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef InnerPoint As Point3d, ByRef BaseData As BPolyData) As Curve
        Dim retCurve As Curve = Nothing
        If BaseData Is Nothing = False AndAlso BaseData.isReady Then
            ' Distance of the node used in the previous round. Each round only takes nodes
            ' strictly farther away, so the outer loop runs at most one round per distinct
            ' distance, and nodes at exactly a distance already used are not visited again.
            Dim lastLength As Double = 0.0

            Do
                Dim nextLength As Double = Double.MaxValue
                'Punkt idenfizieren, der kurze Distanz hat aber größer als das scon bestimmte ist 
                Dim nextPnt As BPolyPoint = Nothing
                For Each CPnt As BPolyPoint In BaseData.pInterSectionPntColl
                    ' Only nodes that still have two or more valid segments after pruning can lie
                    ' on a closed path.
                    If CPnt.SegmentsExisting > 1 Then
                        Dim dist As Double = CPnt.getDistTo(InnerPoint)
                        If dist < nextLength AndAlso dist > lastLength Then
                            nextLength = dist
                            nextPnt = CPnt
                        End If
                    End If
                Next

                If Not nextPnt Is Nothing Then
                    lastLength = nextLength
                    Dim newInnerPoint As Point3d = InnerPoint
                    ' The reference point halfway between the pick and the start node makes the
                    ' first turn measured from the direction toward the pick. Example: pick
                    ' (0,0,0) and node (4,2,0) give TestPnt (2,1,0), so the first reference vector
                    ' is (-2,-1,0).
                    Dim TestPnt As Point3d = New Point3d((newInnerPoint.X + nextPnt.pPnt.X) / 2, (newInnerPoint.Y + nextPnt.pPnt.Y) / 2, (newInnerPoint.Z + nextPnt.pPnt.Z) / 2)
                    'Vom Punkt segmente suchen nach dem folgenden Vereck
                    Dim startPoint As BPolyPoint = nextPnt
                    Dim newCurve As Polyline
                    newCurve = New Polyline()
                    ' The outline is built in the XY plane from the X and Y of each node only.
                    newCurve.AddVertexAt(newCurve.NumberOfVertices, New Point2d(startPoint.pPnt.X, startPoint.pPnt.Y), 0, 0, 0)
                    ' Ends when the polyline closes, or when a failure has disposed it and set it
                    ' to Nothing.
                    Do While newCurve Is Nothing = False AndAlso newCurve.Closed = False AndAlso startPoint Is Nothing = False
                        Dim VecAct As Vector3d = startPoint.pPnt.GetVectorTo(TestPnt)
                        ' Picks the valid segment with the smallest counterclockwise turn from the
                        ' reference vector; Nothing means the node has no usable segment.
                        Dim act As BPolySegment = startPoint.getBestSegment(VecAct)
                        If act Is Nothing = False Then
                            ' A False result means the segment could not be added, so the partial
                            ' polyline is dropped and the walk for this node ends.
                            If act.addSegmetToPoly(newCurve) = False Then
                                newCurve.Dispose()
                                newCurve = Nothing
                            Else
                                ' Closed means addSegmetToPoly reached the first vertex again and
                                ' the walk is complete.
                                If newCurve.Closed Then
                                Else
                                    'Punkt nächster
                                    If newCurve.NumberOfVertices > 10000 Then
                                        ' A walk past 10000 vertices is treated as one that will
                                        ' not close and is abandoned.
                                        System.Diagnostics.Debug.Print("")
                                        newCurve.Dispose()
                                        newCurve = Nothing
                                    Else
                                        ' The next reference is the midpoint of the segment just
                                        ' used. getBestSegment skips the zero-angle direction back
                                        ' to that midpoint, so the walk does not reverse along the
                                        ' same segment.
                                        TestPnt = act.PntMid
                                        newInnerPoint = newCurve.GetPoint3dAt((newCurve.NumberOfVertices - 2))

                                        ' The next node is found by the rounded key of the vertex
                                        ' just appended; a key not in the collection makes the
                                        ' Collection indexer throw.
                                        startPoint = BaseData.pInterSectionPntColl(BPolyPoint.getKey(newCurve.GetPoint3dAt(newCurve.NumberOfVertices - 1)))
                                    End If
                                End If
                            End If
                        Else
                            'Hier stimmt was mit de Geometrie nicht
                            newCurve.Dispose()
                            newCurve = Nothing
                        End If
                    Loop


                    If Not newCurve Is Nothing Then
                        If newCurve.Closed Then
                            'Look if in Area
                            Dim mpg As New MPolygon_TORTERIO(newCurve)
                            ' A closed walk around a neighbouring region is rejected here, and the
                            ' outer loop goes on with the next farther node.
                            If mpg.isInside2D(InnerPoint, 0.01) Then
                                retCurve = newCurve
                                Exit Do
                            Else
                                newCurve.Dispose()
                            End If
                        Else
                            newCurve.Dispose()
                        End If
                    End If
                Else 'Ende der Pnts erreicht
                    ' No node farther than lastLength is left.
                    Exit Do
                End If


            Loop
        Else
            'Eval nicht machbar
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Geometrieelemente konnten nicht aufbereitet werden")
        End If
        Return retCurve
    End Function

    ''' <summary>
    ''' Turns the selected entities into BPolyData. Each entity is exploded into simple curves, and
    ''' each unordered pair of pieces is passed once to addData, which keeps only pieces that
    ''' intersect something. For n pieces that means n(n-1)/2 intersection tests, e.g. 45 for 10
    ''' pieces.
    ''' </summary>
    Public Shared Function prepareBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BaseObjIDs As ObjectIdCollection) As BPolyData
        Dim retData As New BPolyData
        Dim testNormal As Boolean = True 'Normal oder tangential
        testNormal = True
        'Normal seulement (es können Probleme an Ecken auftauchen -> Sämtliche Unterelemente müssen einen Schnittpunkt haben
        'Iteration der IDs 

        If BaseObjIDs.Count > 0 Then
            ' Receives Line and Arc pieces. Lines and Arcs from the selection are added as the
            ' database objects themselves, while pieces from Explode or from split circles are new
            ' objects that are not in the database.
            Dim explodedEnts As New DBObjectCollection
            For Each CId As ObjectId In BaseObjIDs
                Dim CEnt As Entity = TrAct.GetObject(CId, OpenMode.ForRead)
                explodeEnts(CEnt, explodedEnts)

            Next

            If explodedEnts Is Nothing = False AndAlso explodedEnts.Count > 0 Then
                'Schnittpunkt finden
                For i As Integer = 0 To explodedEnts.Count - 1
                    Dim cExplodedEnt As Curve = explodedEnts(i)
                    ' Pieces with an EndParam of 0.0001 or less are not paired; explodeEnts
                    ' applies the same limit.
                    If cExplodedEnt.EndParam > 0.0001 Then
                        ' Starting at i + 1 tests each pair once and never pairs a piece with
                        ' itself.
                        For u As Integer = i + 1 To explodedEnts.Count - 1
                            Dim cUExplodedEnt As Curve = explodedEnts(u)
                            If cUExplodedEnt.EndParam > 0.0001 Then
                                retData.addData(cExplodedEnt, cUExplodedEnt)
                            Else
                                System.Diagnostics.Debug.Print("")
                            End If
                        Next
                    Else
                        System.Diagnostics.Debug.Print("")
                    End If
                Next
            End If

            ' Pieces that did not enter the data are released here; entered ones are released by BPolyData.myFinalize.
            For Each CPiece As Curve In explodedEnts
                If CPiece.IsTransactionResident = False AndAlso CPiece.IsDisposed = False Then
                    Dim PieceKey As String = BPolyEnt.getKey(CPiece)
                    ' A piece whose key is stored, but which is not the stored object, is a
                    ' geometric duplicate and is disposed now; the stored one belongs to its
                    ' BPolyEnt.
                    If retData.pInterSectionEntColl.Contains(PieceKey) = False OrElse CType(retData.pInterSectionEntColl(PieceKey), BPolyEnt).pCurve IsNot CPiece Then CPiece.Dispose()
                End If
            Next

        End If


        Return retData
    End Function

    ''' <summary>
    ''' Appends the Line and Arc pieces of Ent to DestExplodedEnts, recursing through whatever
    ''' Explode returns. The result is True only when Ent was exploded through reflection and gave
    ''' pieces, which tells the recursive caller that Ent itself was not stored and may be disposed.
    ''' Lines, Arcs, Circles and the ignored types return False.
    ''' </summary>
    Private Shared Function explodeEnts(ByRef Ent As Entity, ByRef DestExplodedEnts As DBObjectCollection) As Boolean
        Dim retVal As Boolean = False
        ' The cases compare type names, so any type not named here goes to the Explode branch.
        Dim NewObjType As String = Ent.GetType.Name
        Select Case NewObjType
            Case GetType(Autodesk.AutoCAD.DatabaseServices.Line).Name
                If CType(Ent, Curve).EndParam > 0.0001 Then DestExplodedEnts.Add(Ent)
            Case GetType(Autodesk.AutoCAD.DatabaseServices.Arc).Name
                If CType(Ent, Curve).EndParam > 0.0001 Then DestExplodedEnts.Add(Ent)
            Case GetType(Autodesk.AutoCAD.DatabaseServices.Circle).Name
                Dim newCircle As Circle = CType(Ent, Circle)
                ' A circle is replaced by two half arcs, from 0 to π and from π to 2π, because
                ' segment curves are built only for Line and Arc.
                Dim newArc1 As New Arc(newCircle.Center, newCircle.Normal, newCircle.Radius, 0, System.Math.PI)
                Dim newArc2 As New Arc(newCircle.Center, newCircle.Normal, newCircle.Radius, System.Math.PI, System.Math.PI * 2)
                DestExplodedEnts.Add(newArc1)
                DestExplodedEnts.Add(newArc2)
                ' Only a circle not held by the transaction, such as one produced by Explode, is
                ' disposed here.
                If Ent.IsTransactionResident = False Then Ent.Dispose()
            ' Hatches, attribute definitions, points and texts add nothing and are not exploded.
            Case GetType(Autodesk.AutoCAD.DatabaseServices.Hatch).Name
            Case GetType(Autodesk.AutoCAD.DatabaseServices.AttributeDefinition).Name
            Case GetType(Autodesk.AutoCAD.DatabaseServices.DBPoint).Name
            Case GetType(Autodesk.AutoCAD.DatabaseServices.DBText).Name
            Case GetType(Autodesk.AutoCAD.DatabaseServices.MText).Name
            Case Else
                Dim MIs() As System.Reflection.MethodInfo = Ent.GetType.GetMethods
                ' The first public method named EXPLODE, in any letter case, is used. This covers
                ' entity types not listed above, such as polylines or block references, whose
                ' pieces are then examined again by recursion.
                Dim ExplodeMI As System.Reflection.MethodInfo = Array.Find(MIs, AddressOf compareMethodExplode)
                If ExplodeMI Is Nothing = False Then
                    Try
                        Dim DBOC As New DBObjectCollection
                        ' Explode fills the passed collection with new objects that are not in the
                        ' database.
                        ExplodeMI.Invoke(Ent, New Object() {DBOC})

                        If Not DBOC Is Nothing AndAlso DBOC.Count > 0 Then
                            retVal = True
                            For Each CDBO As Entity In DBOC
                                ' A child that was itself exploded further is disposed, while Line
                                ' and Arc children stay alive because they were stored in
                                ' DestExplodedEnts.
                                If explodeEnts(CDBO, DestExplodedEnts) Then
                                    If CDBO.IsTransactionResident = False Then CDBO.Dispose()
                                End If
                            Next
                        End If
                    Catch ex As Exception
                        ' The failure is only reported at the command line; the entity contributes
                        ' nothing and the result stays False.
                        TORTERIOAcConn.AcSendMessage(vbCr & Ent.GetType.Name & " konnte nicht explodiert werden", True, False, True)
                    End Try
                Else
                    TORTERIOAcConn.AcSendMessage(vbCr & Ent.GetType.Name & " konnte nicht explodiert werden", True, False, True)
                End If
        End Select


        Return retVal
    End Function

    Private Shared Function compareMethodExplode(ByVal Method As System.Reflection.MethodInfo) As Boolean
        Return Method.Name.ToUpper = "EXPLODE"
    End Function

    ''' <summary>
    ''' Prompts for a point and converts it from the current UCS to world coordinates, the system
    ''' the boundary geometry uses. Cancel or any status other than OK throws an exception with
    ''' ErrReturnText instead of returning a value.
    ''' </summary>
    Public Shared Function getInnerPoint(ByRef AcadDoc As Document, ByVal MsgText As String, ByVal ErrReturnText As String) As Point3d
        Dim retValue As Point3d
        Dim PrPtRes As PromptPointResult = AcadDoc.Editor.GetPoint(MsgText)
        If Not PrPtRes Is Nothing AndAlso PrPtRes.Status = PromptStatus.OK Then
            retValue = PrPtRes.Value.TransformBy(AcadDoc.Editor.CurrentUserCoordinateSystem)
        Else
            Throw New Exception(ErrReturnText)
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Function für die Koordinaten des aktuellen Viewports 
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <param name="TrAct"></param>
    ''' <param name="ErrReturnText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks> 
    Public Shared Function getActiveViewPortCorners(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal ErrReturnText As String) As Point3dCollection
        Dim retvalues As New Point3dCollection
        Try
            ' The COM document is used so that VIEWCTR and SCREENSIZE can be read with GetVariable
            ' and coordinates translated through its Utility object.
            Dim AcIAcadDoc As Autodesk.AutoCAD.Interop.IAcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
            ' SCREENSIZE gives the viewport width and height in pixels, so half of it can be added
            ' directly to the screen position of the centre.
            Dim ViewCenter() As Double = AcIAcadDoc.GetVariable("VIEWCTR")
            Dim ScreenSize() As Double = AcIAcadDoc.GetVariable("SCREENSIZE")
            ' VIEWCTR is given in UCS and is translated to world coordinates so it can be
            ' projected to the screen.
            Dim ViewCenterDoc() As Double = AcIAcadDoc.Utility.TranslateCoordinates(ViewCenter, Autodesk.AutoCAD.Interop.Common.AcCoordinateSystem.acUCS, Autodesk.AutoCAD.Interop.Common.AcCoordinateSystem.acWorld, 0)
            ' In model space the centre computed above is used; in a layout the centre is taken
            ' from the paper space view instead.
            If AcIAcadDoc.ActiveLayout.ModelType = True Then
                System.Diagnostics.Debug.Print("")
            Else
                System.Diagnostics.Debug.Print("")
                'Aktivs ViewPort, Modelspace angeschaltet
                Dim msactv As Boolean = AcIAcadDoc.MSpace
                ' With MSpace off, VIEWCTR and SCREENSIZE report the layout view rather than the
                ' active viewport; the previous MSpace state is restored right after.
                AcIAcadDoc.MSpace = False
                'Werte in bezug auf das BlOck
                Dim ViewCenter2() As Double = AcIAcadDoc.GetVariable("VIEWCTR")
                Dim ScreenSize2() As Double = AcIAcadDoc.GetVariable("SCREENSIZE")
                AcIAcadDoc.MSpace = msactv

                'Transformation Block nach Screen
                ViewCenterDoc = AcIAcadDoc.Utility.TranslateCoordinates(ViewCenter2, Autodesk.AutoCAD.Interop.Common.AcCoordinateSystem.acPaperSpaceDCS, Autodesk.AutoCAD.Interop.Common.AcCoordinateSystem.acDisplayDCS, 0)
            End If

            ' Turns the world centre into a screen pixel position through TORTERIOAcConn.
            Dim pntCenter As System.Drawing.Point = TORTERIOAcConn.getScreenCoordsFromWorldCoords(New Point3d(ViewCenterDoc))

            ' Each corner is half the screen size away from the centre, and the Double results are
            ' converted to the Integer coordinates of System.Drawing.Point. Example: centre (500,
            ' 400) and size 1000 x 800 give (0, 0), (1000, 0), (0, 800) and (1000, 800).
            Dim pntMinXMinY As New System.Drawing.Point(pntCenter.X - ScreenSize(0) / 2, pntCenter.Y - ScreenSize(1) / 2)
            Dim pntMaxXMinY As New System.Drawing.Point(pntCenter.X + ScreenSize(0) / 2, pntCenter.Y - ScreenSize(1) / 2)
            Dim pntMinXMaxY As New System.Drawing.Point(pntCenter.X - ScreenSize(0) / 2, pntCenter.Y + ScreenSize(1) / 2)
            Dim pntMaxXMaxY As New System.Drawing.Point(pntCenter.X + ScreenSize(0) / 2, pntCenter.Y + ScreenSize(1) / 2)

            ' In screen terms the corners are taken in the order larger-Y left, larger-Y right,
            ' smaller-Y right, smaller-Y left, so the points run around the rectangle and the
            ' selection polygon does not cross itself.
            Dim cadMinXMinY As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pntMinXMaxY.X, pntMinXMaxY.Y)
            Dim CadMaxXMinY As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pntMaxXMaxY.X, pntMaxXMaxY.Y)
            Dim CadMaxXMaxY As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pntMaxXMinY.X, pntMaxXMinY.Y)
            Dim CadMinXMaxY As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pntMinXMinY.X, pntMinXMinY.Y)

            retvalues.Add(cadMinXMinY)
            retvalues.Add(CadMaxXMinY)
            retvalues.Add(CadMaxXMaxY)
            retvalues.Add(CadMinXMaxY)

        Catch ex As Exception
            ' Any failure is rethrown as a new exception that carries only ErrReturnText.
            Throw New Exception(ErrReturnText)
        End Try
        Return retvalues
    End Function


    ''' <summary>
    ''' Selects entities inside or crossing the polygon BorderCoords, filtered by DXF type name and
    ''' layer name; blank filter strings become the wildcard. Returns the valid, non-erased ids, or
    ''' Nothing when there are none.
    ''' </summary>
    Public Shared Function getBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BorderCoords As Point3dCollection, ByVal ObjectTypeFilterStr As String, ByVal LayerNameFilterStr As String) As ObjectIdCollection
        Dim retBaseElements As ObjectIdCollection = Nothing
        Dim ObjectTypeFilter As String = "*"
        If ObjectTypeFilterStr.Trim.Length > 0 Then ObjectTypeFilter = ObjectTypeFilterStr.Trim()

        Dim LayerNameFilter As String = "*"
        If LayerNameFilterStr.Trim.Length > 0 Then LayerNameFilter = LayerNameFilterStr.Trim

        ' DxfCode.Start matches the entity's DXF type name, such as LINE or ARC, and both values
        ' accept wildcard patterns.
        Dim SelFilter As New SelectionFilter(New TypedValue() {
                                             New TypedValue(DxfCode.Start, ObjectTypeFilter),
                                             New TypedValue(DxfCode.LayerName, LayerNameFilter)
                                            })

        Dim resSS As PromptSelectionResult = AcadDoc.Editor.SelectCrossingPolygon(BorderCoords, SelFilter)
        If resSS Is Nothing = False AndAlso resSS.Status = PromptStatus.OK Then
            If resSS.Value.GetObjectIds.GetUpperBound(0) >= 0 Then
                If retBaseElements Is Nothing Then retBaseElements = New ObjectIdCollection
                For Each CID As ObjectId In resSS.Value.GetObjectIds
                    If CID.IsValid AndAlso CID.IsErased = False Then
                        retBaseElements.Add(CID)
                    End If
                Next
            End If
        End If

        ' An empty collection is turned into Nothing, so callers have a single value that means no
        ' result.
        If retBaseElements Is Nothing = False AndAlso retBaseElements.Count = 0 Then retBaseElements = Nothing

        Return retBaseElements
    End Function

    ''' <summary>
    ''' Holds the boundary network. pInterSectionEntColl maps each curve's geometric key to a
    ''' BPolyEnt, and pInterSectionPntColl maps each rounded point key to a BPolyPoint. addData
    ''' fills both, isReady then splits the curves into segments once, and myFinalize disposes the
    ''' helper curves the network holds.
    ''' </summary>
    Class BPolyData
        Friend pInterSectionPntColl As Collection = Nothing
        Friend pInterSectionEntColl As Collection = Nothing
        Friend Sub New()
            pInterSectionEntColl = New Collection
            pInterSectionPntColl = New Collection
        End Sub

        ''' <summary>
        ''' Disposes the source curves first, then the segment curves through each point. A segment
        ''' listed at two points is reached twice, and the IsDisposed test in
        ''' BPolySegment.myFinalize makes the second call do nothing.
        ''' </summary>
        Public Sub myFinalize()
            If pInterSectionEntColl Is Nothing = False AndAlso pInterSectionEntColl.Count > 0 Then
                For Each cEnt As BPolyEnt In pInterSectionEntColl
                    cEnt.myFinalize()
                Next
            End If
            If pInterSectionPntColl Is Nothing = False AndAlso pInterSectionPntColl.Count > 0 Then
                For Each cPnt As BPolyPoint In pInterSectionPntColl
                    cPnt.myFinalize()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Registers a pair of curves only if TORTERIOAcTools.getIntersectPoints finds at least one
        ''' intersection. Curves are looked up by geometric key, so a duplicate of a curve already
        ''' stored reuses the stored BPolyEnt. Each intersection creates or extends a BPolyPoint
        ''' linked to both curves, and each curve also gets its own start and end as points. Its
        ''' point list therefore holds both ends plus each crossing for evalSegments to cut at.
        ''' Example: two lines crossing in an X end up with three points each.
        ''' </summary>
        Friend Sub addData(ByRef Ent1 As Curve, ByRef Ent2 As Curve)
            '1) Schnittpunkte finden -> Ermöglicht Unterteilung; teilen aufen und innen -> Start End
            Dim Intersection As Point3dCollection = TORTERIOAcTools.getIntersectPoints(Ent1, Ent2, Nothing)
            If Intersection Is Nothing = False AndAlso Intersection.Count > 0 Then
                'Schnittpunkte hinzugügen -> Mit entsprechenden SCnittpunkten erweitern ???
                'Segmente !!!!

                Dim Key1 As String = BPolyEnt.getKey(Ent1)
                Dim CBPE1 As BPolyEnt = Nothing
                If pInterSectionEntColl.Contains(Key1) Then
                    CBPE1 = pInterSectionEntColl(Key1)
                Else
                    CBPE1 = New BPolyEnt(Ent1)
                    pInterSectionEntColl.Add(CBPE1, CBPE1.Key)
                End If

                Dim Key2 As String = BPolyEnt.getKey(Ent2)
                Dim CBPE2 As BPolyEnt = Nothing
                If pInterSectionEntColl.Contains(Key2) Then
                    CBPE2 = pInterSectionEntColl(Key2)
                Else
                    CBPE2 = New BPolyEnt(Ent2)
                    pInterSectionEntColl.Add(CBPE2, CBPE2.Key)
                End If

                'Schnittpunkte Enten zuweisen
                For Each CIntPnt As Point3d In Intersection
                    Dim CIntKey As String = BPolyPoint.getKey(CIntPnt)
                    Dim CIntBPP As BPolyPoint = Nothing
                    ' Points that round to the same key merge into one node, which is how
                    ' crossings reported by different pairs meet.
                    If pInterSectionPntColl.Contains(CIntKey) Then
                        'Nur die Enten hinzufügen
                        CIntBPP = pInterSectionPntColl(CIntKey)
                        CIntBPP.addEntity(CBPE1)
                        CIntBPP.addEntity(CBPE2)
                    Else
                        CIntBPP = New BPolyPoint(CIntPnt, CBPE1, CBPE2)
                        pInterSectionPntColl.Add(CIntBPP, CIntKey)
                    End If
                    'Pnt zuweisen
                    CBPE1.addPnt(CIntBPP)
                    CBPE2.addPnt(CIntBPP)
                Next

                ' The four cases cover the start and end of Ent1, then of Ent2. When a curve shows
                ' up in another pair, its end points hit existing keys and add nothing new.
                For i As Integer = 0 To 3
                    Dim cEnt As BPolyEnt = Nothing
                    Dim cPnt As Point3d
                    Select Case i
                        Case 0
                            cPnt = Ent1.StartPoint
                            cEnt = CBPE1
                        Case 1
                            cPnt = Ent1.EndPoint
                            cEnt = CBPE1
                        Case 2
                            cPnt = Ent2.StartPoint
                            cEnt = CBPE2
                        Case 3
                            cPnt = Ent2.EndPoint
                            cEnt = CBPE2
                    End Select
                    'StartPunkt der Enten hinzufügen (nicht durch Schnittpunkte aufteilen sondern nur enten hinzufügen, Segmente findet später statt)
                    Dim cPntKey As String = BPolyPoint.getKey(cPnt)
                    Dim cBPntP As BPolyPoint = Nothing
                    If pInterSectionPntColl.Contains(cPntKey) Then
                        cBPntP = pInterSectionPntColl(cPntKey)
                        cBPntP.addEntity(cEnt)
                    Else
                        cBPntP = New BPolyPoint(cPnt, cEnt)
                        pInterSectionPntColl.Add(cBPntP, cPntKey)
                    End If
                    cEnt.addPnt(cBPntP)

                Next
            Else
                'Kein Schnittpunkt vorhanden -> NIchts machen (Ent nicht inkludieren
            End If
        End Sub

        ''' <summary>
        ''' True when both collections are non-empty and the segments have been built; the first
        ''' call does the building through evalSegments.
        ''' </summary>
        Public Function isReady() As Boolean 'Bedeutet vorbereitung abgeschlossen, eval kann passieren
            Dim retVal As Boolean = True
            If retVal Then retVal = pInterSectionEntColl Is Nothing = False AndAlso pInterSectionEntColl.Count > 0
            If retVal Then retVal = pInterSectionPntColl Is Nothing = False AndAlso pInterSectionPntColl.Count > 0
            If retVal Then retVal = evalSegments()
            Return retVal
        End Function

        ''' <summary>
        ''' Runs once. For each curve, its points are sorted by distance along the curve, and each
        ''' consecutive pair becomes a BPolySegment registered at both end nodes. Then the segment
        ''' at any node with exactly one valid segment is switched off, again and again, which
        ''' removes dangling ends and overhangs past the last crossing. Returns True once done, even
        ''' if every segment ended up switched off.
        ''' </summary>
        Friend Function evalSegments() As Boolean
            If pSegmentsEvaluated = False Then
                For Each cEnt As BPolyEnt In pInterSectionEntColl
                    'Alle Segmente hinzufügen falls nicht vorhanden
                    Dim sortDistSegVertexColl As New SortedList(Of Double, BPolySegmentVertex)
                    For Each cPnt As BPolyPoint In cEnt.Pnts
                        Dim newVertex As New BPolySegmentVertex(cEnt, cPnt)
                        Try
                            ' Two points at the same distance share a key in the SortedList; Add
                            ' throws for the second and the catch drops it, so each distance
                            ' yields one vertex.
                            sortDistSegVertexColl.Add(newVertex.DistOnEnt, newVertex)
                        Catch ex As Exception

                        End Try
                    Next
                    'Iteration durch Entsorted list um alle Segmente zu erhalten
                    Dim SegEnum As IEnumerator(Of KeyValuePair(Of Double, BPolySegmentVertex)) = sortDistSegVertexColl.GetEnumerator
                    Dim vertStart As BPolySegmentVertex = Nothing
                    Dim vertLast As BPolySegmentVertex = Nothing
                    While SegEnum.MoveNext
                        Dim vertNext As BPolySegmentVertex = SegEnum.Current.Value
                        If vertLast Is Nothing Then
                            vertStart = vertNext
                        Else 'Segment krgiert erzeugen, punkte hinzufügen und abschließend weiterzählen
                            ' The segment runs along the curve between the previous point and the
                            ' current one.
                            Dim SegNew As New BPolySegment(cEnt, vertLast.Pnt, vertNext.Pnt)
                            ' Both end nodes are found by the rounded key of the segment curve's
                            ' own start and end, so the same segment object sits in both nodes'
                            ' pSegColl.
                            Dim Pnt1 As BPolyPoint = pInterSectionPntColl(BPolyPoint.getKey(SegNew.PntStart))
                            Pnt1.addSegment(SegNew)
                            Dim Pnt2 As BPolyPoint = pInterSectionPntColl(BPolyPoint.getKey(SegNew.PntEnd))
                            Pnt2.addSegment(SegNew)
                        End If
                        vertLast = vertNext
                    End While
                Next

                'Überflüssige Segmente ausblenden (Punkte wo nur ein Segment übrig bleibt)
                Dim sucheSegmente As Boolean = True
                Dim canContinue As Boolean = True
                ' Loops while the last pass switched something off and some node still has several
                ' valid segments. Several passes are needed because a segment is shared by two
                ' nodes: switching it off at a dead end can leave the node at its other end with a
                ' single segment. Example: for two lines crossing in an X, the first pass switches
                ' off all four arms, the second pass finds nothing left, and the X gives no
                ' outline.
                While sucheSegmente AndAlso canContinue
                    sucheSegmente = False
                    canContinue = False
                    For Each CPnt As BPolyPoint In pInterSectionPntColl
                        Dim SegmenteExistingCount As Integer = CPnt.SegmentsExisting
                        If SegmenteExistingCount = 0 Then
                            'Nothing to do
                        ElseIf SegmenteExistingCount = 1 Then
                            CPnt.disableLastSeg()
                            sucheSegmente = True 'Kein einzelnes Segment mehr vorhanden
                        ElseIf SegmenteExistingCount > 1 Then
                            canContinue = True 'Es gibt noch Segmente, wo mehr als ein Segment vorhanden ist 
                        End If
                    Next
                End While

                pSegmentsEvaluated = True
            End If
            Return pSegmentsEvaluated
        End Function
        ''' <summary>
        ''' Set by evalSegments so the split and the pruning are not repeated on later isReady
        ''' calls.
        ''' </summary>
        Private pSegmentsEvaluated As Boolean = False

    End Class

    ''' <summary>
    ''' A node of the network: a point where curves meet or end, together with the curves through it
    ''' and the segments that start or end there. Nodes are identified by getKey, which rounds
    ''' coordinates to RoundDigits decimals.
    ''' </summary>
    Private Class BPolyPoint

        Friend pPnt As Point3d
        Private Const RoundDigits As Integer = 5
        Private pPntTolerance As Point3d
        ''' <summary>
        ''' Keyed by BPolyEnt.Key, so a curve is listed once however many pairs reported it.
        ''' </summary>
        Private pEntColl As New Collection
        ''' <summary>
        ''' Segments are added without a key and are never removed; switching one off only clears
        ''' its pIsValid.
        ''' </summary>
        Friend pSegColl As New Collection

        Friend Sub New(ByRef Pnt As Point3d, ByRef Ent As BPolyEnt) 'Für die Segmeente erstellung
            pPnt = Pnt
            addEntity(Ent)
        End Sub

        Friend Sub New(ByRef Pnt As Point3d, ByRef Ent1 As BPolyEnt, ByRef Ent2 As BPolyEnt) 'Für die Schnittpunkte
            pPnt = Pnt
            pPntTolerance = getPntRounded(Pnt)
            addEntity(Ent1)
            addEntity(Ent2)
        End Sub


        Friend Sub myFinalize()
            If pSegColl Is Nothing = False Then
                For Each CSeg As BPolySegment In pSegColl
                    CSeg.myFinalize()
                Next
            End If
        End Sub

        Friend Sub addEntity(ByRef Ent As BPolyEnt)
            If pEntColl.Contains(Ent.Key) = False Then
                pEntColl.Add(Ent, Ent.Key)
            End If
        End Sub

        Friend Sub addSegment(ByRef BPolySeg As BPolySegment)
            pSegColl.Add(BPolySeg)
        End Sub

        Friend Function Key() As String
            Return getKey(pPnt)
        End Function

        Friend Function getDistTo(ByRef Pnt As Point3d) As Double
            Return Pnt.DistanceTo(pPnt)
        End Function

        ''' <summary>
        ''' Returns the valid segment whose direction from this node, taken toward the segment's
        ''' midpoint, makes the smallest counterclockwise turn from LastVec. Using the midpoint
        ''' rather than the far end keeps apart a line and an arc that share both nodes. Angle
        ''' differences are brought into the range 0 to 2π, and differences up to 0.000001 are
        ''' skipped. Example: with LastVec pointing east and segments leaving north and south, north
        ''' gives π/2 and south 3π/2, so north is chosen.
        ''' </summary>
        Friend Function getBestSegment(ByVal LastVec As Vector3d) As BPolySegment
            Dim retSeg As BPolySegment = Nothing
            Dim minAngle As Double = Double.MaxValue
            ' The default Plane is the world XY plane, so angles are counterclockwise seen from
            ' +Z.
            Dim lastAngle As Double = LastVec.AngleOnPlane(New Plane)
            For Each CSeg As BPolySegment In pSegColl
                If CSeg.pIsValid Then
                    Dim newVec As Vector3d = pPnt.GetVectorTo(CSeg.PntMid)
                    Dim newAngle As Double = newVec.AngleOnPlane(New Plane)
                    Dim baseAngle As Double = newAngle - lastAngle
                    While baseAngle > System.Math.PI * 2
                        baseAngle -= System.Math.PI * 2
                    End While

                    While baseAngle < 0
                        baseAngle += System.Math.PI * 2
                    End While

                    If baseAngle > 0.000001 AndAlso baseAngle < minAngle Then
                        minAngle = baseAngle
                        retSeg = CSeg
                    End If
                End If
            Next
            Return retSeg
        End Function

        ''' <summary>
        ''' Counts the segments still marked valid; both the pruning and the outline search depend
        ''' on this count.
        ''' </summary>
        Friend Function SegmentsExisting() As Integer
            Dim AnzSegs As Integer = 0
            If Not pSegColl Is Nothing Then
                For Each CSeg As BPolySegment In pSegColl
                    If CSeg.pIsValid Then AnzSegs += 1
                Next
            End If
            Return AnzSegs
        End Function

        ''' <summary>
        ''' Switches off the only valid segment left; because that segment object is shared, the
        ''' node at its other end loses it as well.
        ''' </summary>
        Friend Sub disableLastSeg()
            If SegmentsExisting() = 1 Then
                If Not pSegColl Is Nothing Then
                    For Each cSeg As BPolySegment In pSegColl
                        If cSeg.pIsValid Then
                            cSeg.pIsValid = False
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End Sub

        Friend Shared Function getPntRounded(ByRef Pnt As Point3d) As Point3d
            Return New Point3d(Math.Round(Pnt.X, RoundDigits), Math.Round(Pnt.Y, RoundDigits), Math.Round(Pnt.Z, RoundDigits))
        End Function

        ''' <summary>
        ''' Builds the node key from the coordinates rounded to five decimals, formatted with five
        ''' decimals and separated by bars, so points within rounding distance map to the same key.
        ''' Example: (1.234567, 2, 0) gives 1.23457|2.00000|0.00000 where the current culture uses a
        ''' point as decimal separator.
        ''' </summary>
        Friend Shared Function getKey(ByRef Pnt As Point3d) As String
            Dim pntRounded As Point3d = getPntRounded(Pnt)
            Dim retVal As String = ""
            retVal += Format(pntRounded.X, "0." & StrDup(RoundDigits, "0"))
            retVal += "|"
            retVal += Format(pntRounded.Y, "0." & StrDup(RoundDigits, "0"))
            retVal += "|"
            retVal += Format(pntRounded.Z, "0." & StrDup(RoundDigits, "0"))

            Return retVal
        End Function
    End Class

    ''' <summary>
    ''' Wraps one exploded curve and the nodes found on it; the nodes are keyed by point key, so
    ''' each is stored once.
    ''' </summary>
    Private Class BPolyEnt
        Friend pCurve As Curve
        Private pPnts As New Collection
        Private pSegmentVertizes As SortedList(Of Double, BPolySegmentVertex) = Nothing
        Friend Sub New(ByRef Curve As Curve)
            pCurve = Curve
        End Sub

        ''' <summary>
        ''' Disposes the curve only when it is not in the database and not yet disposed, so source
        ''' entities from the selection are left alone.
        ''' </summary>
        Friend Sub myFinalize()
            If pCurve Is Nothing = False AndAlso pCurve.IsTransactionResident = False AndAlso pCurve.IsDisposed = False Then pCurve.Dispose()
        End Sub

        Friend Sub addPnt(ByRef Pnt As BPolyPoint)
            If pPnts.Contains(Pnt.Key) = False Then pPnts.Add(Pnt, Pnt.Key)
        End Sub

        Friend Function Key() As String
            Return getKey(pCurve)
        End Function

        Friend ReadOnly Property Pnts As Collection
            Get
                Return pPnts
            End Get
        End Property

        ''' <summary>
        ''' Builds a key from the type name, the endpoint with the smaller X (smaller Y when X is
        ''' equal), the point at the middle parameter, and the other endpoint. Ordering the ends
        ''' gives a curve and its reverse the same key, and the middle point keeps apart two curves
        ''' with the same ends, such as a line and an arc. Example: lines (5,0)-(0,0) and
        ''' (0,0)-(5,0) both give Line, then (0,0), (2.5,0), (5,0).
        ''' </summary>
        Friend Shared Function getKey(ByRef Curve As Curve) As String
            Dim retVal As String = ""

            'Nach x Start kleiner End oder nach Y*************************************
            Dim sPnt As Point3d = Curve.StartPoint
            Dim ePnt As Point3d = Curve.EndPoint
            Dim smiPnt As Point3d = Curve.GetPointAtParameter((Curve.StartParam + Curve.EndParam) / 2)
            Dim sPntI As Point3d
            Dim ePntI As Point3d

            If sPnt.X < ePnt.X Then
                sPntI = sPnt
                ePntI = ePnt
            Else
                If sPnt.X = ePnt.X Then
                    If sPnt.Y < ePnt.Y Then
                        sPntI = sPnt
                        ePntI = ePnt
                    Else
                        sPntI = ePnt
                        ePntI = sPnt
                    End If
                Else
                    sPntI = ePnt
                    ePntI = sPnt
                End If
            End If


            retVal = Curve.GetType.Name
            retVal += "|"
            retVal += BPolyPoint.getKey(sPntI)
            retVal += "|"
            retVal += BPolyPoint.getKey(smiPnt)
            retVal += "|"
            retVal += BPolyPoint.getKey(ePntI)

            Return retVal
        End Function


    End Class

    ''' <summary>
    ''' Pairs a node with its position along one curve, so that evalSegments can sort the nodes of
    ''' that curve.
    ''' </summary>
    Private Class BPolySegmentVertex

        Private pBaseEnt As BPolyEnt = Nothing
        Private pPnt As Point3d
        Private pDistOnEnt As Double
        Friend Sub New(ByRef BaseEnt As BPolyEnt, ByRef Pnt As BPolyPoint)
            pBaseEnt = BaseEnt
            pPnt = Pnt.pPnt
            Try
                ' The sort value is the distance along the curve to the closest point. Points that
                ' project onto the start (under 1e-5) get minus their distance from the start.
                ' Points that project onto the end get their distance from the end added. This way,
                ' points off the curve ends still sort before the start or after the end. Example:
                ' on a curve of length 10, a point 0.002 beyond the end gets 10.002.
                pDistOnEnt = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(pPnt, False))
                If pDistOnEnt < 0.00001 Then
                    'Prüfen ob Pnt = Startpnt Baseent
                    Dim DistStart As Double = BaseEnt.pCurve.StartPoint.DistanceTo(pPnt)
                    If DistStart <> pDistOnEnt Then pDistOnEnt = -1 * DistStart
                ElseIf pDistOnEnt > TORTERIOAcTools.CurveLength(BaseEnt.pCurve) - 0.00001 Then
                    'Prüfen ob Dist = endwert
                    Dim Distend As Double = BaseEnt.pCurve.EndPoint.DistanceTo(pPnt)
                    If Distend <> pDistOnEnt Then pDistOnEnt += Distend
                End If
            Catch ex As Exception
                ' When the distance cannot be computed, DistOnEnt stays 0.
                Debug.Print("")
            End Try

        End Sub
        Friend ReadOnly Property DistOnEnt As Double
            Get
                Return pDistOnEnt
            End Get
        End Property
        Friend ReadOnly Property Pnt() As Point3d
            Get
                Return pPnt
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One piece of a source curve between two consecutive nodes, rebuilt as its own curve so that
    ''' its midpoint and bulge can be taken. Pruning clears pIsValid but keeps the segment.
    ''' </summary>
    Private Class BPolySegment
        Private pSegEnt As Curve = Nothing
        Private pSegDistStart As Double
        Private pSegDistEnd As Double
        Private pMidPoint As Point3d
        Friend pIsValid As Boolean = True
        Friend Sub New(ByRef BaseEnt As BPolyEnt, ByRef PntStart As Point3d, ByRef PntEnd As Point3d)
            pSegDistStart = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(PntStart, False))
            pSegDistEnd = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(PntEnd, False))
            ' Only Line and Arc base curves produce a segment curve here.
            Select Case BaseEnt.pCurve.GetType.Name
                Case GetType(Autodesk.AutoCAD.DatabaseServices.Line).Name
                    pSegEnt = New Autodesk.AutoCAD.DatabaseServices.Line(PntStart, PntEnd)
                Case GetType(Autodesk.AutoCAD.DatabaseServices.Arc).Name
                    Dim baseArc As Arc = BaseEnt.pCurve
                    ' The new arc keeps the base arc's centre, normal and radius, with the start
                    ' and end angles that TORTERIOAcTools.getAngle returns for the two nodes.
                    pSegEnt = New Autodesk.AutoCAD.DatabaseServices.Arc(baseArc.Center, baseArc.Normal, baseArc.Radius, TORTERIOAcTools.getAngle(baseArc.Center, PntStart), TORTERIOAcTools.getAngle(baseArc.Center, PntEnd))
            End Select
            ' The midpoint is taken at the middle parameter of the segment curve and serves as the
            ' segment's direction target in getBestSegment.
            pMidPoint = pSegEnt.GetPointAtParameter((pSegEnt.StartParam + pSegEnt.EndParam) / 2)
        End Sub

        Friend Sub myFinalize()
            If pSegEnt Is Nothing = False AndAlso pSegEnt.IsTransactionResident = False AndAlso pSegEnt.IsDisposed = False Then pSegEnt.Dispose()
        End Sub

        Friend ReadOnly Property SegDistStart As Double
            Get
                Return pSegDistStart
            End Get
        End Property

        Friend ReadOnly Property SegEnt As Curve
            Get
                Return pSegEnt
            End Get
        End Property
        Friend ReadOnly Property PntStart As Point3d
            Get
                Return pSegEnt.StartPoint
            End Get
        End Property
        Friend ReadOnly Property PntMid As Point3d
            Get
                Return pMidPoint
            End Get
        End Property
        Friend ReadOnly Property PntEnd As Point3d
            Get
                Return pSegEnt.EndPoint
            End Get
        End Property

        ''' <summary>
        ''' Appends the far end of this segment to Poly, whose last vertex must be one of the
        ''' segment's ends. For an arc the bulge is set on Poly's current last vertex before the
        ''' next vertex is added, since a bulge describes the span leaving that vertex. If the far
        ''' end lies within 0.00001 of the first vertex, Poly is closed instead of getting a new
        ''' vertex. Returns False when any step throws.
        ''' </summary>
        Friend Function addSegmetToPoly(ByRef Poly As Polyline) As Boolean
            Dim retVal As Boolean = True
            Dim pntPolyEnd As Point3d = Poly.GetPoint3dAt(Poly.NumberOfVertices - 1)
            Dim Pntvert As Point2d
            Dim bulgeFactor As Double = 1
            Try
                ' The segment end nearer to the polyline's last vertex is taken as the joined end;
                ' walking from the segment's end back to its start flips the bulge sign.
                If PntStart.DistanceTo(pntPolyEnd) < PntEnd.DistanceTo(pntPolyEnd) Then
                    Pntvert = New Point2d(PntEnd.X, PntEnd.Y)
                    bulgeFactor = 1
                Else
                    Pntvert = New Point2d(PntStart.X, PntStart.Y)
                    bulgeFactor = -1
                End If
                If Pntvert.GetDistanceTo(Poly.GetPoint2dAt(0)) < 0.00001 Then
                    'Punt zum Startpunkt zum erste Punkt hinzufügen - als Endpunkt und Polyline schließen
                    'Neues Stück der jeweiligen Geometrie der SegmetEnt hinzufügen 
                    If pSegEnt.GetType.Equals(GetType(Arc)) Then
                        Dim bulge As Double = 0
                        Dim AutoCADArc As Arc = pSegEnt
                        Dim totalAngle As Double = AutoCADArc.TotalAngle
                        ' The bulge is the tangent of a quarter of the included angle, signed by
                        ' the Z of the arc normal and by the direction of travel. Example: a
                        ' quarter arc with normal +Z walked from start to end gives tan(π/8),
                        ' about 0.414.
                        bulge = Math.Tan(totalAngle / 4) * AutoCADArc.Normal.Z * bulgeFactor
                        Poly.SetBulgeAt(Poly.NumberOfVertices - 1, bulge)
                    End If
                    ' Setting Closed adds the span from the last vertex back to the first, so the
                    ' first point is not added a second time.
                    Poly.Closed = True
                Else
                    If pSegEnt.GetType.Equals(GetType(Arc)) Then
                        Dim bulge As Double = 0
                        Dim AutoCADArc As Arc = pSegEnt
                        Dim totalAngle As Double = AutoCADArc.TotalAngle
                        bulge = Math.Tan(totalAngle / 4) * AutoCADArc.Normal.Z * bulgeFactor
                        Poly.SetBulgeAt(Poly.NumberOfVertices - 1, bulge)
                    End If
                    ' The new vertex gets zero bulge; the next segment sets it if that segment is
                    ' an arc.
                    Poly.AddVertexAt(Poly.NumberOfVertices, Pntvert, 0, 0, 0)
                End If

            Catch ex As Exception
                retVal = False
            End Try
            Return retVal
        End Function


    End Class

End Class
End Namespace
