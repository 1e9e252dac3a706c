' Stand-in for the maker's licence service (TORTERIO.RegUpdate), which cannot be had here.
' It always refuses: no key, setting or date makes it answer True.
Namespace TORTERIO.RegUpdate.Registration

    Public Class Registration

        ''' <summary>Licence check; the stand-in always answers "not registered".</summary>
        Public Shared Function TORTERIO_isregistered(Product As String, Version As String, SubVersion As String, FileDate As String, ShowDialog As Boolean, Silent As Boolean, Key As String, Online As Boolean) As Boolean
            Return False
        End Function

    End Class

End Namespace
