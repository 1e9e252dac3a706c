' Part of the host stand-in, written from the project's calls: the host's own side, which the project's code
' never calls. The host program (stubs/AcadHost) and the tests use it to open drawings, load plug-ins,
' answer prompts and run commands, the way a user at the host would.

Imports System.Reflection
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Namespace HostStandIn

    ''' <summary>The lines that answer prompts: queued lines first, then the Reader (standard input in the host program).</summary>
    Public NotInheritable Class HostInput

        Private ReadOnly _queue As New Queue(Of String)
        ' Words of text sent to the command line; they come before all other answers.
        Private ReadOnly _front As New Queue(Of String)
        ' Whether a line break of the sent text (not a space) follows each front word, in the same order.
        Private ReadOnly _frontLineEnds As New Queue(Of Boolean)
        Private _lastEndedLine As Boolean = True

        Friend Sub New()
        End Sub

        ''' <summary>Where answers come from when the queue is empty (Nothing: the prompt is cancelled).</summary>
        Public Property Reader As Func(Of String)

        Public Sub Enqueue(ParamArray lines As String())
            For Each l In lines
                _queue.Enqueue(l)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _queue.Count
            End Get
        End Property

        Public Sub Clear()
            _queue.Clear()
            ClearFront()
        End Sub

        Friend Sub PushFront(words As IEnumerable(Of String), Optional lineEnds As IEnumerable(Of Boolean) = Nothing)
            Dim ends = If(lineEnds, words.Select(Function(w) False)).ToList()
            Dim i = 0
            For Each w In words
                _front.Enqueue(w)
                _frontLineEnds.Enqueue(i < ends.Count AndAlso ends(i))
                i += 1
            Next
        End Sub

        Friend Function TakeFront() As String
            If _front.Count = 0 Then Return Nothing
            _frontLineEnds.Dequeue()
            Return _front.Dequeue()
        End Function

        Friend Sub ClearFront()
            _front.Clear()
            _frontLineEnds.Clear()
        End Sub

        ''' <summary>
        ''' The answer of a prompt that takes spaces (a file name): the sent words up to the end of their line,
        ''' joined by spaces, else the next answer line. With onSameLine only the rest of a line already begun ("" if none).
        ''' </summary>
        Friend Function NextRestOfLine(Optional onSameLine As Boolean = False) As String
            If _front.Count = 0 OrElse (onSameLine AndAlso _lastEndedLine) Then Return If(onSameLine, "", NextLine())
            Dim words As New List(Of String)
            Do While _front.Count > 0
                Dim ends = _frontLineEnds.Dequeue()
                words.Add(_front.Dequeue())
                If ends Then Exit Do
            Loop
            _lastEndedLine = True
            Return String.Join(" ", words)
        End Function

        ''' <summary>The next answer line, or Nothing when there is none.</summary>
        Public Function NextLine() As String
            If _front.Count > 0 Then
                _lastEndedLine = _frontLineEnds.Dequeue()
                Return _front.Dequeue()
            End If
            If _queue.Count > 0 Then Return _queue.Dequeue()
            If Reader IsNot Nothing Then Return Reader.Invoke()
            Return Nothing
        End Function
    End Class

    ''' <summary>The host: documents, plug-ins, commands and the host's own commands.</summary>
    Public NotInheritable Class Host

        Private Sub New()
        End Sub

        Private Shared ReadOnly _input As New HostInput()
        Private Shared ReadOnly _commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _instances As New Dictionary(Of Document, Dictionary(Of Type, Object))
        Private Shared ReadOnly _loaded As New List(Of Assembly)
        Private Shared ReadOnly _modeless As New List(Of Form)
        Private Shared _comApplication As Object
        Private Shared _resolverSet As Boolean

        ''' <summary>Answers for prompts.</summary>
        Public Shared ReadOnly Property Input As HostInput
            Get
                Return _input
            End Get
        End Property

        ''' <summary>Where the command line writes (standard output unless set).</summary>
        Public Shared Property Output As IO.TextWriter
            Get
                Return If(_output, Console.Out)
            End Get
            Set(value As IO.TextWriter)
                _output = value
            End Set
        End Property
        Private Shared _output As IO.TextWriter

        ''' <summary>The host's COM application object (Application.AcadApplication), made when it is first asked for.</summary>
        Friend Shared ReadOnly Property ComApplication As Object
            Get
                If _comApplication Is Nothing Then _comApplication = New Autodesk.AutoCAD.Interop.AcadApplication()
                Return _comApplication
            End Get
        End Property

        ' ---- documents ----

        ''' <summary>Opens a drawing file as the active document (raises DocumentActivated).</summary>
        Public Shared Function OpenDrawing(fileName As String) As Document
            Return Core.Application.DocumentManager.Open(fileName, False)
        End Function

        ''' <summary>A new drawing with the default contents as the active document; fileName is where QSAVE writes it.</summary>
        Public Shared Function NewDrawing(fileName As String) As Document
            Return Core.Application.DocumentManager.AddNew(fileName)
        End Function

        ''' <summary>The drawing as the lines LIST prints (the same lines as its file).</summary>
        Public Shared Function ListDrawing(db As Database) As List(Of String)
            Return DrawingFile.Lines(db)
        End Function

        ' ---- plug-ins ----

        ''' <summary>Loads a plug-in assembly: registers its commands, then calls Initialize of its extension applications.</summary>
        Public Shared Function LoadPlugin(fileName As String) As Assembly
            SetResolver()
            Dim asm = Assembly.LoadFrom(IO.Path.GetFullPath(fileName))
            LoadPlugin(asm)
            Return asm
        End Function

        Public Shared Sub LoadPlugin(asm As Assembly)
            If _loaded.Contains(asm) Then Return
            _loaded.Add(asm)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                For Each le In ex.LoaderExceptions
                    Output.WriteLine("Loading " & asm.GetName().Name & ": " & le.Message)
                Next
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            Const flags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly
            For Each t In types
                For Each m In t.GetMethods(flags)
                    For Each a In m.GetCustomAttributes(GetType(CommandMethodAttribute), False).Cast(Of CommandMethodAttribute)()
                        _commands(a.GlobalName) = m
                    Next
                Next
            Next
            For Each t In types
                If t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t) Then
                    Try
                        CType(Activator.CreateInstance(t, True), IExtensionApplication).Initialize()
                    Catch ex As System.Exception
                        Output.WriteLine("Initialize of " & t.FullName & " failed: " & If(ex.InnerException, ex).ToString())
                    End Try
                End If
            Next
        End Sub

        ' Dependencies of a plug-in are looked for next to the plug-ins; an assembly already loaded is used again.
        Private Shared Sub SetResolver()
            If _resolverSet Then Return
            _resolverSet = True
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender As Object, e As ResolveEventArgs) As Assembly
                    Dim name = New AssemblyName(e.Name).Name
                    Dim known = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = name)
                    If known IsNot Nothing Then Return known
                    For Each folder In _loaded.Select(Function(a) IO.Path.GetDirectoryName(a.Location)).Distinct()
                        Dim candidate = IO.Path.Combine(folder, name & ".dll")
                        If IO.File.Exists(candidate) Then Return Assembly.LoadFrom(candidate)
                    Next
                    Return Nothing
                End Function
        End Sub

        ' ---- commands ----

        ''' <summary>Runs a command of a loaded plug-in in the active document; False when no plug-in has it.</summary>
        Public Shared Function RunCommand(name As String) As Boolean
            Dim m As MethodInfo = Nothing
            If Not _commands.TryGetValue(name, m) Then Return False
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then
                Output.WriteLine("No drawing is open.")
                Return True
            End If
            Dim globalName = m.GetCustomAttributes(GetType(CommandMethodAttribute), False).Cast(Of CommandMethodAttribute)().
                First(Function(a) String.Equals(a.GlobalName, name, StringComparison.OrdinalIgnoreCase)).GlobalName
            doc.RaiseCommandWillStart(globalName)
            Try
                Dim target As Object = Nothing
                If Not m.IsStatic Then target = InstanceFor(doc, m.DeclaringType)
                m.Invoke(target, Nothing)
            Catch ex As TargetInvocationException
                Output.WriteLine("Command " & globalName & " failed: " & ex.InnerException.ToString())
            Finally
                doc.RaiseCommandEnded(globalName)
            End Try
            Return True
        End Function

        ''' <summary>The object of a command class for the document, created as for its commands (once per document).</summary>
        Public Shared Function CommandObject(doc As Document, t As Type) As Object
            Return InstanceFor(doc, t)
        End Function

        ' As in the host, a command class is created once per document.
        Private Shared Function InstanceFor(doc As Document, t As Type) As Object
            Dim perDoc As Dictionary(Of Type, Object) = Nothing
            If Not _instances.TryGetValue(doc, perDoc) Then
                perDoc = New Dictionary(Of Type, Object)
                _instances(doc) = perDoc
            End If
            Dim o As Object = Nothing
            If Not perDoc.TryGetValue(t, o) Then
                o = Activator.CreateInstance(t, True)
                perDoc(t) = o
            End If
            Return o
        End Function

        ''' <summary>
        ''' Runs one command line: a plug-in command or one of the host's own (QSAVE, SAVEAS file, PLOT, OPEN file,
        ''' LIST, QUIT). The prompts of the command take their answers from Input. Returns False for QUIT.
        ''' </summary>
        Public Shared Function Execute(line As String) As Boolean
            Dim text = If(line, "").Trim()
            If text.Length = 0 Then Return True
            Output.WriteLine("Command: " & text)
            Dim space = text.IndexOfAny({" "c, vbTab(0)})
            Dim name = If(space < 0, text, text.Substring(0, space)).TrimStart("_"c, "."c)
            Dim argument = If(space < 0, "", text.Substring(space + 1).Trim().Trim(""""c))
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            Try
                Select Case name.ToUpperInvariant()
                    Case "QUIT", "EXIT"
                        Return False
                    Case "OPEN"
                        If argument.Length = 0 Then argument = Input.NextLine()
                        OpenDrawing(argument)
                    Case "QSAVE", "SAVEAS", "PLOT", "LIST"
                        If doc Is Nothing Then
                            Output.WriteLine("No drawing is open.")
                            Return True
                        End If
                        doc.RaiseCommandWillStart(name)
                        Try
                            Select Case name.ToUpperInvariant()
                                Case "QSAVE"
                                    doc.Database.SaveAs(doc.Name, DwgVersion.Current)
                                Case "SAVEAS"
                                    If argument.Length = 0 Then argument = Input.NextLine()
                                    Dim full = IO.Path.GetFullPath(argument)
                                    doc.Database.SaveAs(full, DwgVersion.Current)
                                    doc.Name = full
                                Case "LIST"
                                    For Each l In DrawingFile.Lines(doc.Database)
                                        Output.WriteLine(l)
                                    Next
                                Case "PLOT"
                                    ' Nothing is printed here; the plot only raises the host's events.
                            End Select
                        Finally
                            doc.RaiseCommandEnded(name)
                        End Try
                    Case "EXPORT", "-FBXEXPORT"
                        If doc Is Nothing Then
                            Output.WriteLine("No drawing is open.")
                            Return True
                        End If
                        If name.ToUpperInvariant() = "EXPORT" Then HostCommands.Export(doc) Else HostCommands.FbxExport(doc)
                    Case Else
                        If Not RunCommand(name) Then Output.WriteLine("Unknown command """ & name & """.")
                End Select
            Catch ex As System.Exception
                Output.WriteLine(name.ToUpperInvariant() & " failed: " & ex.Message)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Runs text the code sends to the command line (e.g. "_.zoom _e "): the words are separated by spaces or
        ''' line breaks as Enter separates them at the host; the first word is a command, the words after it answer
        ''' its prompts, and words its prompts leave over are run as the next commands.
        ''' </summary>
        Public Shared Sub SendString(text As String)
            ' Each word, and whether a line break (not a space) follows it: a file name prompt takes its whole line.
            Dim words As New List(Of String), lineEnds As New List(Of Boolean)
            For Each l In If(text, "").Split({vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim ws = l.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To ws.Length - 1
                    words.Add(ws(i))
                    lineEnds.Add(i = ws.Length - 1)
                Next
            Next
            If words.Count = 0 Then Return
            _input.PushFront(words.Skip(1), lineEnds.Skip(1))
            Dim command = words(0)
            Do
                If Not Execute(command) Then Exit Do
                command = _input.TakeFront()
            Loop While command IsNot Nothing
            _input.ClearFront()
        End Sub

        ''' <summary>Moves the cursor (the host program has none) to the point (UCS) of the active document: its
        ''' editor reports what is under the cursor (PointMonitor, Rollover).</summary>
        Public Shared Sub HoverAt(point As Autodesk.AutoCAD.Geometry.Point3d, Optional aperture As Double = 0)
            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then doc.Editor.CursorAt(point, aperture)
        End Sub

        ' ---- windows ----

        Friend Shared Sub AddModelessWindow(f As Form)
            _modeless.RemoveAll(Function(x) x.IsDisposed)
            If Not _modeless.Contains(f) Then _modeless.Add(f)
        End Sub

        ''' <summary>
        ''' True while a window is open: one shown with ShowModelessDialog or any other form the plug-ins show
        ''' with Show() (as in the host, whose message loop serves every window of its UI thread). The host
        ''' program then keeps WinForms messages flowing.
        ''' </summary>
        Public Shared ReadOnly Property ModelessWindowOpen As Boolean
            Get
                _modeless.RemoveAll(Function(x) x.IsDisposed)
                Return _modeless.Any(Function(x) x.Visible) OrElse OpenForms().Any(Function(x) x.Visible)
            End Get
        End Property

        Private Shared Function OpenForms() As List(Of Form)
            Return System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
        End Function

        ''' <summary>Closes every open window (as the host does when it quits: each window's FormClosing runs).</summary>
        Public Shared Sub CloseWindows()
            For Each f In _modeless.Concat(OpenForms()).Distinct().ToList()
                If Not f.IsDisposed Then f.Close()
            Next
            _modeless.Clear()
        End Sub

        ''' <summary>Closes all documents and windows and forgets the per-document command objects (between tests).</summary>
        Public Shared Sub Reset()
            CloseWindows()
            _instances.Clear()
            _input.Clear()
            Core.Application.DocumentManager.CloseAll()
        End Sub
    End Class

End Namespace
