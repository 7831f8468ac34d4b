Imports System.Data.SqlClient
Imports System.IO
Imports twWebConfig

''' <summary>
''' xUnit builds a new instance for every test, so each test starts with only the CMSWebServices key
''' present and no stored connection string.
''' </summary>
Public Class modCMSWebServicesGlobalsTests
    Public Sub New()
        ResetApplicationKeys("CMSWebServices")
    End Sub

    <Fact>
    Public Sub RegistryKeys_AreReadAndWrittenOnlyWhereTheApplicationIsInstalled()
        ' DA21 was left without a key by the constructor, so writing to it must neither store the
        ' value nor create the key. Reading it back gives an empty string, and the key is still
        ' absent.
        SetApplicationRegistryKey("CMSWebServices", "CNString", "abc")
        SetApplicationRegistryKey("DA21", "CNString", "abc")
        Assert.Equal("abc", GetApplicationRegistryKey("CMSWebServices", "CNString"))
        Assert.Equal("", GetApplicationRegistryKey("DA21", "CNString"))
        Assert.Null(Registry.LocalMachine.OpenSubKey("Software\DA21"))
    End Sub

    <Fact>
    Public Sub ConvertToSQLConnectionString_TakesBothBuildersStrings()
        ' The password "Se=cret1" must come through whole, so the conversion cannot split the
        ' string on every "=".
        Assert.Equal("Server=db1;Database=DA21;User ID=sa;Password=Secret1", ConvertToSQLConnectionString(CreateSQLAuthenticationConnectionString("db1", "DA21", "sa", "Secret1")))
        Assert.Equal("Server=db1;Database=DA21;Integrated Security=SSPI", ConvertToSQLConnectionString(CreateWindowsAuthenticationConnectionString("db1", "DA21")))
        Assert.Equal("Server=db1;Database=DA21;User ID=sa;Password=Se=cret1", ConvertToSQLConnectionString(CreateSQLAuthenticationConnectionString("db1", "DA21", "sa", "Se=cret1")))
    End Sub

    <Fact>
    Public Sub CMSWebServicesCN_OpensTheStoredConnectionOrThrowsOnAnEmptyKey()
        Dim oCN As SqlConnection

        ' With the key empty, CMSWebServicesCN throws a plain Exception whose inner exception
        ' carries this exact message.
        Assert.Equal("CMSWebServices CNString value in registry is invalid or registry read failed!", Assert.Throws(Of Exception)(Sub() CMSWebServicesCN()).InnerException.Message)
        StartSqlServerStandIn()
        ' The key holds the Caesar-encrypted string, which is the form CMSWebServicesCN reads.
        SetApplicationRegistryKey("CMSWebServices", "CNString", modCeasarEncryption.EncryptString(CreateSQLAuthenticationConnectionString(gsServer, "CMSWebServices", "sa", "Secret1")))
        oCN = CMSWebServicesCN()
        Assert.Equal(ConnectionState.Open, oCN.State)
        Assert.Equal("CMSWebServices", oCN.Database)
        oCN.Close()
    End Sub

    <Fact>
    Public Sub HandleNulls_TurnsNothingAndDBNullIntoEmpty()
        Assert.Equal("", HandleNulls(Nothing))
        Assert.Equal("", HandleNulls(DBNull.Value))
        ' Other values come back as their string form; 12 gives "12".
        Assert.Equal("12", HandleNulls(12))
    End Sub
End Class

