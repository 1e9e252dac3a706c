Option Strict Off
Option Explicit On

Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common

''' <summary>
''' Gemeinsame Hilfen für die COM-Schnittstelle: Meldungen, Attributwerte, Layer, Ausdehnung und
''' Skalierung von Elementen.
''' </summary>
Module M_ACADCommon

    ''' <summary>
    ''' Meldung an den Benutzer: als Hinweisfenster (ShowDialog) oder in der Befehlszeile.
    ''' </summary>
    Public Sub sendMsg(Msg As String, ShowDialog As Boolean)
        If ShowDialog Then
            Autodesk.AutoCAD.ApplicationServices.Application.ShowAlertDialog(Msg)
        Else
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & Msg)
        End If
    End Sub

    ''' <summary>Setzt den Wert aller Attribute des Blocks mit dem Tag (Groß/Klein egal).</summary>
    Public Sub Att_SetValue(BlRef As AcadBlockReference, Tag As String, Value As String)
        If Not BlRef.HasAttributes Then Exit Sub
        For Each Att As AcadAttributeReference In BlRef.GetAttributes
            If UCase(Att.TagString) = UCase(Tag) Then Att.TextString = Value
        Next
    End Sub

    ''' <summary>Legt den Layer an (oder holt den vorhandenen) und setzt seine Farbe.</summary>
    Public Function Acad_CreateLayer(AcadDoc As AcadDocument, LayerName As String, Color As Integer) As AcadLayer
        Dim Lay As AcadLayer = AcadDoc.Layers.Add(LayerName)
        Lay.color = Color
        Return Lay
    End Function

    ''' <summary>Gemeinsame Ausdehnung der Elemente als Min- und Max-Punkt.</summary>
    Public Sub GetExtents(Ents() As AcadEntity, ByRef MinPnt() As Double, ByRef MaxPnt() As Double)
        MinPnt = Nothing
        MaxPnt = Nothing
        For Each Ent As AcadEntity In Ents
            Dim eMin As Object = Nothing, eMax As Object = Nothing
            Ent.GetBoundingBox(eMin, eMax)
            If MinPnt Is Nothing Then
                MinPnt = New Double() {eMin(0), eMin(1), eMin(2)}
                MaxPnt = New Double() {eMax(0), eMax(1), eMax(2)}
            Else
                For i As Integer = 0 To 2
                    MinPnt(i) = Math.Min(MinPnt(i), eMin(i))
                    MaxPnt(i) = Math.Max(MaxPnt(i), eMax(i))
                Next
            End If
        Next
    End Sub

    ''' <summary>Skaliert die Elemente um den Basispunkt.</summary>
    Public Sub ScaleEnts(Ents() As AcadEntity, BasePnt() As Double, Factor As Double)
        For Each Ent As AcadEntity In Ents
            Ent.ScaleEntity(BasePnt, Factor)
        Next
    End Sub

End Module
