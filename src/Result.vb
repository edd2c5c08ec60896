' Holds one outcome as a number, a description, an action and an item. Callers read it only
' through the private IConnectorResult getters, while code in the same assembly fills it through
' the Friend write-only setters, as Results.Add does. Each setter logs the value it stores.
' Defaults are applied when the object is created and again when it is finalized.
Option Explicit

Imports System.Runtime.InteropServices
Imports CalBase.utils
Imports CalConnector
Imports CalConnector.ICalEnums
Imports CalBase

<ProgIdAttribute("Result_NET.Result")> Public Class Result 
    Implements IConnectorResult 

    Private Const CLASS_NAME As String = "Result"
    Private Const OK As Short = 0
    Private Const NONE As String = ""
    
    
    Private mlngResultNumber As Integer
    Private mstrDescription As String
    Private mintAction As CItemActions
    Private mobjResultCItem As CItem
    
    ''' <summary>
    ''' Puts all four fields back to 0, empty text, Undefined and Nothing, so a getter read before
    ''' any setter runs returns these values.
    ''' </summary>
    Private Sub SetDefaults()
        mlngResultNumber = OK
        mstrDescription = NONE
        mintAction = CItemActions.Undefined
        mobjResultCItem = Nothing
        
        Log("passed", CLASS_NAME, "SetDefaults")
    End Sub

    Private Sub Class_Initialize() 
        Log("entering", CLASS_NAME, "Class_Initialize")
        
        Call SetDefaults()
    End Sub
    ''' <summary>
    ''' Goes through Class_Initialize so that creation logs its entry before the defaults are
    ''' applied.
    ''' </summary>
    Public Sub New()
        Call Class_Initialize()
    End Sub
    Private Sub Class_Terminate() 
        Call SetDefaults()
        
        Log("leaving", CLASS_NAME, "Class_Terminate")
    End Sub
    ''' <summary>
    ''' Runs when the garbage collector finalizes the object; it resets the fields and then logs the
    ''' exit.
    ''' </summary>
    Protected Overrides Sub Finalize () 
        Call Class_Terminate() 
    End Sub
      
    Private ReadOnly Property IConnectorResult_ResultNumber() As Integer Implements IConnectorResult.ResultNumber
    	Get
    		IConnectorResult_ResultNumber = mlngResultNumber	
    	End Get
     End Property
    ''' <summary>
    ''' Only code in this assembly can set the number, and each assignment is logged.
    ''' </summary>
    Friend WriteOnly Property ResultNumber() As Integer
     	Set 
     		mlngResultNumber = value
     		Log("set to " + CStr(value), CLASS_NAME, "ResultNumer_Setting")
     	End Set
     End Property
     
    Private ReadOnly Property IConnectorResult_Description() As String Implements IConnectorResult.Description
    	Get
    		IConnectorResult_Description = mstrDescription
    	End Get
    End Property
    Friend WriteOnly Property Description() As String
     	Set 
     		mstrDescription = value
     		Log("set to '" + value + "'", CLASS_NAME, "Description_Setting")
     	End Set
     End Property
     
    Private ReadOnly Property IConnectorResult_Action() As CItemActions Implements IConnectorResult.Action
            Get
                IConnectorResult_Action = mintAction
            End Get
    End Property
    
    Friend WriteOnly Property Action() As CItemActions
            Set(ByVal Value As CItemActions)
                mintAction = Value
                Log("set to " + CStr(Value), CLASS_NAME, "Action_Setting")
            End Set
    End Property

    Private ReadOnly Property IConnectorResult_ResultCItem() As CItem Implements IConnectorResult.ResultCItem
     	Get
     		IConnectorResult_ResultCItem = mobjResultCItem
     	End Get
     End Property
     ''' <summary>
     ''' Nothing is accepted and stored; the branch below keeps the log from reading UID on a null
     ''' item.
     ''' </summary>
     Friend WriteOnly Property ResultCItem() As CItem
     	Set 
     		mobjResultCItem = Value
     		if Value Is Nothing Then
     			Log("set to nothing", CLASS_NAME, "ResultCItem_Setting")
     		else
     			Log("set to item " + Value.UID, CLASS_NAME, "ResultCItem_Setting")
     		end if
     	End Set
     End Property
End Class
