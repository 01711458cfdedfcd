' Builds the SQL Server connection string from the values held in App.Configuration, and locates
' the machine-wide data folder named after the company and product.
Namespace AppSupport
Friend Module ConnectionStrings

    Friend Function GetDataFolder() As String
        ' The Static local keeps the computed path across calls, so the lookup runs once; the
        ' result is CommonApplicationData\Company\Product, with invalid path characters trimmed
        ' only from the ends of each name, not from the middle.
        Static sPath As String = Nothing
        If sPath Is Nothing Then
            sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            sPath = IO.Path.Combine(sPath, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidPathChars))
            sPath = IO.Path.Combine(sPath, My.Application.Info.ProductName.Trim(IO.Path.GetInvalidPathChars))
        End If
        Return sPath
    End Function

    ''' <summary>
    ''' Reads App.Configuration on every call, so the result follows whatever values it holds at
    ''' that moment.
    ''' </summary>
    Friend Function GetConnectionString() As String
        Return BuildConnectionString(GalaxyTrack_UI.App.Configuration.SQLDataSource, GalaxyTrack_UI.App.Configuration.SQLInitialCatalog, GalaxyTrack_UI.App.Configuration.SQLIntegratedSecurity, GalaxyTrack_UI.App.Configuration.SQLUser, GalaxyTrack_UI.App.Configuration.SQLPassword)
    End Function

    Private Function BuildConnectionString(ByVal DataSource As String, ByVal InitialCatalog As String, ByVal IntegratedSecurity As Boolean, ByVal UserID As String, ByVal Password As String) As String
        Dim sBldr As New Data.SqlClient.SqlConnectionStringBuilder
        With sBldr
            .ApplicationName = My.Application.Info.ProductName
            ' Five-second connect timeout; user name and password are set only for SQL
            ' authentication, so with integrated security they are left out of the string.
            .ConnectTimeout = 5
            .DataSource = DataSource
            .InitialCatalog = InitialCatalog
            If IntegratedSecurity Then
                .IntegratedSecurity = True
            Else
                .IntegratedSecurity = False
                .UserID = UserID
                .Password = Password
            End If
        End With
        Return sBldr.ConnectionString
    End Function

End Module
End Namespace
