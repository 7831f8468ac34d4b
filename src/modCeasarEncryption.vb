Option Strict On
Public Module modCeasarEncryption
    ''' <summary>
    ''' Shifts a character code by iKey within the range 1 to 128. With a negative key the inner Mod
    ''' can be negative in VB, so adding 128 and taking Mod again brings it into 0 to 127 before the
    ''' +1. Example: 65 with key 3 gives 67, then 68; 68 with key -3 gives 64, then 65.
    ''' </summary>
    Public Function CeasarCodes(ByVal iAscii As Int32, ByVal iKey As Int32) As Int32
        CeasarCodes = ((((iAscii + iKey - 1) Mod 128) + 128) Mod 128) + 1
    End Function
    ''' <summary>
    ''' Shifts each character forward by 3 with CeasarCodes, so DecryptString's shift of -3 restores
    ''' it; an empty input leaves the loop unrun and returns an empty string.
    ''' </summary>
    Public Function EncryptString(ByVal strInput As String) As String
        Dim strOutput As String
        Dim strIndividualChar() As String
        Dim iOldAsciiCode() As Int32
        Dim iNewAsciiCode() As Int32
        Dim n As Int32
        strOutput = ""
        ReDim strIndividualChar(Len(strInput) - 1)
        ReDim iOldAsciiCode(Len(strInput) - 1)
        ReDim iNewAsciiCode(Len(strInput) - 1)
        For n = 0 To Len(strInput) - 1
            strIndividualChar(n) = Mid(strInput, n + 1, 1)
            iOldAsciiCode(n) = Asc(strIndividualChar(n))
            iNewAsciiCode(n) = CeasarCodes(iOldAsciiCode(n), 3)
            strOutput &= Chr(iNewAsciiCode(n))
        Next
        EncryptString = strOutput
    End Function
    Public Function DecryptString(ByVal strEncoded As String) As String
        Dim strInfo() As String
        Dim intAsciiValue() As Int32
        Dim intEncodedAsciiValue() As Int32
        Dim lngCounter As Integer
        Dim strDecoded As String

        ' Blank or whitespace-only input returns an empty string, which the form's constructor
        ' treats as no stored settings.
        If Len(Trim(strEncoded)) < 1 Then
            DecryptString = ""
            Exit Function
        End If

        strDecoded = ""

        ReDim strInfo(Len(strEncoded) - 1)
        ReDim intAsciiValue(Len(strEncoded) - 1)
        ReDim intEncodedAsciiValue(Len(strEncoded) - 1)

        For lngCounter = 0 To Len(strEncoded) - 1
            strInfo(lngCounter) = Mid$(strEncoded, lngCounter + 1, 1)
            intAsciiValue(lngCounter) = Asc(strInfo(lngCounter))
            intEncodedAsciiValue(lngCounter) = CeasarCodes(intAsciiValue(lngCounter), -3)
            strDecoded &= Chr(intEncodedAsciiValue(lngCounter))
        Next
        DecryptString = strDecoded
    End Function
End Module
