<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module modTestHelpers
    Public Const gsServer As String = "localhost,14330"
    Public ReadOnly gasApplications() As String = {"CMSWebServices", "UserServices", "Discharges", "DA21", "ETransMgr", "TrainingTracking", "MILPOAdmin"}
    Private moStandIn As Process

    'Starts the SQL Server stand-in once for the whole run
    Public Sub StartSqlServerStandIn()
        ' The process is kept in a module field, so later calls in the same run return at once.
        If Not IsNothing(moStandIn) Then Exit Sub
        moStandIn = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe") & """ 14330 sa:Secret1 " & String.Join(" ", gasApplications)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Waiting for the "Listening on" line keeps tests from connecting before the listener has
        ' started.
        moStandIn.StandardOutput.ReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() moStandIn.Kill()
    End Sub

    'Makes HKLM\Software\<application> anew for each application named, and removes the others
    Public Sub ResetApplicationKeys(ByVal ParamArray asPresent() As String)
        For Each sApplication As String In gasApplications
            ' Passing False means a key that is already absent does not throw.
            Registry.LocalMachine.CreateSubKey("Software").DeleteSubKeyTree(sApplication, False)
        Next
        For Each sApplication As String In asPresent
            Registry.LocalMachine.CreateSubKey("Software\" & sApplication).Close()
        Next
    End Sub

    Public Function OpenLoginForm() As frmSQLLogin
        Dim frmLogin As New frmSQLLogin()
        frmLogin.Show()
        Return frmLogin
    End Function

    'Answers each message box shown while it lives with rAnswer, and keeps their captions and texts
    Public Class MessageBoxAnswerer
        Implements IDisposable
        Public ReadOnly Captions As New List(Of String)
        Public ReadOnly Texts As New List(Of String)
        Private mrAnswer As DialogResult
        ''' <summary>
        ''' Ticks every 50 ms on the UI thread, which keeps running while a modal box holds its own
        ''' message loop.
        ''' </summary>
        Private WithEvents moTimer As New Timer With {.Interval = 50, .Enabled = True}

        Public Sub New(ByVal rAnswer As DialogResult)
            mrAnswer = rAnswer
        End Sub

        Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
            For Each frmOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
                ' Boxes are found by the type name "MessageBoxForm" and read through the private
                ' field "msgbox_text". A box whose DialogResult is already set is skipped, so a
                ' box is recorded once even if a tick comes before it closes.
                If TypeName(frmOpen) = "MessageBoxForm" AndAlso frmOpen.DialogResult = DialogResult.None Then
                    Captions.Add(frmOpen.Text)
                    Texts.Add(frmOpen.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frmOpen))
                    ' Setting DialogResult on a modal form closes it with that answer.
                    frmOpen.DialogResult = mrAnswer
                End If
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            moTimer.Dispose()
        End Sub
    End Class
End Module
