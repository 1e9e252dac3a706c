' Interactive helpers that let the user pick one or more drawing objects. Each one prompts in the
' editor, opens what was picked through a transaction, checks its type, block name or closed
' state, and then returns it, prompts again, or gives up. Most variants use the caller's
' transaction in TrAct when one is passed. Otherwise they start their own on the document database
' and dispose only that local one before returning. Type checks compare the .NET type name of the
' opened object or its COM ObjectName, block checks compare the resolved block name, and wildcards
' use VB Like patterns. Cancel or a non-OK prompt status ends the loops with Nothing or
' ObjectId.Null, so callers must test the result.
Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.SolnoRel.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace SolnoRel
Partial Public Class TORTERIOAcTools

	''' <summary>Einzelobjekt per Typ selektieren</summary>
	Public Shared Function selectSingle_byGeomName_asID(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal TypeString() As String) As ObjectId
		' Returns the default ObjectId (Null) unless a pick passes the type test below.
		selectSingle_byGeomName_asID = Nothing
		Dim bEnd As Boolean
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		' When no transaction is passed, one is started here and flagged, so that only this local
		' one is disposed at the end; a caller's transaction is left open.
		If Nothing Is TrAct Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		' Every branch below sets bEnd, so the loop body runs once; a wrong type or an empty pick
		' ends with Null instead of prompting again.
		Do
			Try
				Dim bResult As DBObject = Nothing
				Dim ObjectSelOptions As New PromptEntityOptions(vbCrLf & MsgText)
				' With AllowNone, pressing Enter returns status None, which leaves bResult Nothing
				' and ends with Null.
				ObjectSelOptions.AllowNone = True
				Dim tResult As PromptEntityResult = Nothing
				' Errors from the prompt or the open are logged here and leave bResult Nothing, so
				' they end in the empty-pick branch and do not reach the outer handlers.
				Try
					tResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
					If Not tResult Is Nothing Then
						If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
							bResult = AcadTrans.GetObject(tResult.ObjectId, OpenMode.ForRead)
						End If
					End If
				Catch ex As System.Exception
					TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion (OOC+FDO?)", ex, TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
				End Try
				' A match needs an exact, case-sensitive entry in TypeString equal to either the
				' full .NET type name, e.g. "Autodesk.AutoCAD.DatabaseServices.Line", or the COM
				' ObjectName, e.g. "AcDbLine".
				If Not bResult Is Nothing AndAlso (Array.IndexOf(TypeString, bResult.GetType().ToString()) >= 0 OrElse Array.IndexOf(TypeString, CType(bResult.AcadObject, Autodesk.AutoCAD.Interop.Common.IAcadEntity).ObjectName) >= 0) Then
					selectSingle_byGeomName_asID = bResult.ObjectId
					bEnd = True
				ElseIf Not bResult Is Nothing Then
					TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt", True, False, True)
					bEnd = True
				Else
					bEnd = True
				End If
			Catch ex As System.Runtime.InteropServices.COMException
				selectSingle_byGeomName_asID = Nothing
				bEnd = True
			Catch ex As System.Exception
				TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex, TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
				selectSingle_byGeomName_asID = Nothing
				bEnd = True
			End Try
		Loop Until bEnd
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
	End Function

	<Obsolete("Invalid usage of TransAction for BricsCAD")>
	Public Shared Function selectSingle_byGeomName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal TypeString As String, ByVal OpenMode As OpenMode, Optional ByVal breakOnNoSelection As Boolean = True) As DBObject
		' Runtime errors continue with the next statement instead of propagating to the caller.
		On Error Resume Next
		Dim bEnd As Boolean
		selectSingle_byGeomName = Nothing
		Dim bResult As DBObject = Nothing
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		Do
			TORTERIOAcConn.AcSetFocus()
			Dim ObjectSelOptions As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & MsgText)
			' With breakOnNoSelection True, Enter yields status None and ends the loop with
			' Nothing; with False, the prompt does not accept an empty pick.
			ObjectSelOptions.AllowNone = breakOnNoSelection
			ObjectSelOptions.AllowObjectOnLockedLayer = True
			Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
			' Any status other than OK, including Cancel, ends the loop with Nothing.
			If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
				bResult = getObjectByObjectID(AcadTrans, tResult.ObjectId, OpenMode)
				' TypeString may be the short type name ("Line"), the full type name, or a Like
				' pattern on the COM ObjectName, with both sides upper-cased; e.g. "acdb*line"
				' matches both "AcDbLine" and "AcDbPolyline".
				If Not bResult Is Nothing AndAlso (bResult.GetType().Name = TypeString OrElse bResult.GetType().FullName = TypeString OrElse CType(bResult.AcadObject, Autodesk.AutoCAD.Interop.Common.IAcadEntity).ObjectName.ToUpper() Like TypeString.ToUpper()) Then
					bEnd = True
				ElseIf Not bResult Is Nothing Then
					' The hint shows the text after the last dot:
					' "Autodesk.AutoCAD.DatabaseServices.Line" gives "Line", and a name without a
					' dot gives LastIndexOf -1 plus 1 = 0, i.e. the whole string. bResult is then
					' cleared and bEnd stays False, so the user is prompted again.
					TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)", True, False, True)
					bResult = Nothing
				Else
					' An OK pick that could not be opened ends the loop with Nothing.
					bEnd = True
				End If
			Else
				bResult = Nothing
				bEnd = True
			End If
		Loop Until bEnd
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
		Return bResult
		On Error GoTo 0
	End Function
	''' <summary>Einzelobjekt per Typ selektieren</summary>
	<Obsolete("Invalid usage of TransAction for BricsCAD")>
	Public Shared Function selectSingle_byGeomName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal TypeString() As String, ByVal OpenMode As OpenMode, Optional ByVal exitOnInvalidObject As Boolean = True) As DBObject
		' Unlike the single-string overload, the result is assigned only on a match. AllowNone is
		' False, so the loop ends on a match, a non-OK status, an error, or a wrong type when
		' exitOnInvalidObject is True.
		selectSingle_byGeomName = Nothing
		Dim bEnd As Boolean
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		Do
			Try
				Dim bResult As DBObject = Nothing
				Dim ObjectSelOptions As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & MsgText)
				ObjectSelOptions.AllowNone = False
				Dim tResult As PromptEntityResult = Nothing
				Try
					tResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
					If Not tResult Is Nothing Then
						If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
							bResult = getObjectByObjectID(AcadTrans, tResult.ObjectId, OpenMode)
						End If
					End If
				Catch ex As System.Exception
					TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion (OOC+FDO?)", ex, TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
				End Try
				' Same exact-entry test as selectSingle_byGeomName_asID, but the object is opened
				' in the requested OpenMode through getObjectByObjectID.
				If Not bResult Is Nothing AndAlso (Array.IndexOf(TypeString, bResult.GetType().ToString()) >= 0 OrElse Array.IndexOf(TypeString, CType(bResult.AcadObject, Autodesk.AutoCAD.Interop.Common.IAcadEntity).ObjectName) >= 0) Then
					selectSingle_byGeomName = bResult
					bEnd = True
				ElseIf Not bResult Is Nothing Then
					TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt", True, False, True)
					' With exitOnInvalidObject False the flag stays unset, and the user is asked
					' again after the message.
					If exitOnInvalidObject Then
						bEnd = True
					End If
				Else
					bEnd = True
				End If
			Catch ex As System.Runtime.InteropServices.COMException
				selectSingle_byGeomName = Nothing
				bEnd = True
			Catch ex As System.Exception
				TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex, TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
				selectSingle_byGeomName = Nothing
				bEnd = True
			End Try
		Loop Until bEnd
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
	End Function
	<Obsolete("Invalid usage of TransAction for BricsCAD")>
	Public Shared Function selectSingle_byGeomName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal TypeString As String, ByVal OpenMode As OpenMode, ByRef SnapMode As Integer, ByRef RetPoint As Autodesk.AutoCAD.Geometry.Point3d) As DBObject
		selectSingle_byGeomName = Nothing
		' The current object snap mode is saved first, so that the Finally block can restore it
		' after a temporary change.
		Dim tempOSMode As Integer = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE")
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		Try
			If TrAct Is Nothing Then
				AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
				bStartTrans = True
			Else
				AcadTrans = TrAct
			End If
			' A SnapMode of -1 leaves OSMODE untouched; any other value applies during the pick
			' and is put back in Finally, even when an exception occurs.
			If SnapMode <> -1 Then
				Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", SnapMode)
			End If
			Do
				Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(vbCrLf & MsgText)
				If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
					selectSingle_byGeomName = getObjectByObjectID(AcadTrans, tResult.ObjectId, OpenMode)
					' An OK pick that opens as Nothing falls through without a message, and the
					' loop prompts again.
					If Not selectSingle_byGeomName Is Nothing Then
						' Unlike the overload above, the short type name is not accepted here:
						' TypeString must be the full .NET type name or a Like pattern for the
						' upper-cased COM ObjectName.
						If selectSingle_byGeomName.GetType().ToString() = TypeString OrElse CType(selectSingle_byGeomName.AcadObject, Autodesk.AutoCAD.Interop.Common.IAcadEntity).ObjectName.ToUpper() Like TypeString.ToUpper() Then
							' The picked point is written back only on a valid match; on cancel or
							' failure RetPoint keeps the caller's value.
							RetPoint = tResult.PickedPoint
							Exit Do
						Else
							TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)", True, False, True)
							selectSingle_byGeomName = Nothing
						End If
					End If
				Else
					selectSingle_byGeomName = Nothing
					Exit Do
				End If
			Loop
		Catch ex As System.Exception
			TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex, TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
			selectSingle_byGeomName = Nothing
		Finally
			' The local transaction and the snap mode are both handled here, so neither depends on
			' the loop finishing without an error.
			If bStartTrans Then
				If Not AcadTrans Is Nothing Then
					AcadTrans.Dispose()
					AcadTrans = Nothing
				End If
			End If
			If SnapMode <> -1 Then
				Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", tempOSMode)
			End If
		End Try
	End Function

	''' <summary>Einzelobjekt per Blockname selektieren</summary>
	Public Shared Function selectSingle_byBlockName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockName As String, ByVal MsgText As String) As ObjectId
		' Returns ObjectId.Null on cancel or error; only a matching pick sets a value.
		selectSingle_byBlockName = Nothing
		Try
			Dim bTemp As String = "BlockReferenz wählen: "
			If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then
				bTemp = MsgText
			End If
			' An empty or Nothing MsgText falls back to the default prompt above.
			Dim ObjectSelOptions As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbCrLf & bTemp)
			' The reject message is set before AddAllowedClass, which the prompt options require.
			' The prompt then refuses anything that is not exactly a BlockReference, so the code
			' below only sees block references.
			ObjectSelOptions.SetRejectMessage("falscher ElementTyp gewählt")
			ObjectSelOptions.AddAllowedClass(GetType(BlockReference), True)
			' Objects on locked layers cannot be picked here, unlike with the curve pickers.
			ObjectSelOptions.AllowObjectOnLockedLayer = False
			Do
				Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
				If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
					' No local transaction is started: TrAct is used as passed, both for opening
					' the reference and for resolving its name.
					Dim tempBlockRef As BlockReference = getObjectByObjectID(TrAct, tResult.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
					Dim tempBlockRefName As String = getBlockName(TrAct, tempBlockRef, True).ToUpper()
					' A * or ? in BlockName switches to a VB Like match with both sides
					' upper-cased, so the test ignores case; e.g. "DOOR*" matches "DOOR_90" but
					' not "XDOOR".
					If BlockName.IndexOf("*"c) >= 0 OrElse BlockName.IndexOf("?"c) >= 0 Then
						If tempBlockRefName Like BlockName.ToUpper() Then
							selectSingle_byBlockName = tResult.ObjectId
							Exit Do
						Else
							TORTERIOAcConn.AcSendMessage("Falscher Blockname ausgewählt (sollte wie '" & BlockName & "' sein)", True, False, True)
						End If
					Else
						' Without wildcards the name must equal BlockName ignoring case; a
						' mismatch shows the hint and prompts again.
						If tempBlockRefName = BlockName.ToUpper() Then
							selectSingle_byBlockName = tResult.ObjectId
							Exit Do
						Else
							TORTERIOAcConn.AcSendMessage("Falscher Blockname ausgewählt (sollte '" & BlockName & "' sein)", True, False, True)
						End If
					End If
				ElseIf tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
					Exit Do
				End If
			Loop
		Catch ex As System.Exception
			Debug.Print("Fehler beim Selektieren einer BlockReferenz")
		End Try
	End Function

	''' <summary>Einzelobjekt per mehrerer List von Blocknames mit Wildcards selektieren</summary>
	''' <example>blockname1,blockname2,blockname*,blocknam?</example>
	Public Shared Function selectSingle_byBlockNames(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockNames As String, ByVal MsgText As String, ByVal OpenMode As OpenMode) As BlockReference
		selectSingle_byBlockNames = Nothing
		' Delegates the interactive part to the ObjectId overload, which already handles the list,
		' the wildcards and the repeated prompts.
		Dim tempObjectID As ObjectId = selectSingle_byBlockNames(TrAct, AcadDoc, BlockNames, MsgText)
		' A Null result from cancel or empty input is not valid, so nothing is opened and Nothing
		' is returned.
		If tempObjectID.IsValid AndAlso tempObjectID.IsErased = False Then
			Try
				' TryCast leaves a failed conversion at Nothing; exceptions from opening are
				' reported as a command line message.
				selectSingle_byBlockNames = TryCast(getObjectByObjectID(TrAct, tempObjectID, OpenMode), BlockReference)
			Catch ex As System.Exception
				AcSendMessage("Blockselektion fehlgeschlagen", True, False, True)
			End Try
		End If
	End Function

	''' <summary>Einzelobjekt per mehrerer List von Blocknames mit Wildcards selektieren</summary>
	''' <example>blockname1,blockname2,blockname*,blocknam?</example>
	Public Shared Function selectSingle_byBlockNames(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockNames As String, ByVal MsgText As String) As ObjectId
		selectSingle_byBlockNames = ObjectId.Null

		Try
			' The list is upper-cased and wrapped in commas so each entry can be found whole as
			' ",NAME,"; e.g. "door,win*" gives ",DOOR,WIN*,". Entries are not trimmed, so "door,
			' win*" holds " WIN*" with a leading space.
			Dim tempUpperName As String = "," & BlockNames.ToUpper() & ","
			Dim bTemp As String = "BlockReferenz wählen: "
			If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then
				bTemp = MsgText
			End If
			Dim ObjectSelOptions As New PromptEntityOptions(vbCrLf & bTemp)
			ObjectSelOptions.SetRejectMessage("falscher ElementTyp gewählt")
			ObjectSelOptions.AddAllowedClass(GetType(BlockReference), True)
			ObjectSelOptions.AllowObjectOnLockedLayer = False
			' AllowNone lets Enter return status None with a Null ID, which ends the loop below.
			ObjectSelOptions.AllowNone = True
			Do
				Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
				If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso tResult.ObjectId.IsValid Then
					Dim tempBlockRef As BlockReference = getObjectByObjectID(TrAct, tResult.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
					Dim tempBlockRefName As String = getBlockName(TrAct, tempBlockRef, True).ToUpper()
					' A direct hit needs a complete entry; the commas keep "DOOR" from matching
					' inside ",BACKDOOR,".
					If tempUpperName.IndexOf("," & tempBlockRefName & ",") >= 0 Then ' Direkter Vergleich
						selectSingle_byBlockNames = tResult.ObjectId
					ElseIf tempUpperName.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then ' Vergleich mit Wildcards
						' Splitting the wrapped list yields empty first and last entries, which
						' contain no wildcard and are skipped. For "WINDOW1" against ",DOOR,WIN*,"
						' the entries are "", "DOOR", "WIN*" and "", and "WINDOW1" Like "WIN*" is
						' True.
						Dim tempUpper() As String = tempUpperName.Split(","c)
						For Each tempItem As String In tempUpper
							If tempItem.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then ' Eintrag enthält Wildcard
								If tempBlockRefName Like tempItem Then
									selectSingle_byBlockNames = tResult.ObjectId
									Exit For
								End If
							End If
						Next
					End If
					' A result that is still Null means no entry matched; the message names the
					' picked block, and the user is prompted again.
					If selectSingle_byBlockNames.IsValid Then
						Exit Do
					Else
						AcSendMessage("Falscher Blocktyp ausgewählt (Blockname '" & tempBlockRefName & "' entspricht keinem Blocknamen, der zu selektieren wäre)", True, False, True)
					End If
				ElseIf tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
					Exit Do
				ElseIf tResult.ObjectId.IsValid = False Then
					Exit Do
				End If
			Loop
		Catch ex As System.Exception
			Debug.Print("Fehler beim Selektieren einer BlockReferenz")
		End Try
	End Function

	''' <summary>Einzelobjekt per Typ selektieren</summary>
	<Obsolete("Invalid usage of TransAction for BricsCAD")>
	Public Shared Function selectSingleNested_byGeomName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal TypeString As String, ByVal OpenMode As OpenMode, Optional ByVal ErrText As String = "", Optional ByRef RetPnt As Double() = Nothing) As DBObject
		' Runtime errors continue with the next statement instead of propagating to the caller.
		On Error Resume Next
		Dim bEnd As Boolean
		selectSingleNested_byGeomName = Nothing
		Dim bResult As DBObject = Nothing
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		Do
			' GetNestedEntity picks inside block references, so the returned ID can belong to an
			' entity of a block definition rather than to the reference itself.
			Dim tResult As PromptEntityResult = AcadDoc.Editor.GetNestedEntity(vbCrLf & MsgText)
			If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
				bResult = getObjectByObjectID(AcadTrans, tResult.ObjectId, OpenMode)
				' Same test as the snap-mode overload: the full .NET type name, or an upper-cased
				' Like pattern on the COM ObjectName.
				If Not bResult Is Nothing AndAlso (bResult.GetType().ToString() = TypeString OrElse CType(bResult.AcadObject, Autodesk.AutoCAD.Interop.Common.IAcadEntity).ObjectName.ToUpper() Like TypeString.ToUpper()) Then
					' RetPnt is filled only as far as its bounds reach: a two-element array
					' receives X and Y, a one-element array only X, and Nothing is left alone.
					If Not RetPnt Is Nothing Then
						If RetPnt.GetUpperBound(0) >= 0 Then RetPnt(0) = tResult.PickedPoint.X
						If RetPnt.GetUpperBound(0) >= 1 Then RetPnt(1) = tResult.PickedPoint.Y
						If RetPnt.GetUpperBound(0) >= 2 Then RetPnt(2) = tResult.PickedPoint.Z
					End If
					bEnd = True
				Else
					' A non-empty ErrText replaces the generated type hint; in both cases the loop
					' prompts again.
					If Not ErrText Is Nothing AndAlso ErrText.Length > 0 Then
						TORTERIOAcConn.AcSendMessage(ErrText, True, False, True)
					Else
						TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" & TypeString.Substring(TypeString.ToString.LastIndexOf(".") + 1) & "' sein)", True, False, True)
					End If
					bResult = Nothing
				End If
			Else
				bResult = Nothing
				bEnd = True
			End If
		Loop Until bEnd
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
		Return bResult
		On Error GoTo 0
	End Function

	''' <summary>
	''' Selektiert eine Curve, die auch geschlossen sein kann (Flächenselektion per Linie)
	''' </summary>
	<Obsolete("Invalid usage of TransAction for BricsCAD, use 'selectSingleCurve_asID' instead")>
	Public Shared Function selectSingleCurve(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal OpenMode As OpenMode, ByVal CheckClosed As Boolean) As Curve
		' Any entity derived from Curve is accepted; other types show a message, and the user is
		' asked again.
		selectSingleCurve = Nothing
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		Do
			TORTERIOAcConn.AcSetFocus()
			Dim ObjectSelOptions As New PromptEntityOptions(vbCrLf & MsgText)
			ObjectSelOptions.AllowObjectOnLockedLayer = True
			Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
			If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
				' TryCast turns a non-curve into Nothing, which triggers the wrong-type message
				' below.
				selectSingleCurve = TryCast(getObjectByObjectID(AcadTrans, tResult.ObjectId, OpenMode), Curve)
				If Not selectSingleCurve Is Nothing Then
					' With CheckClosed, only curves whose Closed property is True are returned; an
					' open curve shows a message and the prompt repeats.
					If CheckClosed Then
						If selectSingleCurve.Closed Then
							Exit Do
						Else
							selectSingleCurve = Nothing
							TORTERIOAcConn.AcSendMessage(vbCr & "gewähltes Element ist nicht geschlossen", True, False, True)
						End If
					Else
						Exit Do
					End If
				Else
					TORTERIOAcConn.AcSendMessage(vbCr & "Falscher Elementtyp ausgewählt", True, False, True)
					selectSingleCurve = Nothing
				End If
			Else
				' Any non-OK status ends the loop with Nothing.
				selectSingleCurve = Nothing
				Exit Do
			End If
		Loop
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
	End Function
	Public Shared Function selectSingleCurve_asID(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal CheckClosed As Boolean) As ObjectId
		' Same loop as selectSingleCurve, but it returns the ID and always opens for read, so it
		' takes no OpenMode parameter.
		selectSingleCurve_asID = Nothing
		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If
		Do
			TORTERIOAcConn.AcSetFocus()
			Dim ObjectSelOptions As New PromptEntityOptions(vbCrLf & MsgText)
			ObjectSelOptions.AllowObjectOnLockedLayer = True
			' With AllowNone, Enter ends the loop with ObjectId.Null.
			ObjectSelOptions.AllowNone = True
			Dim tResult As PromptEntityResult = AcadDoc.Editor.GetEntity(ObjectSelOptions)
			If tResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK AndAlso tResult.ObjectId.IsValid Then
				Dim tempCurve As Curve = TryCast(AcadTrans.GetObject(tResult.ObjectId, OpenMode.ForRead), Curve)
				If Not tempCurve Is Nothing Then
					If CheckClosed Then
						If tempCurve.Closed Then
							selectSingleCurve_asID = tempCurve.ObjectId
							Exit Do
						Else
							selectSingleCurve_asID = ObjectId.Null
							TORTERIOAcConn.AcSendMessage(vbCr & "gewähltes Element ist nicht geschlossen", True, False, True)
						End If
					Else
						selectSingleCurve_asID = tempCurve.ObjectId
						Exit Do
					End If
				Else
					TORTERIOAcConn.AcSendMessage(vbCr & "Falscher Elementtyp ausgewählt", True, False, True)
					selectSingleCurve_asID = ObjectId.Null
				End If
			Else
				selectSingleCurve_asID = ObjectId.Null
				Exit Do
			End If
		Loop
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
	End Function


	''' <summary>
	''' Ein Element wählen und alle Elemente auf dessen Layer selektieren
	''' </summary>
	Public Shared Function selectMultiple_byLayerShow(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String, ByVal ModelSpaceOnly As Boolean, ByVal SelectManual As Boolean, ByVal MsgText2 As String) As SelectionSet
		' The first pick only supplies a layer name; the selection set itself comes from
		' getSelectionSet, using that layer, the ModelSpaceOnly and SelectManual flags and the
		' second prompt.
		selectMultiple_byLayerShow = Nothing

		Try
			' The passed TrAct is used directly; no local transaction is started.
			Dim tempResult As PromptEntityResult = AcadDoc.Editor.GetEntity(MsgText)
			If tempResult.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
				Dim tempEntity As DBObject = getObjectByObjectID(TrAct, tempResult.ObjectId, OpenMode.ForRead)
				If Not tempEntity Is Nothing Then
					' A picked object that is not an Entity makes this cast throw; the handler
					' below logs it, and the result stays Nothing.
					Dim tempEntityLayer As String = CType(tempEntity, Entity).Layer
					selectMultiple_byLayerShow = getSelectionSet(AcadDoc.Editor, tempEntityLayer, ModelSpaceOnly, SelectManual, MsgText2)
				End If
			End If
		Catch ex As System.Exception
			TORTERIOMessaging.MessageAdd2("Fehler bei 'selectMultiple_byLayerShow'", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
		End Try
	End Function

	''' <summary>
	''' Curves selektieren (Areas..) oder mit Window auswählen 
	''' </summary>
	Public Shared Function selectMultipleCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal MsgText As String,
								 ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean, ByVal OpenMode As OpenMode,
								 ByVal CheckClosed As Boolean, Optional ByVal includeSplines As Boolean = False, Optional SelectManual As Boolean = True,
								 Optional ByVal includeRegions As Boolean = False) As ObjectIdCollection

		selectMultipleCurves = New ObjectIdCollection

		Dim bStartTrans As Boolean
		Dim AcadTrans As Transaction
		If TrAct Is Nothing Then
			AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction()
			bStartTrans = True
		Else
			AcadTrans = TrAct
		End If

		' An empty or blank layer filter becomes "*", so every layer is searched; LayerNames must
		' not be Nothing, because Trim is called on it.
		Dim tempLayerNames As String = LayerNames.Trim()
		If tempLayerNames.Length = 0 Then tempLayerNames = "*"
		' These are DXF entity names for the selection filter; splines and regions are appended
		' only on request, e.g. includeSplines gives "...,CIRCLE,SPLINE".
		Dim objectTypes As String = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE"
		If includeSplines Then objectTypes &= ",SPLINE"
		If includeRegions Then objectTypes &= ",REGION"

		' There is no Catch: exceptions from the selection or from opening propagate to the caller
		' after Finally has disposed a locally started transaction.
		Try
		Dim selResult As SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, objectTypes, tempLayerNames, ModelSpaceOnly, SelectManual, vbCr & MsgText)
		If Not selResult Is Nothing AndAlso selResult.GetObjectIds.Length > 0 Then
			For Each tempID As ObjectId In selResult.GetObjectIds
				' Erased or invalid IDs are skipped before opening.
				If tempID.IsValid AndAlso tempID.IsErased = False Then
					' Objects that are not curves are dropped by TryCast; with CheckClosed, only
					' closed curves are kept.
					Dim tempCurve As Curve = TryCast(AcadTrans.GetObject(tempID, OpenMode), Curve)
					If Not tempCurve Is Nothing Then
						If CheckClosed Then
							If tempCurve.Closed Then
								selectMultipleCurves.Add(tempID)
							End If
						Else
							selectMultipleCurves.Add(tempID)
						End If
					End If
				End If
			Next
		Else
		End If

		Finally
		If bStartTrans Then
			If Not AcadTrans Is Nothing Then
				AcadTrans.Dispose()
				AcadTrans = Nothing
			End If
		End If
		End Try
		' An empty result is returned as Nothing rather than as an empty collection, so callers
		' must test for Nothing.
		If Not selectMultipleCurves Is Nothing AndAlso selectMultipleCurves.Count = 0 Then selectMultipleCurves = Nothing
	End Function

End Class
End Namespace
