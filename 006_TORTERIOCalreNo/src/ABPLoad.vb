' Provides two AutoCAD commands: one opens the main form, and one moves drawing entities from
' colored layers onto grey copies of those layers. The shared field pABPFormObj holds a single
' form instance; the FormClosed handler clears it, so BPStart builds a new form only when none is
' open. The layer conversion walks every named block definition and then model space, passing
' entities to a shared helper. That helper creates the "_SW" layer the first time it is needed.
Imports System.Windows.Forms

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common

Imports TORTERIO.SolnoRel

Public Class ABPLoad

    ''' <summary>
    ''' WithEvents lets the FormClosed handler below track when this single shared window goes away.
    ''' </summary>
    Private Shared WithEvents pABPFormObj As F_Main = Nothing

    Private Shared Sub pABPFormObj_FormClosed(sender As Object, e As FormClosedEventArgs) Handles pABPFormObj.FormClosed
        ' Disposing and then clearing the field makes the next BPStart create a fresh form.
        If Not pABPFormObj.IsDisposed Then
            pABPFormObj.Dispose()
        End If
        pABPFormObj = Nothing
    End Sub

    Class ABPInitialize
        Implements IExtensionApplication

        Sub Initialize() Implements IExtensionApplication.Initialize

            ' --- nothing to do --

        End Sub

        Sub Terminate() Implements IExtensionApplication.Terminate

        End Sub

    End Class

    Class ABPCommands

        Private Const TORTERIO_BP_CarloCOtoSW___SWSuffix = "_SW"

        <CommandMethod("TORTERIO_BPStart")> _
        Public Shared Sub BPStart()

            ' A new form is built only when none exists or the old one was disposed; otherwise the
            ' open window is reused.
            If pABPFormObj Is Nothing OrElse pABPFormObj.IsDisposed Then
                pABPFormObj = New F_Main
            End If

            pABPFormObj.Show()
            pABPFormObj.BringToFront()

        End Sub

        <CommandMethod("TORTERIO_BP_CarloCOtoSW")> _
        Public Shared Sub TORTERIO_BP_CarloCOtoSW()

            'Copy COs to SW

            Dim ThisDrawing As AcadDocument = TORTERIOAcConn.AcadDocCOM

            Dim tmpBlk As AcadBlock
            Dim Ent As AcadEntity
            Dim nAtr As Integer

            'for all Entities in all Blocks
            For Each tmpBlk In ThisDrawing.Blocks

                ' Skips block names starting with "*" and those starting with "TORTERIO".
                If Left(tmpBlk.Name, 1) <> "*" And Left(tmpBlk.Name, 8) <> "TORTERIO" Then

                    For Each Ent In tmpBlk

                        TORTERIO_BP_CarloCOtoSW___ChgEntLayer(ThisDrawing, Ent)

                    Next

                End If

            Next

            'Change Layers in Borders and Blocks used in Borders
            For Each Ent In ThisDrawing.ModelSpace

                ' Entities on TORTERIO layers keep their layer; only the frame block reference
                ' gets its BLNAME attribute changed.
                If Ent.Layer Like "TORTERIO*" Then

                    If TypeOf (Ent) Is AcadBlockReference Then

                        If DirectCast(Ent, AcadBlockReference).Name = "TORTERIO_BLDEFRahmen" Then
                            'Change BLNAME to BLNAME_SW
                            Dim objAtrs As Object() = DirectCast(Ent, AcadBlockReference).GetAttributes
                            For nAtr = 0 To UBound(objAtrs)
                                Dim ObjAtr1 As AcadAttributeReference = objAtrs(nAtr)
                                If ObjAtr1.TagString = "BLNAME" Then
                                    ' The suffix is added only if it is not already there, so "A1"
                                    ' becomes "A1_SW" and a rerun leaves "A1_SW" unchanged.
                                    If Right(ObjAtr1.TextString, Len(TORTERIO_BP_CarloCOtoSW___SWSuffix)) <> TORTERIO_BP_CarloCOtoSW___SWSuffix Then
                                        ObjAtr1.TextString = ObjAtr1.TextString + TORTERIO_BP_CarloCOtoSW___SWSuffix
                                    End If
                                End If
                            Next
                        End If

                    End If

                Else
                    'Change normal layers if necessary
                    TORTERIO_BP_CarloCOtoSW___ChgEntLayer(ThisDrawing, Ent)

                End If

            Next


        End Sub

        Private Shared Sub TORTERIO_BP_CarloCOtoSW___ChgEntLayer(ByRef ThisDrawing As AcadDocument, ByRef Ent As AcadEntity)

            'Change Entities in Blocks

            On Error Resume Next

            ' Entities on layer "0" are never moved.
            If Ent.Layer <> "0" Then

                Dim ORgb As AcadLayer = ThisDrawing.Layers.Item(Ent.Layer)

                ' Only color indexes below 250 other than 7, 8 and 9 qualify, so color 3 is moved
                ' while 7 or 251 stay.
                If ORgb.color < 250 And Not ((ORgb.color = 7) Or (ORgb.color = 8) Or (ORgb.color = 9)) Then
                    Dim NRgb As AcadLayer

                    ' Clearing first means a nonzero Err.Number can only come from the lookup
                    ' below.
                    Err.Clear()
                    NRgb = ThisDrawing.Layers.Item(Ent.Layer & TORTERIO_BP_CarloCOtoSW___SWSuffix)
                    ' A missing "_SW" layer makes the lookup fail, so the layer is created once
                    ' and reused later.
                    If Err.Number <> 0 Then
                        NRgb = ThisDrawing.Layers.Add(Ent.Layer & TORTERIO_BP_CarloCOtoSW___SWSuffix)
                        ' Source colors 10 and 1 map to grey 252; every other qualifying color
                        ' maps to 253.
                        If ORgb.color = 10 Or ORgb.color = 1 Then
                            NRgb.color = 252
                        Else
                            NRgb.color = 253
                        End If
                        NRgb.Linetype = ORgb.Linetype
                        NRgb.Lineweight = ORgb.Lineweight
                    End If

                    Ent.Layer = NRgb.Name

                End If

            End If

            ' Restores normal error handling after the silent lookups above.
            On Error GoTo 0

        End Sub

    End Class

End Class
