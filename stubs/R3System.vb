' Stand-in for the SAP R/3 system behind SAP's controls: one small in-memory system per process,
' with its master data (system, client, users, appointment types, calendars, message texts) and the
' functions that R3Tools calls. It does the work of each function from what the caller sends.

Imports SAPFunctionsOCX
Imports SAPLogonCtrl

Namespace SAPFunctionsOCX

    Public NotInheritable Class R3System

        Private Const SYSTEM_ID As String = "CAL"
        Private Const CLIENT As String = "100"
        Private Const MESSAGE_CLASS As String = "SC"

        ''' <summary>
        ''' The users of the client: password, holiday calendar, factory calendar.
        ''' </summary>
        Private Shared ReadOnly Users As New Dictionary(Of String, String()) From {
            {"SMITH", {"init1234", "01", "01"}},
            {"JONES", {"init5678", "01", "01"}}}

        ''' <summary>
        ''' Appointment types: text, and the flags NO_CREATEE, NO_CREATEI, NO_CHANGEE, NO_CHANGEI,
        ''' NO_DELETEE and NO_DELETEI, one character each.
        ''' </summary>
        Private Shared ReadOnly Types As New Dictionary(Of String, String()) From {
            {"MEETING", {"Meeting", "      "}},
            {"TRAVEL", {"Business trip", "      "}},
            {"CONTACT", {"Customer contact", "X X X "}}}

        Private Shared ReadOnly Messages As New Dictionary(Of Integer, String) From {
            {28, "Appointment &1 of &2 does not exist"},
            {47, "User &1 does not exist in client &2"},
            {56, "Dominant appointment overlaps another dominant appointment of &1"}}

        ''' <summary>
        ''' Field layouts: "FIELD:TYPE", blank-separated; see RfcStructure for the types.
        ''' </summary>
        Private Shared ReadOnly Layouts As New Dictionary(Of String, String) From {
            {"RFCSI", "RFCSYSID:C8 RFCHOST2:C32 RFCTZONE:I RFCDAYST:C1"},
            {"CAPABILITY", "CAPABILITY:C30"},
            {"MESSAGE", "MSG_ID:C20 MSG_TYPE:C1 MSG_NUMBER:N3 MSG_VAR1:C50 MSG_VAR2:C50 MSG_VAR3:C50 MSG_VAR4:C50 FIELDNAME:C30 TABLEINDEX:I"},
            {"TYPE", "APPT_TYPE:C12 TXT_LONG:C40"}}

        ''' <summary>
        ''' Each function's exports, imports and tables: "NAME:TYPE" for a scalar and
        ''' "NAME=LAYOUT" for a structure or a table.
        ''' </summary>
        Private Shared ReadOnly Functions As New Dictionary(Of String, String()) From {
            {"RFC_SYSTEM_INFO", {"", "RFCSI_EXPORT=RFCSI", ""}},
            {"SC_INTERFACE_VERSION_GET", {"", "", "CAPABILITY_LIST=CAPABILITY"}},
            {"SCHEDULE_CONNECTION_CHECK", {"", "", ""}},
            {"SCHEDULE_ERROR_TEXT_GET", {"ERROR_MESSAGE=MESSAGE LANGUAGE:C1", "ERROR_SHORT_TEXT:C120", ""}},
            {"APPOINTMENT_TYPE_AND_EXIT_GET", {"LANGUAGE:C1", "", "APPOINTMENT_TYPES=TYPE"}}}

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
                Select Case Fn.Name
                    Case "RFC_SYSTEM_INFO"
                        Dim objInfo As RfcStructure = Fn.Imports("RFCSI_EXPORT")
                        objInfo("RFCSYSID") = SYSTEM_ID
                        objInfo("RFCHOST2") = Environment.MachineName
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
                End Select
            End SyncLock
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
