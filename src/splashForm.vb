''' <summary>
''' Form that shows a wait message set through setText or its message control. Its timer tick
''' changes the text only when addDotsToPleaseWaitMessage is True, appending one dot on each of
''' three ticks and removing all three on the fourth.
''' </summary>
Public Class splashForm

    Private _pleaseWaitCounter As Integer = 0
    Private _dotsToAddToPleaseWaitMessage As Integer = 4

    Private Const addDotsToPleaseWaitMessage = False

    Private Sub pleaseWaitTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pleaseWaitTimer.Tick
        If addDotsToPleaseWaitMessage Then
            Dim nextCounter As Integer = (_pleaseWaitCounter + 1) Mod _dotsToAddToPleaseWaitMessage
            If (nextCounter > _pleaseWaitCounter) Then
                message.Text &= "."
            Else
                message.Text = message.Text.Remove(message.Text.Length - (_dotsToAddToPleaseWaitMessage - 1))
            End If
            _pleaseWaitCounter = nextCounter
        End If
    End Sub

    Public Sub setText(ByVal text As String)
        message.Text = text
    End Sub

End Class
