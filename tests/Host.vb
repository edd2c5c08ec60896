Imports CalBase
Imports Xunit

' The stand-in R/3 system and DataClient are shared by the process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part in the tests: log a connector on as a stand-in user.
''' </summary>
Friend Module Host
    Friend Const SMITH As String = "System=CAL;Client=100;User=SMITH;Language=E"
    Friend Const JONES As String = "System=CAL;Client=100;User=JONES;Language=E"

    Friend Function LogOn(ByVal LogonString As String, Optional ByVal Password As String = Nothing) As CalCR3.Connector
        DataClient.Password = If(Password, If(LogonString = SMITH, "init1234", "init5678"))
        Dim objConnector As New CalCR3.Connector
        Dim strUser As String = ""
        Dim strText As String = ""
        Assert.Equal(0, objConnector.Logon(strUser, LogonString, strText))
        Return objConnector
    End Function
End Module
