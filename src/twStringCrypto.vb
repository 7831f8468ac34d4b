Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class twStringCrypto
    Private Shared moDES As New TripleDESCryptoServiceProvider

    Public Shared Function EncryptString(ByVal sIV As String, _
                                         ByVal sKey As String, _
                                         ByVal AString As String) As String


        Try
            ' Returns any empty string if value to encrypt is empty
            If AString = String.Empty Then Return AString
            'Build key and IV for TripleDES
            If sKey.Length > 16 Then
                sKey = sKey.Substring(0, 16)
            Else
                Do While sKey.Length < 16
                    sKey = " " & sKey
                Loop
            End If

            If sIV.Length > 8 Then
                sIV = sIV.Substring(0, 8)
            Else
                Do While sIV.Length < 8
                    sIV = " " & sIV
                Loop
            End If

            Dim ascii As ASCIIEncoding = New ASCIIEncoding

            'Crypto functions require stream objects
            Dim DESEncrypt As System.Security.Cryptography.ICryptoTransform _
                = moDES.CreateEncryptor(ascii.GetBytes(sKey), ascii.GetBytes(sIV))
            Dim ms As MemoryStream
            Dim cs As CryptoStream
            Dim sw As StreamWriter

            Try
                ms = New MemoryStream

                Try
                    cs = New CryptoStream(ms, DESEncrypt, _
                        System.Security.Cryptography.CryptoStreamMode.Write)

                    Try
                        sw = New StreamWriter(cs)

                        sw.Write(AString)
                        sw.Flush()
                        cs.FlushFinalBlock()

                        ms.Position = 0

                        'Read stream into byte array
                        Dim bData(CInt(ms.Length)) As Byte
                        ms.Read(bData, 0, CInt(ms.Length))

                        ' Convert byte array to Base64 string
                        Return Convert.ToBase64String(bData, _
                            0, bData.Length)
                    Catch ex As Exception
                        If ex.Source.Substring(0, 1) <> "*" Then
                            ex.Source = "*twStringCrypt.EncryptString"
                        End If

                        Throw ex
                    Finally
                        If Not IsNothing(sw) Then
                            sw.Close()
                        End If
                    End Try
                Catch ex As Exception
                    If ex.Source.Substring(0, 1) <> "*" Then
                        ex.Source = "*twStringCrypt.EncryptString"
                    End If

                    Throw ex
                Finally
                    If Not IsNothing(cs) Then
                        cs.Close()
                    End If
                End Try
            Catch ex As Exception
                If ex.Source.Substring(0, 1) <> "*" Then
                    ex.Source = "*twStringCrypt.EncryptString"
                End If

                Throw ex
            Finally
                If Not IsNothing(ms) Then
                    ms.Close()
                End If
            End Try

        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then
                ex.Source = "*twStringCrypt.EncryptString"
            End If

            Throw ex
        End Try
    End Function

    Public Shared Function DecryptString(ByVal sIV As String, _
                                         ByVal sKey As String, _
                                         ByVal AString As String) As String

        Dim ascii As ASCIIEncoding

        ' Returns any empty string if value to decrypt is empty
        If AString = String.Empty Then Return AString

        'Build key and IV for TripleDES
        If sKey.Length > 16 Then
            sKey = sKey.Substring(0, 16)
        Else
            Do While sKey.Length < 16
                sKey = " " & sKey
            Loop
        End If

        If sIV.Length > 8 Then
            sIV = sIV.Substring(0, 8)
        Else
            Do While sIV.Length < 8
                sIV = " " & sIV
            Loop
        End If

        ascii = New ASCIIEncoding

        'Convert base64 String to byte array
        Dim dataToDecrypt() As Byte = Convert.FromBase64String(AString)

        ' Setup stream object to do the crypto
        Dim msDecrypt As MemoryStream
        Dim csDecrypt As CryptoStream
        Try
            msDecrypt = New MemoryStream
            Try
                Dim DESDecrypt As ICryptoTransform = moDES.CreateDecryptor(ascii.GetBytes(sKey), ascii.GetBytes(sIV))
                csDecrypt = New CryptoStream(msDecrypt, DESDecrypt, _
                                          CryptoStreamMode.Write)

                ' Perform the decryption then send resulting MemoryStream
                ' to string for return

                csDecrypt.Write(dataToDecrypt, 0, dataToDecrypt.Length - 1)
                csDecrypt.FlushFinalBlock()

                msDecrypt.Position = 0
                Dim iLength As Integer = CInt(msDecrypt.Length)
                ReDim dataToDecrypt(iLength - 1)
                msDecrypt.Read(dataToDecrypt, 0, iLength)

                Return Encoding.UTF8.GetString(dataToDecrypt, 0, iLength)
            Finally
                csDecrypt.Close()
            End Try
        Finally
            msDecrypt.Close()
        End Try
    End Function

    Public Shared Function GetHash(ByVal sValue As String) As Byte()
        Try
            ' Step 1, calculate MD5 hash from input
            Dim md5 As System.Security.Cryptography.MD5CryptoServiceProvider = _
                New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim utf8 As System.Text.UTF8Encoding = _
                New System.Text.UTF8Encoding
            Dim hash As Byte() = md5.ComputeHash(utf8.GetBytes(sValue))
            Return hash
        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then
                ex.Source = "*twStringCrypt.GetHash"
            End If

            Throw ex
        End Try

    End Function

    Public Shared Function ConvertToHexString(ByVal oData() As Byte) As String
        Dim byt As Byte
        Dim sResult As String

        Try
            sResult = "0x"

            For Each byt In oData
                sResult = sResult & String.Format("{0:X2}", byt)
            Next

            Return sResult
        Catch ex As Exception
            If ex.Source.Substring(0, 1) <> "*" Then
                ex.Source = "*twStringCrypt.ConvertToHexString"
            End If

            Throw ex
        End Try

    End Function

    '*******************************************************************************
    ' Routine:  EncryptFile
    ' Inputs:   sInputFilename - Path/Name of file to encrypt
    '           sOutputFilename - Path/Name of file to be written 
    '                             as the encrypted version of the input file
    '           sKey - Password to use to key the encryption
    ' Returns:  Nothing
    '*******************************************************************************
    Public Shared Sub EncryptFile(ByVal sInputFilename As String, _
            ByVal sOutputFilename As String, _
            ByVal sKey As String)

        If sKey.Length <> 8 Then
            Throw New Exception("Key should be 8 characters long!")
        End If

        ' Create the file streams to handle the input and output files.
        Dim fsInput As New FileStream(sInputFilename, _
            FileMode.Open, FileAccess.Read)
        Dim fsEncrypted As New FileStream(sOutputFilename, _
            FileMode.Create, FileAccess.Write)
        ' Create a DES object to perform the encryption, and 
        ' set the key (password) and IV (seed vector) values based
        ' on the 8 character string passed into the function.
        Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider
        DES.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        DES.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

        ' Create an encryptor to perform the stream transform.
        Dim desencrypt As System.Security.Cryptography.ICryptoTransform = DES.CreateEncryptor()

        ' Create the crypto stream.
        Dim cryptostream As New System.Security.Cryptography.CryptoStream(fsEncrypted, desencrypt, _
         System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use a byten array to read from the file and write
        ' to the output file.
        Dim bytearrayinput(CInt(fsInput.Length - 1)) As Byte
        fsInput.Read(bytearrayinput, 0, bytearrayinput.Length)
        cryptostream.Write(bytearrayinput, 0, bytearrayinput.Length)

        ' Close the streams.
        cryptostream.Close()
        fsInput.Close()

    End Sub

    '*******************************************************************************
    ' Routine:  DecryptFile
    ' Inputs:   sInputFilename - Path/Name of file to encrypt
    '           sOutputFilename - Path/Name of file to be written 
    '                           as the encrypted version of the input file
    '           sKey - Password to use to key the decryption.  Must match
    '                  the key used to encrypt the file and must be 8
    '                  characters in length.
    ' Returns:  Nothing
    '*******************************************************************************

    Public Shared Sub DecryptFile(ByVal sInputFilename As String, _
      ByVal sOutputFilename As String, _
      ByVal sKey As String)

        ' Create a DES object to perform the decryption, and 
        ' set the key (password) and IV (seed vector) values based
        ' on the 8 character string passed into the function.
        Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider
        DES.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        DES.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

        ' Create an encryptor to perform the stream transform.
        Dim DESDecrypt As System.Security.Cryptography.ICryptoTransform = DES.CreateDecryptor()
        Dim cryptostreamDecr As CryptoStream
        Dim sInputData() As Byte

        ' Create the file streams to handle the input and output files.
        ' The input to this routine is the name of a file that is the
        ' output file from the EncryptFile routine that was created 
        ' using this same encryption key.  The output from this
        ' routine will be to the file name specified as the
        ' sOutputFilename value.
        Dim fsInput As New System.IO.FileStream(sInputFilename, _
          FileMode.Open, FileAccess.Read)

        ' Create a decrypt stream, passing it the file stream and the
        ' decrypter object.
        cryptostreamDecr = New CryptoStream(fsInput, _
          DESDecrypt, _
        System.Security.Cryptography.CryptoStreamMode.Read)

        ' Print the contents of the decrypted file.
        ReDim sInputData(CInt(fsInput.Length))
        Try
            ReDim Preserve sInputData(cryptostreamDecr.Read(sInputData, 0, CInt(fsInput.Length)) - 1)
        Finally
            fsInput.Close()
        End Try

        Dim fsDecrypted As New FileStream(sOutputFilename, _
            FileMode.Create, FileAccess.Write)
        fsDecrypted.Write(sInputData, 0, sInputData.Length)

        cryptostreamDecr.Close()
        fsDecrypted.Close()


    End Sub

    '***************************************************************************
    ' Routine:  DecryptFileToByteArray
    ' Inputs:   sInputFilename - Path/Name of file to encrypt
    '           sKey - Password to use to key the decryption.  Must match
    '                  the key used to encrypt the file and must be 8
    '                  characters in length.
    ' Returns:  byte array containing the decrypted data
    '*******************************************************************************
    Public Shared Function DecryptFileToByteArray(ByVal sInputFilename As String, _
        ByVal sKey As String) As Byte()

        ' Create a DES object to perform the decryption, and 
        ' set the key (password) and IV (seed vector) values based
        ' on the 8 character string passed into the function.
        Dim DES As New System.Security.Cryptography.DESCryptoServiceProvider
        DES.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
        DES.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

        ' Create an encryptor to perform the stream transform.
        Dim DESDecrypt As System.Security.Cryptography.ICryptoTransform = DES.CreateDecryptor()
        Dim cryptostreamDecr As CryptoStream
        Dim sInputData() As Byte

        ' Create the file streams to handle the input and output files.
        ' The input to this routine is the name of a file that is the
        ' output file from the EncryptFile routine that was created 
        ' using this same encryption key.
        Dim fsInput As New System.IO.FileStream(sInputFilename, _
          FileMode.Open, FileAccess.Read)

        ' Create a decrypt stream, passing it the file stream and the
        ' decrypter object.
        cryptostreamDecr = New CryptoStream(fsInput, _
          DESDecrypt, _
        System.Security.Cryptography.CryptoStreamMode.Read)

        ' Print the contents of the decrypted file.
        ReDim sInputData(CInt(fsInput.Length))
        Try
            ReDim Preserve sInputData(cryptostreamDecr.Read(sInputData, 0, CInt(fsInput.Length)) - 1)
        Finally
            fsInput.Close()
        End Try

        cryptostreamDecr.Close()

        Return sInputData
    End Function

End Class
