''' <summary>
''' A button of the drawing form. Each click adds one to counts and to Engine.AllButtons, both
''' capped at 1,000,000 as IncMouse caps the mouse counters; the evaluators read and reset them.
''' </summary>
Public Class ZeusButton
  Inherits Button
  Public counts As Integer = 0

  Private Sub ZeusButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
    counts = counts + 1
    If counts > 1000000 Then counts = 1000000
    Engine.AllButtons = Engine.AllButtons + 1
    If Engine.AllButtons > 1000000 Then Engine.AllButtons = 1000000
  End Sub
End Class
