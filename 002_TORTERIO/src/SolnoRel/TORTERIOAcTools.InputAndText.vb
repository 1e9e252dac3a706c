' Gathers user input in the AutoCAD editor (points, angles, windows, vectors) and works out
' placement geometry for single-line text, attributes and dimensions. The point and angle prompts
' switch the OSMODE object-snap setting to a caller-supplied value for the prompt and restore it
' afterwards; results come back as a Boolean, a ByRef output or NaN. The text helpers choose the
' anchor point that matters for a text's alignment and build a rectangular outline of its box.
' That outline, or a COM bounding box, supplies the centre about which upside-down text is flipped
' by 180° so that it reads correctly.
Imports Autodesk.AutoCAD
Imports AcadApplication = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace SolnoRel

	Partial Public Class TORTERIOAcTools
#Region "Utilities"
#Region "AutoCAD-Tools"

#Region "Objekt-Methoden"
#Region "getPoint"
		Public Shared Sub getPoint(ByRef AcadDocED As EditorInput.Editor,
								   ByVal MsgStr As String,
								   ByRef Point As Geometry.Point3d,
								   ByRef SelectOK As Boolean,
								   ByVal SnapMode As Integer,
								   Optional ByVal DragLine As Boolean = False)
			' Errors are ignored from here on, so a failing prompt still reaches the OSMODE
			' restore below.
			On Error Resume Next
			'Lokale Variablen
			Dim OsMode As Integer = AcadApplication.GetSystemVariable("OSMODE")
			'Fang aktivieren/deaktivieren
			If Not SnapMode = -1 Then AcadApplication.SetSystemVariable("OSMODE", SnapMode)

			' The leading carriage return makes the prompt overwrite the current command-line row.
			Dim PtOpts As New EditorInput.PromptPointOptions(vbCr & MsgStr)
			' With DragLine the incoming Point is the base, so the caller must already have filled
			' it; a dashed rubber band then runs from it to the cursor.
			If DragLine Then
				PtOpts.BasePoint = Point
				PtOpts.UseBasePoint = True
				PtOpts.UseDashedLine = True
			End If
			' Enter is accepted; it yields a non-OK status, so SelectOK becomes False and Point
			' keeps its previous value.
			PtOpts.AllowNone = True

			Dim PtRes As EditorInput.PromptPointResult = AcadDocED.GetPoint(PtOpts)

			If PtRes.Status = EditorInput.PromptStatus.OK Then
				Point = PtRes.Value
				SelectOK = True
			Else
				SelectOK = False
			End If

			'Fang wieder zurücksetzen
			If Not SnapMode = -1 Then
				' Puts back the snap mode read before the prompt, so a temporary SnapMode does not
				' persist after the call.
				AcadApplication.SetSystemVariable("OSMODE", OsMode)
			End If
			On Error GoTo 0
		End Sub

#End Region

