' Stand-in for SAP's ActiveX function control (namespace SAPFunctionsOCX) and logon control
' (namespace SAPLogonCtrl).

Namespace SAPFunctionsOCX
    Public Class SAPFunctionsClass
    End Class
End Namespace

Namespace SAPLogonCtrl
    Public Enum CRfcConnectionStatus
        tloRfcConnected
        tloRfcConnectCancel
        tloRfcConnectParameterMissing
        tloRfcConnectFailed
    End Enum
End Namespace
