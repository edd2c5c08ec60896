' Connects to an R/3 system through the SAP RFC function control and moves calendar entries
' between R/3 function modules and CItem objects. initCalendar has to run first: it logs on, reads
' the interface capabilities and the system time zone, runs the connection check, and stores the
' owner and language that every later request sends. Each RFC goes through Activity, which reuses
' one function object per module name after clearing its parameters. Reads turn R/3 rows into
' CItems through ConvertApptToCItem. Inserts, updates and deletes fill exports and tables from a
' CItem, call the module, test the returned ERROR_MESSAGE and copy UID and timestamps back from
' the returned row.
Option Strict Off
Option Explicit On

Imports CalBase
Imports CalSyncConstants
Imports SAPFunctionsOCX
Imports SAPLogonCtrl

''' <summary>
''' Implements IDisposable so that disposing logs off an open RFC connection and resets the cached
''' state through SetDefaults.
''' </summary>
Friend Class R3Tools
    Implements IDisposable

    'member constants
    Private Const CLASS_NAME As String = "R3Tools"
    ''' <summary>
    ''' Empty text, used both as the blank value sent to R/3 and as the result when a lookup finds
    ''' nothing.
    ''' </summary>
    Private Const NONE As String = ""
    ''' <summary>
    ''' Separator with two roles: it divides the name=value pairs of the logon string, and inside a
    ''' UID it joins APPT_ID and GENAPPT_ID for an entry that belongs to a meeting.
    ''' </summary>
    Private Const SEPARATOR As String = ";"
    Private Const EQUAL As String = "="
    Private Const BLANK As String = " "
    Private Const DEFAULT_HWND As Short = 0
    Private Const EXACT As String = "s"
    Private Const offset As String = "n"
    ''' <summary>
    ''' Time appended to a date-only stamp in R3DatePart; ConvertApptToCItem also treats a change
    ''' stamp equal to this text as missing.
    ''' </summary>
    Private Const TIMEBASE As String = "00:00:00"


    ''' <summary>
    ''' Body text is cut into table rows of at most this many characters before an insert or update
    ''' sends it.
    ''' </summary>
    Private Const R3BODY_LINE_MAX_LENGTH As Short = 255

    Private Const FORMAT_R3_DATE As String = "yyyyMMdd"
    Private Const FORMAT_R3_TIME As String = "HHmmss"

    ''' <summary>
    ''' Field widths used for R3Value truncation: type and room get 12 characters, type-specific
    ''' data 60, the subject 120.
    ''' </summary>
    Private Const LEN_R3_SHORT As Short = 12
    Private Const LEN_R3_MIDDLE As Short = 60
    Private Const LEN_R3_LONG As Short = 120

    ''' <summary>
    ''' Message type that marks a real error in an ERROR_MESSAGE structure; ErrorNumber and
    ''' ErrorMessage ignore every other type.
    ''' </summary>
    Private Const VALUE_R3_ERROR As String = "E"
    ''' <summary>
    ''' Language used when the logon supplies none; SetDefaults also resets the session language to
    ''' it.
    ''' </summary>
    Private Const VALUE_R3_SYSTEM_LANGUAGE As String = "E"
    ''' <summary>
    ''' Start and end of a day in R/3 HHmmss form. Dominant entries are written with both times set
    ''' to the day start, and a read entry that ends at the day end with no start time counts as
    ''' all-day.
    ''' </summary>
    Private Const VALUE_R3_TIME_DAYSTART As String = "000000"
    Private Const VALUE_R3_TIME_DAYEND As String = "235900"
    ''' <summary>
    ''' DOMINANT_TYPE value sent when a dominant entry is modified.
    ''' </summary>
    Private Const VALUE_R3_STATUS_DOMINANT As String = "2"

    ''' <summary>
    ''' Program identifier that GetObject uses to attach to an SAPFunctions instance that is already
    ''' running.
    ''' </summary>
    Private Const R3_FUNCTIONS As String = "SAPFunctions.SAPFunctions"
    ''' <summary>
    ''' Keys looked up in, and written back to, the semicolon-separated logon string; SetIfAvailable
    ''' matches them without regard to case.
    ''' </summary>
    Private Const LOGON_PARAMETER_SYSTEM As String = "System"
    Private Const LOGON_PARAMETER_SYSTEM_NUMBER As String = "SystemNumber"
    Private Const LOGON_PARAMETER_GROUP As String = "GroupName"
    Private Const LOGON_PARAMETER_ROUTER As String = "SAPRouter"
    Private Const LOGON_PARAMETER_SERVER As String = "ApplicationServer"
    Private Const LOGON_PARAMETER_MESSAGE_SERVER As String = "MessageServer"
    Private Const LOGON_PARAMETER_CLIENT As String = "Client"
    Private Const LOGON_PARAMETER_USER As String = "User"
    Private Const LOGON_PARAMETER_PASS As String = "Password"
    Private Const LOGON_PARAMETER_LANGUAGE As String = "Language"

    'names of the R/3 Function HOLIDAY_GET (Service NIW_OCI_HOLIDAY_RANGE_GET) 
    Private Const FUNCTION_HOLIDAY_GET As String = "HOLIDAY_GET"
    Private Const FUNCTION_HOLIDAY_GET_DATE_FROM As String = "DATE_FROM"
    Private Const FUNCTION_HOLIDAY_GET_DATE_TO As String = "DATE_TO"
    Private Const FUNCTION_HOLIDAY_GET_HCALENDAR As String = "HOLIDAY_CALENDAR"
    Private Const FUNCTION_HOLIDAY_GET_FCALENDAR As String = "FACTORY_CALENDAR"
    Private Const FUNCTION_HOLIDAY_GET_YEAR_VFROM As String = "YEAR_OF_VALID_FROM"
    Private Const FUNCTION_HOLIDAY_GET_YEAR_VTO As String = "YEAR_OF_VALID_TO"
    Private Const FUNCTION_HOLIDAY_GET_RETURNCODE As String = "RETURNCODE"
    Private Const FUNCTION_HOLIDAY_GET_HOLIDAYS As String = "HOLIDAYS"

    'name of the R/3 Function SCHEDULE_OWNER_ATTRIBUTES_GET (Service NIW_OCI_OWNER_ATTRIBUTES_GET) 
    Private Const FUNCTION_SCHEDULE_OWNER_AGET As String = "SCHEDULE_OWNER_ATTRIBUTES_GET"
    Private Const FUNCTION_SCHEDULE_OWNER As String = "OWNER"
    Private Const FUNCTION_SCHEDULE_OWNER_ATTRIBUTES As String = "OWNER_ATTRIBUTES"
    Private Const FUNCTION_GET_SYSTEM_INFO As String = "RFC_SYSTEM_INFO"
    Private Const FUNCTION_GET_RFCSI As String = "RFCSI_EXPORT"
    'names of the R/3 Function SC_INTERFACE_VERSION_GET (Service NIW_SC_INTERFACE_VERSION_GET) 
    Private Const FUNCTION_SC_INTERFACE_VERSION_GET As String = "SC_INTERFACE_VERSION_GET"
    Private Const FUNCTION_SC_CAPABILITY_LIST As String = "CAPABILITY_LIST"
    Private Const FUNCTION_SC_CAPABILITY As String = "CAPABILITY"
    ''' <summary>
    ''' Capability names that GetSAPInterfaceVersionInfo looks for in CAPABILITY_LIST; each one
    ''' switches on a different behaviour of the read and write methods.
    ''' </summary>
    Private Const FUNCTION_SC_READ_ONLY As String = "SC_READONLY_FOR_EXTERNAL"
    Private Const FUNCTION_SC_BODY As String = "SC_BODY"

    'name of the R/3 Function SCHEDULE_CONNECTION_CHECK (Service NIW_OCI_CONNECTION_SECURITY_CHECK) 
    Private Const FUNCTION_SECURITY_SETUP As String = "SCHEDULE_CONNECTION_CHECK"

    'names of the R/3 function DAY_COVERING_GET_WITH_KEY (Service NIW_OCI_DAY_COVERING_GET_WITH_KEY)
    Private Const FUNCTION_READ_APPOINTMENT As String = "DAY_COVERING_GET_WITH_KEY"
    Private Const FUNCTION_READ_APPOINTMENT_TOR3_OWNER As String = "OWNER"
    Private Const FUNCTION_READ_APPOINTMENT_TOR3_ID As String = "ID"
    Private Const FUNCTION_READ_APPOINTMENT_FROMR3_DAY_COVERING As String = "DAY_COVERING"
    Private Const FUNCTION_READ_APPOINTMENT_FROMR3_BODY As String = "BODY"
    Private Const FUNCTION_READ_APPOINTMENT_FROMR3_BODY_PK As String = "BODY_PK"

    'names of the R/3 function APPOINTMENT_GRP_PARTICIPAN_GET (Service NIW_OCI_APPOINTMENT_GRP_PARTICIPAN_GET)
    Private Const FUNCTION_READ_PARTICIPIANS As String = "APPOINTMENT_GRP_PARTICIPAN_GET"
    Private Const FUNCTION_READ_PARTICIPANT_GENAPPT_ID As String = "GENAPPT_ID"
    Private Const FUNCTION_READ_PARTICIPANT_LIST As String = "PARTICIPANT"

    'names of the R/3 function DAY_COVERING_GET (Service NIW_OCI_DAY_COVERING_GET)
    Private Const FUNCTION_READ_RANGE As String = "DAY_COVERING_GET"
    'names of the R/3 function CAPACITY_CHECK_APPOINTMENT_LIST
    Private Const FUNCTION_READ_RANGE_TOR3_DATE_FROM As String = "DATE_FROM"
    Private Const FUNCTION_READ_RANGE_TOR3_DATE_TO As String = "DATE_TO"
    Private Const FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST As String = "OWNER_OR_DISTR_LIST"
    Private Const FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST_OWNER As String = "OWNER"
    Private Const FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST_DISTR_INDI As String = "DISTR_INDI"
    Private Const FUNCTION_READ_RANGE_FROMR3_DOMINANTS As String = "DOMINANTS"
    Private Const FUNCTION_READ_RANGE_FROMR3_APPOINTMENTS As String = "APPOINTMENTS"
    Private Const FUNCTION_READ_RANGE_FROMR3_BODY_LIST As String = "BODY_LIST"
    Private Const FUNCTION_READ_RANGE_FROMR3_BODY_PKLIST As String = "BODY_PKLIST"

    'name of the R/3 function CAPACITY_CHECK_APPOINTMENT_SET
    Private Const FUNCTION_INSERT_APPOINTMENT As String = "APPT_CREATE"
    ''' <summary>
    ''' Dominant variants of create, modify and delete are chosen for busy all-day items through
    ''' R3Dominant; the other names serve ordinary appointments.
    ''' </summary>
    Private Const FUNCTION_INSERT_DOMINANT As String = "DOMINANT_APPT_CREATE"


    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_FROM As String = "DATE_FROM"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_TO As String = "DATE_TO"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_FROM As String = "TIME_FROM"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_TO As String = "TIME_TO"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE As String = "TYPE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DESCRIPTION As String = "DESCRIPTION"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DAY_COVERING_BODY As String = "DAY_COVERING_BODY"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_APPOINTMENT_BODY As String = "APPOINTMENT_BODY"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_LINE As String = "LINE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_ROOM As String = "ROOM"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DOMINANT_TYPE As String = "DOMINANT_TYPE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_VISIBILITY As String = "VISIBILITY"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE_SPECIFIC_DATA As String = "TYPE_SPECIFIC_DATA"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPANT_LIST As String = "PARTICIPANT_LIST"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN As String = "PARTICIPAN"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_DISTR_INDI As String = "DISTR_INDI"

    ''' <summary>
    ''' Import structure read after every write call. Activity presets its MSG_NUMBER to "000" so
    ''' that a stale error from an earlier call is not reported again.
    ''' </summary>
    Private Const FUNCTION_UPDATE_APPOINTMENT_FROMR3_ERROR_MESSAGE As String = "ERROR_MESSAGE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT As String = "APPOINTMENT"
    Private Const FUNCTION_MODIFY_APPOINTMENT As String = "APPT_MODIFY"
    Private Const FUNCTION_MODIFY_DOMINANT As String = "DOMINANT_APPT_MODIFY"
    Private Const FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_MODIFY As String = "APPOINTMENT_MODIFY"
    Private Const FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_CREATE As String = "APPOINTMENT_CREATE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_DELETE As String = "APPOINTMENT_DELETE"
    Private Const FUNCTION_DELETE_APPOINTMENT As String = "APPT_DELETE"
    Private Const FUNCTION_DELETE_DOMINANT As String = "DOMINANT_APPT_DELETE"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_OWNER As String = "OWNER"
    Private Const FUNCTION_UPDATE_APPOINTMENT_TOR3_ID As String = "ID"

    Private Const FUNCTION_GET_ERROR_TEXT As String = "SCHEDULE_ERROR_TEXT_GET"
    Private Const FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE As String = "ERROR_MESSAGE"
    Private Const FUNCTION_GET_ERROR_TEXT_TOR3_LANGUAGE As String = "LANGUAGE"
    Private Const FUNCTION_GET_ERROR_TEXT_FROMR3_ERROR_SHORT_TEXT As String = "ERROR_SHORT_TEXT"

    Private Const FUNCTION_GET_APPOINTMENT_TYPE As String = "APPOINTMENT_TYPE_AND_EXIT_GET"
    Private Const FUNCTION_GET_APPOINTMENT_TYPE_TOR3_LANGUAGE As String = "LANGUAGE"
    Private Const FUNCTION_GET_APPOINTMENT_TYPE_FROMR3_APPOINTMENT_TYPES As String = "APPOINTMENT_TYPES"


    'names of the R/3 structure fields during processing
    Private Const STRUCTURE_FIELD_APPT_ID As String = "APPT_ID"
    Private Const STRUCTURE_FIELD_GENAPPT_ID As String = "GENAPPT_ID"
    Private Const STRUCTURE_FIELD_TXT_PUB_ID As String = "TXT_PUB_ID"
    Private Const STRUCTURE_FIELD_OWNER As String = "OWNER"
    Private Const STRUCTURE_FIELD_ENTRY_BY As String = "ENTRY_BY"
    Private Const STRUCTURE_FIELD_DATE_FROM As String = "DATE_FROM"
    Private Const STRUCTURE_FIELD_TIME_FROM As String = "TIME_FROM"
    Private Const STRUCTURE_FIELD_DATE_TO As String = "DATE_TO"
    Private Const STRUCTURE_FIELD_TIME_TO As String = "TIME_TO"
    Private Const STRUCTURE_FIELD_CLASS_ID As String = "CLASS_ID"
    Private Const STRUCTURE_FIELD_DOMINANT As String = "DOMINANT"
    Private Const STRUCTURE_FIELD_ROOM As String = "ROOM"
    Private Const STRUCTURE_FIELD_TXT_SHORT As String = "TXT_SHORT"
    Private Const STRUCTURE_FIELD_CUST_NO As String = "CUST_NO"
    Private Const STRUCTURE_FIELD_APPT_TYPE As String = "APPT_TYPE"
    Private Const STRUCTURE_FIELD_EXIT_INFO As String = "EXIT_INFO"

    Private Const STRUCTURE_FIELD_ENTRY_DAT As String = "ENTRY_DAT"
    Private Const STRUCTURE_FIELD_ENTRY_TIM As String = "ENTRY_TIM"
    Private Const STRUCTURE_FIELD_CHANGE_DAT As String = "CHANGE_DAT"
    Private Const STRUCTURE_FIELD_CHANGE_TIM As String = "CHANGE_TIM"
    Private Const STRUCTURE_FIELD_MAINT_ID As String = "MAINT_ID"

    Private Const STRUCTURE_FIELD_NO_CREATEE As String = "NO_CREATEE"
    Private Const STRUCTURE_FIELD_NO_CREATEI As String = "NO_CREATEI"
    Private Const STRUCTURE_FIELD_NO_CHANGEE As String = "NO_CHANGEE"
    Private Const STRUCTURE_FIELD_NO_CHANGEI As String = "NO_CHANGEI"
    Private Const STRUCTURE_FIELD_NO_DELETEE As String = "NO_DELETEE"
    Private Const STRUCTURE_FIELD_NO_DELETEI As String = "NO_DELETEI"

    Private Const RFCSI_RFCMACH As String = "RFCMACH"
    Private Const RFCSI_RFCSAPRL As String = "RFCSAPRL"
    Private Const RFCSI_RFCKERNRL As String = "RFCKERNRL"
    Private Const RFCSI_RFCHOST2 As String = "RFCHOST2"
    Private Const RFCSI_RFCTZONE As String = "RFCTZONE"
    Private Const RFCSI_RFCDAYST As String = "RFCDAYST"
    Private Const RFCSI_RFCSYSID As String = "RFCSYSID"

    Private Const STRUCTURE_FIELD_DATE As String = "DATE"
    Private Const STRUCTURE_FIELD_HOLIDAY As String = "HOLIDAY"
    Private Const STRUCTURE_FIELD_FREEDAY As String = "FREEDAY"
    Private Const STRUCTURE_FIELD_HOLIDAY_ID As String = "HOLIDAY_ID"

    ' R3-structure fields error message
    Private Const STRUCTURE_FIELD_MSG_ID As String = "MSG_ID"
    Private Const STRUCTURE_FIELD_MSG_TYPE As String = "MSG_TYPE"
    Private Const STRUCTURE_FIELD_MSG_NUMBER As String = "MSG_NUMBER"
    Private Const STRUCTURE_FIELD_MSG_VAR1 As String = "MSG_VAR1"
    Private Const STRUCTURE_FIELD_MSG_VAR2 As String = "MSG_VAR2"
    Private Const STRUCTURE_FIELD_MSG_VAR3 As String = "MSG_VAR3"
    Private Const STRUCTURE_FIELD_MSG_VAR4 As String = "MSG_VAR4"
    Private Const STRUCTURE_FIELD_FIELDNAME As String = "FIELDNAME"
    Private Const STRUCTURE_FIELD_TABLEINDEX As String = "TABLEINDEX"

    ''' <summary>
    ''' Columns of BODY_PKLIST and BODY_PK rows. They locate an entry's body lines inside the body
    ''' table and give the real text length that the joined lines are cut to.
    ''' </summary>
    Private Const STRUCTURE_FIELD_BODY_PKLIST_OWNER As String = "OWNER"
    Private Const STRUCTURE_FIELD_BODY_PKLIST_ID As String = "ID"
    Private Const STRUCTURE_FIELD_BODY_PKLIST_PK_START As String = "PK_START"
    Private Const STRUCTURE_FIELD_BODY_PKLIST_PK_LINES As String = "PK_LINES"
    Private Const STRUCTURE_FIELD_BODY_PKLIST_PK_LENGTH As String = "PK_LENGTH"

    Private Const STRUCTURE_FIELD_SOLI_LINE As String = "LINE"
    Private Const STRUCTURE_FIELD_TXT_LONG As String = "TXT_LONG"

    'member variables
    Private mstrOwner As String
    Private mstrLanguage As String
    ''' <summary>
    ''' SAPFunctions object, attached or created on first use by the R3 property and released by
    ''' SetDefaults.
    ''' </summary>
    Private mobjR3 As Object
    ''' <summary>
    ''' Maps an appointment type code to its description and is filled once by GetApptTypeInfo;
    ''' mobjReverseTypes holds the same pairs keyed the other way.
    ''' </summary>
    Private mobjApptTypes As Collection
    Private mobjReverseTypes As Collection
    ''' <summary>
    ''' Hour offset derived by InitR3TimeOffset from the system time zone and the daylight flag.
    ''' </summary>
    Private mlngR3TimeHOffset As Integer
    Private mstrR3Hostname As String
    Private mstrR3Machine As String
    Private mstrR3KernRelease As String
    Private mstrR3Release As String
    Private mstrR3DaylightSaving As String
    ''' <summary>
    ''' Time zone offset in seconds, as reported in RFCTZONE and stored by GetSystemInfo.
    ''' </summary>
    Private mlngR3TimeZoneOffset As Integer
    ''' <summary>
    ''' System and client of the logon. Joined with "USER" they form the CUType that
    ''' ConvertApptToCItem gives R/3 participants, and inserts and updates send only attendees
    ''' carrying that exact marker.
    ''' </summary>
    Private mstrR3System As String
    Private mstrR3Client As String
    Private mstrtext As String
    ''' <summary>
    ''' Capability flags set by GetSAPInterfaceVersionInfo: whether R/3 supplies per-entry read-only
    ''' flags, and whether body text is exchanged. Both start False and stay False when the
    ''' capability call fails.
    ''' </summary>
    Private mbSCReadOnly As Boolean
    Private mbSCText As Boolean


    'public properties
    Public ReadOnly Property SCReadOnly() As Boolean
        Get
            SCReadOnly = mbSCReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Returns the RFC function object for a module name and loads it into the function collection
    ''' on first use. The same object is handed out again for every later call of that module, so
    ''' its previous exports, imports and table rows are wiped here. Otherwise values from an
    ''' earlier appointment would be sent again or read back as the new result.
    ''' </summary>
    Private ReadOnly Property Activity(ByVal Operation As String) As Object
        Get
            Dim lobjFunction As Object = Nothing

            'get Object or the exception raised if it's not instantiated
            On Error Resume Next
            ' Item raises while the function is not loaded yet; the ignored error leaves
            ' lobjFunction as Nothing, and the function is added below.
            lobjFunction = R3.Item(Operation)
            On Error GoTo 0
            'if object not instantiated, add new function
            If lobjFunction Is Nothing Then
                ' A freshly added function object skips the clearing in the Else branch.
                lobjFunction = R3.Add(Operation)
            Else
                With lobjFunction
                    ' Exports and imports are cleared one by one through their 1-based indexes.
                    Dim lintCount As Integer = .Exports.Count
                    For intIndex As Integer = 1 To lintCount
                        .Exports.Item(intIndex).Clear()
                    Next intIndex
                    lintCount = .Imports.Count
                    For intIndex As Integer = 1 To lintCount
                        .Imports.Item(intIndex).Clear()
                    Next intIndex
                    ' Errors are ignored from here to the end of the getter. A module without an
                    ' ERROR_MESSAGE import, or whose tables cannot be cleared, is still returned.
                    On Error Resume Next
                    Dim lobjErrorMsg As Object = .Imports.Item(FUNCTION_UPDATE_APPOINTMENT_FROMR3_ERROR_MESSAGE)
                    If Not (IsNothing(lobjErrorMsg)) Then
                        ' Resetting the message number to "000" keeps an error left over from the
                        ' previous call from being reported. ErrorNumber converts it to 0 and
                        ' treats anything below 1 as success.
                        lobjErrorMsg.Value(STRUCTURE_FIELD_MSG_NUMBER) = "000"
                    End If
                    'clear all tables
                    lintCount = .Tables.Count
                    For intIndex As Integer = 1 To lintCount
                        ' Table rows are removed as well, because inserts and updates append rows
                        ' to the participant and body tables; a reused table would otherwise send
                        ' the earlier rows again.
                        .Tables(intIndex).Rows.RemoveAll()
                    Next intIndex

                End With
            End If
            Activity = lobjFunction
        End Get
    End Property

    'private methods
    Private ReadOnly Property R3() As Object

        Get
            ' Returns the cached SAPFunctions object, or attaches to or creates one when none is
            ' held. When a trapped error occurs it is logged and reported through ErrorHandler,
            ' and the property returns Nothing, which initCalendar checks.
            On Error GoTo ProcError
            'if R/3 object not available try to get it
            If mobjR3 Is Nothing Then
                ' GetObject raises when no instance is running. Errors are ignored here so that
                ' this case falls through to creating a new object.
                On Error Resume Next
                utils.Log("R/3 object is nothing, try to get object", CLASS_NAME, "get R3")
                mobjR3 = GetObject(, R3_FUNCTIONS)
                'if R/3 object not available try to instantiate it
                If mobjR3 Is Nothing Then
                    utils.Log("R/3 object not found, try to create object", CLASS_NAME, "get R3")
                    ' From here on, an error while creating the object jumps to ProcError.
                    On Error GoTo ProcError
                    mobjR3 = New SAPFunctionsClass
                    If mobjR3 Is Nothing Then
                        utils.Log("failed to create R/3 object", CLASS_NAME, "get R3")
                        ErrorHandler.sapError(CLASS_NAME, "Get R3 Property", Nothing, sapErrorCodes.E_Dialog_Cancel, True, Nothing, True)
                    Else
                        utils.Log("create R/3 object successful", CLASS_NAME, "get R3")
                    End If
                Else
                    utils.Log("R/3 object found", CLASS_NAME, "get R3")
                End If
            End If

            R3 = mobjR3

            Exit Property