#Region "getRotAngle()"
		Public Shared Function getRotAngle(ByRef Editor As EditorInput.Editor,
										   ByVal MsgText As String,
										   ByRef BasePnt As Geometry.Point3d,
										   ByVal ReturnWCSAbsolutAngle As Boolean,
										   ByVal SnapMode As Integer) As Double
			' Both snap changes use the same rule as getPoint: -1 keeps the user's current OSMODE.
			Dim RetVal As Double = 0.0
			'Lokale Variablen
			Dim OsMode As Integer = AcadApplication.GetSystemVariable("OSMODE")
			'Fang aktivieren/deaktivieren
			If Not SnapMode = -1 Then AcadApplication.SetSystemVariable("OSMODE", SnapMode)

			'Rotation abfragen anhand einer Linie 2er Punkte, von Basispunkt bis Cursor mit Linie
			Dim PtOpts As New EditorInput.PromptAngleOptions(vbCrLf & MsgText)
			' Enter and zero-length input are allowed; Enter ends in the NaN branch below.
			PtOpts.AllowNone = True
			PtOpts.AllowZero = True
			PtOpts.BasePoint = BasePnt
			' The default value is set but, with UseDefaultValue False, it is never offered to the
			' user.
			PtOpts.DefaultValue = -1 * Editor.Document.Database.Angbase
			PtOpts.UseDefaultValue = False
			PtOpts.UseBasePoint = True
			PtOpts.UseDashedLine = True

			' Example: Angbase 0.5 and a picked value of 1.0 give 1.5. Esc gives NaN, and NaN
			' stays NaN after the UCS addition below.
			Dim ResAng As EditorInput.PromptDoubleResult
			ResAng = Editor.GetAngle(PtOpts)

			'Den Angbase zuweisen
			' Enter or Esc give NaN, so the caller can tell that no angle was picked.
			RetVal = If(ResAng.Status = EditorInput.PromptStatus.OK, ResAng.Value + Editor.Document.Database.Angbase, Double.NaN)

			' Adds the angle that getAngle returns for the origin and the UCS X-direction point,
			' so the result is based on the UCS X axis.
			If ReturnWCSAbsolutAngle Then
				'UCS-Winkel auf Absolute Rotation umrechnen
				Dim WCSAngle = getAngle(New Geometry.Point3d(0.0, 0.0, 0.0), New Geometry.Point3d(Editor.Document.Database.Ucsxdir.ToArray))
				RetVal += WCSAngle
			End If

			'Fang wieder zurücksetzen
			If Not SnapMode = -1 Then AcadApplication.SetSystemVariable("OSMODE", OsMode)

			Return RetVal
		End Function
#End Region

#Region "getWindow()"
		Public Shared Function getWindow(ByRef AcadDocED As EditorInput.Editor,
										 ByVal MsgStrPnt1 As String,
										 ByVal MsgStrPnt2 As String,
										 ByRef RetWin As Geometry.Point3dCollection) As Boolean
			' False stays the result on every path that does not reach the assignment below,
			' including swallowed exceptions.
			getWindow = False
			Try
				Dim SelEcke1 As Geometry.Point3d
				' RetWin is replaced by an empty collection before any prompt, so on failure the
				' caller gets an empty collection rather than old points.
				RetWin = New Geometry.Point3dCollection
				' Only when the first corner succeeds is the second corner asked for.
				If getPoint(AcadDocED, MsgStrPnt1, SelEcke1) Then
					' The corner prompt draws a rectangle from the first corner to the cursor.
					Dim pCornerOptions As New EditorInput.PromptCornerOptions(MsgStrPnt2, SelEcke1)
					pCornerOptions.AllowNone = False
					pCornerOptions.UseDashedLine = True
					Dim Ppr As EditorInput.PromptPointResult = AcadDocED.GetCorner(pCornerOptions)
					If Ppr.Status = EditorInput.PromptStatus.OK Then
						' Two identical corners would give a zero-size window, so that case
						' returns False with RetWin left empty.
						If SelEcke1.DistanceTo(Ppr.Value) > 0.0 Then
							RetWin.Add(SelEcke1)
							RetWin.Add(Ppr.Value)
							getWindow = True
						Else
							'Gleiche Punkte - Abbruch
						End If
					End If
				End If
			Catch ex As Exception
			End Try
		End Function

#End Region

#Region "getVector()"
		''' <summary>
		''' Asks for one point while drawing a dashed line from BasePnt; RetPnt is written only on
		''' an OK result.
		''' </summary>
		Public Shared Function getVector(ByRef AcadDocED As EditorInput.Editor,
										 ByVal MsgStrPnt As String,
										 ByVal BasePnt As Geometry.Point3d,
										 ByRef RetPnt As Geometry.Point3d) As Boolean
			getVector = False
			Try
				Dim VecOpts As New EditorInput.PromptPointOptions(MsgStrPnt)
				VecOpts.BasePoint = BasePnt
				VecOpts.UseBasePoint = True
				VecOpts.UseDashedLine = True
				Dim VecRes As EditorInput.PromptPointResult = AcadDocED.GetPoint(VecOpts)
				If Not VecRes Is Nothing AndAlso VecRes.Status = EditorInput.PromptStatus.OK Then
					RetPnt = VecRes.Value
					getVector = True
				End If
			Catch ex As Exception
			End Try
		End Function

		''' <summary>
		''' Chains getPoint and the one-point getVector; both outputs are assigned only after both
		''' picks succeed, so a cancel on the second pick leaves the caller's points untouched.
		''' </summary>
		Public Shared Function getVector(ByRef AcadDocED As EditorInput.Editor,
										 ByVal MsgStrPnt1 As String,
										 ByVal MsgStrPnt2 As String,
										 ByRef RetPnt1 As Geometry.Point3d,
										 ByRef RetPnt2 As Geometry.Point3d) As Boolean
			getVector = False
			Try
				Dim P1 As New Geometry.Point3d
				If getPoint(AcadDocED, MsgStrPnt1, P1) Then
					Dim P2 As New Geometry.Point3d
					If getVector(AcadDocED, MsgStrPnt2, P1, P2) Then
						RetPnt1 = P1
						RetPnt2 = P2
						getVector = True
					End If
				End If
			Catch ex As Exception
			End Try
		End Function

