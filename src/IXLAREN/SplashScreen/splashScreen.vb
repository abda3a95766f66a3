Namespace IXLAREN.SplashScreen
Public Class splashScreen

    Private _splashForm As splashForm = Nothing
    Private _splashThread As Threading.Thread = Nothing
    Private _pleaseWaitMessage As String
    Private _rightToLeft As Boolean = False
    Private _timer As Threading.Timer
    Private _secondsToLive As Integer = -1
    ''' <summary>
    ''' Set on the splash thread once the form is visible; hide waits on it so it does not touch the
    ''' form before it exists.
    ''' </summary>
    Private _shown As Threading.ManualResetEvent = Nothing

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Starts a new thread that creates and runs the form; each call replaces the event, so hide
    ''' waits on the latest show.
    ''' </summary>
    Public Sub show(ByVal messageToDisplay As String, Optional ByVal rightToLeft As Boolean = False, Optional ByVal secondsToLive As Integer = 20)
        _pleaseWaitMessage = messageToDisplay
        _rightToLeft = rightToLeft
        _secondsToLive = secondsToLive
        _shown = New Threading.ManualResetEvent(False)
        _splashThread = New Threading.Thread(AddressOf startSplash)
        _splashThread.Start()
    End Sub

    Private Sub startSplash()
        _splashForm = New splashForm()
        _splashForm.message.Text = _pleaseWaitMessage
        If _rightToLeft Then _splashForm.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        _splashForm.Show()
        _shown.Set()
        ' -1 disables auto-hide; otherwise hide runs on a timer thread after secondsToLive
        ' seconds, 20000 ms by default.
        If _secondsToLive > -1 Then
            _timer = New Threading.Timer(AddressOf hide, Me, _secondsToLive * 1000, Threading.Timeout.Infinite)
        End If
        System.Windows.Forms.Application.Run(_splashForm)
    End Sub

    ''' <summary>
    ''' Does nothing before any show or after an earlier hide; otherwise ends the form's message
    ''' loop by invoking ExitThread on the splash thread, then drops the form and the thread.
    ''' </summary>
    Public Sub hide(Optional ByVal sender As Object = Nothing)
        ' A hide right after show waits until the splash thread has shown the form.
        If _splashThread IsNot Nothing Then _shown.WaitOne()
        If _splashThread Is Nothing Then
        ElseIf _splashForm Is Nothing Then
        Else
            _splashForm.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf System.Windows.Forms.Application.ExitThread))
            _splashForm = Nothing
            _splashThread.Abort()
            _splashThread = Nothing
        End If
    End Sub

End Class
End Namespace
