' Part of the host stand-in, written from the project's calls: the runtime namespace of the host's .NET API
' (the command attribute, the extension-application interface, the host's exception and its status codes).

Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>How a command behaves in the host; the stand-in runs every command the same way.</summary>
    <Flags>
    Public Enum CommandFlags
        Redraw = 4
        UsePickSet = 8
    End Enum

    ''' <summary>Marks a method as a command; the host program runs it when its name is typed.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
    End Class

    ''' <summary>A plug-in's entry point: the host calls Initialize after loading the assembly.</summary>
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    ''' <summary>The status codes the stand-in raises.</summary>
    Public Enum ErrorStatus
        OK = 0
        NotApplicable
        InvalidInput
        KeyNotFound
        DuplicateKey
        DuplicateRecordName
        NullObjectId
        WasErased
        NotOpenForWrite
        OnLockedLayer
        NoActiveTransactions
        NotInDatabase
        AlreadyInDb
        WrongDatabase
        FileNotFound
        FilerError
        InvalidKey
        WrongObjectType
    End Enum

    ''' <summary>The host's exception; code that imports this namespace catches it as plain Exception.</summary>
    Public Class Exception
        Inherits System.Exception

        Public Sub New(status As ErrorStatus)
            MyBase.New("e" & status.ToString())
            Me.ErrorStatus = status
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New("e" & status.ToString() & ": " & message)
            Me.ErrorStatus = status
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
            Me.ErrorStatus = ErrorStatus.NotApplicable
        End Sub

        Public ReadOnly Property ErrorStatus As ErrorStatus
    End Class

End Namespace
