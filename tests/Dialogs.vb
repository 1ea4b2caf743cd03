Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the program's message boxes and its login box as a user would: a timer ticks inside
''' their modal loops, reads each box's text, types the login into the login box and presses OK.
''' </summary>
Friend Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly login As String
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents ticker As New Timer With {.Interval = 100}

    Public Sub New(Optional login As String = "")
        Me.login = login
        ticker.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles ticker.Tick
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso Not answered.Contains(f)).ToList()
            answered.Add(box)
            Dim controls = box.Controls.Cast(Of Control)()
            Dim input = controls.OfType(Of TextBox)().FirstOrDefault()
            If input Is Nothing Then
                Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            Else
                Messages.Add(controls.OfType(Of Label)().First().Text)
                input.Text = login
            End If
            controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ticker.Dispose()
    End Sub
End Class
