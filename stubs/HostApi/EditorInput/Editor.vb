' Part of the host stand-in, written from the project's calls: the editor (command line) of a document.
' Messages and prompts go to the host's output (standard output in the host program); each prompt takes
' its answer from the host's input (HostStandIn.Host.Input: queued lines, then standard input):
'   a point      x,y[,z] with "." decimals (or x;y;z with "," decimals)
'   an entity    its handle (hex), optionally followed by the picked point
'   a selection  handles separated by spaces or commas, or ALL
'   a number     with "." or "," as decimal mark
' "ESC" (or input that has run out) cancels; an empty line gives None where the prompt allows none (or
' the default value where it has one) and cancels otherwise. A wrong answer is reported and asked again.

Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Partial Public NotInheritable Class Editor

        Private ReadOnly _document As Document
        Private _ucs As Matrix3d = Matrix3d.Identity

        ''' <summary>The last line written to the command line (LASTPROMPT).</summary>
        Friend Shared LastPrompt As String = ""

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _document
            End Get
        End Property

        ''' <summary>The user coordinate system; points are typed and returned in it.</summary>
        Public Property CurrentUserCoordinateSystem As Matrix3d
            Get
                Return _ucs
            End Get
            Set(value As Matrix3d)
                _ucs = value
                _document.Database.SetUcsXAxis(value.CoordinateSystem3d.Xaxis)
            End Set
        End Property

        ' ---- output ----

        Private Shared Sub Out(text As String)
            text = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            HostStandIn.Host.Output.Write(text)
            Dim lines = text.Split(CChar(vbLf))
            For i = lines.Length - 1 To 0 Step -1
                If lines(i).Trim().Length > 0 Then LastPrompt = lines(i) : Exit For
            Next
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            Out(message)
        End Sub

        ''' <summary>Redraws the drawing: nothing is shown here.</summary>
        Public Sub Regen()
        End Sub

        ' ---- answers ----

        Private Enum AnswerKind
            Value
            Empty
            Cancel
        End Enum

        ''' <summary>Shows the prompt and takes the next answer line.</summary>
        Private Shared Function Ask(message As String, ByRef answer As String) As AnswerKind
            Dim m = If(message, "").TrimStart(CChar(vbCr), CChar(vbLf))
            If m.Length > 0 AndAlso Not m.EndsWith(" ") Then m &= " "
            Out(m)
            Dim line = HostStandIn.Host.Input.NextLine()
            HostStandIn.Host.Output.WriteLine(If(line, "*Cancel*"))
            If line Is Nothing Then Return AnswerKind.Cancel
            answer = line.Trim()
            If answer.Equals("ESC", StringComparison.OrdinalIgnoreCase) Then Return AnswerKind.Cancel
            If answer.Length = 0 Then Return AnswerKind.Empty
            Return AnswerKind.Value
        End Function

        Private Shared Sub Complain(text As String)
            Out(text & vbLf)
        End Sub

        Friend Shared Function ParseNumber(text As String, ByRef value As Double) As Boolean
            Dim t = text.Trim()
            If Not t.Contains(".") Then t = t.Replace(","c, "."c)
            Return Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function

        Friend Shared Function ParsePoint(text As String, ByRef p As Point3d) As Boolean
            Dim t = text.Trim()
            Dim parts As String()
            If t.Contains(";") Then
                parts = t.Split(";"c).Select(Function(x) x.Replace(","c, "."c)).ToArray()
            Else
                parts = t.Split(","c)
            End If
            If parts.Length < 2 OrElse parts.Length > 3 Then Return False
            Dim n(2) As Double
            For i = 0 To parts.Length - 1
                If Not Double.TryParse(parts(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, n(i)) Then Return False
            Next
            p = New Point3d(n(0), n(1), n(2))
            Return True
        End Function

        Private Function FindEntity(handleText As String) As Entity
            Dim h As Long
            If Not Long.TryParse(handleText, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, h) Then Return Nothing
            Dim ent = TryCast(_document.Database.Find(h), Entity)
            If ent Is Nothing OrElse ent.IsErasedOrOwnerErased Then Return Nothing
            Return ent
        End Function

        ''' <summary>The block an entity is drawn in at top level: a layout's block; Nothing inside a block definition.</summary>
        Private Function TopLevelOwner(ent As Entity) As BlockTableRecord
            Dim btr = TryCast(_document.Database.Find(ent.OwnerId.HandleValue), BlockTableRecord)
            If btr Is Nothing OrElse Not btr.IsLayout Then Return Nothing
            Return btr
        End Function

        Private Shared Function OnLockedLayer(ent As Entity) As Boolean
            Dim layer = TryCast(ent.Database.Find(ent.LayerId.HandleValue), LayerTableRecord)
            Return layer IsNot Nothing AndAlso layer.IsLocked
        End Function

        ''' <summary>A point on the entity where it would have been picked: its first defining point.</summary>
        Private Shared Function DefaultPick(ent As Entity) As Point3d
            For Each name In {"Position", "StartPoint", "Center", "Location"}
                Dim p = ent.GetType().GetProperty(name)
                If p IsNot Nothing AndAlso p.PropertyType Is GetType(Point3d) Then
                    Try
                        Return CType(p.GetValue(ent), Point3d)
                    Catch ex As System.Exception
                    End Try
                End If
            Next
            Return Point3d.Origin
        End Function

        ' ---- points ----

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Do
                Dim answer As String = Nothing
                Select Case Ask(options.Message, answer)
                    Case AnswerKind.Cancel : Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
                    Case AnswerKind.Empty
                        Return New PromptPointResult(If(options.AllowNone, PromptStatus.None, PromptStatus.Cancel), Point3d.Origin)
                End Select
                Dim p As Point3d
                ' Only a typed point is accepted here. Keywords set on the options are never
                ' matched, so unlike AutoCAD this prompt never returns PromptStatus.Keyword; a
                ' keyword answer is rejected and asked again.
                If ParsePoint(answer, p) Then Return New PromptPointResult(PromptStatus.OK, p)
                Complain("Point or option keyword required.")
            Loop
        End Function

        ' ---- entities ----

        Public Function GetEntity(message As String) As PromptEntityResult
            Return PickEntity(message, Nothing, False)
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Return PickEntity(options.Message, options, False)
        End Function

        ''' <summary>Like GetEntity, but an entity inside a block (or an attribute of a reference) is picked itself.</summary>
        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return CType(PickEntity(message, Nothing, True), PromptNestedEntityResult)
        End Function

        Private Function PickEntity(message As String, options As PromptEntityOptions, nested As Boolean) As PromptEntityResult
            Dim make = Function(status As PromptStatus, id As ObjectId, p As Point3d) As PromptEntityResult
                           Return If(nested, New PromptNestedEntityResult(status, id, p), New PromptEntityResult(status, id, p))
                       End Function
            Do
                Dim answer As String = Nothing
                Select Case Ask(message, answer)
                    Case AnswerKind.Cancel : Return make(PromptStatus.Cancel, ObjectId.Null, Point3d.Origin)
                    Case AnswerKind.Empty
                        Return make(If(options IsNot Nothing AndAlso options.AllowNone, PromptStatus.None, PromptStatus.Cancel), ObjectId.Null, Point3d.Origin)
                End Select
                Dim words = answer.Split({" "c, vbTab(0)}, 2, StringSplitOptions.RemoveEmptyEntries)
                Dim ent = FindEntity(words(0))
                If ent IsNot Nothing AndAlso Not nested Then
                    ' A plain pick gets the block reference of an attribute, and nothing inside a block definition.
                    If TypeOf ent Is AttributeReference Then ent = TryCast(_document.Database.Find(ent.OwnerId.HandleValue), Entity)
                    If ent IsNot Nothing AndAlso TopLevelOwner(ent) Is Nothing Then ent = Nothing
                End If
                If ent Is Nothing Then
                    Complain("No object found with handle " & words(0) & ".")
                    Continue Do
                End If
                If options IsNot Nothing Then
                    If options.AllowedClasses.Count > 0 AndAlso Not options.AllowedClasses.Any(
                            Function(c) If(c.Value, ent.GetType() Is c.Key, c.Key.IsInstanceOfType(ent))) Then
                        Complain(options.RejectMessage)
                        Continue Do
                    End If
                    If Not options.AllowObjectOnLockedLayer AndAlso OnLockedLayer(ent) Then
                        Complain("The object is on a locked layer.")
                        Continue Do
                    End If
                End If
                ' When no point is typed after the handle, the picked point is the entity's first
                ' Position, StartPoint, Center or Location value, or the origin if it has none.
                ' AutoCAD reports the point where the cursor actually picked the object.
                Dim picked = DefaultPick(ent)
                If words.Length > 1 AndAlso Not ParsePoint(words(1), picked) Then
                    Complain("The picked point is not a point: " & words(1))
                    Continue Do
                End If
                Return make(PromptStatus.OK, ent.ObjectId, picked)
            Loop
        End Function

        ' ---- numbers ----

        Private Shared Function AskNumber(options As PromptNumericalOptions, defaultValue As Double, integral As Boolean, ByRef status As PromptStatus, Optional basePoint As Point3d? = Nothing) As Double
            Do
                Dim answer As String = Nothing
                Select Case Ask(options.Message, answer)
                    Case AnswerKind.Cancel
                        status = PromptStatus.Cancel : Return 0
                    Case AnswerKind.Empty
                        If options.UseDefaultValue Then status = PromptStatus.OK : Return defaultValue
                        status = If(options.AllowNone, PromptStatus.None, PromptStatus.Cancel)
                        Return 0
                End Select
                Dim v As Double
                Dim p As Point3d
                ' A distance may be given as a second point (its distance from the base point).
                If basePoint.HasValue AndAlso ParsePoint(answer, p) Then v = basePoint.Value.DistanceTo(p) : answer = v.ToString("R", CultureInfo.InvariantCulture)
                If Not ParseNumber(answer, v) OrElse (integral AndAlso (v <> Math.Floor(v) OrElse Math.Abs(v) > Integer.MaxValue)) Then
                    Complain(If(integral, "Requires an integer value.", "Requires numeric value."))
                ElseIf v < 0 AndAlso Not options.AllowNegative Then
                    Complain("Value must be positive.")
                ElseIf v = 0 AndAlso Not options.AllowZero Then
                    Complain("Value must not be zero.")
                Else
                    status = PromptStatus.OK
                    Return v
                End If
            Loop
        End Function

        Public Function GetDouble(options As PromptDoubleOptions) As PromptDoubleResult
            Dim status As PromptStatus
            Dim v = AskNumber(options, options.DefaultValue, False, status)
            Return New PromptDoubleResult(status, v)
        End Function

        Public Function GetInteger(options As PromptIntegerOptions) As PromptIntegerResult
            Dim status As PromptStatus
            Dim v = AskNumber(options, options.DefaultValue, True, status)
            Return New PromptIntegerResult(status, CInt(v))
        End Function

        Public Function GetDistance(options As PromptDistanceOptions) As PromptDoubleResult
            Dim status As PromptStatus
            Dim v = AskNumber(options, options.DefaultValue, False, status, If(options.UseBasePoint, options.BasePoint, CType(Nothing, Point3d?)))
            Return New PromptDoubleResult(status, v)
        End Function

        ' ---- selections ----

        ''' <summary>The live entities of all layouts (model space and paper spaces), in drawing order.</summary>
        Private Function LayoutEntities(onlyCurrentSpace As Boolean) As IEnumerable(Of Entity)
            Dim db = _document.Database
            Dim blocks As IEnumerable(Of BlockTableRecord)
            If onlyCurrentSpace Then
                blocks = {CType(db.Find(db.CurrentSpaceId.HandleValue), BlockTableRecord)}
            Else
                Dim bt = CType(db.Find(db.BlockTableId.HandleValue), SymbolTable)
                blocks = bt.Records.Select(Function(h) TryCast(db.Find(h), BlockTableRecord)).Where(Function(b) b IsNot Nothing AndAlso Not b.IsErased AndAlso b.IsLayout)
            End If
            Return blocks.SelectMany(Function(b) b.LiveEntities())
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function

        ''' <summary>Every entity of the drawing's layouts that passes the filter (also on locked or frozen layers).</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids = LayoutEntities(False).Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).Select(Function(e) e.ObjectId).ToList()
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            RaiseSelectionAdded()
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>Objects named by the answer (or ALL of the current space) that pass the filter and are not on a locked layer.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim message = If(String.IsNullOrEmpty(options.MessageForAdding), "Select objects:", options.MessageForAdding)
            Do
                Dim answer As String = Nothing
                Select Case Ask(message, answer)
                    Case AnswerKind.Cancel, AnswerKind.Empty
                        Return New PromptSelectionResult(PromptStatus.Cancel, Nothing)
                End Select
                ' One answer line makes the whole selection. AutoCAD keeps asking "Select
                ' objects:" until an empty answer, but this stub returns after the first line that
                ' names valid objects.
                Dim candidates As New List(Of Entity)
                Dim bad As String = Nothing
                If answer.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                    ' ALL takes every live entity of the current space, and only objects on locked
                    ' layers are dropped below. AutoCAD's ALL also leaves out objects on frozen
                    ' layers, which this stub keeps.
                    candidates.AddRange(LayoutEntities(True))
                Else
                    For Each word In answer.Split({" "c, ","c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                        Dim ent = FindEntity(word)
                        If ent IsNot Nothing AndAlso TypeOf ent Is AttributeReference Then ent = TryCast(_document.Database.Find(ent.OwnerId.HandleValue), Entity)
                        If ent Is Nothing OrElse TopLevelOwner(ent) Is Nothing Then bad = word : Exit For
                        candidates.Add(ent)
                    Next
                End If
                If bad IsNot Nothing Then
                    Complain("No object found with handle " & bad & ".")
                    Continue Do
                End If
                Dim locked = candidates.Where(Function(e) OnLockedLayer(e)).Count()
                If locked > 0 Then Complain(locked & " were on a locked layer.")
                Dim ids = candidates.Where(Function(e) Not OnLockedLayer(e) AndAlso (filter Is Nothing OrElse filter.Matches(e))).Select(Function(e) e.ObjectId).ToList()
                If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
                RaiseSelectionAdded()
                Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids))
            Loop
        End Function

    End Class

End Namespace
