Option Explicit

Imports System.Runtime.InteropServices
Imports CalBase
Imports CalBase.utils
Imports CalConnector
Imports CalConnector.ICalEnums

''' <summary>
''' The class that the host creates. It holds one R3Tools and passes each call straight through to
''' it.
''' </summary>
<ProgIdAttribute("Connector_NET.Connector")> Public Class Connector
    Implements IDisposable

    Private Const CLASS_NAME As String = "Connector"

    Private mobjR3Tools As R3Tools

    Public Sub New()
        Log("entering", CLASS_NAME, "Class_Initialize")
        mobjR3Tools = New R3Tools
    End Sub

    ''' <summary>
    ''' LogonString is initCalendar's Logon; VB does not let a parameter share its function's name.
    ''' </summary>
    Public Function Logon(ByRef CurrentUser As String, ByRef LogonString As String, ByRef ResultText As String) As Integer
        Log("entering", CLASS_NAME, "Logon")
        Return mobjR3Tools.initCalendar(CurrentUser, LogonString, ResultText)
    End Function

    Public Function ReadItem(ByVal ItemID As String, ByRef ResultText As String) As CItem
        Log("entering", CLASS_NAME, "ReadItem")
        Return mobjR3Tools.readAppointment(ItemID, ResultText)
    End Function

    Public Function ReadItems(ByVal Start As Date, ByVal Finish As Date, ByRef Items As CItems, ByRef ResultText As String) As Integer
        Log("entering", CLASS_NAME, "ReadItems")
        Return mobjR3Tools.allAppointments(Start, Finish, Items, ResultText)
    End Function

    Public Function ReadHolidays(ByVal Start As Date, ByVal Finish As Date, ByRef Items As CItems, ByRef ResultText As String) As Integer
        Log("entering", CLASS_NAME, "ReadHolidays")
        Return mobjR3Tools.allHolidays(Start, Finish, Items, ResultText)
    End Function

    ''' <summary>
    ''' Inserts, changes or deletes each item by its SyncAction and adds each outcome to the
    ''' returned Results, keyed by the item's UID.
    ''' </summary>
    Public Function WriteItems(ByVal Items As CItems) As IConnectorResults
        Dim objResults As IConnectorResults = New Results
        Dim intResult As Integer
        Dim ciaAction As CItemActions
        Dim strResultText As String = ""

        Log("entering", CLASS_NAME, "WriteItems")
        For Each objItem As CItem In Items
            Select Case objItem.SyncAction
                Case CItem.CItemActionsStatus.Added
                    ciaAction = CItemActions.Insert
                    intResult = mobjR3Tools.InsertAppointment(objItem, strResultText)
                Case CItem.CItemActionsStatus.Modified
                    ciaAction = CItemActions.Update
                    intResult = mobjR3Tools.updateAppointment(objItem, strResultText)
                Case CItem.CItemActionsStatus.Deleted
                    ciaAction = CItemActions.Delete
                    intResult = mobjR3Tools.deleteAppointment(objItem, strResultText)
            End Select
            objResults.Add(intResult, ciaAction, strResultText, objItem, objItem.UID)
        Next
        Log("leaving with " + CStr(objResults.Count) + " results", CLASS_NAME, "WriteItems")
        Return objResults
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Log("entering", CLASS_NAME, "Dispose")
        mobjR3Tools.Dispose()
    End Sub
End Class
