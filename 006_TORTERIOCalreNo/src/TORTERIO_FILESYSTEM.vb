''' <summary>
''' Wraps My.Computer.FileSystem calls for creating directories and for deleting, copying and
''' checking files, and reports success as a Boolean instead of throwing. Creating a directory
''' returns True when it already exists and False when a file holds that path. On failure it shows
''' the error in a message box titled with the product name. Deleting returns True when the file is
''' absent and False only when deletion throws. Copying needs an existing source and removes an
''' existing target only when overwrite is True; otherwise the copy is skipped, and success is
''' confirmed by checking that the target exists afterward.
''' </summary>
Module TORTERIO_FILESYSTEM
    Function TORTERIO_CREATEDIR(ByRef t_dirname As String, Optional ByRef t_debug As Boolean = False) As Boolean
        TORTERIO_CREATEDIR = False
        If My.Computer.FileSystem.DirectoryExists(t_dirname) Then
            TORTERIO_CREATEDIR = True
        ElseIf My.Computer.FileSystem.FileExists(t_dirname) Then
            TORTERIO_CREATEDIR = False
        Else
            Try
                My.Computer.FileSystem.CreateDirectory(t_dirname)
                TORTERIO_CREATEDIR = My.Computer.FileSystem.DirectoryExists(t_dirname)
            Catch ex As Exception
                TORTERIO_FILESYSTEM_ERROR("TORTERIO_CREATEDIR (" & t_dirname & ")", ex.Message)
                TORTERIO_CREATEDIR = False
            End Try
        End If
    End Function
    Sub TORTERIO_FILESYSTEM_ERROR(ByRef t_str1 As String, Optional ByRef t_str2 As String = "---")
        Dim result As Integer
        result = MsgBox("Error in: " & t_str1 & vbNewLine & t_str2, vbOKOnly, UCase(My.Application.Info.ProductName) & "- Error")
    End Sub

    Function TORTERIO_FILEDELETE(FileName As String) As Boolean
        TORTERIO_FILEDELETE = True
        Try
            If My.Computer.FileSystem.FileExists(FileName) = True Then
                My.Computer.FileSystem.DeleteFile(FileName)
            End If
        Catch ex As Exception
            TORTERIO_FILEDELETE = False
        End Try
    End Function
    Function TORTERIO_FILECOPY(ByVal from_file As String, ByVal to_file As String, Optional ByRef overwrite As Boolean = False) As Boolean
        TORTERIO_FILECOPY = False
        If My.Computer.FileSystem.FileExists(from_file) Then 'Quelldatei vorhanden
            If My.Computer.FileSystem.FileExists(to_file) = True And overwrite = True Then 'Zieldatei vorhanden und überschreibkennung true
                Try
                    My.Computer.FileSystem.DeleteFile(to_file)
                Catch ex As Exception

                End Try
            End If
            If Not My.Computer.FileSystem.FileExists(to_file) Then
                Try
                    My.Computer.FileSystem.CopyFile(from_file, to_file)
                    TORTERIO_FILECOPY = My.Computer.FileSystem.FileExists(to_file)
                Catch ex As Exception

                End Try


            End If
        End If
    End Function
    Function TORTERIO_FILEEXIST(from_file As String) As Boolean
        TORTERIO_FILEEXIST = My.Computer.FileSystem.FileExists(from_file)
    End Function
    Function TORTERIO_DIREXIST(DirName As String) As Boolean
        TORTERIO_DIREXIST = My.Computer.FileSystem.DirectoryExists(DirName)
    End Function
End Module