Public Class CryptoTests
    <Fact>
    Public Sub CeasarEncryption_RoundTripsUpToTheTopOfAscii()
        ' Ending with "}~" and Chr(127) checks that characters at the very top of ASCII survive
        ' the shift and come back unchanged.
        Dim sPlain As String = "Data Source=db1;Password=a}~" & Chr(127)

        Assert.NotEqual(sPlain, modCeasarEncryption.EncryptString(sPlain))
        Assert.Equal(sPlain, modCeasarEncryption.DecryptString(modCeasarEncryption.EncryptString(sPlain)))
    End Sub

    <Fact>
    Public Sub StringCrypto_RoundTripsWithIVAndKey()
        Dim sCipher As String = twStringCrypto.EncryptString("iv", "a key of mine", "Secret text")

        Assert.NotEqual("Secret text", sCipher)
        Assert.Equal("Secret text", twStringCrypto.DecryptString("iv", "a key of mine", sCipher))
        ' Text with ü, ß and € must round-trip, so the string-to-byte step has to cover more than
        ' ASCII.
        Assert.Equal("Grüße €", twStringCrypto.DecryptString("iv", "a key of mine", twStringCrypto.EncryptString("iv", "a key of mine", "Grüße €")))
    End Sub

    <Fact>
    Public Sub StringCrypto_KeepsEachCallersKeyWhenThreadsRunAtOnce()
        ' Ciphers are made first on one thread. The two threads then check 10000 encrypt and
        ' decrypt calls each against them, so any state shared between concurrent calls shows up
        ' as a mismatch or an exception.
        Dim asKeys() As String = {"key one", "key two"}
        Dim asCiphers() As String = asKeys.Select(Function(sKey) twStringCrypto.EncryptString("iv", sKey, "Secret text")).ToArray()
        Dim iWrong As Integer = 0
        Dim aoThreads() As Threading.Thread = Enumerable.Range(0, 2).Select(Function(iKey) New Threading.Thread(
            Sub()
                For iLp As Integer = 1 To 10000
                    Try
                        If twStringCrypto.EncryptString("iv", asKeys(iKey), "Secret text") <> asCiphers(iKey) OrElse twStringCrypto.DecryptString("iv", asKeys(iKey), asCiphers(iKey)) <> "Secret text" Then Threading.Interlocked.Increment(iWrong)
                    Catch ex As Exception
                        ' Both threads count into one variable, hence Interlocked rather than a
                        ' plain increment.
                        Threading.Interlocked.Increment(iWrong)
                    End Try
                Next
            End Sub)).ToArray()

        Array.ForEach(aoThreads, Sub(oThread) oThread.Start())
        Array.ForEach(aoThreads, Sub(oThread) oThread.Join())
        Assert.Equal(0, iWrong)
    End Sub

    <Fact>
    Public Sub GetHash_IsMD5InHex()
        ' The hash of "abc" must equal the well-known MD5 digest, written as "0x" followed by
        ' uppercase hex.
        Assert.Equal("0x900150983CD24FB0D6963F7D28E17F72", twStringCrypto.ConvertToHexString(twStringCrypto.GetHash("abc")))
    End Sub

    <Fact>
    Public Sub EncryptFile_RefusesAKeyThatIsNot8Characters()
        ' GetTempFileName creates an empty file, so the only thing left to fail is the key check
        ' on "short".
        Dim sInput As String = Path.GetTempFileName()

        Assert.Equal("Key should be 8 characters long!", Assert.Throws(Of Exception)(Sub() twStringCrypto.EncryptFile(sInput, sInput & ".enc", "short")).Message)
    End Sub

    <Fact>
    Public Sub FileCrypto_RoundTripsExactlyTheEncryptedBytes()
        ' 37 bytes (indices 0 to 36), each iLp*37 mod 256, give an uneven length and bytes that
        ' all differ from their neighbours.
        Dim abPlain(36) As Byte
        Dim sInput As String = Path.GetTempFileName()
        Dim sOutput As String = Path.GetTempFileName()

        For iLp As Integer = 0 To abPlain.Length - 1
            abPlain(iLp) = CByte((iLp * 37) Mod 256)
        Next
        File.WriteAllBytes(sInput, abPlain)
        twStringCrypto.EncryptFile(sInput, sInput & ".enc", "8charKey")
        ' Filling the output with 100 bytes first proves that DecryptFile replaces the file;
        ' writing over only its start would leave 63 stray bytes at the end.
        File.WriteAllBytes(sOutput, New Byte(99) {})
        twStringCrypto.DecryptFile(sInput & ".enc", sOutput, "8charKey")
        Assert.Equal(abPlain, File.ReadAllBytes(sOutput))
        Assert.Equal(abPlain, twStringCrypto.DecryptFileToByteArray(sInput & ".enc", "8charKey"))
    End Sub
End Class

Public Class twWebConfigurationTests
    <Fact>
    Public Sub Impersonation_IsTurnedOnAndOffInTheApplicationsWebConfig()
        ' A random temp folder serves as the web root, and the IIS registry value is pointed at
        ' it, so the test never touches a real site.
        Dim sWebRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim sWebConfig As String = Path.Combine(sWebRoot, "Discharges", "web.config")
        Dim objWebConfig As twWebConfiguration

        Directory.CreateDirectory(Path.GetDirectoryName(sWebConfig))
        File.WriteAllText(sWebConfig, "<configuration><appSettings /></configuration>")
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\InetStp").SetValue("PathWWWRoot", sWebRoot)
        ' Only Discharges has a folder, so loading DA21's web.config fails.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() objWebConfig = New twWebConfiguration("DA21"))

        objWebConfig = New twWebConfiguration("Discharges")
        objWebConfig.TurnOnImpersonation("DOMAIN\svc", "Secret1")
        objWebConfig.Save()
        ' The exact text shows system.web appended after appSettings, with the attributes in the
        ' order they were set.
        Assert.Equal("<configuration><appSettings /><system.web><identity impersonate=""true"" userName=""DOMAIN\svc"" password=""Secret1"" /></system.web></configuration>", File.ReadAllText(sWebConfig))

        ' A fresh instance reloads the saved file, so turning impersonation off works on what was
        ' actually written.
        objWebConfig = New twWebConfiguration("Discharges")
        objWebConfig.TurnOffImpersonation()
        objWebConfig.Save()
        Assert.Equal("<configuration><appSettings /><system.web><identity impersonate=""false"" /></system.web></configuration>", File.ReadAllText(sWebConfig))
    End Sub
End Class
