Imports GalvoNix

''' <summary>
''' Creates a KHData and prints what it found: where console.ini and sam.ini are, the server, database and
''' provider it would connect with, the current logon, and the error it reported.
''' </summary>
Module Program

    Sub Main()
        Using oData As New KHData()
            ' Read the error first: the other getters clear it.
            Dim nErrorCode As Integer = oData.KHErrorCode()
            Dim sError As String = oData.KHError()

            Console.WriteLine("console.ini : " & oData.EvlavelConsole())
            Console.WriteLine("exe path    : " & oData.EvlavelExePath())
            Console.WriteLine("server      : " & oData.EvlavelServer())
            Console.WriteLine("database    : " & oData.EvlavelDatabase())
            Console.WriteLine("provider    : " & oData.EvlavelProvider())
            Try
                Console.WriteLine("logon       : " & oData.CurrentLogon())
            Catch ex As Exception
                ' CurrentLogon reads console.ini through kernel32, which only Windows has.
                Console.WriteLine("logon       : (unreadable: " & ex.GetType().Name & ")")
            End Try
            Console.WriteLine("error code  : " & nErrorCode)
            Console.WriteLine("error       : " & sError)
        End Using
    End Sub

End Module