#End Region

#Region "getTextPositionPoint()"
		''' <summary>
		''' The getTextPositionPoint2 overloads forward unchanged to the matching
		''' getTextPositionPoint overload.
		''' </summary>
		Public Shared Function getTextPositionPoint2(ByRef TrAct As DatabaseServices.Transaction,
													 ByRef ObjID As DatabaseServices.ObjectId,
													 ByRef RetPoint As Geometry.Point3d) As Boolean
			Return getTextPositionPoint(TrAct, ObjID, RetPoint)
		End Function

		Public Shared Function getTextPositionPoint2(ByRef Obj As DatabaseServices.DBText) As Geometry.Point3d
			Return getTextPositionPoint(Obj)
		End Function

		Public Shared Function getTextPositionPoint2(ByRef Obj As DatabaseServices.AttributeReference) As Geometry.Point3d
			Return getTextPositionPoint(Obj)
		End Function

		Public Shared Function getTextPositionPoint2(ByRef Obj As DatabaseServices.AttributeDefinition) As Geometry.Point3d
			Return getTextPositionPoint(Obj)
		End Function

		Public Shared Function getTextPositionPoint2(ByRef Obj As DatabaseServices.Dimension) As Geometry.Point3d
			Return getTextPositionPoint(Obj)
		End Function

		''' <summary>
		''' Returns True only for DBText and AttributeReference. Other types, including
		''' AttributeDefinition and Dimension, return False with RetPoint unchanged.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef TrAct As DatabaseServices.Transaction,
                                                    ByRef ObjID As DatabaseServices.ObjectId,
                                                    ByRef RetPoint As Geometry.Point3d) As Boolean
			getTextPositionPoint = False
			' A missing transaction or an invalid or erased id returns False without opening
			' anything.
			If Not TrAct Is Nothing AndAlso ObjID.IsValid AndAlso Not ObjID.IsErased Then
				Try
					Dim DBEnt As DatabaseServices.Entity = TrAct.GetObject(ObjID, DatabaseServices.OpenMode.ForRead)
					' Matching uses the exact type name, so derived types match only under their
					' own name and are never caught by a base-class case.
					Select Case DBEnt.GetType.Name
						Case GetType(DatabaseServices.DBText).Name
							RetPoint = getTextPositionPoint(DirectCast(DBEnt, DatabaseServices.DBText))
							getTextPositionPoint = True
						Case GetType(DatabaseServices.AttributeReference).Name
							RetPoint = getTextPositionPoint(DirectCast(DBEnt, DatabaseServices.AttributeReference))
							getTextPositionPoint = True
					End Select
				Catch ex As Exception
				End Try
			End If
		End Function

		''' <summary>
		''' A Nothing text returns the default point (0,0,0), which the caller cannot tell apart
		''' from a real origin.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef Obj As DatabaseServices.DBText) As Geometry.Point3d
			getTextPositionPoint = New Geometry.Point3d
			' Position is used only for baseline text whose horizontal mode is Left, Align or Fit.
			' Every other combination uses AlignmentPoint; for example, Center on the baseline and
			' Left on the bottom both do.
			If Not Obj Is Nothing Then
				'Richtigen Einfügepunkt des DBText aufnehmen
				'Alignment-Point oder Position?
				If Obj.VerticalMode = DatabaseServices.TextVerticalMode.TextBase AndAlso
				   (Not (Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextLeft AndAlso
					 Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextAlign) OrElse
					Obj.HorizontalMode = DatabaseServices.TextHorizontalMode.TextFit) Then
					getTextPositionPoint = Obj.Position
				Else
					'Im Rest ist alles AlignmentPoint relevant
					getTextPositionPoint = Obj.AlignmentPoint
				End If
			End If
		End Function

		''' <summary>
		''' Same rule as the DBText overload, applied to an attribute reference.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef Obj As DatabaseServices.AttributeReference) As Geometry.Point3d
			getTextPositionPoint = New Geometry.Point3d
			If Not Obj Is Nothing Then
				'Richtigen Einfügepunkt des DBText aufnehmen
				'Alignment-Point oder Position?
				If Obj.VerticalMode = DatabaseServices.TextVerticalMode.TextBase AndAlso
				   (Not (Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextLeft AndAlso
					 Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextAlign) OrElse
					Obj.HorizontalMode = DatabaseServices.TextHorizontalMode.TextFit) Then
					getTextPositionPoint = Obj.Position
				Else
					getTextPositionPoint = Obj.AlignmentPoint
				End If
			End If
		End Function

		''' <summary>
		''' Same rule as the DBText overload, applied to an attribute definition.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef Obj As DatabaseServices.AttributeDefinition) As Geometry.Point3d
			getTextPositionPoint = New Geometry.Point3d
			If Not Obj Is Nothing Then
				'Richtigen Einfügepunkt des DBText aufnehmen
				'Alignment-Point oder Position?
				If Obj.VerticalMode = DatabaseServices.TextVerticalMode.TextBase AndAlso
				   (Not (Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextLeft AndAlso
					 Obj.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextAlign) OrElse
					Obj.HorizontalMode = DatabaseServices.TextHorizontalMode.TextFit) Then
					getTextPositionPoint = Obj.Position
				Else
					getTextPositionPoint = Obj.AlignmentPoint
				End If
			End If
		End Function

		''' <summary>
		''' For dimensions the text position is read directly; it does not depend on alignment.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef Obj As DatabaseServices.Dimension) As Geometry.Point3d
			getTextPositionPoint = New Geometry.Point3d
			If Not Obj Is Nothing Then
				getTextPositionPoint = Obj.TextPosition
			End If
		End Function

		''' <summary>
		''' The COM alignment enum combines horizontal and vertical placement, so only Left, Aligned
		''' and Fit map to InsertionPoint; every other value uses TextAlignmentPoint.
		''' </summary>
		Public Shared Function getTextPositionPoint(ByRef AttRefCOM As Interop.Common.AcadAttributeReference) As Geometry.Point3d
			getTextPositionPoint = New Geometry.Point3d
			If Not AttRefCOM Is Nothing Then
				'Richtigen Einfügepunkt des DBText aufnehmen
				'Alignment-Point oder Position?
				If AttRefCOM.Alignment = Interop.Common.AcAlignment.acAlignmentLeft OrElse
				   AttRefCOM.Alignment = Interop.Common.AcAlignment.acAlignmentAligned OrElse
				   AttRefCOM.Alignment = Interop.Common.AcAlignment.acAlignmentFit Then
					getTextPositionPoint = New Geometry.Point3d(AttRefCOM.InsertionPoint)
				Else
					getTextPositionPoint = New Geometry.Point3d(AttRefCOM.TextAlignmentPoint)
				End If
			End If
		End Function

