' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility.VB6), which Mono lacks, written
' from the project's calls (006 F_Main): RadioButtonArray with its constructor, SetIndex/GetIndex, Item(index),
' BeginInit/EndInit and the CheckedChanged event of its buttons. No other member of the library is here.

Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>A control array of radio buttons: index → RadioButton, as the VB6 upgrade left it.</summary>
    Public Class RadioButtonArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly pButtons As New Dictionary(Of Short, RadioButton)

        ''' <summary>Raised when a button of the array changes its Checked state; sender is that button.</summary>
        Public Event CheckedChanged As EventHandler

        Public Sub New()
        End Sub

        ''' <summary>The designer passes its component container, which disposes the array with the form.</summary>
        Public Sub New(Container As IContainer)
            Me.New()
            If Container IsNot Nothing Then Container.Add(Me)
        End Sub

        ''' <summary>The button with this index; an index never set throws, as in VB6.</summary>
        Default Public ReadOnly Property Item(Index As Short) As RadioButton
            Get
                Return pButtons(Index)
            End Get
        End Property

        ''' <summary>Puts the button at this index (a button has one index, an index one button).</summary>
        Public Sub SetIndex(o As RadioButton, Index As Short)
            Dim oldIndex As Short = GetIndex(o)
            If oldIndex >= 0 Then pButtons.Remove(oldIndex)
            If pButtons.ContainsKey(Index) Then RemoveHandler pButtons(Index).CheckedChanged, AddressOf Button_CheckedChanged
            pButtons(Index) = o
            If oldIndex < 0 Then AddHandler o.CheckedChanged, AddressOf Button_CheckedChanged
        End Sub

        ''' <summary>The index of the button, -1 when it is not in the array.</summary>
        Public Function GetIndex(o As RadioButton) As Short
            For Each entry As KeyValuePair(Of Short, RadioButton) In pButtons
                If entry.Value Is o Then Return entry.Key
            Next
            Return -1
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub Button_CheckedChanged(sender As Object, e As EventArgs)
            RaiseEvent CheckedChanged(sender, e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                For Each b As RadioButton In pButtons.Values
                    RemoveHandler b.CheckedChanged, AddressOf Button_CheckedChanged
                Next
                pButtons.Clear()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
