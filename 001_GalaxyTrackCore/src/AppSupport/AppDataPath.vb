' Locates the machine-wide data folder and turns the Galaxy and Toter SQL settings in
' App.Configuration into SQL Server connection strings. The folder path is built once and cached,
' and AppConfig also uses it to place its configuration file. Both connection functions pass their
' five settings to one private builder, so the two strings differ only in those values.
Imports System.Data.SqlClient
Namespace AppSupport
Module AppDataPath
    Public Function GetDataFolder() As String
        ' Static keeps the value between calls, so the path is computed on the first call only;
        ' Nothing means not yet computed.
        Static _DataFolder As String = Nothing
        If _DataFolder Is Nothing Then
            ' CommonApplicationData is shared by all users, not per user; the company name and
            ' then the product name from the assembly info go beneath it.
            _DataFolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            _DataFolder = IO.Path.Combine(_DataFolder, My.Application.Info.CompanyName)
            _DataFolder = IO.Path.Combine(_DataFolder, My.Application.Info.ProductName)
        End If
        Return _DataFolder
    End Function

    Friend Function GetGalaxyConnectionString() As String
        Return BuildConnectionString(GalaxyTrack_Core.App.Configuration.SQLDataSource, _
                                    GalaxyTrack_Core.App.Configuration.SQLInitialCatalog, _
                                    GalaxyTrack_Core.App.Configuration.SQLIntegratedSecurity, _
                                    GalaxyTrack_Core.App.Configuration.SQLUser, _
                                    GalaxyTrack_Core.App.Configuration.SQLPassword)
    End Function

    Friend Function GetToterConnectionString() As String
        Return BuildConnectionString(GalaxyTrack_Core.App.Configuration.ToterDataSource, _
                                    GalaxyTrack_Core.App.Configuration.ToterInitialCatalog, _
                                    GalaxyTrack_Core.App.Configuration.ToterIntegratedSecurity, _
                                    GalaxyTrack_Core.App.Configuration.ToterUser, _
                                    GalaxyTrack_Core.App.Configuration.ToterPassword)
    End Function

    Private Function BuildConnectionString(DataSource As String, _
                                        InitialCatalog As String, _
                                        IntegratedSecurity As Boolean, _
                                        SQLUser As String, _
                                        SQLPassword As String) As String
        Dim builder As New SqlConnectionStringBuilder With _
            {.DataSource = DataSource}
        builder.ApplicationName = My.Resources.ApplicationName
        builder.InitialCatalog = InitialCatalog
        ' With integrated security the Windows login is used and the user and password settings
        ' are ignored; otherwise both are set as given, even when empty.
        If (IntegratedSecurity) Then
            builder.IntegratedSecurity = True
        Else
            builder.IntegratedSecurity = False
            builder.UserID = SQLUser
            builder.Password = SQLPassword
        End If
        Return builder.ToString
    End Function

End Module
End Namespace
