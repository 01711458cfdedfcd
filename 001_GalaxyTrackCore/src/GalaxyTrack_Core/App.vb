' Holds one shared AppConfig, which is given its defaults first and then initialized when App is
' first used.
Namespace GalaxyTrack_Core
Public Class App
    'defines our configuration settings.
    Public Shared Configuration As AppConfig = New AppConfig()

    Shared Sub New()
        Configuration.SetDefaults()
        Configuration.Initialize()
    End Sub
End Class

End Namespace
