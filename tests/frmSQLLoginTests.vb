Public Class frmSQLLoginTests
    ''' <summary>
    ''' This is an OLE DB style string, with a Provider, spaces around one "=", and a trailing ";".
    ''' It checks that the form can prefill from a stored string the builder functions did not
    ''' produce.
    ''' </summary>
    Private Const msSQLCNString As String = "Provider=SQLOLEDB;OLE DB Services = -2;Data Source=localhost,14330;Initial Catalog=CMSWebServices;User ID=sa;Password=Secret1;"

    Public Sub New()
        StartSqlServerStandIn()
        ResetApplicationKeys("CMSWebServices")
    End Sub

    Private Sub FillLogin(ByVal frmLogin As frmSQLLogin, ByVal sServer As String, ByVal sLogin As String, ByVal sPassword As String)
        frmLogin.Controls("txtServer").Text = sServer
        frmLogin.Controls("txtLogin").Text = sLogin
        frmLogin.Controls("txtPassword").Text = sPassword
    End Sub

    Private Function ClickAndAnswer(ByVal frmLogin As frmSQLLogin, ByVal sButton As String, ByVal rAnswer As DialogResult) As MessageBoxAnswerer
        ' The answerer must exist before the click, because PerformClick returns only after any
        ' modal box it opens has been closed by the answerer's timer.
        Dim oAnswerer As New MessageBoxAnswerer(rAnswer)
        CType(frmLogin.Controls(sButton), Button).PerformClick()
        ' Disposing stops the timer, but the recorded captions and texts stay readable on the
        ' returned object.
        oAnswerer.Dispose()
        Return oAnswerer
    End Function

    <Fact>
    Public Sub Main_OpensTheLoginWindow()
        Dim sTitle As String = ""
        Dim oIdle As EventHandler = Nothing
        ' Main runs its own message loop and returns only when its window closes. This handler
        ' removes itself so it runs once, then reads the first open form's title and closes it.
        oIdle = Sub()
                    RemoveHandler Application.Idle, oIdle
                    sTitle = Application.OpenForms(0).Text
                    Application.OpenForms(0).Close()
                End Sub
        AddHandler Application.Idle, oIdle
        ' Invoking the entry point with an empty string array calls the program's Main as if it
        ' were started with no arguments.
        GetType(frmSQLLogin).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        Assert.Equal("Set SQL Server Login for CMSWebServices Applications", sTitle)
    End Sub

    <Fact>
    Public Sub New_PrefillsFromTheStoredConnectionString()
        Dim frmLogin As frmSQLLogin

        SetApplicationRegistryKey("CMSWebServices", "CNString", EncryptString(msSQLCNString))
        frmLogin = OpenLoginForm()
        Assert.Equal("localhost,14330", frmLogin.Controls("txtServer").Text)
        Assert.Equal("sa", frmLogin.Controls("txtLogin").Text)
        Assert.Equal("Secret1", frmLogin.Controls("txtPassword").Text)
        Assert.True(CType(frmLogin.Controls("radAuthTypeSQL"), RadioButton).Checked)
        frmLogin.Close()

        ' A Windows-authentication string must select the Windows button and switch the login
        ' label to the service account text.
        SetApplicationRegistryKey("CMSWebServices", "CNString", EncryptString(CreateWindowsAuthenticationConnectionString("db1", "CMSWebServices")))
        frmLogin = OpenLoginForm()
        Assert.Equal("db1", frmLogin.Controls("txtServer").Text)
        Assert.True(CType(frmLogin.Controls("radAuthTypeWindows"), RadioButton).Checked)
        Assert.Equal("Network Service Account:", frmLogin.Controls("lblLogin").Text)
        frmLogin.Close()
    End Sub

    <Fact>
    Public Sub AuthenticationType_SetsTheLoginLabel()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        CType(frmLogin.Controls("radAuthTypeWindows"), RadioButton).PerformClick()
        Assert.Equal("Network Service Account:", frmLogin.Controls("lblLogin").Text)
        CType(frmLogin.Controls("radAuthTypeSQL"), RadioButton).PerformClick()
        Assert.Equal("SQL Server Login:", frmLogin.Controls("lblLogin").Text)
        frmLogin.Close()
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheWindow()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        CType(frmLogin.Controls("cmdCancel"), Button).PerformClick()
        ' Cancel must close and dispose the form, not merely hide it.
        Assert.True(frmLogin.IsDisposed)
    End Sub

    <Fact>
    Public Sub Test_ReportsTheServersAnswer()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        FillLogin(frmLogin, gsServer, "sa", "Secret1")
        Assert.Equal({"Test succeeded!"}, ClickAndAnswer(frmLogin, "cmdTest", DialogResult.OK).Texts)
        FillLogin(frmLogin, gsServer, "sa", "Wrong")
        Assert.StartsWith("Test failed!" & vbCrLf & vbCrLf & "Login failed for user 'sa'.", ClickAndAnswer(frmLogin, "cmdTest", DialogResult.OK).Texts.Single())
        frmLogin.Close()
    End Sub

    <Fact>
    Public Sub Test_RequiresServerLoginAndPassword()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        ' A server name of one space counts as missing, and so does an empty login or password.
        ' Each case shows its own box, told apart here by caption or text.
        FillLogin(frmLogin, " ", "sa", "Secret1")
        Assert.Equal({"Missing SQL Server Name"}, ClickAndAnswer(frmLogin, "cmdTest", DialogResult.OK).Captions)
        FillLogin(frmLogin, gsServer, "", "Secret1")
        Assert.Equal({"SQL Server Account: is required!"}, ClickAndAnswer(frmLogin, "cmdTest", DialogResult.OK).Texts)
        FillLogin(frmLogin, gsServer, "sa", "")
        Assert.Equal({"Missing Password"}, ClickAndAnswer(frmLogin, "cmdTest", DialogResult.OK).Captions)
        frmLogin.Close()
    End Sub

    <Fact>
    Public Sub Ok_WritesTheConnectionStringOfEachInstalledApplication()
        Dim frmLogin As frmSQLLogin

        ' Six of the seven known application keys exist and MILPOAdmin's does not. OK must write
        ' every present key and create none for MILPOAdmin.
        ResetApplicationKeys("CMSWebServices", "UserServices", "Discharges", "DA21", "ETransMgr", "TrainingTracking")
        frmLogin = OpenLoginForm()
        FillLogin(frmLogin, gsServer, "sa", "Secret1")
        ' A good login on OK shows no box and closes the form.
        Assert.Empty(ClickAndAnswer(frmLogin, "cmdOk", DialogResult.OK).Texts)
        Assert.True(frmLogin.IsDisposed)
        ' UserServices is given a string naming the CMSWebServices database, while
        ' TrainingTracking gets its own, so the database written depends on the application.
        Assert.Equal(CreateSQLAuthenticationConnectionString(gsServer, "CMSWebServices", "sa", "Secret1"), DecryptString(GetApplicationRegistryKey("UserServices", "CNString")))
        Assert.Equal(CreateSQLAuthenticationConnectionString(gsServer, "TrainingTracking", "sa", "Secret1"), DecryptString(GetApplicationRegistryKey("TrainingTracking", "CNString")))
        Assert.Null(Registry.LocalMachine.OpenSubKey("Software\MILPOAdmin"))
    End Sub

    <Fact>
    Public Sub Ok_AfterAFailedTestWritesNothing()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        FillLogin(frmLogin, gsServer, "sa", "Wrong")
        ' After a failed login, OK shows a "Test Results" box, keeps the form open and leaves the
        ' stored string empty.
        Assert.Equal({"Test Results"}, ClickAndAnswer(frmLogin, "cmdOk", DialogResult.OK).Captions)
        Assert.False(frmLogin.IsDisposed)
        Assert.Equal("", GetApplicationRegistryKey("CMSWebServices", "CNString"))
        frmLogin.Close()
    End Sub

    <Fact>
    Public Sub Ok_WithWindowsAuthenticationContinuesWhenAnsweredYes()
        Dim frmLogin As frmSQLLogin = OpenLoginForm()

        CType(frmLogin.Controls("radAuthTypeWindows"), RadioButton).PerformClick()
        FillLogin(frmLogin, gsServer, "DOMAIN\svc", "Secret1")
        ' Answering Yes to the "Test Results" box lets OK go on. It stores a
        ' Windows-authentication string, which carries none of the login or password typed.
        Assert.Equal({"Test Results"}, ClickAndAnswer(frmLogin, "cmdOk", DialogResult.Yes).Captions)
        Assert.True(frmLogin.IsDisposed)
        Assert.Equal(CreateWindowsAuthenticationConnectionString(gsServer, "CMSWebServices"), DecryptString(GetApplicationRegistryKey("CMSWebServices", "CNString")))
    End Sub
End Class
