''' <summary>
''' Starts the program by running the SQL login form as its window.
''' </summary>
Module modMain

    Public Sub Main(ByVal sArgs() As String)
        Application.Run(New frmSQLLogin())

    End Sub

End Module