ProcError:
            utils.Log("fatal error " & Err.Number & " " & Err.Description, CLASS_NAME, "get R3")
            ErrorHandler.sapError(CLASS_NAME, "in R3 get", Nothing, sapErrorCodes.E_Cancel, True, Nothing, True)
            Err.Clear()

        End Get
    End Property

    ''' <summary>
    ''' Returns the code-to-description map and loads it through GetApptTypeInfo on first access.
    ''' The Finally block hands back the field whether or not the loading raised.
    ''' </summary>
    Private ReadOnly Property ApptTypes() As Collection

        Get
            Try
                utils.Log("entering", CLASS_NAME, "R3_Appointment_Types")
                If mobjApptTypes Is Nothing Then
                    'no types so far, get them from R/3 first
                    GetApptTypeInfo()
                End If
            Catch exception As Exception
                ErrorHandler.sapError(exception, CLASS_NAME, "R3_Appointment_Types", Nothing, False, Nothing, False)
            Finally
                utils.Log("leaving", CLASS_NAME, "R3_Appointment_Types")
                ApptTypes = mobjApptTypes
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Description-to-code counterpart of ApptTypes. One GetApptTypeInfo call fills both
    ''' collections, so whichever property is read first also loads the other.
    ''' </summary>
    Private ReadOnly Property ReverseTypes() As Collection

        Get
            Try
                utils.Log("entering", CLASS_NAME, "R3_Reverse_Types")
                If mobjReverseTypes Is Nothing Then
                    'no types so far, get them from R/3 first
                    GetApptTypeInfo()
                End If
            Catch exception As Exception
                ErrorHandler.sapError(exception, CLASS_NAME, "R3_Reverse_Types", Nothing, False, Nothing, False)
            Finally
                utils.Log("leaving", CLASS_NAME, "R3_Reverse_Types")
                ReverseTypes = mobjReverseTypes
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Turns the time zone offset in seconds into a negated hour count, then subtracts one hour
    ''' when the daylight flag is non-empty. For 3600 seconds with daylight set, the result is -2.
    ''' CInt rounds half to even, so 19800 seconds (5.5 hours) gives -6. An offset of zero or below
    ''' leaves the stored hour value as it was (0 after construction) before the daylight step.
    ''' </summary>
    Public Sub InitR3TimeOffset()
        If mlngR3TimeZoneOffset > 0 Then
            mlngR3TimeHOffset = CInt(-(mlngR3TimeZoneOffset / 3600))
        End If
        If Len(mstrR3DaylightSaving) > 0 Then
            mlngR3TimeHOffset = mlngR3TimeHOffset - 1
        End If
    End Sub

    ''' <summary>
    ''' Calls RFC_SYSTEM_INFO and keeps the daylight flag and the time zone offset from its
    ''' RFCSI_EXPORT structure. It returns True only when the call succeeds; a missing module or a
    ''' failed call returns False and leaves both fields unchanged. initCalendar calls it just
    ''' before InitR3TimeOffset, which uses the two values.
    ''' </summary>
    Private Function GetSystemInfo() As Boolean
        Dim objSystemInfo As Object
        Dim objRFCSI As Object
        On Error GoTo ProcError

        utils.Log("entering", CLASS_NAME, "GetSystemInfo")
        GetSystemInfo = False

        objSystemInfo = Activity(FUNCTION_GET_SYSTEM_INFO)
        If objSystemInfo Is Nothing Then
            'error loading function
            utils.Log("Function load failed", CLASS_NAME, "GetSystemInfo")
            GetSystemInfo = False
        Else
            If objSystemInfo.Call = True Then
                objRFCSI = objSystemInfo.Imports(FUNCTION_GET_RFCSI)
                mstrR3DaylightSaving = ApptValue(objRFCSI, RFCSI_RFCDAYST)
                ' The offset arrives through ApptValue as an Object and is converted to Integer
                ' implicitly, which Option Strict Off permits.
                mlngR3TimeZoneOffset = ApptValue(objRFCSI, RFCSI_RFCTZONE)
                GetSystemInfo = True
            Else
                utils.Log("Function call failed", CLASS_NAME, "GetSystemInfo")
                GetSystemInfo = False
            End If
            objSystemInfo = Nothing
        End If
        Exit Function
