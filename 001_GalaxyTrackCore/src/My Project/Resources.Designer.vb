Namespace My.Resources
''' <summary>
''' The strings in Resources.resx.
''' </summary>
Friend Module Resources
    Private resourceMan As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
        Get
            If resourceMan Is Nothing Then
                resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Friend ReadOnly Property ApplicationName As String
        Get
            Return ResourceManager.GetString("ApplicationName")
        End Get
    End Property

    Friend ReadOnly Property ConfigFile As String
        Get
            Return ResourceManager.GetString("ConfigFile")
        End Get
    End Property
End Module
End Namespace
