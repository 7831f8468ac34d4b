Imports twWebConfig
Imports System.Data.SqlClient
''' <summary>
''' Collects a SQL Server name, login, password and authentication mode, tests them against the
''' CMSWebServices database, and stores encrypted connection strings under several application
''' registry keys; the constructor refills the fields from the stored CMSWebServices string.
''' </summary>
Public Class frmSQLLogin
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    Private Sub radAuthTypeSQL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radAuthTypeSQL.Click
        lblLogin.Text = "SQL Server Login:"
    End Sub
    ''' <summary>
    ''' The label text changes because in Windows mode the login and password name the account used
    ''' for web.config impersonation, not a SQL login.
    ''' </summary>
    Private Sub radAuthTypeWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radAuthTypeWindows.Click
        lblLogin.Text = "Network Service Account:"
    End Sub
    ''' <summary>
    ''' Nothing is saved unless TestConnection passes; the form closes only when every registry
    ''' write and any web.config change succeed, otherwise it stays open after showing the error.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Dim objWebConfig As twWebConfiguration
        Dim strOutput As String
        If TestConnection() Then
            Try
                'write the CN String up to the registry
                SetApplicationRegistryKey("CMSWebServices", "CNString", EncryptString(GetCNString("CMSWebServices")))
                ' UserServices is given the connection string for the CMSWebServices database
                ' rather than a database of its own name.
                SetApplicationRegistryKey("UserServices", "CNString", EncryptString(GetCNString("CMSWebServices")))
                SetApplicationRegistryKey("Discharges", "CNString", EncryptString(GetCNString("Discharges")))
                SetApplicationRegistryKey("DA21", "CNString", EncryptString(GetCNString("DA21")))
                SetApplicationRegistryKey("ETransMgr", "CNString", EncryptString(GetCNString("ETransMgr")))
                SetApplicationRegistryKey("TrainingTracking", "CNString", EncryptString(GetCNString("TrainingTracking")))
                SetApplicationRegistryKey("MILPOAdmin", "CNString", EncryptString(GetCNString("MILPOAdmin")))

                'If the system is licensed (for the Discharge web service at least),
                'set impersonation in the Discharge web services's web.config
                If GetApplicationRegistryKey("Discharges", "LicenseKey").Trim.Length > 0 Then
                    ' The inner Try reports a web.config failure separately and exits with the
                    ' form open; the registry values written above are not rolled back.
                    Try
                        objWebConfig = New twWebConfiguration("Discharges")
                        If radAuthTypeSQL.Checked Then
                            objWebConfig.TurnOffImpersonation()
                        Else
                            ' The typed login and password become the impersonation identity,
                            ' which is why TestConnection requires a password even in Windows
                            ' mode.
                            objWebConfig.TurnOnImpersonation(txtLogin.Text, txtPassword.Text)
                            strOutput = "In order to use Windows authentication to connect to SQL Server, you must do the following:" & vbCrLf & vbCrLf
                            strOutput &= "Make sure the network service account you specified, " & _
                                         txtLogin.Text & _
                                         ", has the ""Logon as a service"" and ""Logon as a batch job"" rights in Local Security Policy->User Rights Assignments." & vbCrLf & vbCrLf
                            strOutput &= "In IIS Manager, set the CMSWebServices AppPool identity to " & txtLogin.Text & "." & vbCrLf & vbCrLf
                            strOutput &= "In IIS Manager, set the ""Execute in MTA"" to ""true"" under each of the websites in the ASP->ComPlus Properties.  These websites include: " & vbCrLf & vbCrLf
                            strOutput &= "CMSWebServices" & vbCrLf
                            strOutput &= "Discharges" & vbCrLf
                            strOutput &= "ETransMgr" & vbCrLf
                            strOutput &= "TrainingTracking" & vbCrLf & vbCrLf
                            MsgBox(strOutput, MsgBoxStyle.Information, "SQL Server Windows Authentication Warning")
                        End If
                        ' Saving runs after either branch, so switching back to SQL authentication
                        ' also rewrites the file with impersonation off.
                        objWebConfig.Save()
                    Catch ex As Exception
                        MsgBox("Error setting IdentityImpersonate in the web.config for the Discharges website." &
                               vbCrLf & vbCrLf &
                               "If the Discharges application is not currently installed, install it and re-run the Start->All Programs->CMSWebServices->Set Database Login." & vbCrLf & vbCrLf &
                               ex.Message,
                               MsgBoxStyle.Critical, "Error!")
                        Exit Sub
                    End Try
                End If
                Me.Close()
            Catch ex As Exception
                ' Any failure in the registry writes lands here, and the form stays open so the
                ' user can retry.
                MsgBox("Error setting registry keys!" & vbCrLf & vbCrLf &
                       ex.Message, MsgBoxStyle.Critical, "Error!")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds the connection string stored for one database from the current form fields; in
    ''' Windows mode the login and password are left out, so the string depends only on the server
    ''' and database.
    ''' </summary>
    Private Function GetCNString(ByVal sDatabase As String) As String
        If radAuthTypeSQL.Checked Then
            GetCNString = CreateSQLAuthenticationConnectionString(txtServer.Text, sDatabase, txtLogin.Text, txtPassword.Text)
        Else
            GetCNString = CreateWindowsAuthenticationConnectionString(txtServer.Text, sDatabase)
        End If
    End Function
    ''' <summary>
    ''' Returns True when the fields are filled in and a connection to the CMSWebServices database
    ''' opens, or when the user chooses to continue after a failed Windows-mode test. Each field is
    ''' checked after trimming, and the first empty one stops with a message.
    ''' </summary>
    Private Function TestConnection() As Boolean
        Dim strCNString As String
        Dim cn As SqlConnection
        If txtServer.Text.Trim.Length = 0 Then
            MsgBox("SQL Server Name is required!", MsgBoxStyle.Critical, "Missing SQL Server Name")
            Return False
        End If
        If txtLogin.Text.Trim.Length = 0 Then
            MsgBox(lblLogin.Text & " is required!", MsgBoxStyle.Critical, "Missing Login")
            Return False
        End If
        If txtPassword.Text.Trim.Length = 0 Then
            MsgBox("Password is required!", MsgBoxStyle.Critical, "Missing Password")
            Return False
        End If

        ' The builder produces the test string separately from GetCNString, and it always targets
        ' CMSWebServices.
        Dim csb As New SqlConnectionStringBuilder()
        csb.DataSource = txtServer.Text
        csb.InitialCatalog = "CMSWebServices"
        If radAuthTypeSQL.Checked Then
            csb.UserID = txtLogin.Text
            csb.Password = txtPassword.Text
        Else
            ' Integrated security connects as the user running this form, not as the account typed
            ' in, so a Windows-mode test can fail even though the service account would work.
            csb.IntegratedSecurity = True
        End If
        strCNString = csb.ConnectionString

        Try
            cn = New SqlConnection(strCNString)
            cn.Open()
            cn.Close()
        Catch ex As Exception
            ' In SQL mode a failed open always returns False; in Windows mode the user may
            ' override the result, because the test identity differs from the configured one.
            If Not radAuthTypeWindows.Checked Then
                MsgBox("Test failed!" & vbCrLf & vbCrLf &
                       ex.Message, MsgBoxStyle.Critical, "Test Results")
            Else
                If MsgBox("Connection to SQL Server could not be established.  NOTE: test is connecting with your current windows login, NOT the one specified in Login and Password." & vbCrLf & vbCrLf &
                          ex.Message & vbCrLf & vbCrLf &
                          "Continue?", MsgBoxStyle.YesNo, "Test Results") = MsgBoxResult.Yes Then
                    Return True
                End If
            End If
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Runs the same validation and connection test as OK but saves nothing; failures already show
    ''' their own message.
    ''' </summary>
    Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
        If TestConnection() Then MsgBox("Test succeeded!", MsgBoxStyle.Information, "Test Results")
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so the text boxes and radio buttons exist before they are
    ''' filled from the stored settings.
    ''' </summary>
    Public Sub New()
        Dim strDecrypted As String
        Dim astrArguments() As String
        Dim astrParameters() As String

        InitializeComponent()
        strDecrypted = DecryptString(GetApplicationRegistryKey("CMSWebServices", "CNString"))
        If strDecrypted.Trim.Length > 0 Then
            ' Each "key=value" pair is split on the first "=" only, so a password containing "="
            ' keeps it: "Data Source=srv;User ID=u;Password=a=b" fills txtPassword with "a=b".
            ' Keys are trimmed and upper-cased, values are used as they are, and an empty pair
            ' from a trailing ";" matches no case.
            astrArguments = strDecrypted.Split(";"c)
            For lngCounter As Integer = 0 To astrArguments.Count - 1
                astrParameters = astrArguments(lngCounter).Split(New Char() {"="c}, 2)
                Select Case astrParameters(0).Trim.ToUpper
                    Case "DATA SOURCE"
                        txtServer.Text = astrParameters(1)
                    Case "USER ID"
                        txtLogin.Text = astrParameters(1)
                    Case "PASSWORD"
                        txtPassword.Text = astrParameters(1)
                    Case "INTEGRATED SECURITY"
                        ' The Integrated Security key switches the form to Windows mode whatever
                        ' its value, and the label is set to the same text that
                        ' radAuthTypeWindows_Click uses.
                        radAuthTypeWindows.Checked = True
                        lblLogin.Text = "Network Service Account:"
                End Select
            Next
        End If
    End Sub
End Class
