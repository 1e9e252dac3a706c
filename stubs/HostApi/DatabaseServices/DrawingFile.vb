' Part of the host stand-in, written from the project's calls: the stand-in's drawing file, a plain text
' format a person can write by hand (the host's own binary format is not available here).
'
'   Database Clayer=0 Insbase=0,0,0
'   LayerTableRecord Handle=10 Name=WALL Color=1 IsLocked=True
'   Line Handle=20 Owner=*Model_Space Layer=WALL StartPoint=0,0,0 EndPoint=100,0,0
'   BlockReference Handle=2A Owner=*Model_Space Layer=0 Block=TITLE Position=10,10,0
'   AttributeReference Handle=2B Owner=2A Layer=0 Tag=NAME TextString="Hall 1" Position=12,11,0
'
' One object a line: its type name (a class of the DatabaseServices namespace), then Name=Value pairs
' separated by spaces. A value with spaces or quotes stands in double quotes (a quote inside doubled).
' Points are x,y,z with "." decimals. Handle (hex) may be left out; it is then assigned on reading.
' Owner names the owning block by name (e.g. *Model_Space, TITLE) or any owner by handle; left out it
' is the object's usual owner: the table for a table record, the layout dictionary for a layout, model
' space for an entity, the nearest BlockReference above for an AttributeReference. Key is the entry name
' of an object in a dictionary. References to table records are written by name (Layer=WALL, Block=TITLE).
' Lines starting with # are comments. The first line "Database …" holds the drawing's own variables and,
' as SaveAs writes it, the version it was saved in (Version=AC1024; reading passes over it).
' Whatever the file leaves out is created with its defaults: layer 0, text style Standard, linetypes
' ByBlock, ByLayer and Continuous, *Model_Space and *Paper_Space with the layouts "Model" and "Layout1".
' The properties written are each object's public read/write properties of simple types (found by
' reflection), so new classes and properties are read and written without more code here. A property
' whose value equals that of a new object is left out.

Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend NotInheritable Class DrawingFile

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Sub New()
        End Sub

        ' ================= properties =================

        Friend NotInheritable Class SavedProperty
            Public Prop As PropertyInfo
            Public Name As String
            Public Table As Type
        End Class

        Private Shared ReadOnly PropertyCache As New Dictionary(Of Type, List(Of SavedProperty))
        Private Shared ReadOnly DefaultCache As New Dictionary(Of Type, Object)

        Private Shared Function IsSimple(t As Type) As Boolean
            Return t Is GetType(String) OrElse t Is GetType(Double) OrElse t Is GetType(Integer) OrElse t Is GetType(Short) OrElse
                t Is GetType(Long) OrElse t Is GetType(Boolean) OrElse t Is GetType(Byte) OrElse t.IsEnum OrElse
                t Is GetType(Point3d) OrElse t Is GetType(Vector3d) OrElse t Is GetType(Point2d) OrElse t Is GetType(Scale3d) OrElse
                t Is GetType(ObjectId) OrElse t Is GetType(Color) OrElse t Is GetType(Transparency)
        End Function

        ''' <summary>The properties written for a type, base class ones first.</summary>
        Friend Shared Function SavedProperties(t As Type) As List(Of SavedProperty)
            SyncLock PropertyCache
                Dim result As List(Of SavedProperty) = Nothing
                If PropertyCache.TryGetValue(t, result) Then Return result
                result = New List(Of SavedProperty)
                Dim levels As New List(Of Type)
                Dim cur = t
                While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                    levels.Insert(0, cur)
                    cur = cur.BaseType
                End While
                Const flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly
                Dim seen As New HashSet(Of String)
                For Each level In levels
                    For Each p In level.GetProperties(flags)
                        If Not seen.Add(p.Name) Then Continue For
                        ' The most derived declaration decides (an override may say NotSaved).
                        Dim decl = p
                        For i = levels.Count - 1 To levels.IndexOf(level) Step -1
                            Dim d = levels(i).GetProperty(p.Name, flags)
                            If d IsNot Nothing Then decl = d : Exit For
                        Next
                        If decl.GetIndexParameters().Length > 0 OrElse Not IsSimple(decl.PropertyType) Then Continue For
                        If decl.GetCustomAttributes(GetType(NotSavedAttribute), False).Length > 0 Then Continue For
                        Dim saved = CType(decl.GetCustomAttributes(GetType(SavedAttribute), False).FirstOrDefault(), SavedAttribute)
                        Dim publicGet = decl.GetGetMethod(False) IsNot Nothing
                        If decl.GetSetMethod(True) Is Nothing OrElse decl.GetGetMethod(True) Is Nothing Then Continue For
                        If Not publicGet AndAlso saved Is Nothing Then Continue For
                        result.Add(New SavedProperty With {
                            .Prop = decl,
                            .Name = If(saved IsNot Nothing AndAlso saved.Name IsNot Nothing, saved.Name, decl.Name),
                            .Table = If(saved Is Nothing, Nothing, saved.Table)})
                    Next
                Next
                PropertyCache(t) = result
                Return result
            End SyncLock
        End Function

        ''' <summary>A new object of the type, to tell which values are defaults.</summary>
        Private Shared Function DefaultOf(t As Type) As Object
            SyncLock DefaultCache
                Dim o As Object = Nothing
                If Not DefaultCache.TryGetValue(t, o) Then
                    Try
                        o = If(t Is GetType(Database), New Database(False, True), Activator.CreateInstance(t, True))
                    Catch ex As System.Exception
                        o = Nothing
                    End Try
                    DefaultCache(t) = o
                End If
                Return o
            End SyncLock
        End Function

        ' ================= values =================

        Private Shared Function D(x As Double) As String
            Return x.ToString("R", Inv)
        End Function

        ''' <summary>The text of a value; Nothing for a null id (then the property is left out).</summary>
        Private Shared Function FormatValue(v As Object, sp As SavedProperty, db As Database) As String
            If v Is Nothing Then Return Nothing
            Select Case True
                Case TypeOf v Is String : Return CStr(v)
                Case TypeOf v Is Double : Return D(CDbl(v))
                Case TypeOf v Is Boolean : Return If(CBool(v), "True", "False")
                Case TypeOf v Is Point3d
                    Dim p = CType(v, Point3d) : Return D(p.X) & "," & D(p.Y) & "," & D(p.Z)
                Case TypeOf v Is Vector3d
                    Dim p = CType(v, Vector3d) : Return D(p.X) & "," & D(p.Y) & "," & D(p.Z)
                Case TypeOf v Is Scale3d
                    Dim p = CType(v, Scale3d) : Return D(p.X) & "," & D(p.Y) & "," & D(p.Z)
                Case TypeOf v Is Point2d
                    Dim p = CType(v, Point2d) : Return D(p.X) & "," & D(p.Y)
                Case TypeOf v Is ObjectId
                    Dim id = CType(v, ObjectId)
                    If id.IsNull Then Return Nothing
                    If sp IsNot Nothing AndAlso sp.Table IsNot Nothing Then
                        Dim rec = TryCast(id.Database.Find(id.HandleValue), SymbolTableRecord)
                        If rec IsNot Nothing Then Return rec.Name
                    End If
                    Return id.Handle.ToString()
                Case TypeOf v Is IFormattable : Return CType(v, IFormattable).ToString(Nothing, Inv)
                Case Else : Return v.ToString()
            End Select
        End Function

        Private Shared Function Numbers(text As String, count As Integer) As Double()
            Dim parts = text.Split(","c)
            If parts.Length < 2 OrElse parts.Length > count Then Throw New FormatException("expected " & count & " numbers separated by commas: " & text)
            Dim n(count - 1) As Double
            For i = 0 To parts.Length - 1
                n(i) = Double.Parse(parts(i).Trim(), NumberStyles.Float, Inv)
            Next
            Return n
        End Function

        Private Shared Function ParseValue(text As String, sp As SavedProperty, db As Database) As Object
            Dim t = sp.Prop.PropertyType
            If t Is GetType(String) Then Return text
            If t Is GetType(Double) Then Return Double.Parse(text, NumberStyles.Float, Inv)
            If t Is GetType(Integer) Then Return Integer.Parse(text, Inv)
            If t Is GetType(Short) Then Return Short.Parse(text, Inv)
            If t Is GetType(Long) Then Return Long.Parse(text, Inv)
            If t Is GetType(Byte) Then Return Byte.Parse(text, Inv)
            If t Is GetType(Boolean) Then
                If text = "1" Then Return True
                If text = "0" Then Return False
                Return Boolean.Parse(text)
            End If
            If t.IsEnum Then Return [Enum].Parse(t, text, True)
            If t Is GetType(Point3d) Then
                Dim n = Numbers(text, 3)
                Return New Point3d(n(0), n(1), n(2))
            End If
            If t Is GetType(Vector3d) Then
                Dim n = Numbers(text, 3)
                Return New Vector3d(n(0), n(1), n(2))
            End If
            If t Is GetType(Point2d) Then
                Dim n = Numbers(text, 2)
                Return New Point2d(n(0), n(1))
            End If
            If t Is GetType(Scale3d) Then
                Dim n = Numbers(text, 3)
                Return New Scale3d(n(0), n(1), n(2))
            End If
            If t Is GetType(Color) Then Return Color.Parse(text)
            If t Is GetType(Transparency) Then Return Transparency.Parse(text)
            If t Is GetType(ObjectId) Then
                If sp.Table IsNot Nothing Then
                    Dim rec = FindRecord(db, sp.Table, text)
                    If rec IsNot Nothing Then Return rec.ObjectId
                End If
                Dim h = ParseHandle(text)
                If db.Find(h) Is Nothing Then Throw New FormatException("no object named or with handle " & text)
                Return New ObjectId(db, h)
            End If
            Throw New FormatException("cannot read a " & t.Name)
        End Function

        Private Shared Function FindRecord(db As Database, recordType As Type, name As String) As SymbolTableRecord
            Dim erasedOne As SymbolTableRecord = Nothing
            For Each o In db.Objects.Values
                Dim r = TryCast(o, SymbolTableRecord)
                If r IsNot Nothing AndAlso recordType.IsInstanceOfType(r) AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    If Not r.IsErased Then Return r
                    erasedOne = r
                End If
            Next
            Return erasedOne
        End Function

        Private Shared Function ParseHandle(text As String) As Long
            Dim h As Long
            If Not Long.TryParse(text, NumberStyles.AllowHexSpecifier, Inv, h) OrElse h <= 0 Then Throw New FormatException("not a handle: " & text)
            Return h
        End Function

        Private Shared Function Quote(s As String) As String
            If s.Length > 0 AndAlso Not s.Any(Function(c) Char.IsWhiteSpace(c) OrElse c = """"c) Then Return s
            Return """" & s.Replace("""", """""") & """"
        End Function

        ''' <summary>Splits a line into its words; a quoted part keeps its spaces and loses its quotes.</summary>
        Private Shared Function Tokenize(line As String) As List(Of String)
            Dim tokens As New List(Of String)
            Dim sb As New StringBuilder()
            Dim inWord = False, inQuotes = False
            Dim i = 0
            While i < line.Length
                Dim c = line(i)
                If inQuotes Then
                    If c = """"c Then
                        If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                            sb.Append(""""c) : i += 1
                        Else
                            inQuotes = False
                        End If
                    Else
                        sb.Append(c)
                    End If
                ElseIf c = """"c Then
                    inQuotes = True : inWord = True
                ElseIf Char.IsWhiteSpace(c) Then
                    If inWord Then tokens.Add(sb.ToString()) : sb.Clear() : inWord = False
                Else
                    sb.Append(c) : inWord = True
                End If
                i += 1
            End While
            If inQuotes Then Throw New FormatException("a quote is not closed")
            If inWord Then tokens.Add(sb.ToString())
            Return tokens
        End Function

        ' ================= writing =================

        Private Shared Function PropertyWords(o As Object, db As Database) As List(Of String)
            Dim words As New List(Of String)
            Dim fresh = DefaultOf(o.GetType())
            For Each sp In SavedProperties(o.GetType())
                Dim text As String
                Try
                    text = FormatValue(sp.Prop.GetValue(o), sp, db)
                Catch ex As System.Exception
                    Continue For
                End Try
                If text Is Nothing Then Continue For
                If fresh IsNot Nothing Then
                    Try
                        If text = FormatValue(sp.Prop.GetValue(fresh), sp, db) Then Continue For
                    Catch ex As System.Exception
                    End Try
                End If
                words.Add(sp.Name & "=" & Quote(text))
            Next
            Return words
        End Function

        Private Shared Function ObjectLine(o As DBObject) As String
            Dim db = o.Database
            Dim words As New List(Of String) From {o.GetType().Name, "Handle=" & o.Handle.ToString()}
            Dim owner = db.Find(o.OwnerHandle)
            Dim layoutDict = db.Find(db.LayoutDictionaryId.HandleValue)
            If owner IsNot Nothing Then
                Dim usual = (TypeOf o Is SymbolTableRecord AndAlso TypeOf owner Is SymbolTable) OrElse
                            (TypeOf o Is Layout AndAlso owner Is layoutDict)
                If Not usual Then
                    If TypeOf owner Is BlockTableRecord Then
                        words.Add("Owner=" & Quote(CType(owner, BlockTableRecord).Name))
                    Else
                        words.Add("Owner=" & owner.Handle.ToString())
                    End If
                End If
                Dim dict = TryCast(owner, DBDictionary)
                If dict IsNot Nothing Then
                    Dim key = dict.KeyOf(o.HandleValue)
                    If key IsNot Nothing AndAlso Not (TypeOf o Is Layout AndAlso key = CType(o, Layout).LayoutName) Then words.Add("Key=" & Quote(key))
                End If
            End If
            words.AddRange(PropertyWords(o, db))
            Return String.Join(" ", words)
        End Function

        ''' <summary>The drawing as lines of the file: the header, then each object followed by the objects it owns.</summary>
        Friend Shared Function Lines(db As Database) As List(Of String)
            Dim result As New List(Of String) From {String.Join(" ", {"Database"}.Concat(PropertyWords(db, db)))}
            Dim done As New HashSet(Of DBObject)
            Dim visit As Action(Of DBObject) = Nothing
            visit = Sub(o)
                        If o Is Nothing OrElse o.IsErased OrElse Not done.Add(o) Then Return
                        result.Add(ObjectLine(o))
                        For Each c In o.Children()
                            visit(c)
                        Next
                    End Sub
            Dim all = db.Objects.Values.OrderBy(Function(o) o.HandleValue).ToList()
            For Each o In all
                If db.Find(o.OwnerHandle) Is Nothing Then visit(o)
            Next
            For Each o In all
                Dim owner = db.Find(o.OwnerHandle)
                If owner IsNot Nothing AndAlso (owner.IsErased OrElse Not done.Contains(owner)) Then Continue For
                If Not o.IsErasedOrOwnerErased Then visit(o)
            Next
            Return result
        End Function

        ''' <summary>Writes the drawing; the header names the version it is saved in (Version=AC1027), which reading passes over.</summary>
        Friend Shared Sub Write(db As Database, fileName As String, version As DwgVersion)
            Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName))
            If Not IO.Directory.Exists(dir) Then Throw New Runtime.Exception(ErrorStatus.FileNotFound, dir)
            Dim result = Lines(db)
            result(0) = "Database Version=" & If(version = DwgVersion.Current, "AC1027", version.ToString()) & result(0).Substring("Database".Length)
            ' The same text lines are written whatever DwgVersion is passed, so only the Version
            ' word of the header tells versions apart, whereas the host's SaveAs writes the binary
            ' drawing format of the version asked for.
            IO.File.WriteAllLines(fileName, result, New UTF8Encoding(False))
        End Sub

        ' ================= reading =================

        Private NotInheritable Class Entry
            Public LineNo As Integer
            Public TypeName As String
            Public Props As New List(Of KeyValuePair(Of String, String))
            Public Obj As DBObject

            Public Function Take(name As String) As String
                Dim i = Props.FindIndex(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Return Nothing
                Dim v = Props(i).Value
                Props.RemoveAt(i)
                Return v
            End Function
        End Class

        Private Shared Function Fail(e As Entry, message As String) As Runtime.Exception
            Return New Runtime.Exception(ErrorStatus.FilerError, "line " & e.LineNo & " (" & e.TypeName & "): " & message)
        End Function

        Private Shared Sub SetProperty(db As Database, e As Entry, name As String, value As String)
            Dim target As Object = If(e.Obj, CObj(db))
            Dim sp = SavedProperties(target.GetType()).FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            If sp Is Nothing Then Throw Fail(e, "no property " & name)
            Try
                sp.Prop.SetValue(target, ParseValue(value, sp, db))
            Catch ex As TargetInvocationException
                Throw Fail(e, name & "=" & value & ": " & ex.InnerException.Message)
            Catch ex As System.Exception When Not TypeOf ex Is Runtime.Exception
                Throw Fail(e, name & "=" & value & ": " & ex.Message)
            End Try
        End Sub

        Private Shared Function ResolveOwner(db As Database, e As Entry, text As String) As DBObject
            Dim bt = TryCast(FindRecord(db, GetType(BlockTableRecord), text), BlockTableRecord)
            If bt IsNot Nothing Then Return bt
            Dim h As Long
            Try
                h = ParseHandle(text)
            Catch ex As FormatException
                Throw Fail(e, "no block named " & text)
            End Try
            Dim o = db.Find(h)
            If o Is Nothing Then Throw Fail(e, "no owner with handle " & text)
            Return o
        End Function

        Private Shared Sub Attach(e As Entry, owner As DBObject, key As String)
            e.Obj.OwnerHandle = owner.HandleValue
            Try
                owner.AddChildOnLoad(e.Obj, key)
            Catch ex As Runtime.Exception
                Throw Fail(e, ex.Message)
            End Try
        End Sub

        Friend Shared Sub Read(db As Database, fileName As String)
            Dim entries As New List(Of Entry)
            Dim header As New List(Of Entry)
            Dim lineNo = 0
            For Each raw In IO.File.ReadAllLines(fileName)
                lineNo += 1
                Dim line = raw.Trim()
                If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
                Dim e As New Entry With {.LineNo = lineNo}
                Dim words As List(Of String)
                Try
                    words = Tokenize(line)
                Catch ex As FormatException
                    Throw New Runtime.Exception(ErrorStatus.FilerError, "line " & lineNo & ": " & ex.Message)
                End Try
                e.TypeName = words(0)
                For Each w In words.Skip(1)
                    Dim eq = w.IndexOf("="c)
                    If eq <= 0 Then Throw Fail(e, "expected Name=Value, found " & w)
                    e.Props.Add(New KeyValuePair(Of String, String)(w.Substring(0, eq), w.Substring(eq + 1)))
                Next
                If e.TypeName.Equals("Database", StringComparison.OrdinalIgnoreCase) Then header.Add(e) Else entries.Add(e)
            Next

            db.Clear()
            db.Loading = True
            Try
                ' 1. The objects, with their handles (given ones first).
                For Each e In entries
                    Dim t = GetType(DBObject).Assembly.GetType("Autodesk.AutoCAD.DatabaseServices." & e.TypeName, False, True)
                    If t Is Nothing OrElse Not GetType(DBObject).IsAssignableFrom(t) OrElse t.IsAbstract Then Throw Fail(e, "unknown object type")
                    e.Obj = CType(Activator.CreateInstance(t, True), DBObject)
                Next
                Dim pendingHandle As New List(Of Entry)
                For Each e In entries
                    Dim h = e.Take("Handle")
                    If h Is Nothing Then
                        pendingHandle.Add(e)
                    Else
                        Try
                            db.AddObject(e.Obj, ParseHandle(h))
                        Catch ex As System.Exception
                            Throw Fail(e, ex.Message)
                        End Try
                    End If
                Next
                For Each e In pendingHandle
                    db.AddObject(e.Obj, 0)
                Next

                ' 2. Names first: owners and references are found by name.
                For Each e In entries
                    For Each n In {"Name", "LayoutName"}
                        Dim v = e.Take(n)
                        If v IsNot Nothing Then SetProperty(db, e, n, v)
                    Next
                Next

                ' 3. Tables, the named objects dictionary, table records and dictionaries in their places.
                Dim owners As New Dictionary(Of Entry, String)
                Dim keys As New Dictionary(Of Entry, String)
                For Each e In entries
                    owners(e) = e.Take("Owner")
                    keys(e) = e.Take("Key")
                Next
                Dim nodEntry = entries.FirstOrDefault(Function(e) TypeOf e.Obj Is DBDictionary AndAlso owners(e) Is Nothing AndAlso keys(e) Is Nothing)
                For Each e In entries
                    If TypeOf e.Obj Is DBDictionary AndAlso e IsNot nodEntry AndAlso owners(e) Is Nothing AndAlso keys(e) Is Nothing Then Throw Fail(e, "a second dictionary without Owner and Key")
                Next
                For Each e In entries.Where(Function(x) TypeOf x.Obj Is SymbolTable)
                    If owners(e) IsNot Nothing Then Throw Fail(e, "a table has no owner")
                Next
                ' Until they are placed, the other dictionaries must not pass for the named objects dictionary.
                For Each e In entries
                    If TypeOf e.Obj Is DBDictionary AndAlso e IsNot nodEntry Then e.Obj.OwnerHandle = -1
                Next
                db.EnsureTablesAndNod()
                Dim nod = db.NamedObjects()
                For Each e In entries
                    If TypeOf e.Obj Is SymbolTableRecord Then
                        Dim owner As DBObject
                        If owners(e) IsNot Nothing Then
                            owner = ResolveOwner(db, e, owners(e))
                        Else
                            owner = db.Objects.Values.OfType(Of SymbolTable)().Where(Function(tb) tb.RecordType.IsInstanceOfType(e.Obj)).OrderBy(Function(tb) tb.HandleValue).FirstOrDefault()
                            ' The dimension style table is made when first asked for.
                            If owner Is Nothing AndAlso TypeOf e.Obj Is DimStyleTableRecord Then owner = db.Find(db.DimStyleTableId.HandleValue)
                        End If
                        Attach(e, owner, Nothing)
                    ElseIf TypeOf e.Obj Is DBDictionary AndAlso e IsNot nodEntry Then
                        Attach(e, If(owners(e) Is Nothing, nod, ResolveOwner(db, e, owners(e))), keys(e))
                    End If
                Next

                ' 4. What every drawing has, where the file left it out.
                db.EnsureDefaults()

                ' 5. All other owners, in the order of the file.
                Dim layoutDict = db.Find(db.LayoutDictionaryId.HandleValue)
                Dim modelSpace = db.Block(BlockTableRecord.ModelSpace)
                Dim lastInsert As DBObject = Nothing
                For Each e In entries
                    If TypeOf e.Obj Is SymbolTableRecord OrElse TypeOf e.Obj Is DBDictionary OrElse TypeOf e.Obj Is SymbolTable Then Continue For
                    Dim owner As DBObject = Nothing
                    If owners(e) IsNot Nothing Then
                        owner = ResolveOwner(db, e, owners(e))
                    ElseIf TypeOf e.Obj Is Layout Then
                        owner = layoutDict
                    ElseIf TypeOf e.Obj Is AttributeReference Then
                        owner = lastInsert
                        If owner Is Nothing Then Throw Fail(e, "an attribute without a block reference above it")
                    ElseIf TypeOf e.Obj Is Entity Then
                        owner = modelSpace
                    End If
                    If owner IsNot Nothing Then
                        Dim key = keys(e)
                        If key Is Nothing AndAlso TypeOf e.Obj Is Layout Then key = CType(e.Obj, Layout).LayoutName
                        Attach(e, owner, key)
                    End If
                    If TypeOf e.Obj Is BlockReference Then lastInsert = e.Obj
                Next

                ' 6. The remaining properties, then the defaults of entities that the file left open.
                For Each e In entries
                    For Each p In e.Props
                        SetProperty(db, e, p.Key, p.Value)
                    Next
                    Dim ent = TryCast(e.Obj, Entity)
                    If ent IsNot Nothing Then
                        If ent.LayerId.IsNull Then ent.Layer = "0"
                        ent.TakeDatabaseDefaults(db)
                    End If
                Next
                For Each e In header
                    e.Take("Version")
                    For Each p In e.Props
                        SetProperty(db, e, p.Key, p.Value)
                    Next
                Next
                db.EnsureLayouts()
            Finally
                db.Loading = False
            End Try
        End Sub
    End Class

End Namespace