#End Region

#Region "TextLesbar"
		''' <summary>
		''' Always returns True. Only DrehTyp 1 with non-blank text has any effect, and the text
		''' must be writable for TransformBy.
		''' </summary>
		Public Shared Function TextLesbarWCS(ByRef DBText As DatabaseServices.DBText, ByVal DrehTyp As Integer) As Boolean
			TextLesbarWCS = True
			'ggf. Text entsprechend drehen, damit er lesbar ist
			If DrehTyp = 1 AndAlso DBText.TextString.Trim.Length > 0 Then
				' Rotation is normalised into the range 0 to 2π; for example, -100° becomes 260°.
				Dim Dre As Double = DBText.Rotation
				While Dre < 0
					Dre += 2 * Math.PI
				End While
				While Dre >= (2 * Math.PI)
					Dre -= (2 * Math.PI)
				End While

				'Drehwinkel größer als 90°?
				If Dre > (Math.PI / 2) AndAlso Dre < (1.5 * Math.PI) Then
					Try
						Dim Rot180 As Geometry.Matrix3d
						Dim Verschieben As Geometry.Vector3d
						'Rotationswinkel festlegen (180°)
						Dim Winkel As Double = Math.PI
						'Rotationsachse bestimmen (Z-Achse)
						Verschieben = New Geometry.Vector3d(0, 0, 1)
						'Drehmatrix über Winkel und Achse erzeugen
						Rot180 = Geometry.Matrix3d.Rotation(Winkel, Verschieben, getTextCenterCOM(DBText))
						'Objekt mit der im vorherigen Schritt generierten Drehmatrix
						DBText.TransformBy(Rot180)
					Catch ex As Exception
						' A failed flip is reported through the messaging helper, and the function
						' still returns True.
						TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("TextLesbar meldet Fehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
					End Try
				End If
			End If
		End Function

		''' <summary>
		''' Always returns True. DrehTyp 1 flips about the text centre, 2 flips about BlRefInsPnt, 3
		''' resets rotation to 0, and any other value only adjusts alignment.
		''' </summary>
		Public Shared Function TextLesbarWCS(ByRef AttRef As DatabaseServices.AttributeReference,
											 ByVal DrehTyp As Integer,
											 ByVal BlRefInsPnt As Geometry.Point3d) As Boolean
			TextLesbarWCS = True

			Dim Exr As DatabaseServices.Extents3d

			' DIN 1356
			'simulate dtext2
			If AttRef.TextString.Trim.Length > 0 Then
				Try
					' Recomputes the alignment against the attribute's database before any point
					' is measured; failures here are ignored.
					AttRef.AdjustAlignment(AttRef.Database)
				Catch ex As Exception
				End Try

				'Handling-Type (WCS or OCS)
				If DrehTyp = 1 OrElse DrehTyp = 2 Then
					Dim Dre As Double = AttRef.Rotation

					While Dre < 0
						Dre += 2 * Math.PI
					End While
					While Dre >= (2 * Math.PI)
						Dre -= (2 * Math.PI)
					End While

					If Dre > (Math.PI / 2) AndAlso Dre < (1.5 * Math.PI) Then
						Try
							Dim TransMat As Geometry.Matrix3d
							If DrehTyp = 1 Then
								' The preferred centre is the middle of the outline built by
								' getStringBorder.
								If getTextExtentsViaBorder(AttRef, Exr) Then
									Dim center As New Geometry.Point3d((Exr.MinPoint.X + Exr.MaxPoint.X) / 2, (Exr.MinPoint.Y + Exr.MaxPoint.Y) / 2, (Exr.MinPoint.Z + Exr.MaxPoint.Z) / 2)
									TransMat = Geometry.Matrix3d.Rotation(Math.PI, New Geometry.Vector3d(0, 0, 1), center)
								Else
									' Without an outline, centred text turns about its alignment
									' point; all other modes use the COM bounding-box centre.
									If AttRef.HorizontalMode = DatabaseServices.TextHorizontalMode.TextCenter Then
										TransMat = Geometry.Matrix3d.Rotation(Math.PI, New Geometry.Vector3d(0, 0, 1), AttRef.AlignmentPoint)
									Else
										TransMat = Geometry.Matrix3d.Rotation(Math.PI, New Geometry.Vector3d(0, 0, 1), getTextCenterCOM(AttRef))
									End If
								End If
							ElseIf DrehTyp = 2 Then
								' Flipping about the block insertion point moves the attribute to
								' the opposite side of the block as well as turning it.
								TransMat = Geometry.Matrix3d.Rotation(Math.PI, New Geometry.Vector3d(0, 0, 1), BlRefInsPnt)
							End If
							AttRef.TransformBy(TransMat)
						Catch ex As Exception
							TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("TextLesbar meldet Fehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
						End Try
					End If
					' DIN 8001
				ElseIf DrehTyp = 3 Then
					' DrehTyp 3 forces horizontal text whatever the current angle; no
					' normalisation or flip is applied.
					AttRef.Rotation = 0
				End If
			End If
		End Function

		''' <summary>
		''' Takes the midpoint of the COM bounding box. For text and attribute references the string
		''' is changed for the measurement, so the entity must be open for write.
		''' </summary>
		Private Shared Function getTextCenterCOM(ByRef DBEnt As DatabaseServices.Entity) As Geometry.Point3d
			getTextCenterCOM = Nothing
			Dim pt1 As Object = Nothing
			Dim pt2 As Object = Nothing
			' Matching uses the full type name, so derived types such as AttributeDefinition take
			' the Else branch.
			Select Case DBEnt.GetType.ToString
				Case GetType(DatabaseServices.DBText).ToString
					With DirectCast(DBEnt, DatabaseServices.DBText)
						Dim DBTextTxt As String = .TextString
						' The first two characters are replaced by "Tg" so the box spans a capital
						' and a descender; for example, "ab123" is measured as "Tg123". The
						' original string is restored right after.
						.TextString = "Tg" & Mid(DBTextTxt, 3)
						DirectCast(DBEnt.AcadObject, Interop.Common.AcadEntity).GetBoundingBox(pt1, pt2)
						.TextString = DBTextTxt
					End With
				Case GetType(DatabaseServices.AttributeReference).ToString
					With DirectCast(DBEnt, DatabaseServices.AttributeReference)
						Dim DBTextTxt = .TextString
						.TextString = "Tg" & Mid(DBTextTxt, 3)
						DirectCast(DBEnt.AcadObject, Interop.Common.AcadEntity).GetBoundingBox(pt1, pt2)
						.TextString = DBTextTxt
					End With
				Case Else
					DirectCast(DBEnt.AcadObject, Interop.Common.AcadEntity).GetBoundingBox(pt1, pt2)
			End Select
			' GetBoundingBox returns the two corners as COM arrays of three doubles (min and max).
			Dim OBRes1 As Double() = CType(pt1, Double())
			Dim OBRes2 As Double() = CType(pt2, Double())

			getTextCenterCOM = New Geometry.Point3d((OBRes2(0) + OBRes1(0)) / 2, (OBRes2(1) + OBRes1(1)) / 2, (OBRes2(2) + OBRes1(2)) / 2)
		End Function

#End Region

#Region "Text-Extents"
		''' <summary>
		''' AttributeReference derives from DBText, so this calls the DBText getStringBorder.
		''' RetVal_Extents is changed only on success.
		''' </summary>
		Public Shared Function getTextExtentsViaBorder(ByRef AttRefObj As DatabaseServices.AttributeReference,
							 ByRef RetVal_Extents As DatabaseServices.Extents3d) As Boolean
			getTextExtentsViaBorder = False
			Dim OutCrv As DatabaseServices.Curve = getStringBorder(AttRefObj)
			If OutCrv IsNot Nothing Then
				RetVal_Extents = OutCrv.GeometricExtents
				' The outline is a temporary, non-database polyline, so it is disposed as soon as
				' its extents have been read.
				OutCrv.Dispose()
				getTextExtentsViaBorder = True
			End If
		End Function

		Public Shared Function getTextExtentsViaBorder(ByRef TextObj As DatabaseServices.DBText,
													   ByRef RetVal_Extents As DatabaseServices.Extents3d) As Boolean
			getTextExtentsViaBorder = False

			Dim OutCrv As DatabaseServices.Curve = getStringBorder(TextObj)

			If OutCrv IsNot Nothing Then
				RetVal_Extents = OutCrv.GeometricExtents
				OutCrv.Dispose()
				getTextExtentsViaBorder = True
			End If
		End Function

		''' <summary>
		''' Returns a closed rectangular polyline around the text's box in its actual rotation, or
		''' Nothing for a null or blank text. The caller owns the curve and must dispose it.
		''' </summary>
		Public Shared Function getStringBorder(ByRef TextObj As DatabaseServices.DBText) As DatabaseServices.Curve
			getStringBorder = Nothing
			Dim TextToProcess As DatabaseServices.DBText = TextObj
			Dim TranseferredText As Boolean = False
			Try
				If Not TextToProcess Is Nothing AndAlso TextToProcess.TextString.Trim.Length > 0 Then
					' A text that is not open for write is cloned, so the temporary rotation never
					' touches the original; the clone is disposed in Finally.
					If Not TextToProcess.IsWriteEnabled Then
						TextToProcess = TextToProcess.Clone
						TranseferredText = True
					End If

					'store rotation
					Dim strRotation As Double = TextToProcess.Rotation
					' The text is turned back to 0° about its Position, so the axis-aligned
					' extents match the text box. A writable text is modified here and rotated
					' back further down.
					If strRotation <> 0.0 Then TextToProcess.TransformBy(Geometry.Matrix3d.Rotation(-strRotation, New Geometry.Vector3d(0, 0, 1), TextToProcess.Position))

					Dim ext As DatabaseServices.Extents3d = TextToProcess.GeometricExtents
					Dim strWidth As Double = ext.MaxPoint.X - ext.MinPoint.X
					'adjust to pivotpoint left (not done by GeometricExtents)
					If TextToProcess.HorizontalMode <> DatabaseServices.TextHorizontalMode.TextLeft AndAlso
					   TextToProcess.Position.X = TextToProcess.AlignmentPoint.X Then
						Select Case TextToProcess.HorizontalMode
							' Centre and Mid shift by half the width; for example, a box from X
							' 100 to 110 becomes 95 to 105.
							Case DatabaseServices.TextHorizontalMode.TextCenter, DatabaseServices.TextHorizontalMode.TextMid
								ext = New DatabaseServices.Extents3d(
									New Geometry.Point3d(ext.MinPoint.X - strWidth / 2, ext.MinPoint.Y, ext.MinPoint.Z),
									New Geometry.Point3d(ext.MaxPoint.X - strWidth / 2, ext.MaxPoint.Y, ext.MaxPoint.Z))
							' Right shifts by the full width, so a box from 100 to 110 becomes 90
							' to 100.
							Case DatabaseServices.TextHorizontalMode.TextRight
								ext = New DatabaseServices.Extents3d(
									New Geometry.Point3d(ext.MinPoint.X - strWidth, ext.MinPoint.Y, ext.MinPoint.Z),
									New Geometry.Point3d(ext.MaxPoint.X - strWidth, ext.MaxPoint.Y, ext.MaxPoint.Z))
						End Select
					End If

					'put the extents in a polyline to create a border as result
					Dim rcPoly As New DatabaseServices.Polyline
					' The vertices use only X and Y, so the rectangle has zero elevation and drops
					' the extents' Z values.
					rcPoly.AddVertexAt(0, New Geometry.Point2d(ext.MinPoint.X, ext.MinPoint.Y), 0, 0, 0)
					rcPoly.AddVertexAt(1, New Geometry.Point2d(ext.MaxPoint.X, ext.MinPoint.Y), 0, 0, 0)
					rcPoly.AddVertexAt(2, New Geometry.Point2d(ext.MaxPoint.X, ext.MaxPoint.Y), 0, 0, 0)
					rcPoly.AddVertexAt(3, New Geometry.Point2d(ext.MinPoint.X, ext.MaxPoint.Y), 0, 0, 0)
					rcPoly.Closed = True
					'rotate back
					If strRotation <> 0.0 Then
						' Both the rectangle and the text turn back by the stored angle about the
						' same Position, restoring the text and aligning the border with it.
						rcPoly.TransformBy(Geometry.Matrix3d.Rotation(strRotation, New Geometry.Vector3d(0, 0, 1), TextToProcess.Position))
						TextToProcess.TransformBy(Geometry.Matrix3d.Rotation(strRotation, New Geometry.Vector3d(0, 0, 1), TextToProcess.Position))
					End If

					getStringBorder = rcPoly

				End If
			Catch ex As Exception
				' Errors go to the error log, and the result stays Nothing.
				TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during calculation of TextBorder", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
			Finally
				'dispose objects
				If TranseferredText Then TextToProcess.Dispose()
			End Try
		End Function


#End Region
#End Region

#End Region
#End Region

	End Class

End Namespace
