' Part of the host stand-in, written from the project's calls: more of the application and its documents:
' the event raised when a system variable is set, the main window (the host program has none on screen;
' the stand-in's main window fills the primary screen), and closing a document (with or without saving).
' Closing the active document activates the last one opened before it.

Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class SystemVariableChangedEventArgs
        Inherits EventArgs

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Delegate Sub SystemVariableChangedEventHandler(sender As Object, e As SystemVariableChangedEventArgs)

    Partial Public NotInheritable Class DocumentCollection

        ''' <summary>Takes the document out of the collection; the last other one becomes active.</summary>
        Friend Sub Close(doc As Document)
            _documents.Remove(doc)
            If _active Is doc Then
                If _documents.Count > 0 Then
                    Activate(_documents(_documents.Count - 1))
                Else
                    _active = Nothing
                    HostApplicationServices.WorkingDatabase = Nothing
                End If
            End If
        End Sub
    End Class

    Partial Public NotInheritable Class Document

        Private _closed As Boolean

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Sub CloseAndDiscard()
            If _closed Then Return
            RaiseBeginDocumentClose()
            _closed = True
            Core.Application.DocumentManager.Close(Me)
            _database.Dispose()
        End Sub

        ''' <summary>Saves the drawing to the file (raising BeginSave), then closes the document.</summary>
        Public Sub CloseAndSave(fileName As String)
            If _closed Then Return
            _database.SaveAs(fileName, DwgVersion.Current)
            CloseAndDiscard()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Partial Public Class Application

        Public Shared Event SystemVariableChanged As SystemVariableChangedEventHandler

        Friend Shared Sub RaiseSystemVariableChanged(name As String)
            RaiseEvent SystemVariableChanged(Nothing, New SystemVariableChangedEventArgs(name))
        End Sub

        Public Shared ReadOnly Property MainWindow As Autodesk.AutoCAD.Windows.Window
            Get
                Return Autodesk.AutoCAD.Windows.Window.MainWindowOfHost
            End Get
        End Property
    End Class

End Namespace
