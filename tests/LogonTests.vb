Imports CalBase
Imports SAPFunctionsOCX
Imports Xunit

''' <summary>
''' Log on and log off, through the Connector.
''' </summary>
Public Class LogonTests

    <Fact>
    Public Sub LogonRewritesTheLogonStringWithoutThePasswordAndKeepsThePassword()
        Dim strUser As String = ""
        ' The Password entry in the logon string must match DataClient.Password, and Logon is
        ' expected to strip it out.
        Dim strLogon As String = "System=CAL;Client=100;User=JONES;Password=init5678;Language=E"
        Dim strText As String = ""
        DataClient.Password = "init5678"

        ' Disposing the connector at End Using closes its session, so this test leaves no open
        ' session behind.
        Using objConnector As New CalCR3.Connector
            Assert.Equal(0, objConnector.Logon(strUser, strLogon, strText))
        End Using

        Assert.Equal("JONES", strUser)
        ' The rewritten string drops Password and gains SystemNumber=0 after System, keeping the
        ' other entries in order.
        Assert.Equal("System=CAL;SystemNumber=0;Client=100;User=JONES;Language=E", strLogon)
        Assert.Equal("init5678", DataClient.Password)
    End Sub

    <Fact>
    Public Sub LogonFailsWithoutClientAndWithAWrongPassword()
        Dim strUser As String = ""
        Dim strText As String = ""
        DataClient.Password = "init1234"
        Using objConnector As New CalCR3.Connector
            ' With no Client entry the call fails with this code and the text below.
            Assert.Equal(-2147219989, objConnector.Logon(strUser, "System=CAL;User=SMITH", strText))
            Assert.Equal("Some connection parameters are missing.", strText)
        End Using

        DataClient.Password = "wrong"
        Using objConnector As New CalCR3.Connector
            ' A wrong password gives the same code as a missing parameter. strUser is still ""
            ' because neither failed call set it.
            Assert.Equal(-2147219989, objConnector.Logon(strUser, SMITH, strText))
            Assert.Equal("", strUser)
        End Using
    End Sub

    <Fact>
    Public Sub DisposeClosesTheSession()
        ' The count is taken as a baseline rather than assumed to be zero, because earlier tests
        ' may have left sessions open.
        Dim intOpen As Integer = R3System.OpenSessions
        Dim objConnector As CalCR3.Connector = LogOn(SMITH)
        Assert.Equal(intOpen + 1, R3System.OpenSessions)

        objConnector.Dispose()

        Assert.Equal(intOpen, R3System.OpenSessions)
    End Sub

End Class
