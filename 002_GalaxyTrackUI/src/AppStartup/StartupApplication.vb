' Starts the Windows Forms application as a single instance, pins the process to one CPU, and on
' first run copies saved user settings into App.Configuration before frmMain is created. Main
' stores the new object in a shared field before calling Run, and the framework then calls the
' overrides in order: OnInitialize, then OnStartup, with the main form built afterwards.
' CurrentInstance and CloseSplashScreen read that shared field, so they depend on Main having run
' first.
Namespace AppStartup
Friend Class StartupApplication
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        TheInstance = New StartupApplication
        ' Run blocks until the application shuts down, which with ShutdownStyle
        ' AfterMainFormCloses is when frmMain closes.
        TheInstance.Run(args)
    End Sub

    Private Shared TheInstance As StartupApplication
    Public Shared Function CurrentInstance() As StartupApplication
        Return TheInstance
    End Function

    Public Shared Sub CloseSplashScreen()
        If TheInstance.SplashScreen IsNot Nothing Then
            If TheInstance.SplashScreen.InvokeRequired Then
                ' Invoke runs this same method on the splash form's own thread and waits; there
                ' InvokeRequired is False, so the Else branch does the close.
                TheInstance.SplashScreen.Invoke(New MethodInvoker(AddressOf CloseSplashScreen))
            Else
                TheInstance.SplashScreen.Close()
            End If
        End If
    End Sub

    Public Shared Function Is64BitProcess() As Boolean
        ' A pointer is 8 bytes in a 64-bit process and 4 in a 32-bit one.
        Return IntPtr.Size = 8
    End Function

    Public Sub New()
        MyBase.New(Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        ' A second launch does not open another copy; the running instance receives it instead.
        IsSingleInstance = True
        EnableVisualStyles = True
        SaveMySettingsOnExit = True
        ShutdownStyle = Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = New GalaxyTrack_UI.frmMain
    End Sub

    ''' <summary>
    ''' Left empty, so no splash form is created here and CloseSplashScreen finds SplashScreen
    ''' Nothing unless it is assigned another way.
    ''' </summary>
    Protected Overrides Sub OnCreateSplashScreen()
    End Sub


    Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
        Threading.Thread.CurrentThread.Name = "UI Main"

        Dim p As Process = Process.GetCurrentProcess()
        ' Affinity mask &H1 sets only bit 0, so every thread of the process runs on the first
        ' logical processor.
        p.ProcessorAffinity = New IntPtr(&H1)


        Return MyBase.OnInitialize(commandLineArgs)
    End Function

    Protected Overrides Function OnStartup(ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
        ' Upgrade runs only while the SettingsUpgraded flag is False; setting and saving the flag
        ' straight away keeps it to a single run.
        If Not My.Settings.SettingsUpgraded Then
            My.Settings.Upgrade()
            My.Settings.SettingsUpgraded = True
            My.Settings.Save()
        End If

        With GalaxyTrack_UI.App.Configuration
            ' Window state and the SQL connection string move from My.Settings into
            ' App.Configuration, the string split into the fields GetConnectionString later
            ' rebuilds from; for example Data Source=S;Initial Catalog=C;Integrated Security=True
            ' gives SQLDataSource S, SQLInitialCatalog C and SQLIntegratedSecurity True. The flag
            ' is set first, so this branch runs only while Configuration reports it False.
            If Not .SettingsUpgraded Then
                .SettingsUpgraded = True
                .StationViewOrder = My.Settings.StationViewOrder
                .Bounds = My.Settings.Bounds
                .WindowState = My.Settings.WindowState
                .KeepWindowOnTop = My.Settings.KeepWindowOnTop

                .MinimizeToSysTray = My.Settings.MinimizeToSysTray

                Dim sqlb As New Data.SqlClient.SqlConnectionStringBuilder(My.Settings.GalaxyTrackSqlConnectionString)
                .SQLDataSource = sqlb.DataSource
                .SQLInitialCatalog = sqlb.InitialCatalog
                .SQLIntegratedSecurity = sqlb.IntegratedSecurity
                .SQLUser = sqlb.UserID
                .SQLPassword = sqlb.Password
                .Write()
            End If
        End With
        Return MyBase.OnStartup(e)
    End Function

    Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        ' Shows the message to the user, then leaves the handled or unhandled decision to the base
        ' class result.
        MessageBox.Show("Unhandled exception occurred: " & e.Exception.Message, "Unhandled Exception",
            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return MyBase.OnUnhandledException(e)
    End Function
End Class
End Namespace
