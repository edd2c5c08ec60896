' The host's part, kept short: store the password, log the connector on, and log it off.
' Arguments: a logon string, then the stored password.

Imports CalBase

Module Program
    Sub Main(ByVal Args() As String)
        Dim strLogon As String = If(Args.Length > 0, Args(0), "System=CAL;Client=100;User=SMITH;Language=E")
        DataClient.Password = If(Args.Length > 1, Args(1), "init1234")
        Dim strUser As String = ""
        Dim strText As String = ""

        Using objConnector As New CalCR3.Connector
            Dim intResult As Integer = objConnector.Logon(strUser, strLogon, strText)
            Console.WriteLine("Logon: " & intResult & " " & strText)
            Console.WriteLine("Logon string: " & strLogon)
            Console.WriteLine("User: " & strUser)
        End Using
    End Sub
End Module
