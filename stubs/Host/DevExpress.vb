' Stand-in for DevExpress's splash screen (a commercial library that is not served); not the real thing.
Namespace DevExpress.XtraSplashScreen
    ''' <summary>Stand-in for DevExpress's splash screen manager; there is no splash here.</summary>
    Public Class SplashScreenManager
        Public Shared ReadOnly Property [Default] As SplashScreenManager
        Public ReadOnly Property IsSplashFormVisible As Boolean
        Public Shared Sub CloseForm()
        End Sub
    End Class
End Namespace
