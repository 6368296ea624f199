Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the message boxes that the code under test shows on this thread, so that no test waits
''' for a person: a Windows Forms timer, which the message box's own modal loop keeps running,
''' records each box's text and the labels of the other forms open behind it, then presses the
''' button Answer names (Yes and OK are the box's accept button, No its cancel button, or OK
''' where it has none).
''' </summary>
Friend Class MessageBoxWatcher
    Implements IDisposable

    Private ReadOnly m_timer As New Timer With {.Interval = 100}
    Friend ReadOnly Messages As New List(Of String)
    Friend ReadOnly FormsBehind As New List(Of String)
    Friend Answer As DialogResult

    Friend Sub New(Optional ByVal answer As DialogResult = DialogResult.Yes)
        Me.Answer = answer
        AddHandler m_timer.Tick, AddressOf Tick
        m_timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim forms As Form() = Application.OpenForms.Cast(Of Form)().ToArray()
        For Each box As Form In forms
            If box.GetType().Name <> "MessageBoxForm" OrElse Not box.Visible Then Continue For
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            For Each other As Form In forms
                If other IsNot box Then FormsBehind.Add(other.Name & ": " & String.Join(" | ", other.Controls.Cast(Of Control)().Select(Function(c) c.Text)))
            Next
            Dim button As IButtonControl = If(Answer = DialogResult.No AndAlso box.CancelButton IsNot Nothing, box.CancelButton, box.AcceptButton)
            button.PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub
End Class
