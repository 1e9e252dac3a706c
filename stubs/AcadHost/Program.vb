' Part of the host stand-in, written from the project's calls: the host program.
'   mono AcadHost.exe DRAWING [PLUGIN.dll ...]
' It runs in the culture the project is written for (de-DE), opens the drawing as the active document, loads
' the plug-ins (each IExtensionApplication's Initialize is called), then reads lines from standard input:
' a command name runs that command, the lines after it answer its prompts; the host's own commands are
' QSAVE, SAVEAS file, PLOT, OPEN file, LIST and QUIT. While a window is open (shown with ShowModelessDialog
' or with Show()), WinForms messages keep flowing while the program waits for input; on QUIT (or at the end
' of the input) the open windows are closed.

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Threading
Imports HostStandIn

Public Module Program

    Private ReadOnly Lines As New BlockingCollection(Of String)()

    ''' <summary>The next line of standard input (Nothing at its end), with window messages handled while waiting.</summary>
    Private Function ReadLine() As String
        Do
            Dim line As String = Nothing
            If Lines.TryTake(line, 50) Then Return line
            If Lines.IsCompleted Then Return Nothing
            If Host.ModelessWindowOpen Then System.Windows.Forms.Application.DoEvents()
        Loop
    End Function

    <STAThread>
    Public Function Main(args As String()) As Integer
        Dim culture = New CultureInfo("de-DE")
        Thread.CurrentThread.CurrentCulture = culture
        Thread.CurrentThread.CurrentUICulture = culture
        CultureInfo.DefaultThreadCurrentCulture = culture
        CultureInfo.DefaultThreadCurrentUICulture = culture

        If args.Length < 1 Then
            Console.Error.WriteLine("usage: AcadHost.exe DRAWING [PLUGIN.dll ...]")
            Return 2
        End If

        Try
            Host.OpenDrawing(args(0))
        Catch ex As Exception
            Console.Error.WriteLine("Cannot open " & args(0) & ": " & ex.Message)
            Return 1
        End Try
        For Each plugin In args.Skip(1)
            Try
                Host.LoadPlugin(plugin)
            Catch ex As Exception
                Console.Error.WriteLine("Cannot load " & plugin & ": " & ex.Message)
                Return 1
            End Try
        Next

        ' Standard input is read on its own thread so that windows stay responsive while the host waits.
        Dim reader As New Thread(Sub()
                                     Dim l = Console.In.ReadLine()
                                     While l IsNot Nothing
                                         Lines.Add(l)
                                         l = Console.In.ReadLine()
                                     End While
                                     Lines.CompleteAdding()
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Host.Input.Reader = AddressOf ReadLine

        Do
            Dim line = ReadLine()
            If line Is Nothing OrElse Not Host.Execute(line) Then Exit Do
        Loop
        ' As the host does when it quits, open windows are closed (their FormClosing runs).
        Host.CloseWindows()
        Console.Out.Flush()
        Return 0
    End Function

End Module