ProcError:
        GetSystemInfo = False
        'unspecified or unknown error
        ErrorHandler.sapError(CLASS_NAME, "GetSystemInfo", Nothing, Nothing, False, Nothing, False)

    End Function

    ''' <summary>
    ''' Reads one value from a logon string of the form ";Name=value;Name=value;". The search
    ''' pattern puts the separator before the name and the equals sign after it, so only whole keys
    ''' match: ";System=" never hits ";SystemNumber=". A missing or blank value gives 0 for numeric
    ''' requests and empty text otherwise.
    ''' </summary>
    Private Function SetIfAvailable(ByRef ParameterName As String, ByRef Info As String, Optional ByVal Numerical As Boolean = False) As Object
        Dim lobjResult As Object
        Dim lstrParameter As String
        Dim lstrValue As String
        Dim intPosEqual As Integer
        Dim intPosEnd As Integer

        'search for parameter name
        lstrParameter = SEPARATOR & ParameterName & EQUAL
        ' Example: Info is ";System=ABC;Client=100;" and the name is Client. The pattern
        ' ";Client=" is found at position 12, so the value starts at 12 + 8 = 20. The next
        ' separator is at 23, and Mid(Info, 20, 3) gives "100". The comparison ignores case.
        intPosEqual = InStr(1, Info, lstrParameter, CompareMethod.Text)
        If intPosEqual > 0 Then
            intPosEqual = intPosEqual + Len(lstrParameter)
            'search for end - semicolon or end of string
            intPosEnd = InStr(intPosEqual, Info, SEPARATOR)
            ' With no closing separator, InStr returns 0; moving the end to the start then yields
            ' an empty value. initCalendar appends a trailing separator, so the last pair still
            ' ends correctly.
            If intPosEnd < intPosEqual Then intPosEnd = intPosEqual
            lstrValue = Trim(Mid(Info, intPosEqual, intPosEnd - intPosEqual))
            If Len(lstrValue) > 0 Then
                If Numerical Then
                    ' A numeric value that does not convert leaves the result Nothing, because the
                    ' conversion error is ignored.
                    On Error Resume Next
                    lobjResult = CType(lstrValue, Integer)
                    On Error GoTo 0
                Else
                    lobjResult = lstrValue
                End If
            Else
                If Numerical Then
                    lobjResult = 0
                Else
                    lobjResult = NONE
                End If
            End If
        Else
            If Numerical Then
                lobjResult = 0
            Else
                lobjResult = NONE
            End If
        End If
        Return lobjResult
    End Function

    ''' <summary>
    ''' Appends "Name=value" to Info, putting a separator first unless Info is still empty. DBNull
    ''' and empty values are skipped, so a rebuilt logon string lists only keys that carry a value
    ''' and has no outer separators; initCalendar adds them again when it parses the string.
    ''' </summary>
    Private Sub GetIfAvailable(ByRef Resource As Object, ByRef ParameterName As String, ByRef Info As String)
        Dim lstrResource As String
        If Not (IsDBNull(Resource)) Then
            lstrResource = CType(Resource, String)
            If Len(lstrResource) > 0 Then
                If Len(Info) > 0 Then Info = Info & SEPARATOR
                Info = Info & ParameterName & EQUAL & lstrResource
            End If
        End If
    End Sub

    'public methods
    Friend Function initCalendar(ByRef CurrentUser As String, ByRef Logon As String, ByRef ResultText As String) As Integer
        ' Logs on and prepares the session. It returns 0 on success, -2147219989 when no R/3
        ' object exists, the logon fails or the connection check does not succeed, and the raw
        ' error number when an error is trapped. On success, CurrentUser and Logon are rewritten
        ' from the connection that was used, and the owner and language for all later calls are
        ' stored.
        Dim objConnection As Object
        Dim intError As Integer
        Dim strError As String
        Dim lstrLanguage As String
        Dim lstrPassword As String
        Dim objSecurity As Object
        On Error GoTo ProcError

        utils.Log("entering", CLASS_NAME, "initCalendar")
        'assume no error
        initCalendar = 0
        ResultText = NONE
        'get R object
        If (R3 Is Nothing) Then
            utils.Log("no objr3, R3 object initialization failed", CLASS_NAME, "initCalendar")
            initCalendar = -2147219989
            Exit Function
        End If
        utils.Log("access dispatch item", CLASS_NAME, "initCalendar")
        objConnection = R3.Connection
        objConnection.User = CurrentUser
        'prepare logon with fixed and parameterized values
        Dim strLogon As String
        ' The logon string is wrapped in separators so that SetIfAvailable can match its first key
        ' and find an end for its last value.
        strLogon = SEPARATOR & Trim(Logon) & SEPARATOR
        utils.Log("application data", CLASS_NAME, "initCalendar")
        objConnection.System = SetIfAvailable(LOGON_PARAMETER_SYSTEM, strLogon)
        objConnection.SystemNumber = SetIfAvailable(LOGON_PARAMETER_SYSTEM_NUMBER, strLogon, True)
        objConnection.GroupName = SetIfAvailable(LOGON_PARAMETER_GROUP, strLogon)
        objConnection.SAPRouter = SetIfAvailable(LOGON_PARAMETER_ROUTER, strLogon)
        objConnection.ApplicationServer = SetIfAvailable(LOGON_PARAMETER_SERVER, strLogon)
        objConnection.MessageServer = SetIfAvailable(LOGON_PARAMETER_MESSAGE_SERVER, strLogon)
        objConnection.Client = SetIfAvailable(LOGON_PARAMETER_CLIENT, strLogon)
        ' This replaces the user taken from CurrentUser above with the User entry of the logon
        ' string, which is empty when the string has none.
        objConnection.User = SetIfAvailable(LOGON_PARAMETER_USER, strLogon)
        utils.Log("client=" & objConnection.Client, CLASS_NAME, "initCalendar")
        utils.Log("user=" & objConnection.User, CLASS_NAME, "initCalendar")
        On Error Resume Next
        ' The stored password is read with errors ignored. A failure is logged and lstrPassword
        ' stays empty, so an empty password is set below.
        lstrPassword = DataClient.Password
        If Err.Number Then
            utils.Log("Error in pwd: " & Err.Description, CLASS_NAME, "initCalendar")
            Err.Clear()
        Else
            utils.Log("pwd recovered", CLASS_NAME, "initCalendar")
        End If
        On Error GoTo ProcError
        ' The password is passed only when both a password and a user are present; otherwise it is
        ' left empty.
        If Len(lstrPassword) > 0 And Len(Trim(objConnection.User)) > 0 Then
            objConnection.Password = lstrPassword
        Else
            objConnection.Password = NONE
        End If
        objConnection.Language = SetIfAvailable(LOGON_PARAMETER_LANGUAGE, strLogon)

        ' The first attempt has the silent flag set and uses only the values filled in above. If
        ' it fails, a second attempt with the flag cleared lets the logon dialog ask for the
        ' missing data.
        If objConnection.Logon(DEFAULT_HWND, True) = False Then
            utils.Log("silent logon failed, try interactive logon", CLASS_NAME, "initCalendar")
            If objConnection.Logon(DEFAULT_HWND, False) = False Then
                utils.Log("interactive logon failed", CLASS_NAME, "initCalendar")
                initCalendar = -2147219989
                ' After both attempts fail, the connection status picks the text for ResultText.
                ' For a failed connection only LastError is logged and ResultText stays empty; the
                ' return value is -2147219989 in every branch.
                Select Case objConnection.IsConnected
                    Case CRfcConnectionStatus.tloRfcConnectCancel
                        utils.Log("Connection has been cancelled.", CLASS_NAME, "initCalendar")
                        ResultText = "Connection has been cancelled."
                    Case CRfcConnectionStatus.tloRfcConnectParameterMissing
                        utils.Log("Some connection parameters are missing.", CLASS_NAME, "initCalendar")
                        ResultText = "Some connection parameters are missing."
                    Case CRfcConnectionStatus.tloRfcConnectFailed
                        utils.Log("R3 connection last error=" & objConnection.LastError, CLASS_NAME, "initCalendar")
                        objConnection.LastError()
                    Case Else
                        utils.Log("Connection refused by server.", CLASS_NAME, "initCalendar")
                        ResultText = "Connection refused by server."
                End Select
                Exit Function
            End If
        End If

        ' The order matters. The capability flags decide how later reads and writes treat body
        ' text and read-only flags, and InitR3TimeOffset uses the values GetSystemInfo has just
        ' stored. Failures in these three steps do not stop the logon.
        GetSAPInterfaceVersionInfo()
        GetSystemInfo()
        InitR3TimeOffset()

        ' SCHEDULE_CONNECTION_CHECK gates the session: owner, language, system and client are
        ' stored only when it succeeds. When it fails, mstrOwner keeps its previous value and the
        ' function returns -2147219989 together with the module's exception text.
        objSecurity = Activity(FUNCTION_SECURITY_SETUP)
        If (objSecurity Is Nothing) Then
            utils.Log("no security guard established", CLASS_NAME, "initCalendar")
            initCalendar = -2147219989
        Else
            If objSecurity.Call = True Then
                ' CurrentUser is handed back as the user the connection actually used, which can
                ' differ from what the caller passed.
                CurrentUser = objConnection.User
                lstrLanguage = objConnection.Language
                mstrR3System = objConnection.System
                mstrR3Client = objConnection.Client
                ' Logon is rebuilt from the connection object's properties after the logon, so
                ' values entered in the dialog are included. The user comes from CurrentUser, and
                ' the password is not written into this string.
                Logon = NONE
                'don't take the current dialog settings, but save the initial
                'parameters
                GetIfAvailable(objConnection.System, LOGON_PARAMETER_SYSTEM, Logon)
                GetIfAvailable(objConnection.SystemNumber, LOGON_PARAMETER_SYSTEM_NUMBER, Logon)
                GetIfAvailable(objConnection.GroupName, LOGON_PARAMETER_GROUP, Logon)
                GetIfAvailable(objConnection.SAPRouter, LOGON_PARAMETER_ROUTER, Logon)
                GetIfAvailable(objConnection.ApplicationServer, LOGON_PARAMETER_SERVER, Logon)
                GetIfAvailable(objConnection.MessageServer, LOGON_PARAMETER_MESSAGE_SERVER, Logon)
                GetIfAvailable(objConnection.Client, LOGON_PARAMETER_CLIENT, Logon)
                GetIfAvailable(CurrentUser, LOGON_PARAMETER_USER, Logon)
                lstrPassword = objConnection.Password
                On Error Resume Next
                ' The password that worked is stored in DataClient for the next silent logon, and
                ' an empty one clears the stored value. Errors here are only logged, so they do
                ' not fail the logon.
                If Len(lstrPassword) > 0 Then
                    DataClient.Password = lstrPassword
                Else
                    DataClient.Password = Nothing
                End If
                If Err.Number Then
                    utils.Log("PWD OCE_Insert/Delete failed: " & Err.Description, CLASS_NAME, "initCalendar")
                    Err.Clear()
                End If
                On Error GoTo ProcError
                GetIfAvailable(lstrLanguage, LOGON_PARAMETER_LANGUAGE, Logon)

                ' mstrOwner is set only here, after a successful connection check. Reads and
                ' writes made before that send an empty owner.
                mstrOwner = CurrentUser

                If Len(lstrLanguage) > 0 Then
                    'pass Logon language to R3Tools
                    mstrLanguage = lstrLanguage
                Else
                    mstrLanguage = VALUE_R3_SYSTEM_LANGUAGE
                End If
            Else
                'something went wrong to call function
                On Error Resume Next
                ResultText = NONE
                ' The exception text is read with errors ignored, so ResultText stays empty when
                ' the module offers none.
                ResultText = objSecurity.Exception
                On Error GoTo ProcError
                If Len(ResultText) > 0 Then
                    utils.Log("exception: " & ResultText, CLASS_NAME, "initCalendar")
                End If
                initCalendar = -2147219989
            End If
            objSecurity = Nothing
        End If

        utils.Log("leaving", CLASS_NAME, "initCalendar")
        Exit Function
ProcError:
        intError = Err.Number
        strError = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        ' Returns the trapped error number itself rather than the fixed failure code. The result
        ' of sapError only decides whether the extra "unhandled" line is written to the log.
        initCalendar = intError
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "initCalendar")
        If ErrorHandler.sapError(CLASS_NAME, "initCalendar", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools initCalendar: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Returns MSG_NUMBER as an integer when MSG_TYPE is "E" and the number is above 0; otherwise
    ''' it returns 0, including for Nothing. Callers treat a result below 1 as success. For example,
    ''' type "E" with "056" gives 56, type "W" gives 0, and the "000" preset by Activity gives 0. A
    ''' number that does not convert raises, the error is ignored, and the result is 0.
    ''' </summary>
    Public Function ErrorNumber(ByRef R3Error As Object) As Integer
        Dim intResultE As Integer

        ErrorNumber = 0
        If (R3Error Is Nothing) Then Exit Function

        'there was an error identified in R/3 - use it
        On Error Resume Next
        If R3Error(STRUCTURE_FIELD_MSG_TYPE) = VALUE_R3_ERROR Then
            intResultE = 0
            intResultE = CInt(R3Error(STRUCTURE_FIELD_MSG_NUMBER))
            If intResultE > 0 Then
                ErrorNumber = intResultE
            End If
        End If
    End Function

    ''' <summary>
    ''' Fetches the short text for an R/3 error through SCHEDULE_ERROR_TEXT_GET, in the session
    ''' language. It applies the same "E" and above-zero test as ErrorNumber. It returns empty text
    ''' when that test fails, the module is missing or the call fails, since errors are ignored
    ''' throughout.
    ''' </summary>
    Private Function ErrorMessage(ByRef R3Error As Object) As String

        Dim strResultE As String
        Dim objError As Object
        Dim intError As Integer

        ErrorMessage = NONE

        On Error Resume Next
        'there was an error identified in R/3 - use it
        If R3Error(STRUCTURE_FIELD_MSG_TYPE) = VALUE_R3_ERROR Then
            intError = 0
            intError = CInt(R3Error(STRUCTURE_FIELD_MSG_NUMBER))
            If intError > 0 Then
                'get the error text from the receiving system
                objError = Activity(FUNCTION_GET_ERROR_TEXT)
                If (objError Is Nothing) Then Exit Function
                'use fixed functionality
                With objError
                    ' Every field of the original message, including the four variables, the field
                    ' name and the table index, is copied into the request. Activity keeps one
                    ' object per module name, so loading this module does not clear the caller's
                    ' module whose ERROR_MESSAGE is being read.
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_ID) = R3Error(STRUCTURE_FIELD_MSG_ID)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_TYPE) = R3Error(STRUCTURE_FIELD_MSG_TYPE)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_NUMBER) = R3Error(STRUCTURE_FIELD_MSG_NUMBER)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_VAR1) = R3Error(STRUCTURE_FIELD_MSG_VAR1)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_VAR2) = R3Error(STRUCTURE_FIELD_MSG_VAR2)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_VAR3) = R3Error(STRUCTURE_FIELD_MSG_VAR3)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_MSG_VAR4) = R3Error(STRUCTURE_FIELD_MSG_VAR4)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_FIELDNAME) = R3Error(STRUCTURE_FIELD_FIELDNAME)
                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_ERROR_MESSAGE)(STRUCTURE_FIELD_TABLEINDEX) = R3Error(STRUCTURE_FIELD_TABLEINDEX)

                    .Exports(FUNCTION_GET_ERROR_TEXT_TOR3_LANGUAGE) = mstrLanguage

                    ' Only a successful call fills the result; otherwise the empty default stays.
                    If .Call = True Then
                        strResultE = NONE
                        strResultE = .Imports(FUNCTION_GET_ERROR_TEXT_FROMR3_ERROR_SHORT_TEXT)
                        ErrorMessage = strResultE
                    End If
                End With
                objError = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the value of a named user property, or DBNull.Value when the item, its property
    ''' collection or the property itself is missing. Callers test for DBNull or convert the result.
    ''' Indexing a missing name raises; the error is ignored and objItem stays Nothing.
    ''' </summary>
    Private Function UserProperty(ByRef CItem As CItem, ByRef ApptField As String) As Object
        Dim objItem As CalBase.UserProperty
        Dim objItems As UserProperties
        If CItem Is Nothing Then
            UserProperty = DBNull.Value
        Else
            objItems = CItem.UserProperties
            If objItems Is Nothing Then
                UserProperty = DBNull.Value
            Else
                'use fixed functionality
                On Error Resume Next
                objItem = Nothing
                objItem = objItems(ApptField)
                If objItem Is Nothing Then
                    UserProperty = DBNull.Value
                Else
                    UserProperty = objItem.Value
                End If
                objItem = Nothing
            End If
            objItems = Nothing
        End If
    End Function

    ''' <summary>
    ''' Converts a value to text and cuts it to R3Limit characters. A value that cannot be turned
    ''' into text, such as the DBNull from UserProperty, leaves the empty default. Example: a
    ''' 20-character room name with limit 12 keeps its first 12 characters.
    ''' </summary>
    Private Function R3Value(ByRef ApptValue As Object, ByVal R3Limit As Integer) As String
        Dim strR3Value As String
        On Error Resume Next
        strR3Value = NONE
        strR3Value = ApptValue
        On Error GoTo 0
        If Len(strR3Value) > R3Limit Then
            R3Value = Left(strR3Value, R3Limit)
        Else
            R3Value = strR3Value
        End If
    End Function

    ''' <summary>
    ''' Maps an appointment type code to its description through ApptTypes. Empty input returns at
    ''' once without loading the types. For an unknown code, Collection.Item raises, the error is
    ''' caught, and the code itself is returned.
    ''' </summary>
    Private Function R3ApptType(ByVal TypeValue As String) As String
        Dim strResult As String
        strResult = TypeValue
        If Len(TypeValue) > 0 Then
            Dim objApptTypes As Collection
            Try
                objApptTypes = ApptTypes
                If Not IsNothing(objApptTypes) Then
                    Try
                        strResult = objApptTypes.Item(TypeValue)
                    Catch ex As Exception
                        strResult = TypeValue
                    End Try
                End If
            Finally
                objApptTypes = Nothing
            End Try
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Maps a type description back to its code through ReverseTypes. It returns the input when the
    ''' collection is missing or the description is unknown. The return value is set before the
    ''' lookup, and the lookup error is ignored, so this fallback stays in place.
    ''' </summary>
    Private Function R3Reverse(ByRef TypeValue As Object) As String
        Dim objReverseTypes As Collection
        Dim strTypeValue As String

        On Error Resume Next
        strTypeValue = NONE
        strTypeValue = TypeValue
        R3Reverse = strTypeValue

        On Error Resume Next
        objReverseTypes = ReverseTypes
        If Not objReverseTypes Is Nothing Then
            R3Reverse = strTypeValue
            R3Reverse = objReverseTypes.Item(strTypeValue)
        End If
        objReverseTypes = Nothing
    End Function

    ''' <summary>
    ''' Returns the date of a stamp in yyyyMMdd form, or empty text for an empty stamp. A stamp
    ''' without a blank is taken as a date only and gets " 00:00:00" appended, so that
    ''' utils.convertStrToDate receives a full date and time.
    ''' </summary>
    Private Function R3DatePart(ByRef stamp As Object) As String
        Dim strR3Date As String
        strR3Date = stamp
        If Len(strR3Date) > 0 Then
            'fully qualified date and time
            If InStr(strR3Date, BLANK) < 1 Then
                'got date only, add time
                strR3Date = strR3Date & " " & TIMEBASE
            End If
            Return utils.convertStrToDate(strR3Date).ToString(FORMAT_R3_DATE)
        Else
            'return empty string - ok for R/3
            Return NONE
        End If
    End Function

    ''' <summary>
    ''' Returns the time of a stamp as HHmmss; for example, 14:30:00 becomes "143000". An empty
    ''' stamp yields "000000", the start of the day.
    ''' </summary>
    Private Function R3TimePart(ByRef stamp As Object) As String

        Dim strR3Time As String
        strR3Time = stamp

        If Len(strR3Time) > 0 Then
            'fully qualified date and time
            Return utils.convertStrToDate(CStr(stamp)).ToString(FORMAT_R3_TIME)
        Else
            Return VALUE_R3_TIME_DAYSTART
        End If
    End Function

    ''' <summary>
    ''' Maps Classification to the R/3 visibility code: PUBLIC gives 1, PRIVATE gives 2, and
    ''' anything else, including empty text, gives 3. ConvertApptToCItem maps back with 3 as
    ''' CONFIDENTIAL and unknown codes as PUBLIC. updateAppointment avoids sending 3 for an empty
    ''' classification by using the stored entry instead.
    ''' </summary>
    Private Function R3Visibility(ByRef CItem As CItem) As String
        Select Case CItem.Classification
            Case "PUBLIC"
                Return "1"
            Case "PRIVATE"
                Return "2"
            Case Else
                Return "3"
        End Select
    End Function

    ''' <summary>
    ''' Reads the AllDayEvent user property as a Boolean. Both a Boolean and the text "True" or
    ''' "False" convert. A missing property gives DBNull; the conversion error is ignored and the
    ''' result stays False.
    ''' </summary>
    Private Function R3AllDay(ByRef CItem As CItem) As Boolean
        R3AllDay = False
        On Error Resume Next
        R3AllDay = CType(UserProperty(CItem, "AllDayEvent"), Boolean)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' An item is dominant only when it is not marked free (Transparency "1") and is all-day.
    ''' Inserts, updates and deletes use this test to choose between the dominant and the ordinary
    ''' R/3 modules.
    ''' </summary>
    Private Function R3Dominant(ByRef CItem As CItem) As Boolean
        If CItem.Transparency = "1" Then
            'obviously a completely free item
            Return False
        Else
            Return R3AllDay(CItem)
        End If
    End Function

    ''' <summary>
    ''' Moves an end stamp back by one minute when it lies after the start, so an end given as 00:00
    ''' of the next day becomes 23:59 of the day before. An end at or before the start, or a stamp
    ''' that fails to parse, is returned unchanged. CalCorrection applies the opposite step when R/3
    ''' entries are read.
    ''' </summary>
    Private Function R3Correction(ByVal StartDate As String, ByVal EndDate As String) As String
        Dim strCorrectedDate As String
        strCorrectedDate = EndDate
        'check if eventually a correction is necessary
        'events in OCI have to use day+1 time 00:00, but setting real end date + time
        'all day event: start - end day = 23:59:00
        'appointment: start - end day = T:59:00
        On Error Resume Next
        If DateDiff(DateInterval.Minute, utils.convertStrToDate(StartDate), utils.convertStrToDate(EndDate)) > 0 Then
            strCorrectedDate = utils.convertDateToStr(DateAdd(DateInterval.Minute, -1, utils.convertStrToDate(EndDate)))
        End If
        Return strCorrectedDate
    End Function

    'calendar requires one more minute now
    Private Function CalCorrection(ByVal EndDate As String) As String
        Dim strCorrectedDate As String
        strCorrectedDate = EndDate
        On Error Resume Next
        strCorrectedDate = utils.convertDateToStr(DateAdd(DateInterval.Minute, 1, utils.convertStrToDate(EndDate)))
        Return strCorrectedDate
    End Function

    ''' <summary>
    ''' Reads one field of an RFC structure or table row. DBNull becomes DefaultValue, which is
    ''' empty text unless one is given. An exception is reported through ErrorHandler and the method
    ''' returns Nothing.
    ''' </summary>
    Private Function ApptValue(ByVal Appt As Object, ByVal FieldName As String, Optional ByVal DefaultValue As String = "") As Object
        Dim lobjValue As Object = Nothing
        Try
            utils.Log("  entering", CLASS_NAME, "ApptValue")
            lobjValue = Appt.Value(FieldName)
            If IsDBNull(lobjValue) Then lobjValue = DefaultValue
        Catch exception As Exception
            utils.Log("    Exception: " & exception.ToString, CLASS_NAME, "ApptValue")
            ErrorHandler.sapError(exception, CLASS_NAME, "ApptValue", Nothing, False, Nothing, False)
        Finally
            If IsNothing(lobjValue) Then
                utils.Log("    return value is Nothing", CLASS_NAME, "ApptValue")
            Else
                utils.Log("    return value:-" & lobjValue.GetType().FullName & "-" & lobjValue.ToString() & "-", CLASS_NAME, "ApptValue")
            End If
            utils.Log("  leaving", CLASS_NAME, "ApptValue")
        End Try
        Return lobjValue
    End Function

    ''' <summary>
    ''' Joins a date field and a time field of an R/3 row into one stamp string, and returns the
    ''' time part through TimeResult. When both fields arrive as DateTime, the date of one is
    ''' combined with the time of day of the other. Otherwise both are converted through utils,
    ''' joined with a blank and parsed again. On any failure the error is reported and the result is
    ''' empty text.
    ''' </summary>
    Private Function ApptDateValue(ByVal Appt As Object, ByVal DateField As String, _
                                   ByVal TimeField As String, ByRef TimeResult As String) As String
        Dim lstrApptDateValue As String = ""
        Try
            utils.Log("entering", CLASS_NAME, "ApptDateValue")
            Dim lobjDate As Object
            lobjDate = ApptValue(Appt, DateField)
            Dim lobjTime As Object
            lobjTime = ApptValue(Appt, TimeField)
            Dim ldtFinalDate As Date
            If TypeOf lobjDate Is DateTime AndAlso TypeOf lobjTime Is DateTime Then
                TimeResult = utils.convertDateToStr(CDate(lobjTime))
                ldtFinalDate = CType(lobjDate, DateTime).Date.Add(CType(lobjTime, DateTime).TimeOfDay)
            Else
                TimeResult = utils.convertDateToStr(CDate(lobjTime))
                ldtFinalDate = utils.convertStrToDate(utils.convertDateToStr(CDate(lobjDate)) & " " & utils.convertDateToStr(CDate(lobjTime)))
            End If

            lstrApptDateValue = utils.convertDateToStr(ldtFinalDate)
        Catch exception As Exception
            utils.Log("    Exception: " & exception.ToString, CLASS_NAME, "ApptDateValue")
            ErrorHandler.sapError(exception, CLASS_NAME, "ApptDateValue", Nothing, False, Nothing, False)
        Finally
            utils.Log("  strApptDateValue: " & lstrApptDateValue, CLASS_NAME, "ApptDateValue")
            utils.Log("  TimeResult: " & TimeResult, CLASS_NAME, "ApptDateValue")
            utils.Log("leaving", CLASS_NAME, "ApptDateValue")
            ApptDateValue = lstrApptDateValue
        End Try

    End Function

    ''' <summary>
    ''' Converts a field to a non-negative integer and returns it as text. Val reads the leading
    ''' number, so "3" gives 3 and empty or non-numeric text gives 0; DBNull and negative numbers
    ''' give DefaultValue. Callers compare the result with digit strings or with 0, which Option
    ''' Strict Off allows.
    ''' </summary>
    Private Function ApptLongValue(ByRef Appt As Object, ByRef FieldName As String, Optional ByVal DefaultValue As Integer = 0) As String
        ApptLongValue = DefaultValue
        Dim lintLongValue As Integer
        Dim lstrLongValue As String
        lstrLongValue = ApptValue(Appt, FieldName, CStr(DefaultValue))
        On Error Resume Next
        lintLongValue = DefaultValue
        lintLongValue = CInt(Val(lstrLongValue))
        On Error GoTo 0
        If lintLongValue < 0 Then lintLongValue = DefaultValue
        ApptLongValue = lintLongValue
    End Function

    ''' <summary>
    ''' Builds a CItem from one R/3 appointment row. Meeting entries get a compound UID and their
    ''' participant list from a second RFC. User properties carry the all-day, read-only, type, type
    ''' data and owner values that the write methods read back later. Body text is not read here;
    ''' readAppointment and allAppointments append it when body text is supported. Any trapped error
    ''' returns Nothing.
    ''' </summary>
    Private Function ConvertApptToCItem(ByRef Appt As Object) As CItem
        Dim objCItem As CItem
        Dim objUserProperty As CalBase.UserProperty

        Dim objAddParticipants As Object
        Dim objAppointmentParticipants As Object
        Dim objPartipiant As Object

        Dim attende As Attendee

        Dim strStartDateTime As String
        Dim strEndDateTime As String
        Dim strGenApptID As String
        Dim bFullTimeCalculation As Boolean
        Dim blsAllDayEvent As Boolean
        Dim strStartTime As String = ""
        Dim strEndTime As String = ""

        On Error GoTo ProcError
        ConvertApptToCItem = Nothing
        utils.Log("entering", CLASS_NAME, "ConvertApptToCItem")


        Dim blnMeetingEvent As Boolean = False

        objCItem = New CItem

        With objCItem

            ' Example: APPT_ID 100 with GENAPPT_ID 200 gives UID "100;200"; without a GENAPPT_ID,
            ' the UID is just the APPT_ID. A GENAPPT_ID made only of blanks counts as none.
            .UID = ApptValue(Appt, STRUCTURE_FIELD_APPT_ID)
            strGenApptID = ApptValue(Appt, STRUCTURE_FIELD_GENAPPT_ID)

            If Len(Trim(strGenApptID)) > 0 Then
                .UID = .UID & SEPARATOR & strGenApptID
                blnMeetingEvent = True

                ' Participants are read by GENAPPT_ID. If this module is missing or its call
                ' fails, the entry is still returned, only without attendees.
                objAddParticipants = Activity(FUNCTION_READ_PARTICIPIANS)

                If Not objAddParticipants Is Nothing Then

                    objAddParticipants.Exports(FUNCTION_READ_PARTICIPANT_GENAPPT_ID) = strGenApptID

                    If objAddParticipants.Call = True Then
                        'get participian list
                        objAppointmentParticipants = objAddParticipants.Tables(FUNCTION_READ_PARTICIPANT_LIST).Rows

                        If Not objAppointmentParticipants Is Nothing Then
                            For Each objPartipiant In objAppointmentParticipants
                                If .Attendees Is Nothing Then
                                    .Attendees = New Attendees
                                End If
                                With .Attendees
                                    attende = .Add(objPartipiant(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN))
                                End With
                                With attende
                                    .Name = NONE
                                    ' Each participant gets the CUType built from system, client
                                    ' and "USER". InsertAppointment and updateAppointment later
                                    ' send only attendees that carry exactly this marker.
                                    .CUType = mstrR3System & mstrR3Client & "USER"
                                    .Expect = NONE
                                    .Role = NONE
                                    .RSVP = NONE
                                    .Status = NONE
                                End With
                            Next
                        End If
                        objPartipiant = Nothing
                        objAppointmentParticipants = Nothing
                    End If
                End If
                objAddParticipants = Nothing
            End If 'appointment/Meeting

            ' A DOMINANT value above 0 makes the entry busy and always all-day; any other value
            ' makes it free.
            bFullTimeCalculation = ApptLongValue(Appt, STRUCTURE_FIELD_DOMINANT) > 0

            If bFullTimeCalculation Then
                .Transparency = "0"
            Else
                'in R/3 only dominant can be set as free/busy entries
                .Transparency = "1"
            End If
            strStartDateTime = ApptDateValue(Appt, STRUCTURE_FIELD_DATE_FROM, STRUCTURE_FIELD_TIME_FROM, strStartTime)
            strEndDateTime = ApptDateValue(Appt, STRUCTURE_FIELD_DATE_TO, STRUCTURE_FIELD_TIME_TO, strEndTime)

            ' CLASS_ID 2 maps to PRIVATE and 3 to CONFIDENTIAL. Everything else gives PUBLIC,
            ' including DBNull, which ApptLongValue turns into 1.
            Select Case ApptLongValue(Appt, STRUCTURE_FIELD_CLASS_ID, 1)
                Case "2"
                    .Classification = "PRIVATE"
                Case "3"
                    .Classification = "CONFIDENTIAL"
                Case Else
                    .Classification = "PUBLIC"
            End Select

            .Location = ApptValue(Appt, STRUCTURE_FIELD_ROOM)
            .Subject = ApptValue(Appt, STRUCTURE_FIELD_TXT_SHORT)

            ' With body text support the description starts empty so the caller can append the
            ' body lines; otherwise a fixed placeholder text is set.
            If mbSCText Then
                .Description = NONE
            Else
                .Description = "no update of this field"
            End If

            If bFullTimeCalculation Then
                blsAllDayEvent = True
            Else
                ' Non-dominant entries count as all-day when the end time is 23:59:00 with no
                ' start time, or when the start time is 00:00:00. ApptDateValue gives the times as
                ' "HH:mm:ss", so the colons go before they are compared with the R/3 forms.
                blsAllDayEvent = (Replace(strEndTime, ":", "") = VALUE_R3_TIME_DAYEND And Len(strStartTime) < 1) Or (Replace(strStartTime, ":", "") = VALUE_R3_TIME_DAYSTART)
            End If

            .UserProperties = New UserProperties

            ' AllDayEvent is stored as a real Boolean, which R3AllDay reads back when the item is
            ' later written.
            objUserProperty = .UserProperties.Add("AllDayEvent")
            objUserProperty.Value = blsAllDayEvent
            objUserProperty.ValueType = GetType(Boolean).Name

            ' With the read-only capability, ReadOnly comes from the row's NO_* flags through
            ' IsR3ReadOnly; without it, only CONTACT entries are read-only.
            objUserProperty = .UserProperties.Add("ReadOnly")
            If mbSCReadOnly Then
                objUserProperty.Value = IsR3ReadOnly(Appt)
                objUserProperty.ValueType = GetType(Boolean).Name
            Else
                If ApptValue(Appt, STRUCTURE_FIELD_APPT_TYPE) = "CONTACT" Then
                    objUserProperty.Value = "True"
                Else
                    objUserProperty.Value = "False"
                End If
            End If
            ' An entry whose creator differs from its owner is marked read-only, whatever the
            ' branch above decided.
            If Trim(ApptValue(Appt, STRUCTURE_FIELD_ENTRY_BY)) <> Trim(ApptValue(Appt, STRUCTURE_FIELD_OWNER)) Then
                objUserProperty.Value = "True"
            End If

            ' AppointmentType holds the description for display and AppointmentTypeKey the raw
            ' code; inserts and updates send the key.
            objUserProperty = .UserProperties.Add("AppointmentType")
            objUserProperty.Value = R3ApptType(ApptValue(Appt, STRUCTURE_FIELD_APPT_TYPE))
            objUserProperty.ValueType = GetType(String).Name

            objUserProperty = .UserProperties.Add("AppointmentTypeKey")
            objUserProperty.Value = ApptValue(Appt, STRUCTURE_FIELD_APPT_TYPE)
            objUserProperty.ValueType = GetType(String).Name

            objUserProperty = .UserProperties.Add("TypeSpecificData")
            objUserProperty.Value = ApptValue(Appt, STRUCTURE_FIELD_EXIT_INFO)
            objUserProperty.ValueType = GetType(String).Name

            objUserProperty = .UserProperties.Add("Owner")
            ' For a meeting entry the creator is recorded as Owner. Inserts and updates compare
            ' this value with mstrOwner to find their own copy among the returned rows, and
            ' updates and deletes use it to choose which part of the UID to send.
            If blnMeetingEvent = True Then
                objUserProperty.Value = ApptValue(Appt, STRUCTURE_FIELD_ENTRY_BY)
            Else
                objUserProperty.Value = ApptValue(Appt, STRUCTURE_FIELD_OWNER)
            End If
            objUserProperty.ValueType = GetType(String).Name

            'now adapt dates to Lotus Notes rule
            If blsAllDayEvent Then
                utils.Log("ConvertApptToCItem - before CalCorrection", CLASS_NAME, "ConvertApptToCItem")
                strEndDateTime = CalCorrection(strEndDateTime)
                utils.Log("ConvertApptToCItem - after CalCorrection", CLASS_NAME, "ConvertApptToCItem")
            End If
            .StartDate = strStartDateTime
            .EndDate = strEndDateTime

            ' strStartTime and strEndTime are no longer needed for the all-day test and are reused
            ' here as throwaway outputs.
            .Created = ApptDateValue(Appt, STRUCTURE_FIELD_ENTRY_DAT, STRUCTURE_FIELD_ENTRY_TIM, strStartTime)

            Dim dtmLastModified As Date
            Dim strChangeDAT As String
            strChangeDAT = ApptDateValue(Appt, STRUCTURE_FIELD_CHANGE_DAT, STRUCTURE_FIELD_CHANGE_TIM, strEndTime)

            ' A change stamp that is empty or equals "00:00:00" counts as missing. Only
            ' LastModified is converted to UTC below; Created keeps the value built from the row.
            If Len(strChangeDAT) > 0 And strChangeDAT <> TIMEBASE Then
                .LastModified = strChangeDAT
            Else
                'R/3 doesn't supply the timestamp of the last modification, so use the time of
                'the creation
                .LastModified = .Created
            End If
            ' LastModified is parsed, converted with utils.Date2UTC and formatted again, so the
            ' item reports it in UTC.
            dtmLastModified = utils.convertStrToDate(.LastModified)
            dtmLastModified = utils.Date2UTC(dtmLastModified)
            .LastModified = utils.convertDateToStr(dtmLastModified)

            ' MAINT_ID 1 maps to SENT, 2 to ACCEPTED and 3 to DECLINED. Any other value, including
            ' the 0 from non-numeric text, gives TENTATIVE, while DBNull falls back to 2 and so to
            ' ACCEPTED.
            Select Case ApptLongValue(Appt, STRUCTURE_FIELD_MAINT_ID, 2)
                Case "1"
                    .Status = "SENT"
                Case "2"
                    .Status = "ACCEPTED"
                Case "3"
                    .Status = "DECLINED"
                Case Else
                    .Status = "TENTATIVE"
            End Select

            ' The item is flagged as added; this method does not tell new entries from known ones.
            .SyncAction = CItem.CItemActionsStatus.Added

        End With

        ConvertApptToCItem = objCItem
        'once validated, RFC data can be freed up
        objUserProperty = Nothing
        objCItem = Nothing

        utils.Log("leaving", CLASS_NAME, "ConvertApptToCItem")
        Exit Function
ProcError:
        Dim intError As Integer = Err.Number
        Dim strError As String = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        ConvertApptToCItem = Nothing
        objUserProperty = Nothing
        ' Errors are ignored here, so this line does not fail when objCItem was never created.
        objCItem.UserProperties = Nothing
        objCItem = Nothing
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "ConvertApptToCItem")
        If ErrorHandler.sapError(CLASS_NAME, "ConvertApptToCItem", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools ConvertApptToCItem: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Reads one entry of the session owner by its R/3 ID through DAY_COVERING_GET_WITH_KEY and
    ''' returns it as a CItem. It returns Nothing when the module is missing, when the call fails
    ''' (ResultText then holds the exception text), or when an error is trapped. A DBNull ID is sent
    ''' as empty text.
    ''' </summary>
    Friend Function readAppointment(ByRef ItemID As Object, ByRef ResultText As String) As CItem
        Dim strAppointmentID As String

        Dim lobjReadAppointment As Object
        Dim lobjAppointments As Object
        Dim lobjAppointmentBody As Object
        Dim lobjAppointmentBodyLine As Object
        Dim convResult As CItem = Nothing

        On Error GoTo ProcError
        utils.Log("entering", CLASS_NAME, "readAppointment")
        ResultText = NONE
        readAppointment = Nothing
        'get index id
        If IsDBNull(ItemID) Then
            strAppointmentID = NONE
        Else
            strAppointmentID = CStr(ItemID)
        End If
        utils.Log("readAppointment 0", CLASS_NAME, "readAppointment")
        lobjReadAppointment = Activity(FUNCTION_READ_APPOINTMENT)
        If Not lobjReadAppointment Is Nothing Then
            'check call status whether a valid call with response can be expected
            utils.Log("readAppointment 1a", CLASS_NAME, "readAppointment")
            With lobjReadAppointment
                'provide R/3 parameters for selection
                .Exports(FUNCTION_READ_APPOINTMENT_TOR3_OWNER) = mstrOwner
                .Exports(FUNCTION_READ_APPOINTMENT_TOR3_ID) = strAppointmentID
                utils.Log("readAppointment 1b", CLASS_NAME, "readAppointment")
                'now start the import call
                If .Call = True Then
                    utils.Log("readAppointment 2a", CLASS_NAME, "readAppointment")
                    'open resource
                    lobjAppointments = .Imports(FUNCTION_READ_APPOINTMENT_FROMR3_DAY_COVERING)

                    If Not (lobjAppointments Is Nothing) Then
                        utils.Log("readAppointment 2b", CLASS_NAME, "readAppointment")
                        'build CItems first
                        convResult = ConvertApptToCItem(lobjAppointments)
                        ' The result is assigned before the body text is appended. Since CItem is
                        ' a class, the lines added below still appear in the returned item, and
                        ' clearing convResult later only drops the local reference.
                        readAppointment = convResult
                        utils.Log("readAppointment 2c", CLASS_NAME, "readAppointment")
                        'check for long text
                        If mbSCText Then
                            Dim objPK As Object
                            Dim lintBodyPKLength As Integer
                            utils.Log("readAppointment 3a", CLASS_NAME, "readAppointment")
                            'one PK defines the lines of the CItem active right now
                            objPK = .Imports(FUNCTION_READ_APPOINTMENT_FROMR3_BODY_PK)
                            ' PK_LENGTH is the real text length, and the joined lines are cut to
                            ' it below. Example: two stored lines of 255 characters with PK_LENGTH
                            ' 300 give 510 characters, of which the first 300 are kept.
                            lintBodyPKLength = ApptValue(objPK, STRUCTURE_FIELD_BODY_PKLIST_PK_LENGTH)
                            'open resource
                            lobjAppointmentBody = .Tables(FUNCTION_READ_APPOINTMENT_FROMR3_BODY).Rows
                            utils.Log("readAppointment 3b", CLASS_NAME, "readAppointment")
                            For Each lobjAppointmentBodyLine In lobjAppointmentBody
                                'add next line to description
                                utils.Log("IsNothing(objBodyline): " & IsNothing(lobjAppointmentBodyLine), CLASS_NAME, "readAppointment")
                                utils.Log("ApptValue(objBodyLine, STRUCTURE_FIELD_SOLI_LINE): " & ApptValue(lobjAppointmentBodyLine, STRUCTURE_FIELD_SOLI_LINE), CLASS_NAME, "readAppointment")
                                utils.Log("R3BodyToText(ApptValue(objBodyLine, STRUCTURE_FIELD_SOLI_LINE)): " & R3BodyToText(ApptValue(lobjAppointmentBodyLine, STRUCTURE_FIELD_SOLI_LINE)), CLASS_NAME, "readAppointment")
                                ' Each BODY row's LINE is passed through R3BodyToText and appended
                                ' with no separator between lines.
                                convResult.Description = convResult.Description & R3BodyToText(ApptValue(lobjAppointmentBodyLine, STRUCTURE_FIELD_SOLI_LINE))
                                utils.Log("next", CLASS_NAME, "readAppointment")
                            Next
                            utils.Log("readAppointment 3c", CLASS_NAME, "readAppointment")
                            'now cut the body trailing rubbish to the length of the real module
                            convResult.Description = Left(convResult.Description, lintBodyPKLength)
                            utils.Log("readAppointment 3d", CLASS_NAME, "readAppointment")
                        End If
                        'don`t forgett to clean up
                        convResult = Nothing
                        lobjAppointments = Nothing
                    End If
                Else
                    'something went wrong in calling the function
                    utils.Log("readAppointment 4a", CLASS_NAME, "readAppointment")
                    On Error Resume Next
                    ResultText = NONE
                    ResultText = .Exception
                    On Error GoTo ProcError
                    If Len(ResultText) > 0 Then
                        utils.Log("exception: " & ResultText, CLASS_NAME, "readAppointment")
                    End If
                    utils.Log("readAppointment 4b", CLASS_NAME, "readAppointment")
                End If
            End With
            lobjReadAppointment = Nothing
        End If

        If convResult Is Nothing Then
            utils.Log("leaving without any item for index " & strAppointmentID, CLASS_NAME, "readAppointment")
        Else
            utils.Log("leaving with an item for index " & strAppointmentID, CLASS_NAME, "readAppointment")
        End If
        Exit Function
ProcError:
        If Not IsNothing(Err.GetException()) Then
            utils.Log(Err.GetException().ToString(), CLASS_NAME, "readAppointment")
        End If
        Dim intError As Integer = Err.Number
        Dim strError As String = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        readAppointment = Nothing
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "readAppointment")
        If ErrorHandler.sapError(CLASS_NAME, "readAppointment", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools readAppointment: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Builds one read-only, all-day, busy CItem per row of HOLIDAY_GET, using the owner's holiday
    ''' and factory calendars. If SCHEDULE_OWNER_ATTRIBUTES_GET fails, both calendar names are sent
    ''' empty. ApptCollection is replaced only when HOLIDAY_GET succeeds; otherwise it keeps what
    ''' the caller passed. A trapped error returns its number.
    ''' </summary>
    Friend Function allHolidays(ByRef Start As Date, ByRef Finish As Date, _
                                ByRef ApptCollection As CItems, ByRef ResultText As String) As Integer

        Dim objCItem As CItem
        Dim lobjOwnerAttributes As Object
        Dim lobjOwnerAttributeValues As Object
        Dim lobjHolidayCall As Object
        Dim lobjHolidaysAppointments As Object
        Dim lobjHolidaysAppointment As Object
        Dim objUserProperty As CalBase.UserProperty
        Dim lstrHolidayCalender As String = NONE
        Dim lstrFactoryCalender As String = NONE

        On Error GoTo ProcError
        utils.Log("entering", CLASS_NAME, "allHolidays")
        'assume no error
        allHolidays = 0
        lobjOwnerAttributes = Activity(FUNCTION_SCHEDULE_OWNER_AGET)
        ' A missing owner-attributes module is not treated as an error; the calendar names simply
        ' stay empty.
        If Not lobjOwnerAttributes Is Nothing Then
            'fixed selection option is user
            lobjOwnerAttributes.Exports(FUNCTION_SCHEDULE_OWNER) = mstrOwner
            'all calendars are user based
            If lobjOwnerAttributes.Call = True Then
                lobjOwnerAttributeValues = lobjOwnerAttributes.Imports(FUNCTION_SCHEDULE_OWNER_ATTRIBUTES)
                ' The two calendar names are the HOLIDAYCAL and FACTORYCAL fields of the
                ' OWNER_ATTRIBUTES structure.
                lstrHolidayCalender = lobjOwnerAttributeValues.Value("HOLIDAYCAL")
                lstrFactoryCalender = lobjOwnerAttributeValues.Value("FACTORYCAL")
            Else
                'something went wrong in calling the function
                On Error Resume Next
                ResultText = NONE
                ResultText = lobjOwnerAttributes.Exception
                On Error GoTo ProcError
                If Len(ResultText) > 0 Then
                    utils.Log("exception: " & ResultText, CLASS_NAME, "allHolidays")
                End If
            End If
        End If
        lobjOwnerAttributes = Nothing
        lobjOwnerAttributeValues = Nothing

        'no check of date range starting in the past
        If Not IsDBNull(Start) And Not IsDBNull(Finish) Then
            'no possible selection check of time range ending before start date
            'R/3 has to check, which information has to be returned - user or object
            If DateDiff(DateInterval.Second, Start, Finish) >= 0 Then
                lobjHolidayCall = Activity(FUNCTION_HOLIDAY_GET)
                If Not lobjHolidayCall Is Nothing Then
                    'prepare time range parameters -
                    'necessary to read also appointments starting before but ending 
                    'within the period
                    'must be defined, no default provided by R/3 without this parameters
                    With lobjHolidayCall
                        .Exports(FUNCTION_HOLIDAY_GET_DATE_FROM) = R3DatePart(Start)
                        .Exports(FUNCTION_HOLIDAY_GET_DATE_TO) = R3DatePart(Finish)
                        .Exports(FUNCTION_HOLIDAY_GET_HCALENDAR) = lstrHolidayCalender
                        .Exports(FUNCTION_HOLIDAY_GET_FCALENDAR) = lstrFactoryCalender
                        'prepare return of data
                        If .Call = True Then
                            ApptCollection = New CItems
                            'open resource
                            lobjHolidaysAppointments = .Tables(FUNCTION_HOLIDAY_GET_HOLIDAYS).Rows
                            'fill AppointmentCollection
                            For Each lobjHolidaysAppointment In lobjHolidaysAppointments
                                'Instance of Holiday as CItem
                                objCItem = New CItem
                                With objCItem
                                    ' Only the start date is set, from the DATE field. The item
                                    ' gets no end date, and its all-day flag is stored as the text
                                    ' "True" rather than a Boolean.
                                    .StartDate = ApptValue(lobjHolidaysAppointment, STRUCTURE_FIELD_DATE, STRUCTURE_FIELD_DATE)
                                    .UserProperties = New UserProperties
                                    objUserProperty = .UserProperties.Add("AllDayEvent")
                                    objUserProperty.Value = "True"
                                    objUserProperty.ValueType = GetType(String).Name
                                    objUserProperty = .UserProperties.Add("Categories")
                                    objUserProperty.ValueType = GetType(String).Name

                                    ' The category is built from two flags. A FREEDAY row gets
                                    ' ErrorHandler text 4140 as category and subject. A HOLIDAY
                                    ' row takes its subject from TXT_LONG and adds text 4141 to
                                    ' the category, joined by "; " when the first text is already
                                    ' there. A row with both flags ends with both texts in the
                                    ' category and the holiday name as subject.
                                    If Len(Trim(ApptValue(lobjHolidaysAppointment, STRUCTURE_FIELD_FREEDAY))) > 0 Then
                                        'operational or notational weekend
                                        objUserProperty.Value = ErrorHandler.sapText(4140)
                                        .Subject = ErrorHandler.sapText(4140)
                                    End If
                                    If Len(Trim(ApptValue(lobjHolidaysAppointment, STRUCTURE_FIELD_HOLIDAY))) > 0 Then
                                        .Subject = ApptValue(lobjHolidaysAppointment, STRUCTURE_FIELD_TXT_LONG)
                                        If Len(Trim(objUserProperty.Value)) = 0 Then
                                            objUserProperty.Value = ErrorHandler.sapText(4141)
                                        Else
                                            objUserProperty.Value = objUserProperty.Value & "; " & ErrorHandler.sapText(4141)
                                        End If
                                    End If


                                    .Location = NONE
                                    .Classification = "PUBLIC"
                                    .Description = NONE
                                    .Priority = "2"
                                    ' Holidays are written as busy and public, with no UID and no
                                    ' description.
                                    .Transparency = "0"
                                    .UID = NONE
                                    .URL = NONE

                                    'now for the info values, only possible to use user defined
                                    'properties as the column in calendar is already in use
                                    objUserProperty = .UserProperties.Add("AppointmentType")
                                    objUserProperty.Value = NONE
                                    objUserProperty.ValueType = GetType(String).Name
                                    objUserProperty = .UserProperties.Add("AppointmentTypeKey")
                                    objUserProperty.Value = NONE
                                    objUserProperty.ValueType = GetType(String).Name
                                    objUserProperty = .UserProperties.Add("ReadOnly")
                                    objUserProperty.Value = "True"
                                    objUserProperty.ValueType = GetType(String).Name
                                    objUserProperty = .UserProperties.Add("SisterKey")
                                    objUserProperty.Value = NONE
                                    objUserProperty.ValueType = GetType(String).Name
                                    objUserProperty = .UserProperties.Add("TypeSpecificData")
                                    objUserProperty.Value = NONE
                                    objUserProperty.ValueType = GetType(String).Name
                                End With
                                'write to collection
                                ApptCollection.AddExistingItem(objCItem)
                            Next
                            'free up RFC data
                            objCItem = Nothing
                            lobjHolidaysAppointment = Nothing
                            lobjHolidaysAppointments = Nothing
                        Else
                            'something went wrong in calling the function
                            On Error Resume Next
                            ResultText = NONE
                            ResultText = .Exception
                            On Error GoTo ProcError
                            If Len(ResultText) > 0 Then
                                utils.Log("exception: " & ResultText, CLASS_NAME, "allHolidays")
                            End If
                        End If
                    End With
                    lobjHolidayCall = Nothing
                End If
            End If
        End If

        Dim strIndex As String

        If IsDBNull(Start) Then
            strIndex = "any date"
        Else
            strIndex = Start
        End If

        strIndex = strIndex & " to "

        If IsDBNull(Finish) Then
            strIndex = strIndex & "any date"
        Else
            strIndex = strIndex & Finish
        End If

        If ApptCollection Is Nothing Then
            utils.Log("leaving without any item for range " & strIndex, CLASS_NAME, "allHolidays")
        Else
            utils.Log("leaving with " & ApptCollection.Count & "  items for index " & strIndex, CLASS_NAME, "allHolidays")
        End If

        Exit Function
ProcError:
        ' Any trapped error returns its number; ApptCollection may then hold the holidays added
        ' before the failure.
        allHolidays = Err.Number
        ErrorHandler.sapError(CLASS_NAME, "allHolidays", Nothing, Nothing, False, Nothing, False)

    End Function

    ''' <summary>
    ''' Reads the session owner's entries between Start and Finish through DAY_COVERING_GET:
    ''' dominant entries first, then ordinary ones, each converted by ConvertApptToCItem. When body
    ''' text is supported, the text lines are matched to entries afterwards. It returns 0 with
    ''' ApptCollection Nothing when nothing was read, and the trapped error number when an error
    ''' occurs.
    ''' </summary>
    Friend Function allAppointments(ByRef Start As Date, ByRef Finish As Date, _
                                    ByRef ApptCollection As CItems, ByRef ResultText As String) As Integer
        On Error GoTo ProcError
        utils.Log("entering", CLASS_NAME, "allAppointment")
        'assume no error
        allAppointments = 0
        ' ApptCollection is cleared first, so Nothing on return means the read did not happen or
        ' failed.
        ApptCollection = Nothing
        ResultText = ""

        If Not IsDBNull(Start) And Not IsDBNull(Finish) Then
            'no possible selection check of time range ending before start date
            'R/3 has to check, which information has to be returned - user or object
            If DateDiff(DateInterval.Second, Start, Finish) >= 0 Then
                Dim objSelectRange As Object
                Dim objSelectRangeRows As Object
                Dim objSelectRangeRow As Object
                Dim objSelectAppointments As Object
                Dim objSelectAppointment As Object
                Dim objSelectAppointmentPKList As Object
                Dim objSelectAppointmentPK As Object
                Dim objSelectAppointmentBodyLines As Object
                Dim objSelectAppointmentBodyLine As Object
                Dim objCItem As CItem
                Dim intBodyPKLength As Integer
                Dim intBodyPKLines As Integer
                Dim intBodyPKStartLine As Integer
                Dim intBodyPKEndLine As Integer
                Dim strKey As String
                Dim strTextID As String

                objSelectRange = Activity(FUNCTION_READ_RANGE)
                If Not objSelectRange Is Nothing Then
                    'the owner has to be extract from configuration file
                    With objSelectRange
                        'prepare time range parameters -
                        'necessary to read also appointments starting before but ending 
                        'within the period
                        'must be defined, no default provided by R/3 without this parameters
                        Finish = R3Correction(Start, Finish)

                        .Exports(FUNCTION_READ_RANGE_TOR3_DATE_FROM) = R3DatePart(Start)
                        .Exports(FUNCTION_READ_RANGE_TOR3_DATE_TO) = R3DatePart(Finish)

                        'to query all entries - own and/or distribution list
                        objSelectRangeRows = .Tables(FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST).Rows

                        If Not objSelectRangeRows Is Nothing Then
                            'prepare R/3 query
                            objSelectRangeRow = objSelectRangeRows.Add()
                            If Not objSelectRangeRow Is Nothing Then
                                ' A single selection row with the owner and a blank DISTR_INDI
                                ' asks for the owner's own calendar.
                                objSelectRangeRow(FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST_OWNER) = mstrOwner
                                objSelectRangeRow(FUNCTION_READ_RANGE_TOR3_OWNER_OR_DISTR_LIST_DISTR_INDI) = " "
                                'all calendars are user based
                                If .Call = True Then
                                    'open resource,  first dominants

                                    ApptCollection = New CItems
                                    ' The two maps exist only for this call and link body texts to
                                    ' entries whose text ID is not their UID.
                                    Dim CMapAppointment As New Collection
                                    Dim CMapBodyText As New Collection
                                    Dim objKey As Object

                                    objSelectAppointments = .Tables(FUNCTION_READ_RANGE_FROMR3_DOMINANTS).Rows
                                    'fill AppointmentCollection
                                    For Each objSelectAppointment In objSelectAppointments
                                        objCItem = ConvertApptToCItem(objSelectAppointment)
                                        'simply add to collection
                                        ApptCollection.AddExistingItem(objCItem)

                                        strTextID = ApptValue(objSelectAppointment, STRUCTURE_FIELD_TXT_PUB_ID)
                                        ' Entries that carry a TXT_PUB_ID are remembered twice: by
                                        ' UID in CMapAppointment, and under the key
                                        ' "UID§TXT_PUB_ID" in CMapBodyText, so a body named by its
                                        ' text ID can still be traced to its entry. Two entries
                                        ' with the same UID make Collection.Add raise, which sends
                                        ' the whole read to the error path.
                                        If Len(Trim(strTextID)) > 0 Then
                                            CMapAppointment.Add(objCItem, objCItem.UID, Nothing, Nothing)
                                            objKey = objCItem.UID & "§" & strTextID
                                            CMapBodyText.Add(objKey, CStr(objKey), Nothing, Nothing)
                                        End If

                                    Next

                                    objSelectAppointments = .Tables(FUNCTION_READ_RANGE_FROMR3_APPOINTMENTS).Rows

                                    'fill AppointmentCollection
                                    For Each objSelectAppointment In objSelectAppointments

                                        ' Ordinary entries are registered the same way as
                                        ' dominants; they are added to the result after the text
                                        ' maps rather than before.
                                        objCItem = ConvertApptToCItem(objSelectAppointment)
                                        strTextID = ApptValue(objSelectAppointment, STRUCTURE_FIELD_TXT_PUB_ID)
                                        If Len(Trim(strTextID)) > 0 Then
                                            CMapAppointment.Add(objCItem, objCItem.UID, Nothing, Nothing)
                                            objKey = objCItem.UID & "§" & strTextID
                                            CMapBodyText.Add(objKey, CStr(objKey), Nothing, Nothing)
                                        End If

                                        ApptCollection.AddExistingItem(objCItem)
                                    Next

                                    ' All body handling is skipped when R/3 does not report the
                                    ' body capability, and the descriptions keep their
                                    ' placeholder.
                                    If mbSCText Then

                                        Dim lstrUID As String
                                        Dim lintSeparatorPos As Integer
                                        Dim lstrTextID As String

                                        Dim lcolItemsToUpdate As Collection
                                        lcolItemsToUpdate = New Collection

                                        ' Meeting entries are also indexed by the part of their
                                        ' UID after the separator, their GENAPPT_ID, so a body ID
                                        ' equal to a GENAPPT_ID finds its entry.
                                        For Each objCItem In ApptCollection
                                            If InStr(1, objCItem.UID, SEPARATOR) > 0 Then
                                                lcolItemsToUpdate.Add(objCItem, Mid(objCItem.UID, InStr(1, objCItem.UID, SEPARATOR) + 1, Len(objCItem.UID)))
                                            End If
                                        Next

                                        'get the pklist second, so no real trailing line will be retrieved
                                        objSelectAppointmentPKList = .Tables(FUNCTION_READ_RANGE_FROMR3_BODY_PKLIST).Rows

                                        'open resource for the content itself
                                        objSelectAppointmentBodyLines = .Tables(FUNCTION_READ_RANGE_FROMR3_BODY_LIST).Rows

                                        'now get the body text
                                        For Each objSelectAppointmentPK In objSelectAppointmentPKList
                                            ' Each BODY_PKLIST row gives an entry ID, the total
                                            ' text length, the number of lines, and the index of
                                            ' the first line within BODY_LIST.
                                            strKey = ApptValue(objSelectAppointmentPK, STRUCTURE_FIELD_BODY_PKLIST_ID)
                                            intBodyPKLength = ApptValue(objSelectAppointmentPK, STRUCTURE_FIELD_BODY_PKLIST_PK_LENGTH)
                                            intBodyPKLines = ApptValue(objSelectAppointmentPK, STRUCTURE_FIELD_BODY_PKLIST_PK_LINES)
                                            intBodyPKStartLine = ApptValue(objSelectAppointmentPK, STRUCTURE_FIELD_BODY_PKLIST_PK_START)
                                            'if not in thae main list
                                            objCItem = ApptCollection(strKey)
                                            If objCItem Is Nothing Then
                                                On Error Resume Next
                                                objCItem = lcolItemsToUpdate.Item(strKey)
                                                On Error GoTo ProcError
                                            End If
                                            If (objCItem Is Nothing) And (CMapAppointment.Count > 0) Then

                                                'obtain objCItem for a deleted creator
                                                For Each objKey In CMapBodyText
                                                    ' Each map key is split at its first "§"; for
                                                    ' example, "100;200§T9" gives UID "100;200" and text
                                                    ' ID "T9". A matched key is removed, so the same map
                                                    ' entry cannot be matched by a later body.
                                                    lintSeparatorPos = InStr(1, CStr(objKey), "§", CompareMethod.Binary)
                                                    lstrUID = Left(CStr(objKey), lintSeparatorPos - 1)
                                                    lstrTextID = Right(CStr(objKey), Len(objKey) - lintSeparatorPos)
                                                    If strKey = lstrTextID Then
                                                        objCItem = CMapAppointment.Item(lstrUID)
                                                        CMapBodyText.Remove(objKey)
                                                        Exit For
                                                    End If
                                                Next

                                            End If
                                            If Not objCItem Is Nothing Then
                                                ' The lines run from PK_START over PK_LINES rows:
                                                ' for PK_START 4 and PK_LINES 3, rows 4, 5 and 6 of
                                                ' BODY_LIST are joined. The description is then cut
                                                ' to PK_LENGTH characters.
                                                intBodyPKEndLine = intBodyPKStartLine + intBodyPKLines - 1
                                                For intLineIndex As Integer = intBodyPKStartLine To intBodyPKEndLine
                                                    objSelectAppointmentBodyLine = objSelectAppointmentBodyLines(intLineIndex)
                                                    objCItem.Description = objCItem.Description & R3BodyToText(ApptValue(objSelectAppointmentBodyLine, STRUCTURE_FIELD_SOLI_LINE))
                                                Next
                                                'now cut the body trailing rubbish to the length of the real module
                                                objCItem.Description = Mid(objCItem.Description, 1, intBodyPKLength)
                                            Else
                                                utils.Log("No CItem for body text with ID " & strKey, CLASS_NAME, "allAppointment")
                                            End If
                                        Next

                                        'give back RFC data
                                        lcolItemsToUpdate = Nothing

                                        CMapAppointment = Nothing
                                    End If

                                    objCItem = Nothing
                                    objSelectAppointment = Nothing
                                    objSelectAppointments = Nothing
                                Else
                                    'something went wrong in calling the function
                                    On Error Resume Next
                                    ResultText = NONE
                                    ResultText = objSelectRange.Exception
                                    On Error GoTo ProcError
                                    If Len(ResultText) > 0 Then
                                        utils.Log("exception: " & ResultText, CLASS_NAME, "allAppointment")
                                    End If
                                End If
                                objSelectRangeRow = Nothing
                            End If
                            objSelectRangeRows = Nothing
                        End If
                    End With
                    objSelectRange = Nothing
                End If
            End If
        End If


        Dim strIndex As String

        If IsDBNull(Start) Then
            strIndex = "any date"
        Else
            strIndex = Start
        End If

        strIndex = strIndex & " to "

        If IsDBNull(Finish) Then
            strIndex = strIndex & "any date"
        Else
            strIndex = strIndex & Finish
        End If

        If ApptCollection Is Nothing Then
            utils.Log("leaving without any item for range " & strIndex, CLASS_NAME, "allAppointment")
        Else
            utils.Log("leaving with " & ApptCollection.Count & "  items for index " & strIndex, CLASS_NAME, "allAppointment")
        End If
        Exit Function
