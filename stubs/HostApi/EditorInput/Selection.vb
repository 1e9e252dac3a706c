' Part of the host stand-in, written from the project's calls: selection sets and selection filters. A filter
' is a list of DXF group codes with values, all of which must match: 0 the object type (e.g. INSERT, LINE),
' 2 the block name of a reference, 8 the layer, 410 the layout, 1001 an application the entity has XData of. Values are wildcard patterns as in the host:
' * any characters, ? one character, # a digit, @ a letter, . neither digit nor letter, [..] one of the
' characters, ~ at the start negates, ` quotes the next character, and a comma separates alternatives.
' Names are compared without regard to case.

Imports System.Text
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

    Public Class SelectedObject
        Friend Sub New(id As ObjectId)
            ObjectId = id
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
    End Class

    Public Class SelectionSet
        Implements IEnumerable

        Private ReadOnly _ids As List(Of ObjectId)

        Friend Sub New(ids As IEnumerable(Of ObjectId))
            _ids = ids.Distinct().ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(_ids(index))
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return _ids.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _ids.Select(Function(id) New SelectedObject(id)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class SelectionFilter
        Private ReadOnly _values As TypedValue()

        Public Sub New(value As TypedValue())
            _values = If(value, New TypedValue() {})
        End Sub

        ''' <summary>True when the entity matches every condition of the filter.</summary>
        Friend Function Matches(ent As Entity) As Boolean
            For Each tv In _values
                Dim pattern = Convert.ToString(tv.Value, Globalization.CultureInfo.InvariantCulture)
                Dim actual As String
                Select Case tv.TypeCode
                    Case DxfCode.Start
                        actual = ent.ObjectId.ObjectClass.DxfName
                    Case 2
                        Dim br = TryCast(ent, BlockReference)
                        If br Is Nothing Then Return False
                        actual = br.Name
                    Case DxfCode.LayerName
                        actual = ent.Layer
                    Case DxfCode.LayoutName
                        actual = LayoutNameOf(ent)
                    Case DxfCode.ExtendedDataRegAppName
                        ' An entity passes when it has XData of an application matching the pattern.
                        If Not ent.XDataApplications().Any(Function(app) WildcardMatch(app, pattern)) Then Return False
                        Continue For
                    Case Else
                        ' Other group codes are not kept by the stand-in's objects: nothing matches them.
                        Return False
                End Select
                If actual Is Nothing OrElse Not WildcardMatch(actual, pattern) Then Return False
            Next
            Return True
        End Function

        Private Shared Function LayoutNameOf(ent As Entity) As String
            Dim btr = TryCast(ent.Database.Find(ent.OwnerId.HandleValue), BlockTableRecord)
            If btr Is Nothing Then Return Nothing
            Dim layoutId = btr.LayoutId
            If layoutId.IsNull Then Return Nothing
            Return CType(ent.Database.Find(layoutId.HandleValue), Layout).LayoutName
        End Function

        ''' <summary>The host's wildcard match (see the top of this file).</summary>
        Friend Shared Function WildcardMatch(text As String, pattern As String) As Boolean
            For Each alternative In SplitAlternatives(pattern)
                Dim negate = alternative.StartsWith("~")
                Dim rx = New Regex("^" & ToRegex(If(negate, alternative.Substring(1), alternative)) & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If rx.IsMatch(text) <> negate Then Return True
            Next
            Return False
        End Function

        Private Shared Function SplitAlternatives(pattern As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                If c = "`"c AndAlso i + 1 < pattern.Length Then
                    sb.Append(c).Append(pattern(i + 1)) : i += 2 : Continue While
                End If
                If c = ","c Then
                    parts.Add(sb.ToString()) : sb.Clear()
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            parts.Add(sb.ToString())
            Return parts
        End Function

        Private Shared Function ToRegex(p As String) As String
            Dim sb As New StringBuilder()
            Dim i = 0
            While i < p.Length
                Dim c = p(i)
                Select Case c
                    Case "`"c
                        If i + 1 < p.Length Then sb.Append(Regex.Escape(p(i + 1).ToString())) : i += 1
                    Case "*"c : sb.Append(".*")
                    Case "?"c : sb.Append(".")
                    Case "#"c : sb.Append("[0-9]")
                    Case "@"c : sb.Append("[A-Za-z]")
                    Case "."c : sb.Append("[^A-Za-z0-9]")
                    Case "["c
                        Dim close = p.IndexOf("]"c, i + 1)
                        If close < 0 Then
                            sb.Append(Regex.Escape("["))
                        Else
                            Dim inner = p.Substring(i + 1, close - i - 1)
                            If inner.StartsWith("~") Then inner = "^" & inner.Substring(1)
                            sb.Append("[").Append(inner.Replace("\", "\\")).Append("]")
                            i = close
                        End If
                    Case Else : sb.Append(Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class

End Namespace
