''' <summary>
''' Sammelt die Meldungen der TORTERIO-Bibliotheken (Hinweise, Warnungen, Fehler) und zeigt sie in
''' F_MessagesMain an. Jede Meldung bekommt eine fortlaufende ID; ihr Key ist die ID als Text.
''' </summary>
Public Module TORTERIOMessaging

    ''' <summary>Meldungstypen als Flags; 0 (unknown) steht beim Filtern für alle Typen.</summary>
    <Flags()> _
    Public Enum MsgTypes As Integer
        ''' <summary>
        ''' Zero sets no bit, so typeMatches reads a filter of unknown as all types, while a message
        ''' stored as unknown matches no other filter.
        ''' </summary>
        unknown = 0
        '----- Hinweise (hellblau)
        IsError_Blue = 1
        ''' <summary>
        ''' Several names share each value, so they are interchangeable, and a stored Type cannot
        ''' show which alias was used.
        ''' </summary>
        Info = 1
        Hint = 1
        Standard = 1
        '----- Programmier- und Ablaufmeldungen
        Code = 2
        ''' <summary>
        ''' Each group has its own bit, so types can be combined with Or and tested with And.
        ''' </summary>
        TroubleShooting = 4
        LogOnly = 8
        Kill = 16
        ErrorLog = 32
        '----- Warnungen (gelb)
        IsError_NonCritical = 64
        Warning = 64
        gst_MsgTypes2_Error_Strg = 64
        '----- Fehler (rot)
        IsError_Critical = 128
        [Error] = 128
        Err = 128
        Exception = 128
        Critical = 128
        ErrorMsg = 128
        ErrorMessage = 128
        MsgErr = 128
        msgTypeERROR = 128
        msgTypeERRORCRIT = 128
        gst_MsgTypes2_Error_MsgBox = 128
        '----- Sammeltypen
        ErrorAll = 192
        ''' <summary>
        ''' 255 sets all eight bits from 1 to 128, so a message of this type passes every filter,
        ''' including ErrorAll.
        ''' </summary>
        All = 255
        AllTypes = 255
    End Enum

    ''' <summary>Eine gesammelte Meldung.</summary>
    Public Class TORTERIOMessage
        Public ID As Long
        Public Key As String
        Public Message As String
        Public MessageLong As String
        Public Type As MsgTypes
        Public DateTime As Date
        Public Source As String
        Public Obj As Object
    End Class

    ''' <summary>Alle Meldungen, Key = ID als Text.</summary>
    Public ReadOnly MessageColl As New Collection

    ''' <summary>
    ''' It only ever grows, so IDs are unique, start at 1 and rise in insertion order, and the text
    ''' keys never collide in MessageColl.
    ''' </summary>
    Private pLastID As Long = 0

    ''' <summary>Meldung mit Herkunft; ex ist eine Exception, VBs Err oder Nothing.</summary>
    Public Function MessageAdd(Msg As String, Source As String, ex As Object, Type As MsgTypes, ShowNow As Boolean, Optional Obj As Object = Nothing) As Long
        pLastID += 1
        Dim m As New TORTERIOMessage
        m.ID = pLastID
        m.Key = pLastID.ToString
        m.Message = Msg
        m.Source = Source
        m.Type = Type
        m.DateTime = Now
        m.Obj = Obj
        ' The long text is the message, then an optional source line, then the exception or Err
        ' text, each on its own line.
        m.MessageLong = Msg
        If Not String.IsNullOrEmpty(Source) Then m.MessageLong &= vbCrLf & "Quelle: " & Source
        Dim exText As String = getErrorText(ex)
        If exText <> "" Then m.MessageLong &= vbCrLf & exText
        MessageColl.Add(m, m.Key)
        ' FromID is ID minus one and getMessages keeps IDs greater than FromID, so only this
        ' newest message is shown, in a new non-modal window.
        If ShowNow Then MessagesShow(m.ID - 1, Type, Nothing, False, False)
        Return m.ID
    End Function

    ''' <summary>Meldung ohne Herkunftsangabe.</summary>
    Public Function MessageAdd2(Msg As String, Optional ex As Object = Nothing, Optional Type As MsgTypes = MsgTypes.All, Optional ShowNow As Boolean = False, Optional Obj As Object = Nothing) As Long
        ' The default type All makes such a message count as a warning or error in
        ' MessagesErrOccured.
        Return MessageAdd(Msg, Nothing, ex, Type, ShowNow, Obj)
    End Function

    Private Function getErrorText(ex As Object) As String
        If TypeOf ex Is System.Exception Then
            Return CType(ex, System.Exception).ToString
        ElseIf TypeOf ex Is ErrObject Then
            Dim e As ErrObject = CType(ex, ErrObject)
            ' An ErrObject with Number 0 adds no text.
            If e.Number <> 0 Then Return "Fehler " & e.Number & ": " & e.Description
        End If
        Return ""
    End Function

    Private Function typeMatches(Msg As TORTERIOMessage, Types As MsgTypes) As Boolean
        ' Example: Warning 64 And ErrorAll 192 gives 64, a match, while Info 1 And 192 gives 0, no
        ' match.
        Return Types = MsgTypes.unknown OrElse (Msg.Type And Types) <> 0
    End Function

    ''' <summary>ID der letzten Meldung der Typen (0 wenn keine).</summary>
    Public Function MessagesLastID(Optional Types As MsgTypes = MsgTypes.All) As Long
        ' The Collection is 1-based and in ascending ID order, so scanning backwards returns the
        ' highest matching ID first.
        For i As Integer = MessageColl.Count To 1 Step -1
            Dim m As TORTERIOMessage = CType(MessageColl(i), TORTERIOMessage)
            If typeMatches(m, Types) Then Return m.ID
        Next
        Return 0
    End Function

    ''' <summary>True, wenn nach der ID eine Warnung oder ein Fehler gemeldet wurde.</summary>
    Public Function MessagesErrOccured(SinceID As Long) As Boolean
        For Each m As TORTERIOMessage In getMessages(MsgTypes.ErrorAll)
            If m.ID > SinceID Then Return True
        Next
        Return False
    End Function

    ''' <summary>Alle Meldungen der Typen.</summary>
    Public Function getMessages(Types As MsgTypes, Optional FromID As Long = -1) As List(Of TORTERIOMessage)
        Dim res As New List(Of TORTERIOMessage)
        ' The default FromID of -1 lets every message through, because IDs start at 1.
        For Each m As TORTERIOMessage In MessageColl
            If m.ID > FromID AndAlso typeMatches(m, Types) Then res.Add(m)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Zeigt die Meldungen nach FromID in der übergebenen Meldungsliste oder in einem neuen Fenster.
    ''' </summary>
    Public Function MessagesShow(FromID As Long, Types As MsgTypes, Owner As Object, GroupSameMessages As Boolean, ShowModal As Boolean, Optional TopMost As Boolean = False) As F_MessagesMain
        ' An owner that is already an F_MessagesMain only gets the messages appended and is not
        ' shown again. Any other owner serves as the parent window if it is an IWin32Window.
        Dim frm As F_MessagesMain = TryCast(Owner, F_MessagesMain)
        Dim newForm As Boolean = frm Is Nothing
        If newForm Then frm = New F_MessagesMain
        For Each m As TORTERIOMessage In getMessages(Types, FromID)
            frm.MessagesAddToList(m, GroupSameMessages)
        Next
        If newForm Then
            frm.TopMost = TopMost
            If ShowModal Then
                ' ShowDialog blocks until the window closes, so the form is returned only after
                ' that.
                frm.ShowDialog(TryCast(Owner, IWin32Window))
            Else
                frm.Show(TryCast(Owner, IWin32Window))
            End If
        End If
        Return frm
    End Function

    ''' <summary>Schreibt die Meldungen als XML-Datei.</summary>
    Public Function exportMessages(FileName As String, Types As MsgTypes, WithDateTime As Boolean, WithMessageLong As Boolean, AppendToFile As Boolean, FromID As Long) As Boolean
        Dim doc As XDocument
        ' Appending adds elements to the root of the loaded file, which must therefore be readable
        ' XML with a root element.
        If AppendToFile AndAlso IO.File.Exists(FileName) Then
            doc = XDocument.Load(FileName)
        Else
            doc = New XDocument(New XElement("Messages"))
        End If
        For Each m As TORTERIOMessage In getMessages(Types, FromID)
            ' The type is written as its number, so aliases of the same value are not told apart.
            Dim el As New XElement("Message", New XAttribute("ID", m.ID), New XAttribute("Type", CInt(m.Type)), New XElement("Text", m.Message))
            ' The "s" format writes a sortable date and time without a time zone.
            If WithDateTime Then el.Add(New XElement("DateTime", m.DateTime.ToString("s")))
            If WithMessageLong Then el.Add(New XElement("MessageLong", m.MessageLong))
            doc.Root.Add(el)
        Next
        doc.Save(FileName)
        ' A failing load or save throws instead of returning False.
        Return True
    End Function

End Module