ProcError:
        Dim intError As Integer = Err.Number
        Dim strError As String = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        ' A trapped error returns its number and discards any partly built collection.
        allAppointments = intError
        ApptCollection = Nothing
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "allAppointment")
        If ErrorHandler.sapError(CLASS_NAME, "allAppointment", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools allAppointment: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Creates an R/3 entry for CItem. Items without a subject are refused. Busy all-day items
    ''' without attendees go to the dominant module and everything else to APPT_CREATE. On success,
    ''' the new UID, Created and LastModified are copied into CItem and 0 is returned. Every other
    ''' outcome returns -2147219990, or the raw number of a trapped error.
    ''' </summary>
    Friend Function InsertAppointment(ByRef CItem As CItem, ByRef ResultText As String) As Integer
        Dim objAddAppointment As Object
        Dim objInsertAppointments As Object
        Dim objInsertAppointment As Object
        Dim objErrorMessage As Object
        Dim objCItem As CItem
        Dim intError As Integer
        Dim strError As String

        On Error GoTo ProcError
        utils.Log("entering", CLASS_NAME, "insertAppointment")
        'assume no error
        InsertAppointment = 0
        ResultText = NONE

        ' A Nothing item skips all work and falls through to the failure code.
        If Not (CItem Is Nothing) Then

            If Len(Trim(CItem.Subject)) = 0 Then
                utils.Log("item without subject, no insert", CLASS_NAME, "insertAppointment")
                InsertAppointment = -2147219990
                ResultText = ErrorHandler.sapText(-2147219908)
                Exit Function
            End If
            Dim ldtStartDateTime As Object
            Dim ldtEndDateTime As Object
            Dim blsDominant As Boolean
            Dim lstrStartTime As String
            Dim lstrEndTime As String
            Dim intErrCode As Integer
            Dim objAppointmentParticipants As Object
            Dim objPartipiant As Object
            Dim attende As Attendee

            ' Attendees rule out the dominant module, so a busy all-day meeting is sent as an
            ' ordinary appointment.
            blsDominant = R3Dominant(CItem)
            If blsDominant Then
                'R/3 only supports free busy dominant dates at the moment
                If CItem.Attendees.Count > 0 Then blsDominant = False
            End If

            ' The loop body normally runs once and leaves by Exit Do at its end; Continue Do
            ' repeats it only for the single retry below. Each pass gets a freshly cleared
            ' function object from Activity, so all exports and tables are filled again.
            Do

                If blsDominant Then
                    objAddAppointment = Activity(FUNCTION_INSERT_DOMINANT)
                Else
                    objAddAppointment = Activity(FUNCTION_INSERT_APPOINTMENT)
                End If

                If Not objAddAppointment Is Nothing Then

                    ldtStartDateTime = CItem.StartDate
                    ldtEndDateTime = CItem.EndDate

                    ' Dominant entries carry only dates: the end moves back a minute and both
                    ' times are sent as "000000". An ordinary all-day item also has its end moved
                    ' back and then sends real times. For a day from 00:00 to 00:00 of the next
                    ' day, this gives DATE_TO equal to DATE_FROM and TIME_TO "235900".
                    If blsDominant Then
                        ldtEndDateTime = R3Correction(ldtStartDateTime, ldtEndDateTime)
                        lstrStartTime = VALUE_R3_TIME_DAYSTART
                        lstrEndTime = VALUE_R3_TIME_DAYSTART
                    Else
                        If R3AllDay(CItem) Then
                            ldtEndDateTime = R3Correction(ldtStartDateTime, ldtEndDateTime)
                        End If
                        'convert CItem date+time to R/3 format
                        lstrStartTime = R3TimePart(ldtStartDateTime)
                        lstrEndTime = R3TimePart(ldtEndDateTime)
                    End If
                    'parameters common for all types of items - appointments & events
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_FROM) = R3DatePart(ldtStartDateTime)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_TO) = R3DatePart(ldtEndDateTime)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_FROM) = lstrStartTime
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_TO) = lstrEndTime
                    ' Optional values are cut to the R/3 field widths. Subject and location pass
                    ' through Nothing2Empty before truncation, and a missing user property arrives
                    ' as DBNull and is sent as empty text.
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE) = R3Value(UserProperty(CItem, "AppointmentTypeKey"), LEN_R3_SHORT)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DESCRIPTION) = R3Value(Nothing2Empty(CItem.Subject), LEN_R3_LONG)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_ROOM) = R3Value(Nothing2Empty(CItem.Location), LEN_R3_SHORT)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_VISIBILITY) = R3Visibility(CItem)
                    objAddAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE_SPECIFIC_DATA) = R3Value(UserProperty(CItem, "TypeSpecificData"), LEN_R3_MIDDLE)
                    'write long text
                    If mbSCText Then
                        Dim objAppointmentBody As Object
                        Dim objAppointmentBodyLine As Object
                        Dim objAppointmentBodyText As Object
                        Dim strBodyText As String
                        'get body lines
                        objAppointmentBody = objAddAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_TOR3_APPOINTMENT_BODY).Rows
                        'copy body information
                        If Not (objAppointmentBody Is Nothing) And Len(CItem.Description) > 0 Then
                            'To commit this storage to R/3, change any CHR(10)-CHR(13) etc processing to SAP3 acceptable
                            objAppointmentBodyText = CItem.Description
                            ' The text is split into rows of 255 characters. Example: 600
                            ' characters become rows of 255, 255 and 90.
                            strBodyText = TextToR3Body(objAppointmentBodyText)
                            While Len(strBodyText) > R3BODY_LINE_MAX_LENGTH
                                'line can't be longer, final module will be shorter, however
                                'as this is not checked yet, only the maximal allowed length
                                'of a line in R/3 (255) has to be used
                                objAppointmentBodyLine = objAppointmentBody.Add()
                                objAppointmentBodyLine(FUNCTION_UPDATE_APPOINTMENT_TOR3_LINE) = R3Value(strBodyText, R3BODY_LINE_MAX_LENGTH)
                                strBodyText = Mid(strBodyText, R3BODY_LINE_MAX_LENGTH + 1, Len(strBodyText))
                            End While
                            'write last line if necessary
                            If Len(strBodyText) > 0 Then
                                objAppointmentBodyLine = objAppointmentBody.Add()
                                objAppointmentBodyLine(FUNCTION_UPDATE_APPOINTMENT_TOR3_LINE) = R3Value(strBodyText, R3BODY_LINE_MAX_LENGTH)
                            End If
                            objAppointmentBodyLine = Nothing
                            objAppointmentBody = Nothing
                        Else
                            utils.Log("body text update failed: no DAY_COVERING_BODY object ", CLASS_NAME, "insertAppointment")
                        End If
                    End If
                    ' The call depends on the participant table: without it, or if its first row
                    ' cannot be added, no RFC is made and the method ends with the failure code.
                    objAppointmentParticipants = objAddAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPANT_LIST).Rows
                    If Not objAppointmentParticipants Is Nothing Then
                        objPartipiant = objAppointmentParticipants.Add()

                        If Not (objPartipiant Is Nothing) Then
                            ' The first participant row is always the session owner. Attendees
                            ' follow only when their CUType equals the system-client marker set by
                            ' ConvertApptToCItem; attendees with any other CUType are logged and
                            ' not sent.
                            objPartipiant(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN) = mstrOwner
                            objPartipiant(FUNCTION_UPDATE_APPOINTMENT_TOR3_DISTR_INDI) = " "

                            If Not CItem.Attendees Is Nothing Then

                                For Each attende In CItem.Attendees
                                    utils.Log("participan check for Update " & attende.Address, CLASS_NAME, "insertAppointment")
                                    If attende.CUType = mstrR3System & mstrR3Client & "USER" Then
                                        objPartipiant = objAppointmentParticipants.Add()
                                        objPartipiant(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN) = attende.Address
                                        objPartipiant(FUNCTION_UPDATE_APPOINTMENT_TOR3_DISTR_INDI) = " "
                                        utils.Log("participan added for update ", CLASS_NAME, "insertAppointment")
                                    Else
                                        utils.Log("participan no update: Type: " & attende.CUType & " expected: " & mstrR3System & mstrR3Client & "USER", CLASS_NAME, "insertAppointment")
                                    End If
                                Next

                            End If

                            'call the R/3 function and check the response
                            If objAddAppointment.Call = True Then
                                objErrorMessage = objAddAppointment.Imports(FUNCTION_UPDATE_APPOINTMENT_FROMR3_ERROR_MESSAGE)
                                'first of all, check if an error message information is available
                                'if yes and if it is an error, don't process exports, but check errors
                                intErrCode = ErrorNumber(objErrorMessage)
                                If intErrCode < 1 Then
                                    ' R/3 returns one row per participant copy, and the row whose
                                    ' Owner property equals mstrOwner supplies the values for
                                    ' CItem. If no row matches, the loop ends and the failure code
                                    ' is returned even though the call succeeded.
                                    objInsertAppointments = objAddAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT)
                                    If Not objInsertAppointments Is Nothing Then
                                        For intAppointment As Short = 1 To objInsertAppointments.Rows.Count()
                                            objInsertAppointment = objInsertAppointments.Rows(intAppointment)

                                            'may be that the object returned is not initialized
                                            If Not (objInsertAppointment Is Nothing) Then
                                                'always one copy, only the owner has entry time, so this record will be choosen
                                                objCItem = ConvertApptToCItem(objInsertAppointment)
                                                'copy the necessary fields into the appointment and leave the function
                                                If Trim(mstrOwner) = Trim(UserProperty(objCItem, "Owner")) Then
                                                    ' Only UID, Created and LastModified are copied; the
                                                    ' rest of CItem keeps what the caller sent.
                                                    CItem.UID = objCItem.UID
                                                    CItem.Created = objCItem.Created
                                                    CItem.LastModified = objCItem.LastModified
                                                    'don't bother destroying local objects
                                                    objCItem = Nothing
                                                    objInsertAppointment = Nothing
                                                    objInsertAppointments = Nothing
                                                    objAddAppointment = Nothing
                                                    Exit Function
                                                End If
                                            End If
                                        Next
                                    End If
                                Else
                                    ' R/3 error 56 from the dominant module triggers one retry
                                    ' through APPT_CREATE. blsDominant is False afterwards, so a
                                    ' second failure cannot loop again.
                                    If blsDominant And intErrCode = 56 Then
                                        'try one more time as appointment type
                                        blsDominant = False
                                        Continue Do
                                    End If
                                    'something went wrong in R/3
                                    On Error Resume Next
                                    ResultText = NONE
                                    ' The R/3 error text is fetched in the session language, and
                                    ' errors while fetching it are ignored.
                                    ResultText = ErrorMessage(objErrorMessage)
                                    On Error GoTo ProcError
                                    If Len(ResultText) > 0 Then
                                        utils.Log("error: " & ResultText, CLASS_NAME, "insertAppointment")
                                    End If
                                    objErrorMessage = Nothing
                                End If
                            Else
                                'something went wrong in calling the function
                                On Error Resume Next
                                ResultText = NONE
                                ResultText = objAddAppointment.Exception
                                On Error GoTo ProcError
                                If Len(ResultText) > 0 Then
                                    utils.Log("exception: " & ResultText, CLASS_NAME, "insertAppointment")
                                End If
                            End If
                            objPartipiant = Nothing
                        End If
                        objAppointmentParticipants = Nothing
                    End If
                    objAddAppointment = Nothing
                End If                 'not objAddAppointment
                Exit Do
            Loop
        End If


        'no data returned
        If CItem Is Nothing Then
            utils.Log("leaving without any item updated", CLASS_NAME, "insertAppointment")
        Else
            utils.Log("leaving with incorrectly updated item '" & CItem.Subject & "'", CLASS_NAME, "insertAppointment")
        End If
        InsertAppointment = -2147219990
        Exit Function
