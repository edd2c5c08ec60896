Imports CalBase
Imports CalConnector
Imports Xunit

' The stand-in R/3 system and DataClient are shared by the process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host's part in the tests: log a connector on as a stand-in user, make items, write them.
''' </summary>
Friend Module Host
    Friend Const SMITH As String = "System=CAL;Client=100;User=SMITH;Language=E"
    Friend Const JONES As String = "System=CAL;Client=100;User=JONES;Language=E"

    Friend Function LogOn(ByVal LogonString As String, Optional ByVal Password As String = Nothing) As CalCR3.Connector
        ' An explicit Password wins; otherwise SMITH gets one password and every other logon
        ' string gets the other. The password must be set before Logon, which checks against it.
        DataClient.Password = If(Password, If(LogonString = SMITH, "init1234", "init5678"))
        Dim objConnector As New CalCR3.Connector
        Dim strUser As String = ""
        Dim strText As String = ""
        ' Logon returns 0 on success and fills strUser and strText through its arguments, so any
        ' failure to log on stops the calling test here.
        Assert.Equal(0, objConnector.Logon(strUser, LogonString, strText))
        Return objConnector
    End Function

    Friend Function NewItem(ByVal Subject As String, ByVal Start As Date, ByVal Finish As Date, Optional ByVal AllDay As Boolean = False) As CItem
        ' CStr formats the dates with the current culture, so the strings depend on the machine's
        ' settings. Transparency is "0" for all-day items and "1" otherwise.
        Dim objItem As New CItem With {.Subject = Subject, .StartDate = CStr(Start), .EndDate = CStr(Finish),
            .Classification = "PUBLIC", .Transparency = If(AllDay, "0", "1"), .Description = ""}
        ' The AllDayEvent user property carries the flag as a Boolean, alongside Transparency.
        objItem.UserProperties.Add("AllDayEvent").Value = AllDay
        Return objItem
    End Function

    Friend Function Write(ByVal Connector As CalCR3.Connector, ByVal ParamArray Items() As CItem) As IConnectorResults
        Dim objItems As New CItems
        For Each objItem As CItem In Items
            objItems.AddExistingItem(objItem)
        Next
        ' No assertion is made here, so a rejected item shows up only in the returned results, for
        ' the caller to check.
        Return Connector.WriteItems(objItems)
    End Function

    ''' <summary>
    ''' Copies the results into a List so tests can use list asserts such as Assert.Single on them.
    ''' </summary>
    Friend Function Outcomes(ByVal Results As IConnectorResults) As List(Of IConnectorResult)
        Outcomes = New List(Of IConnectorResult)
        For Each objResult As IConnectorResult In Results
            Outcomes.Add(objResult)
        Next
    End Function

    Friend Function Read(ByVal Connector As CalCR3.Connector, ByVal Start As Date, ByVal Finish As Date) As CItems
        ' ReadItems fills objItems through its argument, and a return of 0 is required before it
        ' is handed back.
        Dim objItems As CItems = Nothing
        Dim strText As String = ""
        Assert.Equal(0, Connector.ReadItems(Start, Finish, objItems, strText))
        Return objItems
    End Function
End Module
