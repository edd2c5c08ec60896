' Stand-in for the SAP R/3 system behind SAP's controls: one small in-memory system per process,
' with its master data (system, client, users, appointment types, calendars, message texts) and the
' functions that R3Tools calls. It does the work of each function from what the caller sends.

Imports SAPFunctionsOCX
Imports SAPLogonCtrl

Namespace SAPFunctionsOCX

    ''' <summary>
    ''' All state lives in shared fields of this one process and is gone when the process ends, so
    ''' every connection in the process sees the same entries; an R/3 system keeps its calendar in
    ''' its database across sessions.
    ''' </summary>
    Public NotInheritable Class R3System

        Private Const SYSTEM_ID As String = "CAL"
        Private Const CLIENT As String = "100"
        Private Const MESSAGE_CLASS As String = "SC"
        ''' <summary>
        ''' The DOMINANT value of an entry that DOMINANT_APPT_CREATE makes: busy.
        ''' </summary>
        Private Const DOMINANT_BUSY As String = "2"

        ''' <summary>
        ''' The users of the client: password, holiday calendar, factory calendar.
        ''' </summary>
        Private Shared ReadOnly Users As New Dictionary(Of String, String()) From {
            {"SMITH", {"init1234", "01", "01"}},
            {"JONES", {"init5678", "01", "01"}}}

        ''' <summary>
        ''' Appointment types: text, and the NO_* flags that its entries get.
        ''' </summary>
        Private Shared ReadOnly Types As New Dictionary(Of String, String()) From {
            {"MEETING", {"Meeting", ""}},
            {"TRAVEL", {"Business trip", ""}},
            {"CONTACT", {"Customer contact", "NO_CREATEE NO_CHANGEE NO_DELETEE"}}}
        Private Const NO_FLAGS As String = "NO_CREATEE NO_CREATEI NO_CHANGEE NO_CHANGEI NO_DELETEE NO_DELETEI"

        ''' <summary>
        ''' The holidays of each holiday calendar, by calendar and MMdd, every year.
        ''' </summary>
        Private Shared ReadOnly Holidays As New Dictionary(Of String, String) From {
            {"010101", "New Year's Day"},
            {"010501", "Labour Day"},
            {"011225", "Christmas Day"},
            {"011226", "Boxing Day"}}

        ''' <summary>
        ''' The free weekdays of each factory calendar, as digits: 0 for Sunday to 6 for Saturday.
        ''' </summary>
        Private Shared ReadOnly FreeDays As New Dictionary(Of String, String) From {{"01", "06"}}

        Private Shared ReadOnly Messages As New Dictionary(Of Integer, String) From {
            {28, "Appointment &1 of &2 does not exist"},
            {47, "User &1 does not exist in client &2"},
            {56, "Dominant appointment overlaps another dominant appointment of &1"}}

        ''' <summary>
        ''' Field layouts: "FIELD:TYPE", blank-separated; see RfcStructure for the types.
        ''' </summary>
        Private Shared ReadOnly Layouts As New Dictionary(Of String, String) From {
            {"RFCSI", "RFCTZONE:I RFCDAYST:C1"},
            {"CAPABILITY", "CAPABILITY:C30"},
            {"MESSAGE", "MSG_ID:C20 MSG_TYPE:C1 MSG_NUMBER:N3 MSG_VAR1:C50 MSG_VAR2:C50 MSG_VAR3:C50 MSG_VAR4:C50 FIELDNAME:C30 TABLEINDEX:I"},
            {"TYPE", "APPT_TYPE:C12 TXT_LONG:C40"},
            {"OWNER_ATTRIBUTES", "HOLIDAYCAL:C2 FACTORYCAL:C2"},
            {"HOLIDAY", "DATE:D HOLIDAY:C1 FREEDAY:C1 HOLIDAY_ID:C2 TXT_LONG:C40"},
            {"OWNER", "OWNER:C12 DISTR_INDI:C1"},
            {"APPOINTMENT", "APPT_ID:C32 GENAPPT_ID:C32 TXT_PUB_ID:C32 OWNER:C12 ENTRY_BY:C12 DATE_FROM:D TIME_FROM:T " &
                "DATE_TO:D TIME_TO:T CLASS_ID:C1 DOMINANT:C1 ROOM:C12 TXT_SHORT:C120 CUST_NO:C10 APPT_TYPE:C12 " &
                "EXIT_INFO:C60 ENTRY_DAT:D ENTRY_TIM:T CHANGE_DAT:D CHANGE_TIM:T MAINT_ID:C1 NO_CREATEE:C1 " &
                "NO_CREATEI:C1 NO_CHANGEE:C1 NO_CHANGEI:C1 NO_DELETEE:C1 NO_DELETEI:C1"},
            {"LINE", "LINE:C255"},
            {"PK", "OWNER:C12 ID:C32 PK_START:I PK_LINES:I PK_LENGTH:I"},
            {"PARTICIPANT", "PARTICIPAN:C12 DISTR_INDI:C1"}}

        ''' <summary>
        ''' The exports that create and modify take, and the field of the entry that each one sets.
        ''' </summary>
        Private Const ENTRY As String = "DATE_FROM:D DATE_TO:D TIME_FROM:T TIME_TO:T TYPE:C12 DESCRIPTION:C120 ROOM:C12 VISIBILITY:C1 TYPE_SPECIFIC_DATA:C60"
        Private Shared ReadOnly EntryFields As New Dictionary(Of String, String) From {
            {"DATE_FROM", "DATE_FROM"}, {"DATE_TO", "DATE_TO"}, {"TIME_FROM", "TIME_FROM"}, {"TIME_TO", "TIME_TO"},
            {"TYPE", "APPT_TYPE"}, {"DESCRIPTION", "TXT_SHORT"}, {"ROOM", "ROOM"}, {"VISIBILITY", "CLASS_ID"},
            {"TYPE_SPECIFIC_DATA", "EXIT_INFO"}}

        ''' <summary>
        ''' Each function's exports, imports and tables: "NAME:TYPE" for a scalar and
        ''' "NAME=LAYOUT" for a structure or a table.
        ''' </summary>
        Private Shared ReadOnly Functions As New Dictionary(Of String, String()) From {
            {"RFC_SYSTEM_INFO", {"", "RFCSI_EXPORT=RFCSI", ""}},
            {"SC_INTERFACE_VERSION_GET", {"", "", "CAPABILITY_LIST=CAPABILITY"}},
            {"SCHEDULE_CONNECTION_CHECK", {"", "", ""}},
            {"SCHEDULE_ERROR_TEXT_GET", {"ERROR_MESSAGE=MESSAGE LANGUAGE:C1", "ERROR_SHORT_TEXT:C120", ""}},
            {"APPOINTMENT_TYPE_AND_EXIT_GET", {"LANGUAGE:C1", "", "APPOINTMENT_TYPES=TYPE"}},
            {"SCHEDULE_OWNER_ATTRIBUTES_GET", {"OWNER:C12", "OWNER_ATTRIBUTES=OWNER_ATTRIBUTES", ""}},
            {"HOLIDAY_GET", {"DATE_FROM:D DATE_TO:D HOLIDAY_CALENDAR:C2 FACTORY_CALENDAR:C2", "", "HOLIDAYS=HOLIDAY"}},
            {"DAY_COVERING_GET", {"DATE_FROM:D DATE_TO:D", "",
                "OWNER_OR_DISTR_LIST=OWNER DOMINANTS=APPOINTMENT APPOINTMENTS=APPOINTMENT BODY_LIST=LINE BODY_PKLIST=PK"}},
            {"DAY_COVERING_GET_WITH_KEY", {"OWNER:C12 ID:C32", "DAY_COVERING=APPOINTMENT BODY_PK=PK", "BODY=LINE"}},
            {"APPOINTMENT_GRP_PARTICIPAN_GET", {"GENAPPT_ID:C32", "", "PARTICIPANT=PARTICIPANT"}},
            {"APPT_CREATE", {ENTRY, "ERROR_MESSAGE=MESSAGE", "APPOINTMENT_BODY=LINE PARTICIPANT_LIST=PARTICIPANT APPOINTMENT=APPOINTMENT"}},
            {"DOMINANT_APPT_CREATE", {ENTRY, "ERROR_MESSAGE=MESSAGE", "APPOINTMENT_BODY=LINE PARTICIPANT_LIST=PARTICIPANT APPOINTMENT=APPOINTMENT"}},
            {"APPT_MODIFY", {"OWNER:C12 ID:C32 DOMINANT_TYPE:C1 " & ENTRY, "ERROR_MESSAGE=MESSAGE",
                "DAY_COVERING_BODY=LINE PARTICIPANT_LIST=PARTICIPANT APPOINTMENT_MODIFY=APPOINTMENT APPOINTMENT_CREATE=APPOINTMENT"}},
            {"DOMINANT_APPT_MODIFY", {"OWNER:C12 ID:C32 DOMINANT_TYPE:C1 " & ENTRY, "ERROR_MESSAGE=MESSAGE",
                "DAY_COVERING_BODY=LINE PARTICIPANT_LIST=PARTICIPANT APPOINTMENT_MODIFY=APPOINTMENT APPOINTMENT_CREATE=APPOINTMENT"}},
            {"APPT_DELETE", {"OWNER:C12 ID:C32", "ERROR_MESSAGE=MESSAGE", "APPOINTMENT=APPOINTMENT"}},
            {"DOMINANT_APPT_DELETE", {"OWNER:C12 ID:C32", "ERROR_MESSAGE=MESSAGE", "APPOINTMENT=APPOINTMENT"}}}

        ''' <summary>
        ''' The calendar: every owner's entries, meeting copies among them, and the bodies by TXT_PUB_ID.
        ''' </summary>
        Private Shared ReadOnly Entries As New List(Of RfcStructure)
        Private Shared ReadOnly Bodies As New Dictionary(Of String, String())

        Private Shared ReadOnly Sessions As New List(Of Connection)

        Public Shared ReadOnly Property OpenSessions() As Integer
            Get
                Return Sessions.Count
            End Get
        End Property

        Friend Shared Function Knows(ByVal Name As String) As Boolean
            Return Functions.ContainsKey(Name)
        End Function

        Friend Shared Function Signature(ByVal Name As String) As String()
            Return Functions(Name)
        End Function

        Friend Shared Function Layout(ByVal Name As String) As Dictionary(Of String, String)
            Return Layouts(Name).Split(" "c).ToDictionary(Function(strField) strField.Split(":"c)(0), Function(strField) strField.Split(":"c)(1))
        End Function

        Friend Shared Function Logon(ByVal Session As Connection) As CRfcConnectionStatus
            If Len(Trim(Session.System)) = 0 Or Len(Trim(Session.Client)) = 0 Or Len(Trim(Session.User)) = 0 Then
                Return CRfcConnectionStatus.tloRfcConnectParameterMissing
            End If
            ' User names must match the upper-case keys exactly here, so a logon as smith fails;
            ' R/3 accepts a user name in any case.
            If Session.System <> SYSTEM_ID Or Session.Client <> CLIENT OrElse Not Users.ContainsKey(Session.User) _
                OrElse Users(Session.User)(0) <> Session.Password Then
                Session.LastErrorText = "Name or password is incorrect"
                Return CRfcConnectionStatus.tloRfcConnectFailed
            End If
            SyncLock Sessions
                Sessions.Add(Session)
            End SyncLock
            Return CRfcConnectionStatus.tloRfcConnected
        End Function

        Friend Shared Sub Logoff(ByVal Session As Connection)
            SyncLock Sessions
                Sessions.Remove(Session)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Runs Fn for the session; raises an RfcException for an R/3 exception.
        ''' </summary>
        Friend Shared Sub Execute(ByVal Fn As SAPFunction, ByVal Session As Connection)
            If Session.IsConnected() <> CRfcConnectionStatus.tloRfcConnected Then Throw New RfcException("SYSTEM_FAILURE")
            SyncLock Sessions
                For intImport As Integer = 1 To Fn.Imports.Count
                    Fn.Imports(intImport).Clear()
                Next
                Select Case Fn.Name
                    Case "RFC_SYSTEM_INFO"
                        Dim objInfo As RfcStructure = Fn.Imports("RFCSI_EXPORT")
                        ' The offset and daylight flag come from the machine this process runs on;
                        ' a real R/3 system reports its own server's time zone, which may differ.
                        objInfo("RFCTZONE") = TimeZoneInfo.Local.BaseUtcOffset.TotalSeconds
                        objInfo("RFCDAYST") = If(TimeZoneInfo.Local.IsDaylightSavingTime(Now), "X", "")
                    Case "SC_INTERFACE_VERSION_GET"
                        Dim objRows As Rows = Output(Fn, "CAPABILITY_LIST")
                        objRows.Add()("CAPABILITY") = "SC_READONLY_FOR_EXTERNAL"
                        objRows.Add()("CAPABILITY") = "SC_BODY"
                    Case "SCHEDULE_ERROR_TEXT_GET"
                        Dim objMessage As RfcStructure = Fn.Exports("ERROR_MESSAGE")
                        Dim strText As String = Nothing
                        If Not Messages.TryGetValue(CInt(objMessage("MSG_NUMBER")), strText) Then Throw New RfcException("NOT_FOUND")
                        For intVar As Integer = 1 To 4
                            strText = strText.Replace("&" & intVar, Trim(objMessage("MSG_VAR" & intVar)))
                        Next
                        Fn.Imports("ERROR_SHORT_TEXT") = strText
                    Case "APPOINTMENT_TYPE_AND_EXIT_GET"
                        Dim objRows As Rows = Output(Fn, "APPOINTMENT_TYPES")
                        For Each objType As KeyValuePair(Of String, String()) In Types
                            Dim objRow As RfcStructure = objRows.Add()
                            objRow("APPT_TYPE") = objType.Key
                            objRow("TXT_LONG") = objType.Value(0)
                        Next
                    Case "SCHEDULE_OWNER_ATTRIBUTES_GET"
                        Dim strUser() As String = Nothing
                        If Not Users.TryGetValue(Fn.Exports("OWNER"), strUser) Then Throw New RfcException("OWNER_NOT_FOUND")
                        Fn.Imports("OWNER_ATTRIBUTES")("HOLIDAYCAL") = strUser(1)
                        Fn.Imports("OWNER_ATTRIBUTES")("FACTORYCAL") = strUser(2)
                    Case "HOLIDAY_GET"
                        Dim objRows As Rows = Output(Fn, "HOLIDAYS")
                        Dim strFree As String = Nothing
                        FreeDays.TryGetValue(Fn.Exports("FACTORY_CALENDAR"), strFree)
                        For intDay As Integer = 0 To DateDiff(DateInterval.Day, Fn.Exports("DATE_FROM"), Fn.Exports("DATE_TO"))
                            Dim dtmDay As Date = CDate(Fn.Exports("DATE_FROM")).AddDays(intDay)
                            Dim strName As String = Nothing
                            ' Holidays recur on the same MMdd every year here, so a holiday whose
                            ' date moves from year to year, as in a real holiday calendar, never
                            ' appears.
                            Dim blnHoliday As Boolean = Holidays.TryGetValue(Fn.Exports("HOLIDAY_CALENDAR") & dtmDay.ToString("MMdd"), strName)
                            Dim blnFree As Boolean = InStr(strFree, CStr(CInt(dtmDay.DayOfWeek))) > 0
                            If blnHoliday Or blnFree Then
                                Dim objRow As RfcStructure = objRows.Add()
                                objRow("DATE") = dtmDay
                                objRow("HOLIDAY") = If(blnHoliday, "X", "")
                                objRow("FREEDAY") = If(blnFree, "X", "")
                                objRow("TXT_LONG") = strName
                            End If
                        Next
                    Case "DAY_COVERING_GET"
                        Dim objDominants As Rows = Output(Fn, "DOMINANTS")
                        Dim objAppointments As Rows = Output(Fn, "APPOINTMENTS")
                        Dim objLines As Rows = Output(Fn, "BODY_LIST")
                        Dim objPKs As Rows = Output(Fn, "BODY_PKLIST")
                        For Each objOwner As RfcStructure In Fn.Tables("OWNER_OR_DISTR_LIST").Rows
                            For Each objEntry As RfcStructure In Entries.Where(Function(objItem) objItem("OWNER") = objOwner("OWNER") _
                                    AndAlso objItem("DATE_FROM") <= Fn.Exports("DATE_TO") AndAlso objItem("DATE_TO") >= Fn.Exports("DATE_FROM"))
                                objEntry.CopyTo(If(Len(objEntry("DOMINANT")) > 0, objDominants, objAppointments).Add())
                                AddBody(objEntry, objLines, objPKs)
                            Next
                        Next
                    Case "DAY_COVERING_GET_WITH_KEY"
                        Dim objEntry As RfcStructure = Find(Fn)
                        If objEntry Is Nothing Then Throw New RfcException("NOT_FOUND")
                        objEntry.CopyTo(Fn.Imports("DAY_COVERING"))
                        AddBody(objEntry, Output(Fn, "BODY"), Fn.Imports("BODY_PK"))
                    Case "APPOINTMENT_GRP_PARTICIPAN_GET"
                        Dim objRows As Rows = Output(Fn, "PARTICIPANT")
                        For Each objCopy As RfcStructure In Entries.Where(Function(objItem) Len(objItem("GENAPPT_ID")) > 0 _
                                AndAlso objItem("GENAPPT_ID") = Fn.Exports("GENAPPT_ID"))
                            objRows.Add()("PARTICIPAN") = objCopy("OWNER")
                        Next
                    Case "APPT_CREATE", "DOMINANT_APPT_CREATE"
                        Dim objWanted As List(Of String) = Participants(Fn, "")
                        If Not UsersKnown(Fn, objWanted) Then Exit Select
                        Dim strOwner As String = objWanted(0)
                        If Fn.Name.StartsWith("DOMINANT") AndAlso Entries.Exists(Function(objItem) objItem("OWNER") = strOwner _
                                AndAlso Len(objItem("DOMINANT")) > 0 AndAlso objItem("DATE_FROM") <= Fn.Exports("DATE_TO") _
                                AndAlso objItem("DATE_TO") >= Fn.Exports("DATE_FROM")) Then
                            Fail(Fn, 56, strOwner)
                            Exit Select
                        End If
                        Dim objEntry As New RfcStructure(Layout("APPOINTMENT"))
                        objEntry("APPT_ID") = NewID()
                        objEntry("OWNER") = strOwner
                        objEntry("ENTRY_BY") = strOwner
                        objEntry("ENTRY_DAT") = Now
                        objEntry("ENTRY_TIM") = Now
                        objEntry("MAINT_ID") = "2"
                        Apply(Fn, objEntry, DOMINANT_BUSY)
                        Entries.Add(objEntry)
                        Dim objCreated As List(Of RfcStructure) = Invite(objEntry, objWanted)
                        SetBody(objEntry, Lines(Fn, "APPOINTMENT_BODY"))
                        Dim objRows As Rows = Output(Fn, "APPOINTMENT")
                        For Each objCopy As RfcStructure In Copies(objEntry)
                            objCopy.CopyTo(objRows.Add())
                        Next
                    Case "APPT_MODIFY", "DOMINANT_APPT_MODIFY"
                        Dim objTarget As RfcStructure = Find(Fn)
                        If objTarget Is Nothing Then Exit Select
                        Dim objWanted As List(Of String) = Nothing
                        If Fn.Tables("PARTICIPANT_LIST").Rows.Count > 0 Then
                            objWanted = Participants(Fn, objTarget("ENTRY_BY"))
                            If Not UsersKnown(Fn, objWanted) Then Exit Select
                        End If
                        Dim objChanged As List(Of RfcStructure) = If(Fn.Exports("ID") = objTarget("GENAPPT_ID"), Copies(objTarget), New List(Of RfcStructure) From {objTarget})
                        For Each objCopy As RfcStructure In objChanged
                            Apply(Fn, objCopy, Fn.Exports("DOMINANT_TYPE"))
                            objCopy("CHANGE_DAT") = Now
                            objCopy("CHANGE_TIM") = Now
                        Next
                        Dim objCreated As New List(Of RfcStructure)
                        If objWanted IsNot Nothing Then objCreated = Invite(objTarget, objWanted)
                        SetBody(objTarget, Lines(Fn, "DAY_COVERING_BODY"))
                        Dim objRows As Rows = Output(Fn, "APPOINTMENT_MODIFY")
                        For Each objCopy As RfcStructure In objChanged.Where(Function(objItem) Entries.Contains(objItem))
                            objCopy.CopyTo(objRows.Add())
                        Next
                        objRows = Output(Fn, "APPOINTMENT_CREATE")
                        For Each objCopy As RfcStructure In objCreated
                            objCopy.CopyTo(objRows.Add())
                        Next
                    Case "APPT_DELETE", "DOMINANT_APPT_DELETE"
                        Dim objTarget As RfcStructure = Find(Fn)
                        If objTarget Is Nothing Then Exit Select
                        Dim objRows As Rows = Output(Fn, "APPOINTMENT")
                        For Each objCopy As RfcStructure In If(Fn.Exports("ID") = objTarget("GENAPPT_ID"), Copies(objTarget), New List(Of RfcStructure) From {objTarget})
                            Entries.Remove(objCopy)
                            objCopy.CopyTo(objRows.Add())
                        Next
                        If Not Entries.Exists(Function(objItem) objItem("TXT_PUB_ID") = objTarget("TXT_PUB_ID")) Then Bodies.Remove(objTarget("TXT_PUB_ID"))
                End Select
            End SyncLock
        End Sub

        Private Shared Function NewID() As String
            Return Guid.NewGuid().ToString("N").ToUpper()
        End Function

        ''' <summary>
        ''' The entry of the exported OWNER with the exported ID as its APPT_ID, or the owner's copy of
        ''' the meeting with that GENAPPT_ID. When there is none, Nothing, and message 28 for a function
        ''' that gives error messages.
        ''' </summary>
        Private Shared Function Find(ByVal Fn As SAPFunction) As RfcStructure
            Dim strOwner As String = Fn.Exports("OWNER")
            Dim strID As String = Fn.Exports("ID")
            Find = Entries.Find(Function(objItem) objItem("OWNER") = strOwner AndAlso Len(strID) > 0 _
                AndAlso (objItem("APPT_ID") = strID Or objItem("GENAPPT_ID") = strID))
            If Find Is Nothing And Fn.Name.Contains("APPT_") Then Fail(Fn, 28, strID, strOwner)
        End Function

        ''' <summary>
        ''' The entry with the other copies of its meeting, the entry first.
        ''' </summary>
        Private Shared Function Copies(ByVal Entry As RfcStructure) As List(Of RfcStructure)
            Return Entries.Where(Function(objItem) objItem Is Entry OrElse (Len(Entry("GENAPPT_ID")) > 0 _
                AndAlso objItem("GENAPPT_ID") = Entry("GENAPPT_ID"))).OrderBy(Function(objItem) objItem IsNot Entry).ToList()
        End Function

        ''' <summary>
        ''' Sets the fields of the entry from the exports that were given, the times always. The dominant
        ''' functions set DOMINANT to DominantType, and a dominant entry covers whole days, from 00:00
        ''' to 23:59; the others clear DOMINANT.
        ''' </summary>
        Private Shared Sub Apply(ByVal Fn As SAPFunction, ByVal Entry As RfcStructure, ByVal DominantType As String)
            For Each objField As KeyValuePair(Of String, String) In EntryFields
                Dim objValue As Object = Fn.Exports(objField.Key)
                If objField.Key.StartsWith("TIME") OrElse Not (objValue.Equals("") OrElse objValue.Equals(New Date)) Then
                    Entry(objField.Value) = objValue
                End If
            Next
            Entry("DOMINANT") = If(Fn.Name.StartsWith("DOMINANT"), DominantType, "")
            If Len(Entry("DOMINANT")) > 0 Then
                Entry("TIME_FROM") = "000000"
                Entry("TIME_TO") = "235900"
            End If
            Dim strType() As String = Nothing
            If Not Types.TryGetValue(Entry("APPT_TYPE"), strType) Then strType = {"", ""}
            For Each strFlag As String In NO_FLAGS.Split(" "c)
                Entry(strFlag) = If(InStr(strType(1), strFlag) > 0, "X", "")
            Next
        End Sub

        ''' <summary>
        ''' First, when given, then each participant of PARTICIPANT_LIST once.
        ''' </summary>
        Private Shared Function Participants(ByVal Fn As SAPFunction, ByVal First As String) As List(Of String)
            Dim objUsers As New List(Of String)
            If Len(First) > 0 Then objUsers.Add(First)
            For Each objRow As RfcStructure In Fn.Tables("PARTICIPANT_LIST").Rows
                If Not objUsers.Contains(objRow("PARTICIPAN")) Then objUsers.Add(objRow("PARTICIPAN"))
            Next
            Return objUsers
        End Function

        ''' <summary>
        ''' False, with message 47 for the first one that is not a user of the client, unless every
        ''' participant is; False too for no participant.
        ''' </summary>
        Private Shared Function UsersKnown(ByVal Fn As SAPFunction, ByVal Participants As List(Of String)) As Boolean
            For Each strUser As String In Participants
                If Not Users.ContainsKey(strUser) Then
                    Fail(Fn, 47, strUser, CLIENT)
                    Return False
                End If
            Next
            Return Participants.Count > 0
        End Function

        ''' <summary>
        ''' Makes the wanted users the participants of the entry's meeting: dropped ones lose their
        ''' copy, new ones get a copy of the entry. More than one participant makes a meeting, one
        ''' a single appointment. Returns the new copies.
        ''' </summary>
        Private Shared Function Invite(ByVal Entry As RfcStructure, ByVal Wanted As List(Of String)) As List(Of RfcStructure)
            Dim objCreated As New List(Of RfcStructure)
            Dim objCopies As List(Of RfcStructure) = Copies(Entry)
            Entries.RemoveAll(Function(objItem) objCopies.Contains(objItem) AndAlso Not Wanted.Contains(objItem("OWNER")))
            For Each strUser As String In Wanted.Where(Function(strItem) Not objCopies.Exists(Function(objItem) objItem("OWNER") = strItem))
                Dim objCopy As New RfcStructure(Layout("APPOINTMENT"))
                Entry.CopyTo(objCopy)
                objCopy("APPT_ID") = NewID()
                objCopy("OWNER") = strUser
                Entries.Add(objCopy)
                objCreated.Add(objCopy)
            Next
            Dim strGenID As String = If(Wanted.Count < 2, "", If(Len(Entry("GENAPPT_ID")) > 0, Entry("GENAPPT_ID"), NewID()))
            For Each objCopy As RfcStructure In objCopies.Where(Function(objItem) Entries.Contains(objItem)).Concat(objCreated)
                objCopy("GENAPPT_ID") = strGenID
            Next
            Return objCreated
        End Function

        ''' <summary>
        ''' Stores the body of the entry and its copies under the meeting's GENAPPT_ID, or else the
        ''' entry's APPT_ID, and names it in their TXT_PUB_ID. Lines Nothing keeps the lines it has.
        ''' </summary>
        Private Shared Sub SetBody(ByVal Entry As RfcStructure, ByVal Lines() As String)
            Dim strKey As String = Entry("TXT_PUB_ID")
            If Len(strKey) > 0 Then
                If Lines Is Nothing Then Lines = Bodies(strKey)
                Bodies.Remove(strKey)
            End If
            If Lines Is Nothing Then Exit Sub
            strKey = If(Len(Entry("GENAPPT_ID")) > 0, Entry("GENAPPT_ID"), Entry("APPT_ID"))
            Bodies(strKey) = Lines
            For Each objCopy As RfcStructure In Copies(Entry)
                objCopy("TXT_PUB_ID") = strKey
            Next
        End Sub

        ''' <summary>
        ''' The LINE of each row of the table, or Nothing for no rows.
        ''' </summary>
        Private Shared Function Lines(ByVal Fn As SAPFunction, ByVal Table As String) As String()
            Dim objRows As Rows = Fn.Tables(Table).Rows
            If objRows.Count = 0 Then Return Nothing
            Return objRows.Cast(Of RfcStructure)().Select(Function(objRow) CStr(objRow("LINE"))).ToArray()
        End Function

        ''' <summary>
        ''' Adds the entry's body to Lines and describes it in PK: a new row of PK when it is Rows,
        ''' else the structure itself.
        ''' </summary>
        Private Shared Sub AddBody(ByVal Entry As RfcStructure, ByVal Lines As Rows, ByVal PK As Object)
            Dim strLines() As String = Nothing
            If Not Bodies.TryGetValue(Entry("TXT_PUB_ID"), strLines) Then Exit Sub
            Dim objPK As RfcStructure = If(TypeOf PK Is Rows, PK.Add(), PK)
            objPK("OWNER") = Entry("OWNER")
            objPK("ID") = Entry("TXT_PUB_ID")
            objPK("PK_START") = Lines.Count + 1
            objPK("PK_LINES") = strLines.Length
            objPK("PK_LENGTH") = String.Concat(strLines).Length
            For Each strLine As String In strLines
                Lines.Add()("LINE") = strLine
            Next
        End Sub

        ''' <summary>
        ''' Gives the call an error message with this number and variables.
        ''' </summary>
        Private Shared Sub Fail(ByVal Fn As SAPFunction, ByVal Number As Integer, ByVal ParamArray Vars() As String)
            Dim objMessage As RfcStructure = Fn.Imports("ERROR_MESSAGE")
            objMessage("MSG_ID") = MESSAGE_CLASS
            objMessage("MSG_TYPE") = "E"
            objMessage("MSG_NUMBER") = Number
            For intVar As Integer = 1 To Vars.Length
                objMessage("MSG_VAR" & intVar) = Vars(intVar - 1)
            Next
        End Sub

        ''' <summary>
        ''' The rows of a table that the function fills, emptied first.
        ''' </summary>
        Private Shared Function Output(ByVal Fn As SAPFunction, ByVal Table As String) As Rows
            Output = Fn.Tables(Table).Rows
            Output.RemoveAll()
        End Function

    End Class

End Namespace
