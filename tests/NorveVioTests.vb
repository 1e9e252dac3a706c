Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports HostStandIn
Imports NorveVio

''' <summary>The six commands of NorveVio's cLayoutGen, behind its licence check.</summary>
Public Class NorveVioTests

    ''' <summary>
    ''' Block RAUM holds two attribute definitions. Its reference 100 is scaled by 2 and carries 101
    ''' and 102 with those tags, plus 103 RAUMNAME. 200 is a plain text, and 201 is an MText with
    ''' format codes around "Raum".
    ''' </summary>
    Private Shared ReadOnly Drawing As String() = {
        "BlockTableRecord Name=RAUM",
        "Line Owner=RAUM EndPoint=10,0,0",
        "AttributeDefinition Handle=300 Owner=RAUM Tag=ZU_RAUM_ID_AUSSEN Prompt=Aussen TextString=A Position=1,1,0 Height=1",
        "AttributeDefinition Owner=RAUM Tag=ZU_RAUM_ID_INNEN Prompt=Innen TextString=I Position=1,-2,0 Height=1",
        "BlockReference Handle=100 Block=RAUM Position=0,0,0 ScaleFactors=2,2,2",
        "AttributeReference Handle=101 Owner=100 Tag=ZU_RAUM_ID_AUSSEN TextString=R1.01 Position=1,1,0 AlignmentPoint=2,1,0 Height=1",
        "AttributeReference Handle=102 Owner=100 Tag=ZU_RAUM_ID_INNEN TextString=R1.02 Position=1,-2,0 AlignmentPoint=2,-2,0 Height=1",
        "AttributeReference Handle=103 Owner=100 Tag=RAUMNAME TextString=? Position=1,-4,0 Height=1",
        "DBText Handle=200 TextString=Flur Position=0,50,0 Height=1",
        "MText Handle=201 Contents=""{\fArial|b1;Raum} 1.03"" Location=0,60,0"}

    ''' <summary>Opens the drawing, loads the plug-in and passes the licence check of the document's cLayoutGen (its cached result).</summary>
    Private Shared Function OpenLicensed() As Document
        Dim doc = TestDrawing.Open("raum.dwg", Drawing)
        ' The plug-in must be loaded before the host can hand out this document's command object.
        Host.LoadPlugin(GetType(cLayoutGen).Assembly)
        Dim cmd = Host.CommandObject(doc, GetType(cLayoutGen))
        ' The private flag is set on that instance through reflection, so its cached licence
        ' result counts as passed.
        GetType(cLayoutGen).GetField("m_IsRegisterd", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cmd, True)
        Return doc
    End Function

    Private Shared Function Att(doc As Document, handle As String) As AttributeReference
        Return TestDrawing.Obj(Of AttributeReference)(doc.Database, handle)
    End Function

    Private Shared Function Block(doc As Document) As BlockReference
        Return TestDrawing.Obj(Of BlockReference)(doc.Database, "100")
    End Function

    <Fact>
    Public Sub RefusedLicenceLeavesTheDrawingUnchanged()
        Dim doc = TestDrawing.Open("raum.dwg", Drawing)
        Host.LoadPlugin(GetType(cLayoutGen).Assembly)
        ' The listing taken here is compared whole at the end.
        Dim before = Host.ListDrawing(doc.Database)
        Host.Input.Enqueue("101", "102")
        For Each name In {"ATTPOSCHANGE", "ZU_RAUM_CHANGE", "ATTMOVE", "BLKSCALE", "BLKBASEMOVE", "TXT2ATT"}
            Host.Execute(name)
        Next
        ' Refused commands read no input, so both queued picks are still there.
        Assert.Equal(2, Host.Input.Count)
        Assert.Equal(before, Host.ListDrawing(doc.Database))
    End Sub

    <Fact>
    Public Sub AttPosChangeSwapsTheTwoPickedAttributes()
        Dim doc = OpenLicensed()
        ' The second pass ends at its second pick; the first pass stays.
        Host.Input.Enqueue("101", "102", "101", "ESC")
        Host.Execute("ATTPOSCHANGE")
        ' The two attributes swap positions and alignment points, so 101 takes 102's 1,-2,0 and
        ' 2,-2,0.
        Assert.Equal(New Point3d(1, -2, 0), Att(doc, "101").Position)
        Assert.Equal(New Point3d(1, 1, 0), Att(doc, "102").Position)
        Assert.Equal(New Point3d(2, -2, 0), Att(doc, "101").AlignmentPoint)
        ' The ESC of the second pass was read too, so nothing is left for later commands.
        Assert.Equal(0, Host.Input.Count)
    End Sub

    <Fact>
    Public Sub ZuRaumChangeSwapsTheRoomAttributesAndMarksTheBlock()
        Dim doc = OpenLicensed()
        ' The empty input after the block pick ends the command.
        Host.Input.Enqueue("100", "")
        Host.Execute("ZU_RAUM_CHANGE")
        Dim aussen = Att(doc, "101"), innen = Att(doc, "102")
        Assert.Equal(New Point3d(1, -2, 0), aussen.Position)
        Assert.Equal(New Point3d(2, -2, 0), aussen.AlignmentPoint)
        Assert.Equal(New Point3d(1, 1, 0), innen.Position)
        Assert.Equal(New Point3d(2, 1, 0), innen.AlignmentPoint)
        ' Besides the swap, the command adds exactly one circle as a marker.
        Dim circles = Host.ListDrawing(doc.Database).Where(Function(l) l.StartsWith("Circle ")).ToList()
        Assert.Single(circles)
        ' This skips the seven characters of "Handle=" to get the hex handle.
        Dim handle = circles(0).Split(" "c).First(Function(w) w.StartsWith("Handle=")).Substring(7)
        Dim cir = TestDrawing.Obj(Of Circle)(doc.Database, handle)
        Assert.Equal("__TORTERIO_ZU_RAUM_CHANGE", cir.Layer)
        ' The marker sits in the current space at the block's insertion point, with radius 0.5.
        Assert.Equal(doc.Database.CurrentSpaceId, cir.OwnerId)
        Assert.Equal(New Point3d(0, 0, 0), cir.Center)
        Assert.Equal(0.5, cir.Radius)
    End Sub

    <Fact>
    Public Sub AttMovePutsTheDraggedAttributeAtThePointAndACancelledDragRollsBack()
        Dim doc = OpenLicensed()
        ' 101 is dragged to 30,40,0, and the drag of 102 is then cancelled by ESC.
        Host.Input.Enqueue("101", "30,40,0", "102", "ESC")
        Host.Execute("ATTMOVE")
        Assert.Equal(New Point3d(30, 40, 0), Att(doc, "101").Position)
        ' The alignment point moves by the same offset: going from 1,1 to 30,40 is 29,39, so 2,1
        ' becomes 31,40.
        Assert.Equal(New Point3d(31, 40, 0), Att(doc, "101").AlignmentPoint)
        ' The cancelled drag leaves 102 where it was.
        Assert.Equal(New Point3d(1, -2, 0), Att(doc, "102").Position)
        Assert.Equal(0, Host.Input.Count)
    End Sub

    <Fact>
    Public Sub BlkScaleMultipliesTheScaleFactorsByTheRatioOfTheDistances()
        Dim doc = OpenLicensed()
        ' Block at 0,0,0: X 4/2 = 2, Y 3/1 = 3, Z 0/0 keeps its factor.
        Host.Input.Enqueue("100", "2,1,0", "4,3,0", "100", "ESC")
        ' "100" picks the block, and the two points give the old and new distance from its base.
        ' The second "100" starts a pass that ESC ends without change.
        Host.Execute("BLKSCALE")
        Assert.Equal(New Scale3d(4, 6, 2), Block(doc).ScaleFactors)
        Assert.Equal(0, Host.Input.Count)
    End Sub

    <Fact>
    Public Sub BlkBaseMoveMovesTheBlockToThePoint()
        Dim doc = OpenLicensed()
        Host.Input.Enqueue("100", "5,6,0", "ESC")
        Host.Execute("BLKBASEMOVE")
        ' The insertion point moves from 0,0,0 to the picked point.
        Assert.Equal(New Point3d(5, 6, 0), Block(doc).Position)
    End Sub

    <Fact>
    Public Sub Txt2AttCopiesTextPlainMTextAndTheTagOfAnAttributeDefinition()
        Dim doc = OpenLicensed()
        ' Picks come in source-target pairs: text 200 to 101, MText 201 to 102, and definition 300
        ' to 103.
        Host.Input.Enqueue("200", "101", "201", "102", "300", "103", "ESC")
        Host.Execute("TXT2ATT")
        Assert.Equal("Flur", Att(doc, "101").TextString)
        ' The MText's format codes are dropped, so "Raum 1.03" is kept.
        Assert.Equal("Raum 1.03", Att(doc, "102").TextString)
        ' An attribute definition gives its tag, not its text "A".
        Assert.Equal("ZU_RAUM_ID_AUSSEN", Att(doc, "103").TextString)
    End Sub

    <Fact>
    Public Sub PicksOfTheWrongKindEndTheCommandsWithoutChange()
        Dim doc = OpenLicensed()
        Dim before = Host.ListDrawing(doc.Database)
        ' A block where an attribute is wanted, a text where a block is wanted, a block as the target attribute.
        Host.Input.Enqueue("101", "100")
        Host.Execute("ATTPOSCHANGE")
        Host.Input.Enqueue("200")
        Host.Execute("ZU_RAUM_CHANGE")
        Host.Input.Enqueue("200", "100")
        Host.Execute("TXT2ATT")
        ' Every pick was read, so each wrong pick ended its own command rather than being left for
        ' the next one.
        Assert.Equal(0, Host.Input.Count)
        Assert.Equal(before, Host.ListDrawing(doc.Database))
    End Sub

End Class
