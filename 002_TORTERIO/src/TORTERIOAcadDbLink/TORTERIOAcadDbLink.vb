' Reads database records that CAO has linked to AutoCAD entities and returns them as ADO.NET data.
' First a CAO DbConnect object is taken from the document's application, and its link templates
' are listed or looked up by name. Next an OLE DB connection is built from the template's .udl
' data source, and it is opened on demand. getOleDbFieldNames and getLink then query the
' template's table, with getLink filtering on the key values that CAO stores for one entity.
' Failures are logged through MessageAdd or simply yield Nothing, and the close methods release
' the objects afterwards.
Imports System.Data
Imports System.Data.OleDb
Imports TORTERIO.Oel
Imports TORTERIO.Agd
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports System.Runtime.InteropServices
Imports System.Exception
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOString
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace TORTERIOAcadDbLink
Public Class TORTERIOAcadDbLink

    ''' <summary>
    ''' Returns Nothing and logs the error when the application or the CAO interface object cannot
    ''' be obtained.
    ''' </summary>
    Public Shared Function getCaoDbConnection(ByRef AcadDocCOM As Interop.IAcadDocument) As Object
        getCaoDbConnection = Nothing
        Dim AcadAppCOM As Interop.IAcadApplication
        Dim CaoDbConn As CAO.IDbConnect
        Try
            AcadAppCOM = AcadDocCOM.Application
            CaoDbConn = AcadAppCOM.GetInterfaceObject("CAO.DbConnect.16")
            If Not CaoDbConn Is Nothing Then getCaoDbConnection = CaoDbConn
        Catch ex As System.Exception
            MessageAdd("Fehler bei Initialisierung des DatenbankInterfaces CAO", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getDbConnection", ex, MsgTypes.Undefined, False)
            getCaoDbConnection = Nothing
        End Try
    End Function

    Public Shared Function closeCaoDbConnection(ByRef CaoDbConn As Object) As Boolean
        closeCaoDbConnection = True
        Try
            If Not CaoDbConn Is Nothing Then
                ' Only the cast and the local variable are involved, so False comes back only when
                ' CaoDbConn is not a CAO.DbConnect.
                Dim CD As CAO.DbConnect = CaoDbConn
                CD = Nothing
            End If
        Catch ex As System.Exception
            closeCaoDbConnection = False
        End Try
    End Function

    ''' <summary>
    ''' The result is an empty list when the document has no templates and Nothing when CAO throws,
    ''' so callers can tell "none defined" apart from "failed".
    ''' </summary>
    Public Shared Function getLinkTemplates(ByRef AcadDocCOM As Interop.IAcadDocument, ByRef CaoDbConn As Object) As ArrayList
        getLinkTemplates = New ArrayList
    Dim LinkTemplates As CAO.ILinkTemplates
    Dim LinkTemplate As CAO.ILinkTemplate

        Try
            LinkTemplates = CType(CaoDbConn, CAO.IDbConnect).GetLinkTemplates(AcadDocCOM)
            If Not LinkTemplates Is Nothing AndAlso LinkTemplates.Count > 0 Then
                For Each LinkTemplate In LinkTemplates
                    getLinkTemplates.Add(LinkTemplate.Name)
                Next
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler bei Einlesen der DB-Verknüpfungen des DatenbankInterfaces CAO", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getLinkTemplates", ex, MsgTypes.Undefined, False)
            getLinkTemplates = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing silently when the document has no templates at all, and logs a message only
    ''' when the lookup by name yields Nothing or throws.
    ''' </summary>
    Public Shared Function getLinkTemplate(ByRef AcadDocCOM As Interop.IAcadDocument, ByRef CaoDbConn As Object, ByVal LinkTemplateName As String) As Object
        getLinkTemplate = Nothing
        Dim LinkTemplates As CAO.ILinkTemplates
        Dim LinkTemplate As CAO.ILinkTemplate

        Try
            LinkTemplates = CType(CaoDbConn, CAO.IDbConnect).GetLinkTemplates(AcadDocCOM)
            If Not LinkTemplates Is Nothing AndAlso LinkTemplates.Count > 0 Then
                LinkTemplate = LinkTemplates.Item(LinkTemplateName)
                If Not LinkTemplate Is Nothing Then
                    getLinkTemplate = LinkTemplate
                Else
                    MessageAdd("DB-Verknüpfung nicht definiert ('" & LinkTemplateName & "') in DatenbankInterfaces CAO", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getLinkTemplate", Nothing, MsgTypes.Undefined, False)
                    getLinkTemplate = Nothing
                End If
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler bei Einlesen der DB-Verknüpfung '" & LinkTemplateName & "' über DatenbankInterfaces CAO", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getLinkTemplate", ex, MsgTypes.Undefined, False)
            getLinkTemplate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The connection is only created, not opened; getOleDbFieldNames and getLink open it when
    ''' needed, and closeOleDbConnection releases it.
    ''' </summary>
    Public Shared Function getOleDbConnection(ByRef CaoLinkTemplate As Object) As OleDb.OleDbConnection
        getOleDbConnection = Nothing
        Dim CaoDbConnection As CAO.DbConnect
        Dim LinkTemplate As CAO.ILinkTemplate
        Dim RetValOleDbConn As OleDb.OleDbConnection

        Try
            LinkTemplate = CaoLinkTemplate
            CaoDbConnection = LinkTemplate.DbConnect
            Dim OleDbConStrBuilder As New OleDb.OleDbConnectionStringBuilder

            ' The connection string names a .udl file, so provider and credentials come from that
            ' file; with location X and data source Y the result is X\Y.udl.
            OleDbConStrBuilder.FileName = CaoDbConnection.DataSourceLocation & "\" & LinkTemplate.Datasource & ".udl"
            RetValOleDbConn = New OleDb.OleDbConnection(OleDbConStrBuilder.ConnectionString)

            If Not RetValOleDbConn Is Nothing Then
                getOleDbConnection = RetValOleDbConn
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler bei Öffnen der ADO-Datenbankverbindung", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getOleDbConnection", ex, MsgTypes.Undefined, False)
            getOleDbConnection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Close runs before Dispose, and any exception from either call turns the result into False.
    ''' </summary>
    Public Shared Function closeOleDbConnection(ByRef OleDbConn As OleDbConnection) As Boolean
        closeOleDbConnection = True
        Try
            If Not OleDbConn Is Nothing Then
                'REM Close connection.
                OleDbConn.Close()
                OleDbConn.Dispose()
            End If
        Catch ex As System.Exception
            closeOleDbConnection = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the column names of the template's table, or Nothing without a message if opening or
    ''' querying fails; the connection is left open for the caller to close.
    ''' </summary>
    Public Shared Function getOleDbFieldNames(ByRef OleDbConn As OleDb.OleDbConnection, ByRef LinkTemplate As Object) As ArrayList
        getOleDbFieldNames = New ArrayList
        Dim myOleDbDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataSet As DataSet
        Dim OleDbCol As DataColumn

        Try
            If OleDbConn.State <> ConnectionState.Open Then OleDbConn.Open()
            myDataSet = New DataSet("TempDS")
            ' TOP 1 keeps the query to at most one row, since only the column schema is needed.
            myOleDbDataAdapter = New OleDb.OleDbDataAdapter("SELECT TOP 1 * FROM " & CType(LinkTemplate, CAO.LinkTemplate).Table, OleDbConn)
            myOleDbDataAdapter.Fill(myDataSet, "TempTB")
            If myDataSet.Tables.Count = 1 Then
                For Each OleDbCol In myDataSet.Tables("TempTB").Columns
                    getOleDbFieldNames.Add(OleDbCol.ColumnName)
                Next
            End If
        Catch ex As System.Exception
            getOleDbFieldNames = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of the template's table that match the key values CAO stored for the
    ''' entity, or Nothing when there is no link, no usable key or an error occurs.
    ''' </summary>
    Public Shared Function getLink(ByRef AcadDocCOM As Interop.IAcadDocument, ByRef CaoDbConn As Object, ByRef OleDbConn As OleDb.OleDbConnection, ByRef LinkTemplate As Object, ByRef EntCOM As Interop.Common.IAcadEntity) As DataSet
        getLink = Nothing

        Dim CaoDbLinks As CAO.ILinks
        Dim Flags As Integer
        Dim Y() As Integer
        Dim WhereCol As CAO.KeyValues
        Dim i As Integer
        Dim CaoDbLink As CAO.Link
        Dim SQLWhere As String
        Dim WhereColName As String
        Dim WhereColValue As String
        Dim KV As CAO.KeyValue
        Dim strWhereValue As String
        Dim myOleDbDataAdapter As OleDb.OleDbDataAdapter
        Dim myDataSet As DataSet
        Dim WhereParams As New ArrayList

        Try
            Flags = 2
            ReDim Y(0)
            ' GetLinks takes an array of object IDs, so the single entity is passed as a
            ' one-element array.
            Y(0) = EntCOM.ObjectID
            CaoDbLinks = CType(CaoDbConn, CAO.IDbConnect).GetLinks(LinkTemplate, Y, Flags, AcadDocCOM)
            If Not CaoDbLinks Is Nothing AndAlso CaoDbLinks.Count > 0 Then
                WhereCol = Nothing
                ' Errors on individual links are swallowed so that one bad item does not stop the
                ' search; the loop ends at the first link of the same template, even if that link
                ' carries no key values.
                For i = 0 To CaoDbLinks.Count - 1
                    Try
                        CaoDbLink = CaoDbLinks.Item(i)
                        If Not CaoDbLink Is Nothing AndAlso CaoDbLink.LinkTemplate.Name = CType(LinkTemplate, CAO.LinkTemplate).Name Then
                            If Not CaoDbLink.KeyValues Is Nothing AndAlso CaoDbLink.KeyValues.Count > 0 Then
                                WhereCol = CaoDbLink.KeyValues
                            End If
                            Exit For
                        End If
                    Catch ex As System.Exception
                    End Try
                Next i
                If Not WhereCol Is Nothing AndAlso WhereCol.Count > 0 Then
                    SQLWhere = ""
                    For Each KV In WhereCol
                        WhereColName = KV.FieldName
                        strWhereValue = ""
                        ' Only String, Integer, Double and Boolean values get a placeholder; keys
                        ' of other types are left out of the filter, and a key whose Value is
                        ' Nothing throws here and ends in the outer Catch.
                        Select Case KV.Value.GetType.ToString
                            Case GetType(String).ToString
                                strWhereValue = "?"
                            Case GetType(Integer).ToString
                                strWhereValue = "?"
                            Case GetType(Double).ToString
                                strWhereValue = "?"
                            Case GetType(Boolean).ToString
                                strWhereValue = "?"
                            Case Else
                                strWhereValue = ""
                        End Select
                        If WhereColName.Length > 0 AndAlso strWhereValue.Length > 0 Then
                            If SQLWhere.Length = 0 Then
                                ' For keys ID=5 and Name="A" this produces " WHERE (ID=?)  AND
                                ' (Name=?) " with the parameter list [5, "A"].
                                SQLWhere = " WHERE (" & WhereColName & "=" & strWhereValue & ") "
                            Else
                                SQLWhere = SQLWhere & " AND (" & WhereColName & "=" & strWhereValue & ") "
                            End If
                            ' Values are collected in the same order as their "?" placeholders,
                            ' because OLE DB binds parameters by position.
                            WhereParams.Add(KV.Value)
                        End If
                    Next KV
                    If SQLWhere.Trim.Length > 0 Then
                        If OleDbConn.State <> ConnectionState.Open Then OleDbConn.Open()
                        myDataSet = New DataSet("TempDS")
                        myOleDbDataAdapter = New OleDb.OleDbDataAdapter("SELECT * FROM " & CType(LinkTemplate, CAO.LinkTemplate).Table & " " & SQLWhere, OleDbConn)
                        ' Every parameter is named "?"; only the order in which they are added
                        ' matters.
                        For Each WhereParam As Object In WhereParams
                            myOleDbDataAdapter.SelectCommand.Parameters.AddWithValue("?", WhereParam)
                        Next
                        myOleDbDataAdapter.Fill(myDataSet, "TempTB")
                        ' A successful Fill yields the single table "TempTB", and only then is the
                        ' DataSet returned; it may contain zero rows.
                        If myDataSet.Tables.Count = 1 Then
                            getLink = myDataSet
                        End If
                    Else
                        'Not defined 'where' condition
                    End If
                Else
                    'No where information defined in Annotation
                End If
            Else
                ' This is reached when CAO returns no links at all for the entity, which is the
                ' only case in this method that logs without an exception.
                MessageAdd("Fehler bei Abrufen der DB-Verknüpfung, mit diesem Objekt sind keine CAO-DB-Informationen verknüpft", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getLinkTemplate", Nothing, MsgTypes.Undefined, False)
                getLink = Nothing
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler bei Abrufen der DB-Verknüpfung über DatenbankInterfaces CAO", "TORTERIO.TORTERIOAcadDbLink.TORTERIOAcadDbLink.getLinkTemplate", ex, MsgTypes.Undefined, False)
            getLink = Nothing
        End Try
    End Function

End Class
End Namespace
