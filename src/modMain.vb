Module modMain

    Public Sub Main(ByVal sArgs() As String)


    End Sub

End Module
