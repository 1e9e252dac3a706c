' Wraps AutoCAD calls that differ between platform builds. It does this through native entry
' points declared in paired 32 and 64 suffixed forms and through thin managed helpers, so callers
' can use one fixed name. Most helpers catch failures and report them through TORTERIOMessaging
' instead of throwing, returning Nothing, False or an empty collection. The largest part turns
' hatch boundaries into standalone curves or tessellated closed polylines. The remaining helpers
' set materials, text styles and transparency on objects, or compute extents and intersections;
' each takes an open Transaction or an already opened object from its caller.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports AcGi = Autodesk.AutoCAD.GraphicsInterface
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports TORTERIO.TORTERIOTools
Namespace SolnoRel
''' <summary>
''' Every member is shared module-level code with no state of its own; the native declarations bind
''' straight into the AutoCAD host DLLs, so they only resolve inside a running AutoCAD process.
''' </summary>
Public Module AcadVersionSpecific
	
	''' <summary>
	''' Kept as a public constant so callers that create the LISP ActiveX object read its program
	''' identifier from this one place.
	''' </summary>
	Public Const LispActiveXName As String = "VL.Application.16"
	
	''' <summary>
	''' The command entry points below take a native result-buffer chain as an IntPtr; building and
	''' freeing that chain is left to the caller.
	''' </summary>
	<DllImport("accore.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedEvaluateLisp@@YAHPEB_WAEAPEAUresbuf@@@Z")> _
	Public Function acedEvaluateLisp(ByVal lispLine As String, ByRef result As IntPtr) As Integer
	End Function
	<DllImport("accore.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="acedCmd")> _
	Public Function acedCmd(vlist As IntPtr) As Integer
	End Function
	<DllImport("accore.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="acedCmdC")> _
	Public Function acedCmdC(vlist As IntPtr) As Integer
	End Function
	<DllImport("accore.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="acedCmdS")> _
	Public Function acedCmdS(vlist As IntPtr) As Integer
	End Function
	
	''' <summary>
	''' The 32 and 64 suffixed pairs in this module bind one native routine under two export names;
	''' a caller must pick the one matching the running process, because the other export is not
	''' found and the call fails when it is first made.
	''' </summary>
	<DllImport("acdb24.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AAY01JVAcDbObjectId@@@Z")> _
	Public Function acdbGetAdsName32(ByVal Name As Long(), ByVal ObjID As ObjectId) As Integer
	End Function
	<DllImport("acdb24.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AEAY01_JVAcDbObjectId@@@Z")> _
	Public Function acdbGetAdsName64(ByVal Name As Long(), ByVal ObjID As ObjectId) As Integer
	End Function
	<DllImport("acdb24.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acdbGetObjectSize@@YA_JVAcDbObjectId@@_N@Z")> _
	Public Function acdbGetObjectSize(ByVal entityId As ObjectId, ByVal includeChildren As Boolean) As Long
	End Function
	
	''' <summary>
	''' The coordinate conversions pass the point by reference so the native side writes the result
	''' into the caller's Point3d or Point.
	''' </summary>
	<DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedCoordFromPixelToWorld@@YAHHVCPoint@@QAN@Z")>
	Public Function acedCoordFromPixelToWorld32(ByVal viewportNumber As Integer, pixel As System.Drawing.Point, ByRef worldPt as Point3d) As Boolean
	End Function
	<DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedCoordFromPixelToWorld@@YA_NHVCPoint@@QEAN@Z")>
	Public Function acedCoordFromPixelToWorld64(ByVal viewportNumber As Integer, ByVal pixel As System.Drawing.Point, ByRef worldPt As Point3d) As Boolean
	End Function
	<DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedCoordFromWorldToPixel@@YAHHQBNAAVCPoint@@@Z")>
	Public Function acedCoordFromWorldToPixel32(ByVal viewportNumber As Integer, ByRef worldPt As Point3d, ByRef pixel as System.Drawing.Point) As Boolean
	End Function
	<DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedCoordFromWorldToPixel@@YAHHQEBNAEAVCPoint@@@Z")>
	Public Function acedCoordFromWorldToPixel64(ByVal viewportNumber As Integer, ByRef worldPt As Point3d, ByRef pixel As System.Drawing.Point) As Boolean
	End Function

	''' <summary>
	''' Posts the text to the active document through its COM object's SendCommand rather than a
	''' native call; the 32 and 64 forms are identical and both always return 0.
	''' </summary>
	Public Function acedPostCommand32(CommandStr As String) As Integer
		Dim tmpDoc As Document = acadApp.DocumentManager.MdiActiveDocument
		Dim acadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = getAcadDocCOM(tmpDoc, False)
		acadDocCOM.SendCommand(CommandStr)
		Return 0
	End Function
	Public Function acedPostCommand64 (CommandStr As String) as Integer
		Dim tmpDoc As Document = acadApp.DocumentManager.MdiActiveDocument
		Dim acadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = getAcadDocCOM(tmpDoc, False)
		acadDocCOM.SendCommand(CommandStr)
		Return 0
	End Function
	''' <summary>
	''' Both clip-filter imports receive raw unmanaged pointers, so the caller must supply pointers
	''' to objects that stay open for the duration of the call.
	''' </summary>
	<DllImportAttribute("acdb24.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="?addFilter@AcDbIndexFilterManager@@YA?AW4ErrorStatus@Acad@@PAVAcDbBlockReference@@PAVAcDbFilter@@@Z")>
	Public Function addClipFilter32(pBlkRef As IntPtr, pFilter As IntPtr) As IntPtr
	End Function
	<DllImportAttribute("acdb24.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="?addFilter@AcDbIndexFilterManager@@YA?AW4ErrorStatus@Acad@@PEAVAcDbBlockReference@@PEAVAcDbFilter@@@Z")>
	Public Function addClipFilter64(pBlkRef As IntPtr, pFilter As IntPtr) As IntPtr
	End Function
	''' <summary>
	''' Draws the preview of the named drawing file into the window given by Hwnd; BackColor is
	''' passed by reference to the native side.
	''' </summary>
	<DllImport("acdb24.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acdbDisplayPreviewFromDwg@@YA_NPB_WPAXPBI@Z")> _
	Public Function acdbDisplayPreviewFromDwg32(ByVal FileName As String, Hwnd As IntPtr, ByRef BackColor As Integer) As Integer
	End Function

	<DllImport("acdb24.dll", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acdbDisplayPreviewFromDwg@@YA_NPEB_WPEAXPEBI@Z")> _
	Public Function acdbDisplayPreviewFromDwg64(ByVal FileName As String, Hwnd As IntPtr, ByRef BackColor As Integer) As Integer
	End Function

	''' <summary>
	''' Registers a message filter callback with the host; the matching remove call must receive the
	''' same delegate instance to unregister it.
	''' </summary>
	<DllImportAttribute("accore.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedRegisterFilterWinMsg@@YAHQ6AHPAUtagMSG@@@Z@Z")>
	Public Function acedRegisterFilterWinMsg32(ByVal callBackFunc As WindowHookProc) As Integer
	End Function
	<DllImportAttribute("accore.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedRemoveFilterWinMsg@@YAHQ6AHPAUtagMSG@@@Z@Z")>
	Public Function acedRemoveFilterWinMsg32(ByVal callBackFunc As WindowHookProc) As Integer
	End Function
	
	''' <summary>
	''' Declared with the Cdecl convention to match the native filter signature; the caller must
	''' keep a reference to the delegate for as long as it is registered, or the garbage collector
	''' may reclaim it while native code still calls it.
	''' </summary>
	<UnmanagedFunctionPointerAttribute(CallingConvention.Cdecl)> _
	Public Delegate Function WindowHookProc(ByRef Msg As Message) As Integer
	
	<DllImportAttribute("accore.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedRegisterFilterWinMsg@@YAHQ6AHPEAUtagMSG@@@Z@Z")>
	Public Function acedRegisterFilterWinMsg64(ByVal callBackFunc As WindowHookProc) As Integer
	End Function
	<DllImportAttribute("accore.dll", CharSet:=CharSet.Ansi, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedRemoveFilterWinMsg@@YAHQ6AHPEAUtagMSG@@@Z@Z")>
	Public Function acedRemoveFilterWinMsg64(ByVal callBackFunc As WindowHookProc) As Integer
	End Function
	'ACED_API int acedSSAdd(struct resbuf *eName, struct resbuf *sName, struct resbuf *Result);
	<DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl)> _
	Public Function acedSSAdd(eName() as long, sName() as long, Result() as long) As Integer
	End Function
	
	'ACED_API int acedSSFree(resbuf * ssname);
    <DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl)> _
	Public Function acedSSFree(ByVal sName() As Long) As Integer
	End Function
	'ACED_API int acedSSSetFirst(resbuf * pset, resbuf * unused);
    <DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="acedSSSetFirst")>
	Public Function acedSSetFirst(pset() As Long, unused() As Long) As Integer
	End Function
	
    ''' <summary>
    ''' Receives a raw pointer to a viewport object that is already open; the returned IntPtr
    ''' carries the native status value.
    ''' </summary>
    <DllImportAttribute("accore.dll", CallingConvention:=CallingConvention.Cdecl, EntryPoint:="?acedSetCurrentVPort@@YA?AW4ErrorStatus@Acad@@PBVAcDbViewport@@@Z")>
    Public Function acedSetCurrentVPort(AcDbVport As IntPtr) As IntPtr
    End Function
	''' <summary>
	''' Reads the window handle of the COM application's active document, so it depends on which
	''' document is active at the moment of the call.
	''' </summary>
	Public Function getDocumentWindowHandle(ByRef AcadAppCOM As Autodesk.AutoCAD.Interop.AcadApplication) As Integer
		Return AcadAppCOM.ActiveDocument.HWND
	End Function
	''' <summary>
	''' Builds the Drawing.Point from the window's device-independent location; VB narrows the
	''' coordinates to integers by rounding.
	''' </summary>
	Public Function getAppWindowLocation(ByRef AcadWindow as Autodesk.AutoCAD.Windows.Window) As System.Drawing.Point
		Return New System.Drawing.Point(AcadWindow.DeviceIndependentLocation.X, AcadWindow.DeviceIndependentLocation.Y)
	End Function
	Public Function getAppWindowSize(ByRef AcadWindow as Autodesk.AutoCAD.Windows.Window) As System.Drawing.Size
		Return New System.Drawing.Size(AcadWindow.DeviceIndependentSize.Width, AcadWindow.DeviceIndependentSize.Height)
	End Function
	''' <summary>
	''' Returns the opened Document, or Nothing if the file is missing or opening throws;
	''' OutputMsgAsErr only chooses whether the report is an exception or a warning message.
	''' </summary>
	Public Function openAcadDocument(ByRef DocColl As DocumentCollection, FileName As String, OutputMsgAsErr As Boolean) As Document
		Dim AcadDoc As Document = Nothing
		Try
			' Checking existence first lets a missing file produce its own message instead of
			' falling into the generic open failure.
			If My.Computer.FileSystem.FileExists(FileName) = True Then
				AcadDoc = DocColl.Open(FileName, False)
			Else
				If OutputMsgAsErr = True Then
					TORTERIOMessaging.MessageAdd("Document does not exist '" & FileName & "'", "TORTERIO.SolnoRel.AcadVersionSpecific.openAcadDocument", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
				Else
					TORTERIOMessaging.MessageAdd("Document does not exist '" & FileName & "'", "TORTERIO.SolnoRel.AcadVersionSpecific.openAcadDocument", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
				End If
			End If
		Catch ex As Exception
			If OutputMsgAsErr = True Then
				TORTERIOMessaging.MessageAdd("Document could not be opened '" & FileName & "'", "TORTERIO.SolnoRel.AcadVersionSpecific.openAcadDocument", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			Else
				TORTERIOMessaging.MessageAdd("Document could not be opened '" & FileName & "'", "TORTERIO.SolnoRel.AcadVersionSpecific.openAcadDocument", ex, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
			End If
		End Try
		Return AcadDoc
	End Function
	''' <summary>
	''' Returns True unless closing throws; with DiscardChanges False the document is saved back to
	''' the file name its database currently holds.
	''' </summary>
	Public Function closeAcadDocument(ByRef DocColl As DocumentCollection, ByRef AcadDoc As Document, DiscardChanges As Boolean, OutputMsgAsErr As Boolean) As Boolean
		Dim boolOK As Boolean = True
		Try
			If DiscardChanges = True Then
				AcadDoc.CloseAndDiscard()
			Else
				' Passing the database's own file name saves over the file in place instead of
				' asking for a new name.
				AcadDoc.CloseAndSave(AcadDoc.Database.Filename)
			End If
		Catch ex As Exception
			boolOK = False
			If OutputMsgAsErr = True Then
				TORTERIOMessaging.MessageAdd("Document-closing failed.", "TORTERIO.SolnoRel.AcadVersionSpecific.closeAcadDocument", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			Else
				TORTERIOMessaging.MessageAdd("Document-closing failed.", "TORTERIO.SolnoRel.AcadVersionSpecific.closeAcadDocument", ex, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
			End If
		End Try
		Return boolOK
	End Function
	''' <summary>
	''' Returns Nothing both when AcadDoc is Nothing and when the COM lookup fails; only the second
	''' case can produce a message, and only when ExportErrMsg is True.
	''' </summary>
	Public Function getAcadDocCOM(ByRef AcadDoc As Document, ExportErrMsg As Boolean) As Autodesk.AutoCAD.Interop.AcadDocument
		Dim tmpAcadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = Nothing
		Try
			If AcadDoc IsNot Nothing Then
				tmpAcadDocCOM = AcadDoc.GetAcadDocument()
			End If
		Catch ex As Exception
			If ExportErrMsg = true Then
				TORTERIOMessaging.MessageAdd("AcadDocCOM konnte nicht ermittelt werden", "TORTERIO.SolnoRel.AcadVersionSpecific.getAcadDocCOM", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			End If
			tmpAcadDocCOM = Nothing
		End Try
		Return tmpAcadDocCOM
	End Function
	''' <summary>
	''' Switches the on-screen highlight of an entity; any exception is swallowed and turns into a
	''' False result.
	''' </summary>
	Public Function setObjectHighlight(ByRef Ent As Entity, HighLight As Boolean) As Boolean
		Dim boolOK As Boolean = True
		Try
			If HighLight = True Then
				Ent.Highlight()
			Else
				Ent.Unhighlight()
			End If
		Catch ex As Exception
			boolOK = False
		End Try
		Return boolOK
	End Function
	Public Function TORTERIOGetVectorTo(ByRef FromPoint As Point3d, ByRef ToPoint As Point3d) As Vector3d
		Return FromPoint.GetVectorTo(ToPoint)
	End Function
	''' <summary>
	''' Used from a jig's sampler: it asks for a point with the given input controls and hands back
	''' the raw result so the caller can check its status.
	''' </summary>
	Public Function getMoveJigSampled(prompts As JigPrompts, InputControls As Autodesk.AutoCAD.EditorInput.UserInputControls, Message As String) As Autodesk.AutoCAD.EditorInput.PromptPointResult
		Dim pointOptions As New JigPromptPointOptions()
		pointOptions.UserInputControls = InputControls
		' The leading line feed makes the prompt start on a fresh command-line row.
		pointOptions.Message = Chr(10) & Message
		Dim rst = prompts.AcquirePoint(pointOptions)
		Return rst
	End Function
	''' <summary>
	''' These two small wrappers keep the hatch loop property access in one place for both
	''' getHatchOutlines overloads.
	''' </summary>
	Private Function HatchLoop_isPolyline(ByRef HatchLoop As HatchLoop) As Boolean
		Dim retVal As Boolean = HatchLoop.IsPolyline
		Return retVal
	End Function
	Private Function HatchLoop_getVertizes(ByRef HatchLoop As HatchLoop) As BulgeVertexCollection
		Return HatchLoop.Polyline
	End Function
	''' <summary>
	''' Turns each hatch loop into standalone entities: a polyline loop becomes one closed Polyline,
	''' and every edge of any other loop becomes its own Polyline, Arc, Circle or Spline. The
	''' results are new in-memory objects that are not added to any database, so the caller owns
	''' them.
	''' </summary>
	Public Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection
		Dim tmpDBObjColl As New DBObjectCollection
		' A Nothing transaction or hatch, or a hatch without loops, yields an empty collection.
		If TrAct Is Nothing = False AndAlso Hatch Is Nothing = False AndAlso Hatch.NumberOfLoops > 0 Then
			For LoopIndex As Integer = 0 To Hatch.NumberOfLoops - 1
				Dim CurLoop As Autodesk.AutoCAD.DatabaseServices.HatchLoop = Hatch.GetLoopAt(LoopIndex)
				' Polyline loops keep their bulges, so arcs inside them stay exact instead of
				' being tessellated.
				If HatchLoop_isPolyline(CurLoop) = True Then
					Dim tmpPoly As New Polyline
					For Each BVert As BulgeVertex In HatchLoop_getVertizes(CurLoop)
						' Appending at NumberOfVertices keeps the boundary's vertex order; the
						' start and end widths stay 0.
						tmpPoly.AddVertexAt(tmpPoly.NumberOfVertices, New Point2d(BVert.Vertex.X, BVert.Vertex.Y), BVert.Bulge, 0.0, 0.0)
					Next
					' The loop's closing edge is implied, so the polyline is closed explicitly.
					tmpPoly.Closed = True
					tmpDBObjColl.Add(tmpPoly)
				Else
					' An edge that throws is reported and skipped, and the loop's other edges are
					' still converted.
					For Each Curve As Curve2d In CurLoop.Curves
						Try
							' Matching is done on the exact runtime type name, so a subclass of
							' one of these curve types falls through to the unknown-type branch.
							Dim tmpTypeStr As String = Curve.GetType.ToString
							If tmpTypeStr = GetType(LineSegment2d).ToString = True Then
								Dim tmpLine As LineSegment2d = Curve
								Dim tmpPoly As New Polyline
								' A line edge becomes an open two-vertex polyline, one per edge,
								' rather than being joined with its neighbours.
								tmpPoly.AddVertexAt(0, New Point2d(tmpLine.StartPoint.X, tmpLine.StartPoint.Y), 0.0, 0.0, 0.0)
								tmpPoly.AddVertexAt(1, New Point2d(tmpLine.EndPoint.X, tmpLine.EndPoint.Y), 0.0, 0.0, 0.0)
								tmpDBObjColl.Add(tmpPoly)
							ElseIf tmpTypeStr = GetType(CircularArc2d).ToString = True Then
								Dim tmpArc As CircularArc2d = Curve
								' The raw angle difference may exceed a full turn; it is reduced
								' below so that it can be tested against 0 and 2π.
								Dim tmpAngleSpan As Double = tmpArc.EndAngle - tmpArc.StartAngle
								' Subtracts whole turns until the span is at most 2π; for example
								' start 0 and end 3π give a span of π.
								Do Until tmpAngleSpan <= 2 * Math.PI
									tmpAngleSpan -= 2 * Math.PI
								Loop
								' Spans within 1e-6 of 0 or of 2π are treated as a full circle;
								' for example start 0.5 and end 0.5+2π give 2π and take the Circle
								' branch.
								If Math.Abs(tmpAngleSpan) > 0.000001 AndAlso Math.Abs(tmpAngleSpan - 2 * Math.PI) > 0.000001 Then
									Dim tmpStartAngle As Double = tmpArc.StartAngle
									Dim tmpEndAngle As Double = tmpArc.EndAngle
									Dim tmpRefVec As New Vector3d(0, 0, 1)
									' For a clockwise arc both angles are shifted by π and the
									' normal is flipped to −Z, so the counter-clockwise Arc entity
									' covers the same stretch seen from the other side.
									If tmpArc.IsClockWise = True Then
										tmpStartAngle = tmpArc.StartAngle - Math.PI
										tmpEndAngle = tmpArc.EndAngle - Math.PI
										tmpRefVec = New Vector3d(0, 0, - 1)
									End If
									' The 2D centre is lifted to Z 0, so the resulting curves
									' always lie in the WCS XY plane.
									Dim tmpNewArc As Arc = New Arc(New Point3d(tmpArc.Center.X, tmpArc.Center.Y, 0.0), tmpRefVec, tmpArc.Radius, _
									                               tmpStartAngle, tmpEndAngle)
									tmpDBObjColl.Add(tmpNewArc)	
								Else
									' A full-turn edge becomes a Circle with a +Z normal, whatever
									' its original direction.
									Dim tmpNewCircle As Circle = New Circle(New Point3d(tmpArc.Center.X, tmpArc.Center.Y, 0.0), New Vector3d(0, 0, 1), tmpArc.Radius)
									tmpDBObjColl.Add(tmpNewCircle)
								End If
							ElseIf tmpTypeStr = GetType(NurbCurve2d).ToString = True Then
								Dim tmpNurbCrv As NurbCurve2d = Curve
								Dim tmpCtrlPtColl As New Point3dCollection
								' Control points, knots and weights are copied one by one into the
								' collections that the Spline constructor expects.
								For CrvIndex As Integer = 0 To tmpNurbCrv.NumControlPoints - 1
									Dim tmpPoint As Point2d = tmpNurbCrv.GetControlPointAt(CrvIndex)
									tmpCtrlPtColl.Add(New Point3d(tmpPoint.X, tmpPoint.Y, 0.0))
								Next
								Dim tmpKnotsColl As New DoubleCollection
								For CrvIndex As Integer = 0 To tmpNurbCrv.Knots.Count - 1
									tmpKnotsColl.Add(tmpNurbCrv.Knots.Item(CrvIndex))
								Next
								Dim tmpWeightsColl As New DoubleCollection
								For CrvIndex As Integer = 0 To tmpNurbCrv.NumWeights - 1
									tmpWeightsColl.Add(tmpNurbCrv.GetWeightAt(CrvIndex))
								Next
								' Degree, rationality and closure are carried over from the edge;
								' the periodic flag is always False and both tolerances are 1e-6.
								Dim tmpNewSpline As New Spline(tmpNurbCrv.Degree, tmpNurbCrv.IsRational, tmpNurbCrv.IsClosed, False, tmpCtrlPtColl, _
								                               tmpKnotsColl, tmpWeightsColl, 0.000001, 0.000001)
								tmpDBObjColl.Add(tmpNewSpline)
							Else
								' Any other edge type produces no entity; only a message naming
								' the hatch handle in hex and the type is written.
								TORTERIOMessaging.MessageAdd("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value) & vbNewLine & _
								                        "unknown LoopType '" & Curve.GetType.ToString & "'", "TORTERIO.AcadVersionSpecific.getHatchOutlines", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
							End If
						Catch ex As Exception
							TORTERIOMessaging.MessageAdd("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value), "TORTERIO.AcadVersionSpecific.getHatchOutlines", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
						End Try
					Next
				End If
			Next
		End If
		Return tmpDBObjColl
	End Function
	''' <summary>
	''' Tessellates the hatch into one closed Polyline per loop that the hatch style keeps, with arc
	''' and curve edges broken into segments of roughly SegSize, and returns them ordered by area
	''' from largest to smallest.
	''' </summary>
	Public Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch, SegSize As Double) As DBObjectCollection
		Dim TmpDBObjColl As New DBObjectCollection
		If TrAct Is Nothing = False AndAlso Hatch Is Nothing = False AndAlso Hatch.NumberOfLoops > 0 Then
			For LoopIndex As Integer = 0 To Hatch.NumberOfLoops - 1
				' Each loop gets a fresh polyline; it is disposed if the style filter drops the
				' loop.
				Dim CurTmpPoly As New Polyline
				Dim CurLoop As Autodesk.AutoCAD.DatabaseServices.HatchLoop = Hatch.GetLoopAt(LoopIndex)
				' VB binds AndAlso tighter than OrElse, so this keeps every loop for Normal style,
				' only External loops for Ignore, and External or Outermost loops for Outer; for
				' example an Outermost but not External loop is dropped under Ignore but kept
				' under Outer.
				If Hatch.HatchStyle = Autodesk.AutoCAD.DatabaseServices.HatchStyle.Normal _
				 OrElse Hatch.HatchStyle = Autodesk.AutoCAD.DatabaseServices.HatchStyle.Ignore AndAlso (CurLoop.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External _
				 OrElse Hatch.HatchStyle = Autodesk.AutoCAD.DatabaseServices.HatchStyle.Outer AndAlso ( _
						(CurLoop.LoopType And HatchLoopTypes.External) = HatchLoopTypes.External OrElse (CurLoop.LoopType And HatchLoopTypes.Outermost) = HatchLoopTypes.Outermost) _
				 Then
					' A polyline loop is first rebuilt with its bulges, then resampled into
					' straight segments.
					If HatchLoop_isPolyline(CurLoop) = True Then
						Dim tmpPoly As New Polyline
						For Each BVert As BulgeVertex In HatchLoop_getVertizes(CurLoop)
							tmpPoly.AddVertexAt(tmpPoly.NumberOfVertices, New Point2d(BVert.Vertex.X, BVert.Vertex.Y), BVert.Bulge, 0.0, 0.0)
						Next
						tmpPoly.Closed = True
						Dim CurObj As Autodesk.AutoCAD.DatabaseServices.Curve = tmpPoly
						' The sampled points replace the bulged outline, so the stored polyline
						' has only straight segments.
						Dim P3Colle As Point3dCollection = TORTERIOAcTools.CurveToPoints_SegArcsOnly(CurObj, SegSize)
						For Each Pt As Point3d In P3Colle
							CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(Pt.X, Pt.Y), 0.0, 0.0, 0.0)
						Next
						CurTmpPoly.Closed = True
						TmpDBObjColl.Add(CurTmpPoly)
						' The bulged helper polyline is never returned, so it is disposed here.
						tmpPoly.Dispose()
					Else
						For Each Curve As Curve2d In CurLoop.Curves
							Try
								Dim tmpTypeStr As String = Curve.GetType.ToString
								If tmpTypeStr = GetType(LineSegment2d).ToString = True Then
									Dim tmpLine As LineSegment2d = Curve
									' Edges are joined into one polyline; a line's start point is
									' added only when it differs from the last vertex, which
									' prevents duplicate vertices at shared corners.
									If CurTmpPoly.NumberOfVertices > 0 Then
										'es sollte bereits ein Polygon vorbereitet sein
										Dim PrevPoint As Point2d = CurTmpPoly.GetPoint2dAt(CurTmpPoly.NumberOfVertices - 1)
										' Uses the exact Point2d inequality with no tolerance, so
										' a start point off by rounding noise still adds a vertex.
										If PrevPoint <> tmpLine.StartPoint Then
											CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(tmpLine.StartPoint.X, tmpLine.StartPoint.Y), 0.0, 0.0, 0.0)
										End If
									End If
									' The end point is always appended, so the first line of a
									' loop contributes just its end, and its start is only reached
									' again by closing the polyline.
									CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(tmpLine.EndPoint.X, tmpLine.EndPoint.Y), 0.0, 0.0, 0.0)
								ElseIf tmpTypeStr = GetType(CircularArc2d).ToString = True Then
									Dim tmpArc As CircularArc2d = Curve
									Dim tmpAngleSpan As Double = tmpArc.EndAngle - tmpArc.StartAngle
									Do Until tmpAngleSpan <= 2 * Math.PI
										tmpAngleSpan -= 2 * Math.PI
									Loop
									' A partial arc is sampled along its own parameters, while a
									' full circle goes through a temporary Circle entity below.
									If Math.Abs(tmpAngleSpan) > 0.000001 AndAlso Math.Abs(tmpAngleSpan - 2 * Math.PI) > 0.000001 Then
										'ArcSeg=>Linien
										Dim SPNr As Double = Curve.GetParameterOf(Curve.StartPoint)
										Dim EPNr As Double = Curve.GetParameterOf(Curve.EndPoint)
										Dim arclen As Double = Curve.GetLength(SPNr, EPNr)
										' The sample count is the truncated length per SegSize
										' plus 3; for example length 10 with SegSize 2 gives 8
										' points. A SegSize of 0 makes the count overflow, and
										' that edge is reported and skipped by the Catch.
										Dim Pnts As Point2d() = Curve.GetSamplePoints(CInt(Int((arclen / SegSize) + 3)))
										For Each tmppnt As Point2d In Pnts
											CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(tmppnt.X, tmppnt.Y), 0.0, 0.0, 0.0)
										Next
									Else
										'Vollkreis
										Dim tmpNewCircle As Circle = New Circle(New Point3d(tmpArc.Center.X, tmpArc.Center.Y, 0.0), New Vector3d(0, 0, 1), tmpArc.Radius)
										Dim CurObj As Autodesk.AutoCAD.DatabaseServices.Curve = tmpNewCircle
										' The temporary circle exists only to feed
										' TORTERIOAcTools.CurveToPoints and is disposed right
										' after its points are copied.
										Dim P3Colle As Point3dCollection = TORTERIOAcTools.CurveToPoints(CurObj, SegSize, False, True)
										For Each Pt As Point3d In P3Colle
											CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(Pt.X, Pt.Y), 0.0, 0.0, 0.0)
										Next
										tmpNewCircle.Dispose()
									End If
								Else
									'Alle anderen Objekte
									'4: ellipticarc, splinecurve, ...
									Dim SPNr As Double = Curve.GetParameterOf(Curve.StartPoint)
									Dim EPNr As Double = Curve.GetParameterOf(Curve.EndPoint)
									Dim arclen As Double = Curve.GetLength(SPNr, EPNr)
									Dim Pnts As Point2d() = Curve.GetSamplePoints(CInt(Int((arclen / SegSize) + 3)))
									For Each tmppnt As Point2d In Pnts
										CurTmpPoly.AddVertexAt(CurTmpPoly.NumberOfVertices, New Point2d(tmppnt.X, tmppnt.Y), 0.0, 0.0, 0.0)
									Next
								End If
								
							Catch ex As Exception
								TORTERIOMessaging.MessageAdd("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value), "TORTERIO.AcadVersionSpecific.getHatchOutlines", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
							End Try
						Next
						' The polyline is closed and kept even if some of its edges failed, so it
						' may hold fewer points than the full boundary.
						CurTmpPoly.Closed = True
						TmpDBObjColl.Add(CurTmpPoly)
					End If
					' Only the local reference is dropped here; the polyline itself stays in
					' TmpDBObjColl.
					CurTmpPoly = Nothing
				Else
					' Loops rejected by the hatch style leave an unused polyline, which is
					' disposed.
					If CurTmpPoly IsNot Nothing Then
						CurTmpPoly.Dispose()
						CurTmpPoly = Nothing
					End If
				End If
			Next
		End If
		' A selection sort: each pass moves the largest-area polyline from TmpDBObjColl to RetVal,
		' so areas 4, 9 and 1 come out as 9, 4, 1.
		Dim RetVal As New DBObjectCollection
		Do While TmpDBObjColl.Count > 0
			' Starting at −1 lets a zero-area polyline still be picked, and the strict comparison
			' keeps the first of two equal areas.
			Dim BV As Double = - 1
			Dim BP As Polyline = Nothing
			' The loop variable is typed Polyline, which holds because only polylines are put into
			' TmpDBObjColl above.
			For Each CurPoly As Polyline In TmpDBObjColl
				If CurPoly.Area > BV Then
					BV = CurPoly.Area
					BP = CurPoly
				End If
			Next
			If BP Is Nothing = False Then
				Debug.Print(BP.Area.ToString)
				RetVal.Add(BP)
				' Removing the chosen polyline is what shrinks the collection and ends the outer
				' loop.
				TmpDBObjColl.Remove(BP)
				BP = Nothing
			Else
				TORTERIOMessaging.MessageAdd("Error sorting entities", "TORTERIO.AcadVersionSpecific.getHatchOutlines", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			End If
		Loop
		Return RetVal
	End Function
	Public Function getAcadOrigGeomExtents3D(ByRef Ent As Entity) As Autodesk.AutoCAD.DatabaseServices.Extents3d
		Dim RetExt As Autodesk.AutoCAD.DatabaseServices.Extents3d = Ent.GeometricExtents
		Return RetExt
	End Function
	
	'Material--------------------------------------------------------------------------------------------------------
	Public Function createMaterial(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, MatName As String, ByVal MatColor As System.Drawing.Color, Specular As Double) As ObjectId
		Dim RetObjID As ObjectId = ObjectId.Null
		Dim MatDict As DBDictionary = TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDocDB.MaterialDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
		' The lookup is by exact dictionary key, which also serves as the material's name.
		If MatDict.Contains(MatName) = False Then
			Dim TmpMat As New Material()
			' One override colour, built from the RGB channels with alpha dropped, is reused for
			' both the diffuse and the specular component.
			Dim TmpMColor As New AcGi.MaterialColor(AcGi.Method.Override, 1.0, New EntityColor(MatColor.R, MatColor.G, MatColor.B))
			TmpMat.Name = MatName
			TmpMat.Diffuse = New AcGi.MaterialDiffuseComponent(TmpMColor, Nothing)
			TmpMat.Specular = New AcGi.MaterialSpecularComponent(TmpMColor, Nothing, Specular)
			' The material is placed in the dictionary before it is registered with the
			' transaction, and SetAt yields the new id.
			RetObjID = MatDict.SetAt(MatName, TmpMat)
			TrAct.AddNewlyCreatedDBObject(TmpMat, True)
		Else
			' An existing entry wins, so calling this twice with the same name returns the same
			' id.
			RetObjID = MatDict.GetAt(MatName)
		End If
		Return RetObjID
	End Function
	''' <summary>
	''' Same as the plain overload, but adds a planar, tiled image map from TextureFileName; like
	''' the plain overload, it leaves an existing material unchanged.
	''' </summary>
	Public Function createMaterial(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, MatName As String, ByVal MatColor As System.Drawing.Color, _
	                               Specular As Double, TextureFileName As String, UseTextureAsBump As Boolean) As ObjectId
		Dim RetObjID As ObjectId = ObjectId.Null
		Dim MatDict As DBDictionary = TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDocDB.MaterialDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
		If MatDict.Contains(MatName) = False Then
			' Identity transform and no auto-transform: the texture is projected planar and
			' repeats in both directions.
			Dim TmpMapper As New AcGi.Mapper(AcGi.Projection.Planar, AcGi.Tiling.Tile, AcGi.Tiling.Tile, AcGi.AutoTransform.None, Matrix3d.Identity)
			Dim imageTexture As New AcGi.ImageFileTexture()
			imageTexture.SourceFileName = TextureFileName
			' The one map object is shared by diffuse, specular and, optionally, bump.
			Dim mapDiff As New AcGi.MaterialMap(AcGi.Source.File, imageTexture, 1.0, TmpMapper)
			Dim TmpMat As New Material()
			Dim TmpMColor As New AcGi.MaterialColor(AcGi.Method.Override, 1.0, New EntityColor(MatColor.R, MatColor.G, MatColor.B))
			TmpMat.Name = MatName
			TmpMat.Diffuse = New AcGi.MaterialDiffuseComponent(TmpMColor, mapDiff)
			' The specular component uses the same texture map as the diffuse one, with Specular
			' as its factor.
			TmpMat.Specular = New AcGi.MaterialSpecularComponent(TmpMColor, mapDiff, Specular)
			If UseTextureAsBump = True Then
				TmpMat.Bump = mapDiff
			End If
			
			RetObjID = MatDict.SetAt(MatName, TmpMat)
			TrAct.AddNewlyCreatedDBObject(TmpMat, True)
		Else
			RetObjID = MatDict.GetAt(MatName)
		End If
		Return RetObjID
	End Function
	''' <summary>
	''' Returns False and writes a message when the assignment throws, for example when the entity
	''' is not open for write.
	''' </summary>
	Public Function setMaterial(ByRef Ent As Entity, ByRef MatID As ObjectId) As Boolean
		Dim boolOK As Boolean = True
		Try
			Ent.MaterialId = MatID
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd("Assigning material to entity failed", "TORTERIO.SolnoRel.TORTERIOAcMaterial.createMaterial", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			boolOK = False
		End Try
		Return boolOK
	End Function
	'----------------------------------------------------------------------------------------------------------
    Public Sub setTextStyle(ByRef SourceObj As DBText, ByRef DestObj As DBText)
        DestObj.TextStyleId = SourceObj.TextStyleId
    End Sub
	''' <summary>
	''' The setTextStyle overloads without a return value copy the style id straight across and let
	''' any exception reach the caller.
	''' </summary>
	Public Sub setTextStyle(ByRef SourceObj As AttributeReference, ByRef DestObj As DBText)
		DestObj.TextStyleId = SourceObj.TextStyleId
	End Sub
	Public Sub setTextStyle(ByRef SourceObj As Autodesk.AutoCAD.DatabaseServices.DBText, ByRef DestObj As AttributeReference)
		DestObj.TextStyleId = SourceObj.TextStyleId
	End Sub
	Public Sub setTextStyle(ByRef SourceObj As AttributeReference, ByRef DestObj As AttributeReference)
		DestObj.TextStyleId= SourceObj.TextStyleId
	End Sub
	'------------------------------------------------------------------------------------------------------------
	' Folgende drei WFührungs-Funktionen sind für die Texstyle-Zuweisung eines Attributes bzw nDBText-Objektes gedacht
	Public Function setTextStyle(ByRef AttRefObj As AttributeReference, ByRef TextStyleID As ObjectId) As Boolean
		Dim boolOK As Boolean = True
		Try
			AttRefObj.TextStyleId = TextStyleID
		Catch ex As Exception
			boolOK = False
		End Try
		Return boolOK
	End Function
	Public Function setTextStyle(ByRef TextObj As DBText, ByRef TextStyleID As ObjectId) As Boolean
		Dim boolOK As Boolean = True
		Try
			TextObj.TextStyleId = TextStyleID
		Catch ex As Exception
			boolOK = False
		End Try
		Return boolOK
	End Function
	Public Function setTextStyle(ByRef TextObj As MText, ByRef TextStyleID As ObjectId) As Boolean
		Dim boolOK As Boolean = True
		Try
			TextObj.TextStyleId = TextStyleID
		Catch ex As Exception
			boolOK = False
		End Try
		Return boolOK
	End Function
	''' <summary>
	''' Plain getters, so callers can read the style id the same way for all four text object types.
	''' </summary>
	Public Function getTextStyleID(ByRef AttRefObj As AttributeReference) As ObjectId
		Return AttRefObj.TextStyleId
	End Function
	Public Function getTextStyleID(ByRef AttDefObj As AttributeDefinition) As ObjectId
		Return AttDefObj.TextStyleId
	End Function
	Public Function getTextStyleID(ByRef TextObj As DBText) As ObjectId
		Return TextObj.TextStyleId
	End Function
	Public Function getTextStyleID(ByRef MTextObj As MText) As ObjectId
		Return MTextObj.TextStyleId
	End Function
	''' <summary>
	''' Returns {min, max} of the bounding boxes of a block definition's entities, or Nothing when
	''' no entity gave a box. Boxes come from the COM GetBoundingBox call; entities whose box cannot
	''' be read are skipped.
	''' </summary>
	Public Function BlockDefExtents(ByRef TrAct As Transaction, ByRef BlDef As BlockTableRecord, IncludeAttDefs As Boolean) As Point3d()
		Dim ElemExist As Boolean = False
		' Starting the minimum at MaxValue and the maximum at MinValue lets the first box
		' overwrite both.
		Dim MinExtents() As Double = {Double.MaxValue, Double.MaxValue, Double.MaxValue}
		Dim MaxExtents() As Double = {Double.MinValue, Double.MinValue, Double.MinValue}
		For Each EntID As ObjectId In BlDef
			' Entities with this DXF class name are excluded from the extents before they are even
			' opened.
			If EntID.ObjectClass.DxfName.ToUpper <> "AECC_ROADWAYSTATE" Then
				Dim CurDBObj As DBObject = TORTERIOAcTools.getObjectByObjectID(TrAct, EntID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
				' Attribute definitions only count when IncludeAttDefs is True; the exact-type
				' check means subclasses are not treated as attribute definitions.
				If CurDBObj.GetType.Equals(GetType(AttributeDefinition)) = False OrElse IncludeAttDefs = True Then
					' Needs the COM wrapper of the object, because the bounding box is read
					' through the ActiveX interface.
					Dim CurEnt As Autodesk.AutoCAD.Interop.Common.AcadEntity = CurDBObj.AcadObject
					Dim CurMinObj As Object = Nothing
					Dim CurMaxObj As Object = Nothing
					Try
						' The COM call returns untyped objects that are then used as three-element
						' Double arrays (X, Y, Z).
						CurEnt.GetBoundingBox(CurMinObj, CurMaxObj)
						Dim CurMinDV() As Double = CurMinObj
						Dim CurMaxDV() As Double = CurMaxObj
						If CurMinDV(0) < MinExtents(0) Then
							MinExtents(0) = CurMinDV(0)
						End If
						If CurMinDV(1) < MinExtents(1) Then
							MinExtents(1) = CurMinDV(1)
						End If
						If CurMinDV(2) < MinExtents(2) Then
							MinExtents(2) = CurMinDV(2)
						End If
						If CurMaxDV(0) > MaxExtents(0) Then
							MaxExtents(0) = CurMaxDV(0)
						End If
						If CurMaxDV(1) > MaxExtents(1) Then
							MaxExtents(1) = CurMaxDV(1)
						End If
						If CurMaxDV(2) > MaxExtents(2) Then
							MaxExtents(2) =CurMaxDV(2)
						End If
						ElemExist = True
					Catch ex As Exception
						' A failed box only prints an empty debug line, and the entity does not
						' count toward ElemExist.
						Debug.Print("")
					End Try
				End If
			End If
		Next
		' The two points come from separate per-axis minima and maxima, so they describe the
		' axis-aligned box around all counted entities.
		If ElemExist = True Then
			Return New Point3d() {New Point3d(MinExtents), New Point3d(MaxExtents)}
		Else
			Return Nothing
		End If	  
	End Function
	'--------------------------------------------------------------------------------------------------------------------
	Public Function getIntersectPoints(ByRef Curve As Entity, ByRef IntersectWithCurve As Entity, ByRef ExtendType As Intersect) As Point3dCollection
		Dim RetPointColl As New Point3dCollection
		Try
			' Both pointer arguments are zero, so no graphics-system markers are used.
			Curve.IntersectWith(IntersectWithCurve, ExtendType, RetPointColl, IntPtr.Zero, IntPtr.Zero)
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd("Error during Intersection-Calculation", "TORTERIO.SolnoRel.TORTERIOAcTools.getIntersectPoints", ex, TORTERIOMessaging.MsgTypes.Error Or TORTERIOMessaging.MsgTypes.TroubleShooting, False, Nothing)
		End Try
		Return RetPointColl
	End Function
	' In ProjectionPlane ist die Sicht auf die Fläche als Ebene definiert
	' Als Rückgabewert erhält man eine Liste mit Punkten
	Public Function getIntersectPoints(ByRef Curve As Entity, ByRef IntersectWithCurve As Entity, ByRef ExtendType As Intersect, ByRef ProjectionPlane As Plane) As Point3dCollection
		Dim RetPointColl As New Point3dCollection
		Try
			Curve.IntersectWith(IntersectWithCurve, ExtendType, ProjectionPlane, RetPointColl, IntPtr.Zero, IntPtr.Zero)
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd("Error during Intersection-Calculation", "TORTERIO.SolnoRel.TORTERIOAcTools.getIntersectPoints", ex, TORTERIOMessaging.MsgTypes.Error Or TORTERIOMessaging.MsgTypes.TroubleShooting, False, Nothing)
		End Try
		Return RetPointColl
	End Function
    
    ''' <summary>
    ''' Sets a layer's transparency from a percentage in the range 0 to 90; a value outside it is
    ''' only reported, the layer keeps its old setting, and the function still returns True. Only an
    ''' exception returns False.
    ''' </summary>
    Public Function setLayerTransparency(ByRef LayerTableRecord As Autodesk.AutoCAD.DatabaseServices.LayerTableRecord, Transparency As Int16) As Boolean
		Dim boolOK As Boolean = False
		Try
			' The range check runs before the conversion, so the computed alpha always fits in a
			' byte.
			If Transparency >= 0 AndAlso Transparency <= 90 Then
				' Alpha = Fix(255 × (100 − T) / 100): 0 gives 255 (opaque), 60 gives 102, 90 gives
				' 25.
				LayerTableRecord.Transparency = New Autodesk.AutoCAD.Colors.Transparency(CByte(Fix(255 * (100 - Transparency) / 100))) 'Transparency ist erhöhungsrechnung, also 60 Transparent bedeutet Sichtbarkeit von 40 Prozent
			Else
				TORTERIOMessaging.MessageAdd("Error during Transparency-Setting for Layer, invalid transparency-value '" & Transparency.ToString, "TORTERIO.SolnoRel.TORTERIOAcTools.setLayerTransparency", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			End If
			' Reached on both the valid and the out-of-range path, so True only means no exception
			' was thrown.
			boolOK = True
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd("Error during Transparency-Setting for Layer", "TORTERIO.SolnoRel.TORTERIOAcTools.setLayerTransparency", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
		End Try
		Return boolOK
	End Function
	''' <summary>
	''' Same percentage rule as the layer version, with 256 as an extra value that sets the entity's
	''' transparency to ByLayer.
	''' </summary>
	Public Function setEntTransparency(ByRef Ent As Entity, Transparency As Int16) As Boolean
		Dim boolOK As Boolean = False
		Try
			If Transparency >= 0 AndAlso Transparency <= 90 Then
				Ent.Transparency = New Autodesk.AutoCAD.Colors.Transparency(CByte(Fix(255 * (100 - Transparency) / 100))) 'Transparency ist erhöhungsrechnung, also 60 Transparent bedeutet Sichtbarkeit von 40 Prozent
			ElseIf Transparency = 256 Then
				Ent.Transparency = New Autodesk.AutoCAD.Colors.Transparency(TransparencyMethod.ByLayer)
			Else
				TORTERIOMessaging.MessageAdd("Error during Transparency-Setting for Entity, invalid transparency-value '" & Transparency.ToString, "TORTERIO.SolnoRel.TORTERIOAcTools.setLayerTransparency", Nothing, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
			End If
			boolOK = True
		Catch ex As Exception
			TORTERIOMessaging.MessageAdd("Error during Transparency-Setting for Entity", "TORTERIO.SolnoRel.TORTERIOAcTools.setEntTransparency", ex, TORTERIOMessaging.MsgTypes.Exception, False, Nothing)
		End Try
		Return boolOK
	End Function
	
End Module
End Namespace
