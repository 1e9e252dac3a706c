Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports HostStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drawings for the tests: written as text files, opened in the host stand-in.</summary>
Public Module TestDrawing

    ''' <summary>Writes the drawing text to a file below a new temporary folder and opens it as the active document.</summary>
    Public Function Open(relPath As String, ParamArray lines As String()) As Document
        Host.Reset()
        Host.Input.Clear()
        Dim file = IO.Path.Combine(NewFolder(), relPath)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
        Return Host.OpenDrawing(file)
    End Function

    Public Function NewFolder() As String
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "torterio-tests", Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Opens the object with the given hex handle for read in its own transaction.</summary>
    Public Function Obj(Of T As DBObject)(db As Database, hexHandle As String) As T
        Dim id = db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
        Using ta = db.TransactionManager.StartTransaction()
            Return CType(ta.GetObject(id, OpenMode.ForRead), T)
        End Using
    End Function

    ''' <summary>Tag → text of a block reference's attributes.</summary>
    Public Function Atts(db As Database, hexHandle As String) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        Dim id = db.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
        Using ta = db.TransactionManager.StartTransaction()
            Dim br = CType(ta.GetObject(id, OpenMode.ForRead), BlockReference)
            For Each attId As ObjectId In br.AttributeCollection
                Dim att = CType(ta.GetObject(attId, OpenMode.ForRead), AttributeReference)
                res(att.Tag) = att.TextString
            Next
        End Using
        Return res
    End Function

End Module
