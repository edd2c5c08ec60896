Imports CalBase
Imports CalConnector
Imports CalConnector.ICalEnums
Imports Xunit

''' <summary>
''' Reading and writing the calendar through the Connector. The stand-in R/3 calendar lives as long
''' as the process, so each test keeps to a month of its own.
''' </summary>
Public Class CalendarTests

    ''' <summary>
    ''' Expected Description of a write that is refused because the item is read-only; the meeting
    ''' test checks it both before and after the organiser deletes the meeting.
    ''' </summary>
    Private Const READ_ONLY_TEXT As String = "The item is read-only in R/3 and was not changed."
    ''' <summary>
    ''' Expected Description of a refused write whose subject is empty; the single-blank subject at
    ''' 468 gets the same text.
    ''' </summary>
    Private Const NO_SUBJECT_TEXT As String = "An item without subject is not written to R/3."

    ''' <summary>
    ''' Round trip of one appointment: its fields come back from ReadItem by UID, with the logged-on
    ''' user as its Owner.
    ''' </summary>
    <Fact>
    Public Sub ReadItemGivesTheInsertedItem()
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objItem As CItem = NewItem("Dentist", #1/8/2030 9:00:00 AM#, #1/8/2030 10:00:00 AM#)
            objItem.Location = "Town"
            objItem.Description = "Bring the card"
            ' Results are indexed from 1 here, and a ResultNumber of 0 is the success the other
            ' tests also assert.
            Assert.Equal(0, Write(objConnector, objItem)(1).ResultNumber)

            Dim strText As String = ""
            Dim objRead As CItem = objConnector.ReadItem(objItem.UID, strText)

            ' The dates are compared as CStr of Date values, so StartDate and EndDate come back as
            ' strings in the current culture's format; Classification is never set in this test
            ' yet reads back as PUBLIC.
            Assert.Equal({"Dentist", "Town", "Bring the card", CStr(#1/8/2030 9:00:00 AM#), CStr(#1/8/2030 10:00:00 AM#), "PUBLIC"},
                         {objRead.Subject, objRead.Location, objRead.Description, objRead.StartDate, objRead.EndDate, objRead.Classification})
            Assert.Equal("SMITH", CStr(objRead.UserProperties("Owner").Value))
        End Using
    End Sub

    ''' <summary>
    ''' A dominant (NewItem's fourth argument True) and an ordinary appointment are written and read
    ''' back in one range.
    ''' </summary>
    <Fact>
    Public Sub ReadItemsGivesDominantsAppointmentsAndWholeBodies()
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objDominant As CItem = NewItem("Trip", #2/11/2030#, #2/13/2030#, True)
            Dim objAppointment As CItem = NewItem("Review", #2/12/2030 2:00:00 PM#, #2/12/2030 3:30:00 PM#)
            ' Sixty pieces "point n; ": nine of 9 characters for 1 to 9 and fifty-one of 10 for 10
            ' to 60, 591 characters in all.
            objAppointment.Description = String.Concat(Enumerable.Range(1, 60).Select(Function(intLine) "point " & intLine & "; "))
            Write(objConnector, objDominant, objAppointment)

            ' The range covers both items, so Count must be exactly 2 and both are reached by UID.
            Dim objItems As CItems = Read(objConnector, #2/11/2030#, #2/14/2030#)

            Assert.Equal(2, objItems.Count)
            Dim objRead As CItem = objItems(objDominant.UID)
            ' The dominant reads back with Transparency "0" and its whole-day dates, while the
            ' appointment at 373 has "1".
            Assert.Equal({"Trip", "0", CStr(#2/11/2030#), CStr(#2/13/2030#)}, {objRead.Subject, objRead.Transparency, objRead.StartDate, objRead.EndDate})
            Assert.True(objRead.UserProperties("AllDayEvent").Value)
            objRead = objItems(objAppointment.UID)
            Assert.True(Len(objAppointment.Description) > 510)
            ' The long description must come back whole, not cut, which the length check at 371
            ' makes meaningful.
            Assert.Equal(objAppointment.Description, objRead.Description)
            Assert.Equal({"1", CStr(#2/12/2030 3:30:00 PM#)}, {objRead.Transparency, objRead.EndDate})
        End Using
    End Sub

    ''' <summary>
    ''' ReadHolidays returns 0 and fills objItems through its ByRef argument; each item's Categories
    ''' names why the day is off.
    ''' </summary>
    <Fact>
    Public Sub ReadHolidaysGivesFreeDaysAndHolidays()
        Using objConnector As CalCR3.Connector = LogOn(JONES)
            Dim objItems As CItems = Nothing
            Dim strText As String = ""
            ' Friday 25 December 2026 is a holiday, the weekend after it free, Boxing Day both.
            Assert.Equal(0, objConnector.ReadHolidays(#12/24/2026#, #12/27/2026#, objItems, strText))

            Assert.Equal({"Christmas Day|Holiday", "Boxing Day|Free day; Holiday", "Free day|Free day"},
                         objItems.Cast(Of CItem).Select(Function(objItem) objItem.Subject & "|" & objItem.UserProperties("Categories").Value))
            Assert.Equal(CStr(#12/25/2026#), objItems.Cast(Of CItem).First().StartDate)
            ' Every holiday item carries ReadOnly as "True".
            Assert.All(objItems.Cast(Of CItem), Sub(objItem) Assert.Equal("True", CStr(objItem.UserProperties("ReadOnly").Value)))
        End Using
    End Sub

    <Fact>
    Public Sub WriteItemsInsertsUpdatesAndDeletes()
        ' Insert, update and delete go through one Write call after the first two items are
        ' stored.
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objKept As CItem = NewItem("Call", #3/4/2030 8:00:00 AM#, #3/4/2030 8:30:00 AM#)
            Dim objDropped As CItem = NewItem("Lunch", #3/4/2030 12:00:00 PM#, #3/4/2030 1:00:00 PM#)
            Write(objConnector, objKept, objDropped)
            ' The changes are made on the copies read back, and SyncAction tells Write what to do
            ' with each.
            Dim objRead As CItems = Read(objConnector, #3/1/2030#, #3/31/2030#)
            Dim objNew As CItem = NewItem("Walk", #3/5/2030 5:00:00 PM#, #3/5/2030 6:00:00 PM#)
            objRead(objKept.UID).Subject = "Call back"
            objRead(objKept.UID).SyncAction = CItem.CItemActionsStatus.Modified
            objRead(objDropped.UID).SyncAction = CItem.CItemActionsStatus.Deleted

            ' Results follow the order of the items passed: new, modified, deleted.
            Dim objResults As IConnectorResults = Write(objConnector, objNew, objRead(objKept.UID), objRead(objDropped.UID))

            Assert.Equal(3, objResults.Count)
            Assert.Equal({CItemActions.Insert, CItemActions.Update, CItemActions.Delete},
                         Outcomes(objResults).Select(Function(objResult) objResult.Action))
            Assert.All(Outcomes(objResults), Sub(objResult) Assert.Equal(0, objResult.ResultNumber))
            ' Results can also be looked up by UID, and an inserted item's result holds the very
            ' object passed in.
            Assert.Same(objNew, objResults(objNew.UID).ResultCItem)
            ' Lunch is gone and Call's new subject is stored.
            Assert.Equal({"Call back", "Walk"}, Read(objConnector, #3/1/2030#, #3/31/2030#).Cast(Of CItem).Select(Function(objItem) objItem.Subject))
        End Using
    End Sub

    ''' <summary>
    ''' The second dominant overlaps the first by a day; both writes still succeed.
    ''' </summary>
    <Fact>
    Public Sub DominantOverlappingAnotherIsWrittenAsAllDayAppointment()
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objFirst As CItem = NewItem("Away", #4/8/2030#, #4/10/2030#, True)
            Dim objSecond As CItem = NewItem("Course", #4/9/2030#, #4/10/2030#, True)

            Assert.All(Outcomes(Write(objConnector, objFirst, objSecond)), Sub(objResult) Assert.Equal(0, objResult.ResultNumber))

            Dim objRead As CItem = Read(objConnector, #4/8/2030#, #4/10/2030#)(objSecond.UID)
            ' The second reads back with Transparency "1", like an ordinary appointment, its dates
            ' unchanged and still AllDayEvent.
            Assert.Equal({"1", CStr(#4/9/2030#), CStr(#4/10/2030#)}, {objRead.Transparency, objRead.StartDate, objRead.EndDate})
            Assert.True(objRead.UserProperties("AllDayEvent").Value)
        End Using
    End Sub

    ''' <summary>
    ''' A meeting written by SMITH with JONES as attendee shows up for JONES but cannot be changed
    ''' by him.
    ''' </summary>
    <Fact>
    Public Sub MeetingIsReadOnlyForItsParticipant()
        Dim objMeeting As CItem = NewItem("Planning", #5/6/2030 2:00:00 PM#, #5/6/2030 3:00:00 PM#)
        objMeeting.Attendees.Add("JONES").CUType = "CAL100USER"
        objMeeting.Description = "Agenda"
        ' Declared outside the Using blocks so the same stale copy can be written again after the
        ' organiser deletes the meeting.
        Dim objCopy As CItem
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Assert.Equal(0, Write(objConnector, objMeeting)(1).ResultNumber)
        End Using

        Using objConnector As CalCR3.Connector = LogOn(JONES)
            ' JONES's month holds only the meeting, so Assert.Single finds it.
            objCopy = Assert.Single(Read(objConnector, #5/1/2030#, #5/31/2030#).Cast(Of CItem))
            Assert.Equal({"Planning", "Agenda", "SMITH", "True"},
                         {objCopy.Subject, objCopy.Description, CStr(objCopy.UserProperties("Owner").Value), CStr(objCopy.UserProperties("ReadOnly").Value)})
            ' The attendees read back start with the organiser, then the invited user.
            Assert.Equal({"SMITH", "JONES"}, objCopy.Attendees.Cast(Of Attendee).Select(Function(objAttendee) objAttendee.Address))
            objCopy.Subject = "Not planning"
            objCopy.SyncAction = CItem.CItemActionsStatus.Modified

            Dim objResult As IConnectorResult = Write(objConnector, objCopy)(1)

            ' The refusal also puts the item's Subject back to "Planning", so the client's copy
            ' matches R/3 again.
            Assert.Equal({"-2147219990", READ_ONLY_TEXT, "Planning"}, {CStr(objResult.ResultNumber), objResult.Description, objCopy.Subject})
        End Using

        ' Once the organiser has deleted the meeting, the participant's stale copy is still refused.
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objOwn As CItem = Assert.Single(Read(objConnector, #5/1/2030#, #5/31/2030#).Cast(Of CItem))
            objOwn.SyncAction = CItem.CItemActionsStatus.Deleted
            Assert.Equal(0, Write(objConnector, objOwn)(1).ResultNumber)
        End Using
        Using objConnector As CalCR3.Connector = LogOn(JONES)
            ' Marked modified again so the second write is attempted on the stale copy.
            objCopy.SyncAction = CItem.CItemActionsStatus.Modified
            Dim objResult As IConnectorResult = Write(objConnector, objCopy)(1)
            Assert.Equal({"-2147219990", READ_ONLY_TEXT}, {CStr(objResult.ResultNumber), objResult.Description})
        End Using
    End Sub

    ''' <summary>
    ''' A subject of only a blank is refused on insert, and an emptied subject is refused on update.
    ''' </summary>
    <Fact>
    Public Sub ItemWithoutSubjectIsNotWritten()
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objResult As IConnectorResult = Write(objConnector, NewItem(" ", #6/3/2030 9:00:00 AM#, #6/3/2030 10:00:00 AM#))(1)
            Assert.Equal({"-2147219990", NO_SUBJECT_TEXT}, {CStr(objResult.ResultNumber), objResult.Description})

            Dim objItem As CItem = NewItem("Gym", #6/4/2030 9:00:00 AM#, #6/4/2030 10:00:00 AM#)
            Write(objConnector, objItem)
            Dim objRead As CItem = Read(objConnector, #6/1/2030#, #6/30/2030#)(objItem.UID)
            objRead.Subject = ""
            objRead.SyncAction = CItem.CItemActionsStatus.Modified
            objResult = Write(objConnector, objRead)(1)
            ' As with read-only items, the refused update puts the old subject back on the item.
            Assert.Equal({"-2147219990", NO_SUBJECT_TEXT, "Gym"}, {CStr(objResult.ResultNumber), objResult.Description, objRead.Subject})
            ' R/3 still holds exactly one item in June, unchanged.
            Assert.Equal("Gym", Assert.Single(Read(objConnector, #6/1/2030#, #6/30/2030#).Cast(Of CItem)).Subject)
        End Using
    End Sub

    ''' <summary>
    ''' A finish before the start is no error: the call returns 0 but sets the ByRef collection to
    ''' Nothing.
    ''' </summary>
    <Fact>
    Public Sub ReadItemsWithFinishBeforeStartGivesNoCollection()
        Using objConnector As CalCR3.Connector = LogOn(SMITH)
            Dim objItems As New CItems
            Dim strText As String = ""
            ' The end date is passed before the start date here.
            Assert.Equal(0, objConnector.ReadItems(#2/14/2030#, #2/11/2030#, objItems, strText))
            Assert.Null(objItems)
        End Using
    End Sub

End Class