ProcError:
        intError = Err.Number
        strError = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        InsertAppointment = intError
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "insertAppointment")
        If ErrorHandler.sapError(CLASS_NAME, "insertAppointment", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools insertAppointment: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Sends the changes in CItem to R/3 through APPT_MODIFY, or DOMINANT_APPT_MODIFY for busy
    ''' all-day items. It decodes meeting UIDs, refuses read-only and subjectless items, and fills
    ''' values missing from CItem from the stored entry. On success it copies the new timestamps,
    ''' and for meeting changes the UID, back into CItem. It returns 0 on success, -2147219990 when
    ''' refused or failed, and the raw number of a trapped error.
    ''' </summary>
    Friend Function updateAppointment(ByRef CItem As CItem, ByRef ResultText As String) As Integer
        Dim objCItem As CItem
        Dim objCItemSource As CItem
        Dim attende As Attendee
        Dim objUpdateAppointments As Object
        Dim objUpdatedAppointment As Object
        Dim objUpdateAppointment As Object
        Dim objErrorMessage As Object
        Dim objAppointmentParticipants As Object
        Dim objAppointmentParticipant As Object
        Dim objAppointmentBody As Object
        Dim objAppointmentBodyLine As Object
        Dim objAppointmentBodyText As Object
        Dim strKey As String
        Dim strTail As String
        Dim strDecodedOwner As String = NONE
        Dim strValue As String = NONE
        Dim strStartTime As String
        Dim strEndTime As String
        Dim strResult As String = NONE
        Dim strStartDateTime As String
        Dim strEndDateTime As String
        Dim strBodyText As String
        Dim blsSourceUnread As Boolean
        Dim blsDominant As Boolean
        Dim intError As Integer
        Dim strError As String

        On Error GoTo ProcError

        Dim lbooGetAttendees As Boolean = True
        Dim blnNewMeeting As Boolean = False
        Dim blnLastAP As Boolean = False

        updateAppointment = 0
        ResultText = NONE
        utils.Log("entering", CLASS_NAME, "updateAppointment")

        If Not (CItem Is Nothing) Then
            objCItemSource = Nothing
            ' blsSourceUnread stays True until the stored entry is read. Each fallback below
            ' clears it before calling readAppointment, so the entry is read at most once and
            ' later fallbacks reuse objCItemSource.
            blsSourceUnread = True
            ' strKey is the ID used to read the stored entry, and strTail is the ID sent when the
            ' session owner owns that entry; both are derived from the UID below.
            strKey = CItem.UID
            strTail = NONE

            ' InStr yields a position, and the attendee test is converted to -1 or 0; the two are
            ' combined with a bitwise Or. The block therefore runs when the UID contains a
            ' separator or the item has attendees.
            If InStr(1, strKey, SEPARATOR, CompareMethod.Binary) Or CType(CItem.Attendees.Count >= 1, Integer) Then
                'most probably an external meeting key - needed for update
                'decode key
                If InStr(1, strKey, SEPARATOR, CompareMethod.Binary) Then
                    ' Example: UID "100;200" gives strKey "100" and strTail "200". A compound UID
                    ' with no attendees left sets blnLastAP; that case later sends the stored
                    ' owner as the only participant.
                    strTail = Mid(strKey, InStr(1, strKey, SEPARATOR, CompareMethod.Binary) + 1)
                    strKey = Mid(strKey, 1, InStr(1, strKey, SEPARATOR, CompareMethod.Binary) - 1)
                    If CItem.Attendees.Count = 0 Then
                        blnLastAP = True
                    End If
                Else
                    ' A plain UID with attendees marks an entry that is becoming a meeting, and
                    ' the whole UID serves as tail.
                    blnNewMeeting = True
                    strTail = strKey
                End If
                If blsSourceUnread Then
                    blsSourceUnread = False
                    ' readAppointment reports its problems through strValue, which is reused later
                    ' for export values.
                    objCItemSource = readAppointment(strKey, strValue)
                End If
                If Not (objCItemSource Is Nothing) Then
                    ' The stored entry's Owner, which is the creator for meeting entries, decides
                    ' below whether strTail or strKey is sent.
                    strDecodedOwner = CStr(UserProperty(objCItemSource, "Owner"))
                End If
            End If

            'read only item may not be updated
            If CBool(UserProperty(CItem, "ReadOnly")) _
                Or UserProperty(CItem, "AppointmentType") = "CONTACT" Then

                ' A read-only or CONTACT flag on the item is checked against the stored entry,
                ' read again by its full UID. A stored entry that is not read-only lets the update
                ' go on, while CONTACT items are refused in any case with ErrorHandler text
                ' -2147219911.
                utils.Log("read only item, no update", CLASS_NAME, "updateAppointment")
                objCItem = readAppointment(CItem.UID, strResult)
                ' An entry that cannot be read back is refused too, and the item stays as it is.
                If UserProperty(CItem, "AppointmentType") = "CONTACT" _
                    Or objCItem Is Nothing OrElse CBool(UserProperty(objCItem, "ReadOnly")) Then
                    If Not objCItem Is Nothing Then objCItem.copy(CItem)
                    'get right error message
                    updateAppointment = -2147219990
                    ResultText = ErrorHandler.sapText(-2147219911)
                    Exit Function
                End If
            End If

            ' A blank subject is refused with the same text as a refused insert; the item is reset
            ' from the stored entry when that entry can be read.
            If Len(Trim(CItem.Subject)) = 0 Then
                utils.Log("item without subject, no update", CLASS_NAME, "updateAppointment")
                objCItem = readAppointment(CItem.UID, strResult)
                If Not objCItem Is Nothing Then
                    'ok, back to last state
                    objCItem.copy(CItem)
                End If
                updateAppointment = -2147219990
                ResultText = ErrorHandler.sapText(-2147219908)
                Exit Function
            End If

            blsDominant = R3Dominant(CItem)
            If blsDominant Then
                objUpdateAppointment = Activity(FUNCTION_MODIFY_DOMINANT)
                ' Only the dominant module gets DOMINANT_TYPE, set to "2".
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DOMINANT_TYPE) = VALUE_R3_STATUS_DOMINANT
            Else
                objUpdateAppointment = Activity(FUNCTION_MODIFY_APPOINTMENT)
            End If
            If Not objUpdateAppointment Is Nothing Then
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_OWNER) = mstrOwner
                ' When the session owner is the stored owner, the tail of the UID is sent as ID.
                ' Otherwise the first part is sent and attendees are left out. For a plain UID
                ' without attendees no entry was read and strDecodedOwner stays empty, so the
                ' whole UID goes out as strKey.
                If mstrOwner = strDecodedOwner Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_ID) = strTail
                Else
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_ID) = strKey
                    lbooGetAttendees = False
                End If

                strStartDateTime = CItem.StartDate

                ' Missing start and end stamps are taken from the stored entry, if it can be read.
                If Len(strStartDateTime) < 1 Then
                    If blsSourceUnread Then
                        blsSourceUnread = False
                        objCItemSource = readAppointment(strKey, strValue)
                    End If
                    If Not (objCItemSource Is Nothing) Then
                        strStartDateTime = objCItemSource.StartDate
                    End If
                End If

                strEndDateTime = CItem.EndDate

                If Len(strEndDateTime) < 1 Then
                    If blsSourceUnread Then
                        blsSourceUnread = False
                        objCItemSource = readAppointment(strKey, strValue)
                    End If
                    If Not (objCItemSource Is Nothing) Then
                        strEndDateTime = objCItemSource.EndDate
                    End If
                End If

                ' Date and time handling matches InsertAppointment: dominant entries send only
                ' dates with both times at the day start, and all-day ends move back one minute
                ' before their times are taken.
                If blsDominant Then
                    'operational use is prohibited
                    strEndDateTime = R3Correction(strStartDateTime, strEndDateTime)
                    strStartTime = VALUE_R3_TIME_DAYSTART
                    strEndTime = VALUE_R3_TIME_DAYSTART
                Else
                    'convert CItem date+time to R/3 format
                    If R3AllDay(CItem) Then
                        strEndDateTime = R3Correction(strStartDateTime, strEndDateTime)
                    End If
                    strStartTime = R3TimePart(strStartDateTime)
                    strEndTime = R3TimePart(strEndDateTime)
                End If

                'parameters common for all types of items - appointments & events
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_FROM) = R3DatePart(strStartDateTime)
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DATE_TO) = R3DatePart(strEndDateTime)
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_FROM) = strStartTime
                objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TIME_TO) = strEndTime

                ' Type, subject, room and type data are exported only when non-empty. Activity
                ' cleared the exports, so an empty value leaves the parameter blank in the
                ' request.
                strValue = R3Value(UserProperty(CItem, "AppointmentTypeKey"), LEN_R3_SHORT)
                If Len(strValue) > 0 Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE) = strValue
                End If
                strValue = R3Value(CItem.Subject, LEN_R3_LONG)
                If Len(strValue) > 0 Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_DESCRIPTION) = strValue
                End If
                strValue = R3Value(CItem.Location, LEN_R3_SHORT)
                If Len(strValue) > 0 Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_ROOM) = strValue
                End If

                ' An empty classification would map to visibility 3, so the stored entry's
                ' classification is sent instead. If that entry cannot be read, VISIBILITY is left
                ' blank.
                If Len(CItem.Classification) > 0 Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_VISIBILITY) = R3Visibility(CItem)
                Else
                    If blsSourceUnread Then
                        blsSourceUnread = False
                        objCItemSource = readAppointment(strKey, strValue)
                    End If
                    If Not objCItemSource Is Nothing Then
                        objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_VISIBILITY) = R3Visibility(objCItemSource)
                    End If
                End If

                strValue = R3Value(UserProperty(CItem, "TypeSpecificData"), LEN_R3_MIDDLE)
                If Len(strValue) > 0 Then
                    objUpdateAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_TYPE_SPECIFIC_DATA) = strValue
                End If
                objCItemSource = Nothing
                'setup of parameters depends on owner of the item - if own one, do it, if not, leave it
                If blnLastAP Or Not (CItem.Attendees Is Nothing) And lbooGetAttendees Then

                    objAppointmentParticipants = objUpdateAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPANT_LIST).Rows

                    If Not objAppointmentParticipants Is Nothing Then
                        ' When the last participant remains, only the stored owner is sent as
                        ' participant.
                        If blnLastAP Then
                            objAppointmentParticipant = objAppointmentParticipants.Add()

                            objAppointmentParticipant(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN) = strDecodedOwner
                            objAppointmentParticipant(FUNCTION_UPDATE_APPOINTMENT_TOR3_DISTR_INDI) = " "
                            utils.Log("participan added for update ", CLASS_NAME, "updateAppointment")
                        Else
                            For Each attende In CItem.Attendees

                                utils.Log("participan check for update: " & attende.Address, CLASS_NAME, "updateAppointment")
                                ' Only attendees carrying the system-client CUType are sent.
                                ' Unlike InsertAppointment, the session owner is not added first.
                                If attende.CUType = mstrR3System & mstrR3Client & "USER" Then
                                    objAppointmentParticipant = objAppointmentParticipants.Add()
                                    objAppointmentParticipant(FUNCTION_UPDATE_APPOINTMENT_TOR3_PARTICIPAN) = attende.Address
                                    objAppointmentParticipant(FUNCTION_UPDATE_APPOINTMENT_TOR3_DISTR_INDI) = " "
                                    utils.Log("participan added for update ", CLASS_NAME, "updateAppointment")
                                Else
                                    utils.Log("participan no update: Type: " & attende.CUType & " expected: " & mstrR3System & mstrR3Client & "USER", CLASS_NAME, "updateAppointment")
                                End If

                            Next

                            attende = Nothing
                            objAppointmentParticipants = Nothing

                        End If

                    Else
                        utils.Log("participan update failed: no rows object ", CLASS_NAME, "updateAppointment")
                    End If

                End If

                'update long text, if supported by SC
                If mbSCText Then
                    ' Body text goes to DAY_COVERING_BODY, split into 255-character rows as in
                    ' InsertAppointment. An empty description sends no rows.
                    objAppointmentBody = objUpdateAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_TOR3_DAY_COVERING_BODY).Rows
                    If Not objAppointmentBody Is Nothing And Len(CItem.Description) > 0 Then
                        'To commit this storage to R/3, change any CHR(10)-CHR(13) etc processing to SAP3 acceptable
                        objAppointmentBodyText = CItem.Description
                        strBodyText = TextToR3Body(objAppointmentBodyText)
                        While Len(strBodyText) > R3BODY_LINE_MAX_LENGTH
                            'line can't be longer, final module will be shorter, however
                            'as this is not checked yet, only the maximal allowed length
                            'of a line in R/3 (255) has to be used
                            objAppointmentBodyLine = objAppointmentBody.Add()
                            objAppointmentBodyLine(FUNCTION_UPDATE_APPOINTMENT_TOR3_LINE) = R3Value(strBodyText, R3BODY_LINE_MAX_LENGTH)
                            strBodyText = Mid(strBodyText, R3BODY_LINE_MAX_LENGTH + 1, Len(strBodyText))
                        End While
                        'write last line if necessary
                        If Len(strBodyText) > 0 Then
                            objAppointmentBodyLine = objAppointmentBody.Add()
                            objAppointmentBodyLine(FUNCTION_UPDATE_APPOINTMENT_TOR3_LINE) = R3Value(strBodyText, R3BODY_LINE_MAX_LENGTH)
                        End If
                        objAppointmentBody = Nothing
                    Else
                        utils.Log("body text update failed: no DAY_COVERING_BODY object ", CLASS_NAME, "updateAppointment")
                    End If

                End If

                'save the information
                If objUpdateAppointment.Call = True Then
                    objErrorMessage = objUpdateAppointment.Imports(FUNCTION_UPDATE_APPOINTMENT_FROMR3_ERROR_MESSAGE)
                    'first of all, check if an error message information is available
                    'if yes and if it is an error, don't process exports, but check errors
                    If ErrorNumber(objErrorMessage) < 1 Then
                        ' The changed rows come from APPOINTMENT_MODIFY, or from
                        ' APPOINTMENT_CREATE when that table is missing or empty.
                        objUpdateAppointments = objUpdateAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_MODIFY)

                        If objUpdateAppointments Is Nothing Then
                            objUpdateAppointments = objUpdateAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_CREATE)
                        ElseIf objUpdateAppointments.Rows.Count() = 0 Then
                            objUpdateAppointments = objUpdateAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT_CREATE)
                        End If

                        If Not (objUpdateAppointments Is Nothing) Then
                            For intAppointment As Integer = 1 To objUpdateAppointments.Rows.Count()
                                objUpdatedAppointment = objUpdateAppointments.Rows(intAppointment)

                                'may be that the object returned is not initialized
                                If Not (objUpdatedAppointment Is Nothing) Then
                                    objCItem = ConvertApptToCItem(objUpdatedAppointment)
                                    'copy the necessary fields into the appointment and leave the function
                                    'for deleted meetings
                                    If blnLastAP Or blnNewMeeting Then
                                        If Trim(mstrOwner) = Trim(UserProperty(objCItem, "Owner")) Then
                                            CItem.UID = objCItem.UID
                                            CItem.Created = objCItem.Created
                                            CItem.LastModified = objCItem.LastModified
                                            'don't bother destroying local objects
                                            objCItem = Nothing
                                            objUpdatedAppointment = Nothing
                                            objUpdateAppointments = Nothing
                                            objUpdateAppointment = Nothing
                                            Exit Function
                                        End If
                                    Else
                                        If CItem.UID = objCItem.UID Then
                                            CItem.LastModified = objCItem.LastModified
                                            'don't bother destroying local objects
                                            objCItem = Nothing
                                            objUpdatedAppointment = Nothing
                                            objUpdateAppointments = Nothing
                                            objUpdateAppointment = Nothing
                                            objCItemSource = Nothing
                                            Exit Function
                                        End If
                                    End If

                                End If

                            Next
                            objUpdateAppointments = Nothing
                        End If
                        'no data returned
                        utils.Log("no data returned by R/3 on update ", CLASS_NAME, "updateAppointment")
                        ' A successful call with no matching row still ends here with the 0 set at
                        ' the start; InsertAppointment returns the failure code in that case.
                        objCItem = Nothing
                        objUpdatedAppointment = Nothing
                        objUpdateAppointments = Nothing
                        objUpdateAppointment = Nothing
                        objCItemSource = Nothing
                        Exit Function
                    Else
                        On Error Resume Next
                        ResultText = NONE

                        ' The R/3 error text is fetched with errors ignored and ends up in
                        ' ResultText, while the function falls through to the failure code.
                        ResultText = ErrorMessage(objErrorMessage)
                        On Error GoTo ProcError
                        If Len(ResultText) > 0 Then
                            utils.Log("error: " & ResultText, CLASS_NAME, "updateAppointment")
                        End If

                        objErrorMessage = Nothing
                    End If
                Else
                    On Error Resume Next
                    ResultText = NONE
                    ResultText = objUpdateAppointment.Exception
                    On Error GoTo ProcError
                    If Len(ResultText) > 0 Then
                        utils.Log("exception: " & ResultText, CLASS_NAME, "updateAppointment")
                    End If
                End If
                objUpdateAppointment = Nothing
            End If
        End If

        'no data returned
        If CItem Is Nothing Then
            utils.Log("leaving without any item updated", CLASS_NAME, "updateAppointment")
        Else
            utils.Log("leaving with incorrectly updated item '" & CItem.Subject & "'", CLASS_NAME, "updateAppointment")
        End If
        updateAppointment = -2147219990
        Exit Function
ProcError:
        intError = Err.Number
        strError = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        ' A trapped error returns its number and drops the stored entry read earlier.
        updateAppointment = intError
        objCItemSource = Nothing
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "updateAppointment")
        If ErrorHandler.sapError(CLASS_NAME, "updateAppointment", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools updateAppointment: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Deletes the entry behind CItem through APPT_DELETE, or DOMINANT_APPT_DELETE for busy all-day
    ''' items. Read-only and CONTACT items are refused. On success, the UID and LastModified from
    ''' the returned row are copied into CItem and 0 is returned; otherwise the result is
    ''' -2147219990, or the raw number of a trapped error.
    ''' </summary>
    Friend Function deleteAppointment(ByRef CItem As CItem, ByRef ResultText As String) As Integer
        Dim objCItemSource As CItem
        Dim objCItem As CItem
        Dim objDeleteAppointment As Object
        Dim objDeleteAppointments As Object
        Dim objDeletedAppointment As Object
        Dim objErrorMessage As Object
        Dim intError As Integer
        Dim strError As String
        Dim strDetail As String = NONE
        Dim strDeletedKey As String
        Dim strKey As String

        deleteAppointment = 0
        ResultText = NONE

        On Error GoTo ProcError
        utils.Log("entering", CLASS_NAME, "deleteAppointment")


        If Not (CItem Is Nothing) Then

            strKey = CItem.UID
            If InStr(1, strKey, SEPARATOR, CompareMethod.Binary) Then
                'most probably an entry from a meeting 
                'decode key
                strDeletedKey = Mid(strKey, 1, InStr(1, strKey, SEPARATOR, CompareMethod.Binary) - 1)
                ' Example: UID "100;200" gives strDeletedKey "100" and strKey "200". The stored
                ' entry is read by the first part; if its Owner is not the session owner, the
                ' first part is sent instead. When it cannot be read, the second part is sent, and
                ' a plain UID is sent unchanged.
                strKey = Mid(strKey, InStr(1, strKey, SEPARATOR, CompareMethod.Binary) + 1, Len(strKey))
                objCItemSource = readAppointment(strDeletedKey, strDetail)
                If Not objCItemSource Is Nothing Then
                    'comms the owner-dependency of the keys
                    If Not (mstrOwner = UserProperty(objCItemSource, "Owner")) Then strKey = strDeletedKey
                End If

            End If
            'read only item may not be updated
            If CBool(UserProperty(CItem, "ReadOnly")) _
                Or UserProperty(CItem, "AppointmentType") = "CONTACT" Then

                ' ResultText gets ErrorHandler text -2147219909. Unlike updateAppointment, the
                ' stored entry is not consulted before refusing.
                utils.Log("read only item, no update", CLASS_NAME, "deleteAppointment")
                deleteAppointment = -2147219990
                'set user defined error message
                ResultText = ErrorHandler.sapText(-2147219909)
                Exit Function
            End If
            ' The module is chosen from the item's own transparency and all-day flag, not from the
            ' stored entry.
            If (R3Dominant(CItem) = True) Then
                objDeleteAppointment = Activity(FUNCTION_DELETE_DOMINANT)
            Else
                objDeleteAppointment = Activity(FUNCTION_DELETE_APPOINTMENT)
            End If
            'follow through only, if function is available
            If Not (objDeleteAppointment Is Nothing) Then
                'prepare direction importing data from R/3
                objDeleteAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_OWNER) = mstrOwner
                objDeleteAppointment.Exports(FUNCTION_UPDATE_APPOINTMENT_TOR3_ID) = strKey
                'try to execute the function, if error exit
                If objDeleteAppointment.Call = True Then
                    objErrorMessage = objDeleteAppointment.Imports(FUNCTION_UPDATE_APPOINTMENT_FROMR3_ERROR_MESSAGE)

                    ' As in the other write methods, an ErrorNumber below 1 counts as success.
                    If ErrorNumber(objErrorMessage) < 1 Then
                        objDeleteAppointments = objDeleteAppointment.Tables(FUNCTION_UPDATE_APPOINTMENT_FROMR3_APPOINTMENT)

                        If Not (objDeleteAppointments Is Nothing) Then
                            'there should be only one row
                            If objDeleteAppointments.Rows.Count > 0 Then
                                ' Only the first returned row is used, and only its UID and
                                ' LastModified are copied back.
                                objDeletedAppointment = objDeleteAppointments.Rows(1)
                                If Not (objDeletedAppointment Is Nothing) Then
                                    'copy the necessary fields into the appointment and leave the function
                                    objCItem = ConvertApptToCItem(objDeletedAppointment)
                                    CItem.UID = objCItem.UID
                                    CItem.LastModified = objCItem.LastModified
                                    'don't bother destroying local objects
                                    objCItem = Nothing
                                    objDeletedAppointment = Nothing
                                    objDeleteAppointments = Nothing
                                    objDeleteAppointment = Nothing
                                    Exit Function
                                End If
                            End If
                            'no data returned
                            objDeleteAppointments = Nothing
                        End If
                    Else
                        'something went wrong in calling the function
                        On Error Resume Next
                        ResultText = NONE
                        ResultText = ErrorMessage(objErrorMessage)
                        On Error GoTo ProcError
                        If Len(ResultText) > 0 Then
                            utils.Log("error: " & ResultText, CLASS_NAME, "deleteAppointment")
                        End If

                        objErrorMessage = Nothing
                    End If
                Else
                    'something went wrong in calling the function
                    On Error Resume Next
                    ResultText = NONE
                    ResultText = objDeleteAppointment.Exception
                    On Error GoTo ProcError
                    If Len(ResultText) > 0 Then
                        utils.Log("exception: " & ResultText, CLASS_NAME, "deleteAppointment")
                    End If
                End If
                objDeleteAppointment = Nothing
            End If
        End If
        If CItem Is Nothing Then
            utils.Log("leaving without any item updated", CLASS_NAME, "deleteAppointment")
        Else
            utils.Log("leaving with incorrectly updated item '" & CItem.Subject & "'", CLASS_NAME, "deleteAppointment")
        End If
        deleteAppointment = -2147219990
        Exit Function
ProcError:
        intError = Err.Number
        strError = Err.Description
        'resume to return the already retrieved error number
        Resume ErrProc
ErrProc:
        'the strings or values used during the error handling must not
        'through an error
        On Error Resume Next
        deleteAppointment = intError
        utils.Log("error " & intError & ": " & strError, CLASS_NAME, "deleteAppointment")
        If ErrorHandler.sapError(CLASS_NAME, "deleteAppointment", strError, intError, False, Nothing, False) Then
        Else
            utils.Log("unhandled error " & intError & " at R3Tools deleteAppointment: " & strError, "", "")
        End If
    End Function

    ''' <summary>
    ''' Loads type codes and descriptions in the session language. Both collections are created
    ''' before the RFC, so after a failed call they are empty rather than Nothing, and the lazy
    ''' properties do not try again. Errors are ignored throughout.
    ''' </summary>
    Private Sub GetApptTypeInfo()
        Dim objApptTypes As Object
        Dim objAppt As Object
        Dim objAppts As Object
        Dim strCode As String
        Dim strDescription As String
        On Error Resume Next

        mobjApptTypes = New Collection
        mobjReverseTypes = New Collection

        objApptTypes = Activity(FUNCTION_GET_APPOINTMENT_TYPE)
        If Not objApptTypes Is Nothing Then
            With objApptTypes
                .Exports(FUNCTION_GET_APPOINTMENT_TYPE_TOR3_LANGUAGE) = mstrLanguage
                If .Call = True Then
                    objAppts = .Tables(FUNCTION_GET_APPOINTMENT_TYPE_FROMR3_APPOINTMENT_TYPES).Rows
                    If Not objAppts Is Nothing Then
                        For Each objAppt In objAppts
                            ' APPT_TYPE keys the forward map and TXT_LONG keys the reverse one. A
                            ' repeated key makes Collection.Add raise and the error is skipped, so
                            ' the first pair wins, for example when two codes share one
                            ' description.
                            strCode = objAppt(STRUCTURE_FIELD_APPT_TYPE)
                            strDescription = objAppt(STRUCTURE_FIELD_TXT_LONG)
                            utils.Log("storing info '" & strCode & "' as '" & strDescription & "' and vice versa", CLASS_NAME, "GetApptTypeInfo")
                            mobjApptTypes.Add(strDescription, strCode)
                            mobjReverseTypes.Add(strCode, strDescription)
                        Next
                        objAppts = Nothing
                    End If
                End If
            End With
            objApptTypes = Nothing
        End If
        utils.Log("type info generated", CLASS_NAME, "GetApptTypeInfo")
    End Sub

    ''' <summary>
    ''' Resets the session to its unconnected state; the constructor and Dispose both call it.
    ''' Because mobjR3 and the type caches are cleared, the next access through R3, ApptTypes or
    ''' ReverseTypes builds them again.
    ''' </summary>
    Private Sub SetDefaults()
        mstrOwner = NONE
        mstrLanguage = VALUE_R3_SYSTEM_LANGUAGE
        mobjApptTypes = Nothing
        mobjReverseTypes = Nothing
        mobjR3 = Nothing
        utils.Log("passed", CLASS_NAME, "SetDefaults")
    End Sub

    'class constructor
    Public Sub New()
        MyBase.New()
        utils.Log("entering", CLASS_NAME, "Class_Initialize")
        ' The PATH variable is only written to the log.
        Dim path As String = System.Environment.GetEnvironmentVariable("PATH")
        utils.Log("Path settinngs = " & path, CLASS_NAME, "Class_Initialize")
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Sets the two capability flags from the CAPABILITY_LIST of SC_INTERFACE_VERSION_GET. Both are
    ''' reset to False first, so a missing module or a failed call means no read-only flags from R/3
    ''' and no body text exchange. Errors are ignored throughout.
    ''' </summary>
    Public Sub GetSAPInterfaceVersionInfo()
        mbSCReadOnly = False
        mbSCText = False
        On Error Resume Next
        Dim objSCInterface As Object
        objSCInterface = Activity(FUNCTION_SC_INTERFACE_VERSION_GET)

        If objSCInterface Is Nothing Then
            utils.Log("function not available", CLASS_NAME, "GetSAPInterfaceVersionInfo")
        Else

            If objSCInterface.Call = True Then
                Dim objCapabilities As Object
                Dim objCapability As Object

                objCapabilities = objSCInterface.Tables(FUNCTION_SC_CAPABILITY_LIST).Rows
                If Not objCapabilities Is Nothing Then
                    For Each objCapability In objCapabilities
                        utils.Log("capability found: " & objCapability(FUNCTION_SC_CAPABILITY), CLASS_NAME, "GetSAPInterfaceVersionInfo")
                        ' SC_READONLY_FOR_EXTERNAL makes ConvertApptToCItem use IsR3ReadOnly, and
                        ' SC_BODY enables reading and writing body text; other capability names
                        ' are only logged.
                        Select Case objCapability(FUNCTION_SC_CAPABILITY)
                            Case FUNCTION_SC_READ_ONLY
                                mbSCReadOnly = True
                            Case FUNCTION_SC_BODY
                                mbSCText = True
                        End Select
                    Next
                    Exit Sub
                End If
            Else
                utils.Log("function call failed", CLASS_NAME, "GetSAPInterfaceVersionInfo")
            End If
            objSCInterface = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns its input unchanged.
    ''' </summary>
    Public Function ConvertSAPText(ByRef sapText As String) As String

        Return sapText

    End Function


    ''' <summary>
    ''' Returns the line unchanged. readAppointment and allAppointments pass every body line through
    ''' it, so a conversion of text read from R/3 applies to all reads here.
    ''' </summary>
    Public Function R3BodyToText(ByRef strR3Body As String) As String

        Return strR3Body

    End Function


    ''' <summary>
    ''' Returns the text unchanged. Both write paths pass the description through it before
    ''' splitting it into rows.
    ''' </summary>
    Public Function TextToR3Body(ByRef strText As String) As String

        Return strText

    End Function

    ''' <summary>
    ''' An entry is read-only when any of NO_CREATEE, NO_CHANGEE or NO_DELETEE holds non-blank text.
    ''' ConvertApptToCItem uses this only when R/3 reports the read-only capability.
    ''' </summary>
    Public Function IsR3ReadOnly(ByRef objAppt As Object) As Boolean
        If Len(Trim(ApptValue(objAppt, STRUCTURE_FIELD_NO_CREATEE))) > 0 _
            Or Len(Trim(ApptValue(objAppt, STRUCTURE_FIELD_NO_CHANGEE))) > 0 _
            Or Len(Trim(ApptValue(objAppt, STRUCTURE_FIELD_NO_DELETEE))) > 0 Then

            IsR3ReadOnly = True
        Else
            IsR3ReadOnly = False
        End If
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Logs off an open connection, resets the state and marks the instance disposed; a second
        ' call does nothing. Errors are ignored, so SetDefaults and the disposed flag are reached
        ' even when the connection cannot be queried.
        If Not Me.disposedValue Then
            On Error Resume Next
            ' Reading R3 here attaches or creates an SAPFunctions object if none is held.
            Dim conn As Object = Me.R3.Connection()
            ' Logoff is called only while the connection reports tloRfcConnected.
            If conn.IsConnected() = CRfcConnectionStatus.tloRfcConnected Then
                conn.Logoff()
            End If
            SetDefaults()
            utils.Log("leaving", CLASS_NAME, "Class_Terminate")
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Turns Nothing into empty text before the value reaches R3Value.
    ''' </summary>
    Private Function Nothing2Empty(str As String) As String
        If str Is Nothing Then
            Return ""
        Else
            Return str
        End If
    End Function

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
