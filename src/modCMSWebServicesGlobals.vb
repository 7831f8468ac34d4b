Imports System.Data.SqlClient
Public Module modCMSWebServicesGlobals
    ''' <summary>
    ''' Cached SqlClient connection string; it stays empty until CMSWebServicesCNString first loads
    ''' it, and each later call returns it without reading the registry again.
    ''' </summary>
    Private gsCNString As String = ""

    Public Function GetApplicationRegistryKey(ByVal sApplication As String, _
                                              ByVal sKey As String) As String
        ' Reads the value sKey under HKLM\Software\sApplication. Any failure in the chain (a
        ' missing subkey or a missing value whose Nothing result is then ToString'd) is caught and
        ' returns "". Callers therefore treat "" as "not set".
        Try
            GetApplicationRegistryKey = Microsoft.Win32.Registry. _
                    LocalMachine.OpenSubKey("Software").OpenSubKey(sApplication).GetValue(sKey).ToString()
        Catch oEx As Exception
            GetApplicationRegistryKey = ""
        End Try
    End Function

    Public Sub SetApplicationRegistryKey(ByVal sApplication As String, _
                                        ByVal sKey As String, _
                                        ByVal sValue As String)
        Dim oKey As Microsoft.Win32.RegistryKey
        ' Opens the application subkey for writing; OpenSubKey returns Nothing when the subkey
        ' does not exist, and the write is then skipped without any error.
        oKey = Microsoft.Win32.Registry. _
                LocalMachine.OpenSubKey("Software").OpenSubKey(sApplication, True)
        If Not IsNothing(oKey) Then
            oKey.SetValue(sKey, sValue)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites an OLE DB style string into SqlClient keywords. Only server, database, and either
    ''' integrated security or user and password are kept, so pairs such as Provider are dropped.
    ''' </summary>
    Public Function ConvertToSQLConnectionString(ByVal sCNString As String) As String
        Dim asParts As String()
        Dim sUID As String = ""
        Dim sPWD As String = ""
        Dim sIntegratedSecurity As String = ""
        Dim sDatabase As String = ""
        Dim sServer As String = ""
        Dim sSqlCNString As String = ""
        Dim lLoop As Long
        Dim asSubParts As String()

        asParts = sCNString.Split(";"c)
        'Assume Provider=SQLOLEDB

        For lLoop = 0 To asParts.Length() - 1
            ' The limit of 2 keeps a value that itself contains "=" whole, so a password "a=b"
            ' stays "a=b" in asSubParts(1).
            asSubParts = asParts(lLoop).Split(New Char() {"="c}, 2)
            ' Keys are trimmed and upper-cased before matching, but values are kept as written. A
            ' piece without "=", such as the empty one after a trailing ";", matches no case, so
            ' its missing asSubParts(1) is never read.
            Select Case asSubParts(0).Trim().ToUpper()
                Case "INITIAL CATALOG"
                    sDatabase = asSubParts(1)
                Case "USER ID"
                    sUID = asSubParts(1)
                Case "PASSWORD"
                    sPWD = asSubParts(1)
                Case "DATA SOURCE"
                    sServer = asSubParts(1)
                Case "INTEGRATED SECURITY"
                    sIntegratedSecurity = asSubParts(1)
            End Select
        Next lLoop

        ' For example, "Data Source=S;Initial Catalog=D;Integrated Security=SSPI;" becomes
        ' "Server=S;Database=D;Integrated Security=SSPI". A missing or other value takes the login
        ' form, even with an empty user ID.
        Select Case sIntegratedSecurity.ToUpper()
            Case "SSPI", "TRUE"
                sSqlCNString = "Server=" & sServer & ";Database=" & _
                    sDatabase & ";Integrated Security=" & sIntegratedSecurity
            Case Else
                sSqlCNString = "Server=" & sServer & ";Database=" & _
                    sDatabase & ";User ID=" & sUID & ";Password=" & sPWD
        End Select

        Return sSqlCNString
    End Function

    Public Function CreateSQLAuthenticationConnectionString(ByVal sServer As String, _
                                                            ByVal sDatabase As String, _
                                                            ByVal sLogin As String, _
                                                            ByVal sPassword As String) As String
        Dim sCNString As String

        ' Produces the OLE DB format that ConvertToSQLConnectionString parses back. The trailing
        ' ";" leaves an empty final piece that the parser ignores.
        sCNString = "Provider=SQLOLEDB;OLE DB Services = -2;"
        sCNString = sCNString & "Data Source=" & sServer & ";"
        sCNString = sCNString & "Initial Catalog=" & sDatabase & ";"
        sCNString = sCNString & "User ID=" & sLogin & ";"
        sCNString = sCNString & "Password=" & sPassword & ";"

        CreateSQLAuthenticationConnectionString = sCNString

    End Function

    Public Function CreateWindowsAuthenticationConnectionString(ByVal sServer As String, _
                                                                ByVal sDatabase As String) As String
        Dim sCNString As String

        sCNString = "Provider=SQLOLEDB;OLE DB Services = -2;"
        sCNString = sCNString & "Data Source=" & sServer & ";"
        sCNString = sCNString & "Initial Catalog=" & sDatabase & ";"
        sCNString = sCNString & "Integrated Security=SSPI;"

        CreateWindowsAuthenticationConnectionString = sCNString

    End Function


    Public Function CMSWebServicesCNString() As String
        Dim sCipherText As String

        ' The registry value is expected to hold the encrypted OLE DB form; it is decrypted and
        ' converted only on the first successful call.
        If gsCNString.Length = 0 Then
            sCipherText = _
                GetApplicationRegistryKey("CMSWebServices", "CNString")

            ' A blank or whitespace-only value is rejected here, which also covers a failed read.
            If Len(Trim(sCipherText)) = 0 Then
                Throw New Exception("CMSWebServices CNString value in registry is invalid or registry read failed!")
            End If

            ' The function name serves as a temporary holding the decrypted OLE DB string before
            ' conversion.
            CMSWebServicesCNString = _
                modCeasarEncryption.DecryptString(sCipherText)

            gsCNString = ConvertToSQLConnectionString(CMSWebServicesCNString)

        End If

        Return gsCNString

    End Function

    Public Function CMSWebServicesCN() As SqlConnection
        Dim oCN As SqlConnection

        ' Each call opens a new connection that the caller owns and must close. Any failure,
        ' including the registry exception, is rethrown with the original as InnerException.
        Try
            oCN = New SqlConnection(CMSWebServicesCNString())
            oCN.Open()

            Return oCN

        Catch oEx As Exception

            Throw New Exception("Error opening CMSWebServices connect", oEx)
        End Try
    End Function

    ''' <summary>
    ''' Both Nothing and DBNull become "", so database values can be used as strings without
    ''' separate checks.
    ''' </summary>
    Public Function HandleNulls(ByRef oObj As Object) As String
        If IsNothing(oObj) Then
            Return ""
        ElseIf IsDBNull(oObj) Then
            Return ""
        End If

        Return oObj.ToString()
    End Function

End Module
