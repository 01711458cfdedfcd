Namespace GalaxyTrack_UI
Public Class App
    ''' <summary>
    ''' The UI's settings, read from its settings file when first used.
    ''' </summary>
    Public Shared Configuration As StationConfiguration = New StationConfiguration()
End Class
End Namespace
