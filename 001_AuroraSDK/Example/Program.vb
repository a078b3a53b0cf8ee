''' <summary>
''' Logs in to Aurora with the user and password given on the command line and prints what
''' comes back: the user and its sites, or why the login was refused.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: Example <user name> <password>")
            Return 2
        End If
        Try
            If Not AuroraSDK.AuroraUser.Login(args(0), args(1)) Then
                Console.WriteLine("Login failed: wrong user name or password.")
                Return 1
            End If
            Dim user = AuroraSDK.AuroraUser.GetCurrentAuroraUser()
            Console.WriteLine("Logged in as " & user.Identity.Name)
            For Each site In user.Sites
                Console.WriteLine("  Site: " & site.Name)
            Next
            AuroraSDK.AuroraUser.Logoff()
            Return 0
        Catch ex As Exception
            Console.WriteLine("Login refused: " & ex.Message)
            Return 1
        End Try
    End Function

End Module
