' The host's part, kept short: store the password, log the connector on, write three items, read
' the month's appointments and holidays, change one item and delete another, and log off.
' Arguments: a logon string, then the stored password.

Imports CalBase
Imports CalConnector

''' <summary>
''' Drives the connector end to end against whatever system the logon string names, printing each
''' step's outcome to the console. The password goes into DataClient before Logon, and every later
''' call depends on the logon returning 0. The second write picks its items out of objRead by the
''' UIDs of the items written first, so it must follow both the first write and ReadItems. NewItem
''' builds each new item, and PrintResults and PrintItems only format what the connector hands back.
''' </summary>
Module Program
    Sub Main(ByVal Args() As String)
        Dim strLogon As String = If(Args.Length > 0, Args(0), "System=CAL;Client=100;User=SMITH;Language=E")
        DataClient.Password = If(Args.Length > 1, Args(1), "init1234")
        Dim strUser As String = ""
        Dim strText As String = ""

        Using objConnector As New CalCR3.Connector
            ' Logon fills strUser and strText by reference and may rewrite strLogon, which is why
            ' all three are printed after it.
            Dim intResult As Integer = objConnector.Logon(strUser, strLogon, strText)
            Console.WriteLine("Logon: " & intResult & " " & strText)
            Console.WriteLine("Logon string: " & strLogon)
            Console.WriteLine("User: " & strUser)
            ' Any nonzero result stops here; leaving the Using block still disposes the connector.
            If intResult <> 0 Then Return

            Dim dtmMonth As New Date(Today.Year, Today.Month, 1)
            Dim objItems As New CItems
            ' Dates count from the first of the month, so AddDays(2) is the 3rd and this item runs
            ' from 10:00 to 11:00 on the 3rd.
            Dim objReview As CItem = NewItem("Project review", dtmMonth.AddDays(2).AddHours(10), dtmMonth.AddDays(2).AddHours(11), False)
            ' 336 characters: twelve copies of a 28-character sentence.
            objReview.Description = String.Concat(Enumerable.Repeat("Minutes of the last review. ", 12))
            ' An all-day item runs from midnight to midnight, here from the 4th to the 5th.
            Dim objTraining As CItem = NewItem("Training", dtmMonth.AddDays(3), dtmMonth.AddDays(4), True)
            Dim objMeeting As CItem = NewItem("Planning", dtmMonth.AddDays(4).AddHours(14), dtmMonth.AddDays(4).AddHours(15), False)
            ' Add returns the new attendee, so its CUType is set in the same statement.
            objMeeting.Attendees.Add("JONES").CUType = "CAL100USER"
            objItems.AddExistingItem(objReview)
            objItems.AddExistingItem(objTraining)
            objItems.AddExistingItem(objMeeting)
            PrintResults("Written", objConnector.WriteItems(objItems))

            Dim objRead As CItems = Nothing
            objConnector.ReadItems(dtmMonth, dtmMonth.AddMonths(1), objRead, strText)
            PrintItems("Appointments of the month", objRead)
            Dim objHolidays As CItems = Nothing
            ' The holiday range ends on the month's last day, for example 1 to 31 March, while the
            ' ReadItems range above ends on the 1st of the next month.
            objConnector.ReadHolidays(dtmMonth, dtmMonth.AddMonths(1).AddDays(-1), objHolidays, strText)
            PrintItems("Holidays and free days of the month", objHolidays)

            Dim objChanges As New CItems
            ' NewItem sets no UID, so these lookups find the items only through UIDs that the
            ' first write gave them.
            objChanges.AddExistingItem(objRead(objReview.UID))
            objRead(objReview.UID).Subject = "Project review, moved"
            objRead(objReview.UID).SyncAction = CItem.CItemActionsStatus.Modified
            objChanges.AddExistingItem(objRead(objTraining.UID))
            objRead(objTraining.UID).SyncAction = CItem.CItemActionsStatus.Deleted
            PrintResults("Changed and deleted", objConnector.WriteItems(objChanges))
        End Using
    End Sub

    Private Function NewItem(ByVal Subject As String, ByVal Start As Date, ByVal Finish As Date, ByVal AllDay As Boolean) As CItem
        ' Transparency is "0" for an all-day item and "1" otherwise; the AllDayEvent user property
        ' below records the same flag.
        Dim objItem As New CItem With {.Subject = Subject, .StartDate = CStr(Start), .EndDate = CStr(Finish),
            .Classification = "PUBLIC", .Transparency = If(AllDay, "0", "1"), .Description = ""}
        objItem.UserProperties.Add("AllDayEvent").Value = AllDay
        Return objItem
    End Function

    Private Sub PrintResults(ByVal Title As String, ByVal Results As IConnectorResults)
        Console.WriteLine(Title & ":")
        For Each objResult As IConnectorResult In Results
            Console.WriteLine("  " & objResult.Action.ToString() & " '" & objResult.ResultCItem.Subject & "': " &
                objResult.ResultNumber & " " & objResult.Description & " (UID " & objResult.ResultCItem.UID & ")")
        Next
    End Sub

    Private Sub PrintItems(ByVal Title As String, ByVal Items As CItems)
        Console.WriteLine(Title & ":")
        For Each objItem As CItem In Items
            Console.WriteLine("  " & objItem.StartDate & " - " & objItem.EndDate & "  " & objItem.Subject & "  (all day: " &
                objItem.UserProperties("AllDayEvent").Value & ", " & Len(objItem.Description) & " characters of text, " &
                objItem.Attendees.Count & " participants)")
        Next
    End Sub
End Module
