Imports System.Windows
Imports System.Windows.Media.Animation

Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

    Protected Overrides Sub OnStartup(e As StartupEventArgs)

        ' Timeline metadata may be overridden only once per type, and this default applies to
        ' every animation the application later creates.
        MyBase.OnStartup(e)

        ' Set the DesiredFrameRate for all animations to 20.
        Timeline.DesiredFrameRateProperty.OverrideMetadata(GetType(Timeline), _
                                                           New FrameworkPropertyMetadata With {.DefaultValue = 20})
    End Sub

End Class
