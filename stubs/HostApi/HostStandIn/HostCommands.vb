' Part of the host stand-in, written from the project's calls: the plain form of the host commands the
' code sends to the command line (through SendCommand, SendString).
' - EXPORT (as the code sends it, with FILEDIA 0): a file name, then the name of a block definition (each
'   the rest of its line, so either may hold spaces): writes that block as a drawing in the stand-in's
'   format (its entities in model space, its origin as INSBASE, its units as INSUNITS).
' - -FBXEXPORT: the host's FBX writer is not rebuilt. Its plain stand-in reads the options the code gives
'   (_SELECT with a selection, then option words, the file name last on its line) and writes a text file
'   of that name that lists the 3D solids the selection holds, one a line: "Solid3d Layer=… Color=…
'   MinPoint=x,y,z MaxPoint=x,y,z" (points with "." decimals). The selection is the expression the code
'   sends, (ssget "X" '((0 . "TYPE") …)): every entity of the drawing's layouts with that DXF type; the
'   host's LISP is not rebuilt, only this form of it is read.

Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace HostStandIn

    Friend NotInheritable Class HostCommands

        Private Sub New()
        End Sub

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        ''' <summary>EXPORT: file name, block name; the block is written as a drawing.</summary>
        Friend Shared Sub Export(doc As Document)
            Dim file = Host.Input.NextRestOfLine()
            If String.IsNullOrWhiteSpace(file) Then Throw New ArgumentException("No file name.")
            file = file.Trim().Trim(""""c)
            If Not file.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Only drawings (.dwg) are exported here: " & file)
            Dim blockName = Host.Input.NextRestOfLine()
            Dim db = doc.Database
            Dim btr = If(String.IsNullOrEmpty(blockName), Nothing, db.Block(blockName))
            If btr Is Nothing OrElse btr.IsLayout Then Throw New ArgumentException("No block named """ & blockName & """.")
            Dim ids As New ObjectIdCollection()
            For Each e In btr.LiveEntities()
                ids.Add(e.ObjectId)
            Next
            Using outDb As New Database(True, False)
                db.Wblock(outDb, ids, btr.Origin, DuplicateRecordCloning.Ignore)
                outDb.Insunits = btr.Units
                outDb.SaveAs(IO.Path.GetFullPath(file), DwgVersion.Current)
            End Using
            Host.Output.WriteLine("Block " & blockName & " written to " & file & ".")
        End Sub

        ''' <summary>-FBXEXPORT _SELECT selection [options] file: lists the selected 3D solids in the file.</summary>
        Friend Shared Sub FbxExport(doc As Document)
            Dim solids As New List(Of Entity)
            Dim file As String = Nothing
            Do
                Dim word = Host.Input.NextLine()
                If word Is Nothing Then Throw New ArgumentException("No file name.")
                Select Case word.TrimStart("_"c).ToUpperInvariant()
                    Case "SELECT"
                        solids = SelectByExpression(doc.Database).OfType(Of Solid3d)().Cast(Of Entity)().ToList()
                    Case "SETTINGS", "YES", "NO", "EMBED", "REFERENCE", ""
                        ' Options of the writer: the stand-in has no settings to give them.
                    Case Else
                        ' The file name: this word and the rest of its line.
                        Dim rest = Host.Input.NextRestOfLine(onSameLine:=True)
                        file = (word & If(rest.Length > 0, " " & rest, "")).Trim().Trim(""""c)
                End Select
            Loop While file Is Nothing
            If Not file.EndsWith(".fbx", StringComparison.OrdinalIgnoreCase) Then file &= ".fbx"
            Dim lines As New List(Of String)
            For Each e In solids
                Dim ext As Extents3d
                Dim box = If(e.TryGetExtents(ext), " MinPoint=" & P(ext.MinPoint) & " MaxPoint=" & P(ext.MaxPoint), "")
                lines.Add("Solid3d Layer=" & Quote(e.Layer) & " Color=" & e.ColorIndex.ToString(Inv) & box)
            Next
            IO.File.WriteAllLines(IO.Path.GetFullPath(file), lines)
            Host.Output.WriteLine(solids.Count & " solid(s) written to " & file & ".")
        End Sub

        ''' <summary>Reads (ssget "X" '((0 . "TYPE") …)) word by word: the entities of the layouts with those DXF types.</summary>
        Private Shared Function SelectByExpression(db As Database) As List(Of Entity)
            Dim words As New List(Of String)
            Dim depth = 0
            Do
                Dim w = Host.Input.NextLine()
                If w Is Nothing Then Exit Do
                words.Add(w)
                depth += w.Count(Function(c) c = "("c) - w.Count(Function(c) c = ")"c)
            Loop While depth > 0
            Dim text = String.Join(" ", words)
            If Not text.StartsWith("(ssget", StringComparison.OrdinalIgnoreCase) OrElse text.IndexOf("""X""", StringComparison.OrdinalIgnoreCase) < 0 Then
                Throw New ArgumentException("Only (ssget ""X"" '((0 . ""TYPE""))) selects here: " & text)
            End If
            Dim types As New List(Of String)
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, "\(\s*0\s+\.\s+""([^""]*)""\s*\)")
                types.Add(m.Groups(1).Value.ToUpperInvariant())
            Next
            Return Autodesk.AutoCAD.Interop.Common.ComSupport.Blocks(db).Where(Function(b) b.IsLayout).SelectMany(Function(b) b.LiveEntities()).
                Where(Function(e) types.Count = 0 OrElse types.Contains(e.DxfName.ToUpperInvariant())).ToList()
        End Function

        Private Shared Function P(pt As Point3d) As String
            Return pt.X.ToString("R", Inv) & "," & pt.Y.ToString("R", Inv) & "," & pt.Z.ToString("R", Inv)
        End Function

        Private Shared Function Quote(s As String) As String
            If s.IndexOfAny({" "c, """"c}) < 0 AndAlso s.Length > 0 Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function
    End Class

End Namespace
