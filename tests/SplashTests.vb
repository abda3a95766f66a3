Imports System.Windows.Forms
Imports IXLAREN.SplashScreen

' These tests need a display: test.sh runs them under xvfb-run.
Public Class SplashTests

    ''' <summary>Waits up to ten seconds for the splash form to be open, or closed.</summary>
    Private Shared Function WaitForSplash(ByVal open As Boolean) As splashForm
        For i As Integer = 1 To 100
            Dim form As splashForm = Application.OpenForms.OfType(Of splashForm)().FirstOrDefault()
            ' Comparing the found-or-not flag with open lets one loop wait either way; when
            ' waiting for the close it returns Nothing.
            If (form IsNot Nothing) = open Then Return form
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("The splash form did not " & If(open, "open", "close"))
    End Function

    Private Shared Function Message(ByVal form As splashForm) As String
        ' The form is read through Invoke because the splash runs on a thread other than the
        ' test's.
        Return CStr(form.Invoke(Function() form.Controls.Find("message", True)(0).Text))
    End Function

    <Fact>
    Public Sub ShowsAMessageUntilHidden()
        Dim splash As New splashScreen()
        ' True gives the right-to-left layout checked below, and -1 keeps the splash up until hide
        ' is called, which the 1.5 second wait confirms.
        splash.show("Loading", True, -1)
        Dim form As splashForm = WaitForSplash(True)
        Assert.Equal("Loading", Message(form))
        Assert.Equal(RightToLeft.Yes, form.RightToLeft)
        form.Invoke(Sub() form.setText("Almost there"))
        Assert.Equal("Almost there", Message(form))
        Threading.Thread.Sleep(1500)
        Assert.Same(form, WaitForSplash(True))
        splash.hide()
        WaitForSplash(False)
    End Sub

    <Fact>
    Public Sub HidesItselfAfterItsSecondsToLive()
        Dim splash As New splashScreen()
        Dim shown As DateTime = Now
        splash.show("Loading", False, 1)
        WaitForSplash(True)
        WaitForSplash(False)
        ' The 0.9 to 5 second window covers the one-second lifetime plus the 100 ms polling steps.
        Assert.InRange((Now - shown).TotalSeconds, 0.9, 5)
    End Sub

    <Fact>
    Public Sub HidesOnlyItselfEvenRightAfterBeingShown()
        Using program As New Form()
            program.Show()
            Dim splash As New splashScreen()
            splash.show("Loading", False, -1)
            ' Hiding straight after show must still close the splash once it appears, and close
            ' nothing else the program has open.
            splash.hide()
            Threading.Thread.Sleep(1000)
            WaitForSplash(False)
            Assert.Contains(program, Application.OpenForms.Cast(Of Form)())
        End Using
    End Sub

End Class
