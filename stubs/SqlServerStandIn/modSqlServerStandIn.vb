'Stand-in for SQL Server's login, for this project's tries and tests; it is not SQL Server.
'It listens on 127.0.0.1, answers TDS 7.x PRELOGIN (no encryption) and LOGIN7, and checks
'the login, its password and the database against those named on its command line.
'It runs no queries: after a good login it keeps the connection until the client closes it.
'Usage: SqlServerStandIn.exe port login:password [login:password ...] database [database ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module modSqlServerStandIn
    Private mcolLogins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private mcolDatabases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub Main(ByVal sArgs() As String)
        Dim oListener As TcpListener

        For Each sArg As String In sArgs.Skip(1)
            If sArg.Contains(":") Then
                mcolLogins(sArg.Substring(0, sArg.IndexOf(":"c))) = sArg.Substring(sArg.IndexOf(":"c) + 1)
            Else
                mcolDatabases.Add(sArg)
            End If
        Next
        oListener = New TcpListener(IPAddress.Loopback, CInt(sArgs(0)))
        oListener.Start()
        Console.WriteLine("Listening on 127.0.0.1," & sArgs(0))
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim oThread As New Thread(Sub() ServeClient(oClient))
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

    Private Sub ServeClient(ByVal oClient As TcpClient)
        Dim oStream As NetworkStream = oClient.GetStream()
        Dim bType As Byte
        Dim abMessage() As Byte

        Try
            Do
                abMessage = ReadMessage(oStream, bType)
                If IsNothing(abMessage) Then Exit Do
                ' Only PRELOGIN and LOGIN7 get an answer here. Any other message, such as a query
                ' batch, is read and dropped with no reply, unlike SQL Server, which answers every
                ' batch, so a client that sends one waits for a reply that never comes.
                If bType = &H12 Then
                    SendPreLoginResponse(oStream)
                ElseIf bType = &H10 Then
                    If Not Login(oStream, abMessage) Then Exit Do
                End If
            Loop
        Catch ex As IOException
        Finally
            oClient.Close()
        End Try
    End Sub

    'Reads the packets of one message up to the one marked end of message
    Private Function ReadMessage(ByVal oStream As Stream, ByRef bType As Byte) As Byte()
        Dim oMessage As New MemoryStream
        Dim abHeader(7) As Byte
        Dim abData() As Byte

        Do
            If Not ReadExactly(oStream, abHeader) Then Return Nothing
            bType = abHeader(0)
            ReDim abData(abHeader(2) * 256 + abHeader(3) - 9)
            If Not ReadExactly(oStream, abData) Then Return Nothing
            oMessage.Write(abData, 0, abData.Length)
        Loop Until (abHeader(1) And 1) = 1
        Return oMessage.ToArray()
    End Function

    Private Function ReadExactly(ByVal oStream As Stream, ByVal abBuffer() As Byte) As Boolean
        Dim iRead As Integer = 0
        Dim iCount As Integer

        Do While iRead < abBuffer.Length
            iCount = oStream.Read(abBuffer, iRead, abBuffer.Length - iRead)
            If iCount = 0 Then Return False
            iRead += iCount
        Loop
        Return True
    End Function

    'Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then their data
    Private Sub SendPreLoginResponse(ByVal oStream As Stream)
        Dim abPayload() As Byte = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                   15, 0, 7, &HD0, 0, 0, 2, 0, 0}
        SendMessage(oStream, abPayload)
    End Sub

    Private Function Login(ByVal oStream As Stream, ByVal abLogin() As Byte) As Boolean
        Dim sUserName As String = ReadLoginString(abLogin, 40)
        Dim sDatabase As String = ReadLoginString(abLogin, 68)
        Dim iOffset As Integer = BitConverter.ToUInt16(abLogin, 44)
        Dim abPassword(BitConverter.ToUInt16(abLogin, 46) * 2 - 1) As Byte
        Dim oResponse As New BinaryWriter(New MemoryStream)

        For iLp As Integer = 0 To abPassword.Length - 1
            abPassword(iLp) = abLogin(iOffset + iLp) Xor CByte(&HA5)
            abPassword(iLp) = CByte(((abPassword(iLp) << 4) Or (abPassword(iLp) >> 4)) And &HFF)
        Next
        If Not mcolLogins.ContainsKey(sUserName) OrElse mcolLogins(sUserName) <> Encoding.Unicode.GetString(abPassword) Then
            WriteError(oResponse, 18456, 14, "Login failed for user '" & sUserName & "'.")
        ElseIf Not mcolDatabases.Contains(sDatabase) Then
            WriteError(oResponse, 4060, 11, "Cannot open database """ & sDatabase & """ requested by the login. The login failed.")
        Else
            'ENVCHANGE: database
            WriteToken(oResponse, &HE3, Concat({1}, BVarChar(sDatabase), BVarChar("master")))
            'LOGINACK: the client's TDS version, most significant byte first
            WriteToken(oResponse, &HAD, Concat({1, abLogin(7), abLogin(6), abLogin(5), abLogin(4)}, BVarChar("SqlServerStandIn"), {15, 0, 7, &HD0}))
            WriteDone(oResponse, 0)
            SendMessage(oStream, CType(oResponse.BaseStream, MemoryStream).ToArray())
            Return True
        End If
        WriteDone(oResponse, 2)
        SendMessage(oStream, CType(oResponse.BaseStream, MemoryStream).ToArray())
        Return False
    End Function

    Private Function ReadLoginString(ByVal abLogin() As Byte, ByVal iField As Integer) As String
        Return Encoding.Unicode.GetString(abLogin, BitConverter.ToUInt16(abLogin, iField), BitConverter.ToUInt16(abLogin, iField + 2) * 2)
    End Function

    Private Function BVarChar(ByVal sValue As String) As Byte()
        Return Concat({CByte(sValue.Length)}, Encoding.Unicode.GetBytes(sValue))
    End Function

    Private Function Concat(ByVal ParamArray aabParts()() As Byte) As Byte()
        Return aabParts.SelectMany(Function(abPart) abPart).ToArray()
    End Function

    Private Sub WriteToken(ByVal oWriter As BinaryWriter, ByVal bToken As Byte, ByVal abData() As Byte)
        oWriter.Write(bToken)
        oWriter.Write(CUShort(abData.Length))
        oWriter.Write(abData)
    End Sub

    Private Sub WriteError(ByVal oWriter As BinaryWriter, ByVal iNumber As Integer, ByVal bClass As Byte, ByVal sMessage As String)
        Dim oError As New BinaryWriter(New MemoryStream)

        oError.Write(iNumber)
        oError.Write(CByte(1))
        oError.Write(bClass)
        oError.Write(CUShort(sMessage.Length))
        oError.Write(Encoding.Unicode.GetBytes(sMessage))
        oError.Write(BVarChar("SqlServerStandIn"))
        oError.Write(BVarChar(""))
        oError.Write(1)
        WriteToken(oWriter, &HAA, CType(oError.BaseStream, MemoryStream).ToArray())
    End Sub

    Private Sub WriteDone(ByVal oWriter As BinaryWriter, ByVal iStatus As UShort)
        oWriter.Write(CByte(&HFD))
        oWriter.Write(iStatus)
        oWriter.Write(CUShort(0))
        oWriter.Write(0L)
    End Sub

    'One tabular result packet, marked end of message
    Private Sub SendMessage(ByVal oStream As Stream, ByVal abPayload() As Byte)
        Dim iLength As Integer = abPayload.Length + 8
        Dim abHeader() As Byte = {4, 1, CByte(iLength \ 256), CByte(iLength Mod 256), 0, 0, 1, 0}

        oStream.Write(abHeader, 0, 8)
        oStream.Write(abPayload, 0, abPayload.Length)
        oStream.Flush()
    End Sub
End Module
