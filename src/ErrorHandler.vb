Option Strict Off
Option Explicit On

Imports CalBase

''' <summary>
''' Failures that R3Tools reports itself when SAP's function control cannot be had.
''' </summary>
Friend Enum sapErrorCodes
    E_Dialog_Cancel = -2147219988
    E_Cancel = -2147219987
End Enum

''' <summary>
''' Logs the failures that R3Tools reports and gives the texts that it shows. It opens no window:
''' this is a back end, so the display arguments of sapError change nothing.
''' </summary>
Friend Module ErrorHandler

    ''' <summary>
    ''' The text for a number, or "" for a number it does not know.
    ''' </summary>
    Friend Function sapText(ByVal Number As Integer) As String
        Select Case Number
            Case 4140
                Return "Free day"
            Case 4141
                Return "Holiday"
            Case -2147219911
                Return "The item is read-only in R/3 and was not changed."
            Case -2147219909
                Return "The item is read-only in R/3 and was not deleted."
            Case -2147219908
                Return "An item without subject is not written to R/3."
            Case sapErrorCodes.E_Dialog_Cancel
                Return "The R/3 logon was cancelled."
            Case sapErrorCodes.E_Cancel
                Return "SAP's function control could not be started."
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Logs the failure with its text, the known text of Number before Description. Returns True
    ''' for a number it knows and False otherwise.
    ''' </summary>
    Friend Function sapError(ByVal ClassName As String, ByVal Method As String, ByVal Description As Object, _
                             ByVal Number As Object, ByVal Display As Boolean, ByVal Parent As Object, _
                             ByVal Critical As Boolean) As Boolean
        Dim strText As String = sapText(CInt(Number))
        sapError = Len(strText) > 0
        If Not sapError Then strText = CStr(Description)
        utils.Log("error " & CInt(Number) & ": " & strText, ClassName, Method)
    End Function

    Friend Function sapError(ByVal Exception As Exception, ByVal ClassName As String, ByVal Method As String, _
                             ByVal Number As Object, ByVal Display As Boolean, ByVal Parent As Object, _
                             ByVal Critical As Boolean) As Boolean
        Return sapError(ClassName, Method, Exception.Message, Number, Display, Parent, Critical)
    End Function

End Module
