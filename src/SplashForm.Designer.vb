Partial Public Class SplashForm

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            closeTimer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
