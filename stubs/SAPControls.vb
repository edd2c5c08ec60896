' Stand-in for SAP's ActiveX function control (namespace SAPFunctionsOCX) and logon control
' (namespace SAPLogonCtrl), with the members that R3Tools calls late-bound: function objects with
' their exports, imports and tables, and the connection. Each call runs against the in-memory R/3
' system in R3System.vb.

Namespace SAPLogonCtrl

    Public Enum CRfcConnectionStatus
        tloRfcNotConnected
        tloRfcConnected
        tloRfcConnectCancel
        tloRfcConnectParameterMissing
        tloRfcConnectFailed
    End Enum

    ''' <summary>
    ''' The logon parameters and the state of one R/3 session. There is no logon dialog here, so a
    ''' logon that is not silent checks the same values as a silent one.
    ''' </summary>
    Public Class Connection
        Public System As String
        Public SystemNumber As Integer
        Public GroupName As String
        Public SAPRouter As String
        Public ApplicationServer As String
        Public MessageServer As String
        Public Client As String
        Public User As String
        Public Password As String
        Public Language As String
        Friend LastErrorText As String = ""
        Private mStatus As CRfcConnectionStatus = CRfcConnectionStatus.tloRfcNotConnected

        Public Function Logon(ByVal hWnd As Object, ByVal Silent As Boolean) As Boolean
            mStatus = SAPFunctionsOCX.R3System.Logon(Me)
            Return mStatus = CRfcConnectionStatus.tloRfcConnected
        End Function

        Public Function LastError() As String
            Return LastErrorText
        End Function

        Public Function IsConnected() As CRfcConnectionStatus
            Return mStatus
        End Function

        Public Sub Logoff()
            SAPFunctionsOCX.R3System.Logoff(Me)
            mStatus = CRfcConnectionStatus.tloRfcNotConnected
        End Sub
    End Class

End Namespace

Namespace SAPFunctionsOCX

    ''' <summary>
    ''' The function control: one connection and the functions loaded through it.
    ''' </summary>
    Public Class SAPFunctionsClass
        Public ReadOnly Connection As New SAPLogonCtrl.Connection
        Private ReadOnly mFunctions As New Dictionary(Of String, SAPFunction)

        ''' <summary>
        ''' A function loaded before; raises for one that is not loaded yet.
        ''' </summary>
        Public Function Item(ByVal Name As String) As SAPFunction
            Return mFunctions(Name)
        End Function

        ''' <summary>
        ''' Loads a function, or gives Nothing for a name that R/3 does not know.
        ''' </summary>
        Public Function Add(ByVal Name As String) As SAPFunction
            If Not R3System.Knows(Name) Then Return Nothing
            mFunctions(Name) = New SAPFunction(Name, Connection)
            Return mFunctions(Name)
        End Function
    End Class

    Public Class SAPFunction
        Public ReadOnly Name As String
        Public ReadOnly Exports As Parameters
        Public ReadOnly [Imports] As Parameters
        Public ReadOnly Tables As New Tables
        ''' <summary>
        ''' The exception that R/3 raised in the last call, or "".
        ''' </summary>
        Public Exception As String = ""
        Private ReadOnly mConnection As SAPLogonCtrl.Connection

        Friend Sub New(ByVal Name As String, ByVal Connection As SAPLogonCtrl.Connection)
            Me.Name = Name
            mConnection = Connection
            Dim strSpec() As String = R3System.Signature(Name)
            Exports = New Parameters(strSpec(0))
            [Imports] = New Parameters(strSpec(1))
            For Each strTable As String In strSpec(2).Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                Tables.Add(strTable.Split("="c)(0), New Table(R3System.Layout(strTable.Split("="c)(1))))
            Next
        End Sub

        ''' <summary>
        ''' Runs the function in R/3; False, with Exception set, when R/3 raised an exception.
        ''' </summary>
        Public Function [Call]() As Boolean
            Exception = ""
            Try
                R3System.Execute(Me, mConnection)
                Return True
            Catch objException As RfcException
                Exception = objException.Message
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' An exception raised in R/3; its message is the exception's name.
    ''' </summary>
    Friend Class RfcException
        Inherits Exception

        Friend Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub
    End Class

    ''' <summary>
    ''' The exports or imports of a function: scalar values and structures.
    ''' </summary>
    Public Class Parameters
        Private ReadOnly mParameters As New Specialized.OrderedDictionary

        ''' <summary>
        ''' Spec holds "NAME:TYPE" for a scalar and "NAME=LAYOUT" for a structure, blank-separated.
        ''' </summary>
        Friend Sub New(ByVal Spec As String)
            For Each strParameter As String In Spec.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
                Dim strPart() As String = strParameter.Split(":"c, "="c)
                If strParameter.Contains(":") Then
                    mParameters.Add(strPart(0), New RfcStructure(New Dictionary(Of String, String) From {{"", strPart(1)}}))
                Else
                    mParameters.Add(strPart(0), New RfcStructure(R3System.Layout(strPart(1))))
                End If
            Next
        End Sub

        ''' <summary>
        ''' By name: the value of a scalar, or the structure itself. Raises for an unknown name.
        ''' </summary>
        Default Public Property Item(ByVal Name As String) As Object
            Get
                Dim objParameter As RfcStructure = Find(Name)
                Return If(objParameter.IsScalar, objParameter(""), objParameter)
            End Get
            Set(ByVal Value As Object)
                Find(Name)("") = Value
            End Set
        End Property

        ''' <summary>
        ''' By position from 1: the parameter, which can be cleared.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As RfcStructure
            Get
                Return mParameters(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mParameters.Count
            End Get
        End Property

        Private Function Find(ByVal Name As String) As RfcStructure
            If Not mParameters.Contains(Name) Then Throw New KeyNotFoundException(Name)
            Return mParameters(Name)
        End Function
    End Class

    ''' <summary>
    ''' A structure, a table row, or a scalar parameter, whose one field is named "". Each field
    ''' has an ABAP type: Cn text of n characters, Nn n digits, I an integer, D a date, T a time.
    ''' Values are stored as R/3 gives them back: text cut to its length, dates and times as Date
    ''' values, the initial ones as the zero Date.
    ''' </summary>
    Public Class RfcStructure
        Private ReadOnly mTypes As Dictionary(Of String, String)
        Private ReadOnly mValues As New Dictionary(Of String, Object)

        Friend Sub New(ByVal Types As Dictionary(Of String, String))
            mTypes = Types
            Clear()
        End Sub

        Default Public Property Value(ByVal Field As String) As Object
            Get
                Return mValues(Field)
            End Get
            Set(ByVal NewValue As Object)
                Dim strType As String = mTypes(Field)
                Dim intLength As Integer = CInt(Val(Mid(strType, 2)))
                Select Case Left(strType, 1)
                    Case "D", "T"
                        Dim dtmValue As Date
                        If TypeOf NewValue Is Date Then
                            dtmValue = NewValue
                        ElseIf Val(CStr(NewValue)) > 0 Then
                            dtmValue = Date.ParseExact(CStr(NewValue), If(strType = "D", "yyyyMMdd", "HHmmss"), Nothing)
                        End If
                        mValues(Field) = If(strType = "D", dtmValue.Date, New Date(dtmValue.TimeOfDay.Ticks))
                    Case "I"
                        mValues(Field) = CInt(Val(CStr(NewValue)))
                    Case "N"
                        mValues(Field) = Right(New String("0"c, intLength) & CInt(Val(CStr(NewValue))), intLength)
                    Case Else
                        mValues(Field) = Left(CStr(NewValue), intLength)
                End Select
            End Set
        End Property

        Public Sub Clear()
            For Each strField As String In mTypes.Keys
                Value(strField) = Nothing
            Next
        End Sub

        Friend ReadOnly Property IsScalar() As Boolean
            Get
                Return mTypes.ContainsKey("")
            End Get
        End Property

        ''' <summary>
        ''' Copies every field that Target also has.
        ''' </summary>
        Friend Sub CopyTo(ByVal Target As RfcStructure)
            For Each strField As String In mTypes.Keys
                If Target.mTypes.ContainsKey(strField) Then Target(strField) = mValues(strField)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The tables of a function, by name or by position from 1.
    ''' </summary>
    Public Class Tables
        Private ReadOnly mTables As New Specialized.OrderedDictionary

        Friend Sub Add(ByVal Name As String, ByVal Table As Table)
            mTables.Add(Name, Table)
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As Table
            Get
                Return mTables(Name)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Table
            Get
                Return mTables(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mTables.Count
            End Get
        End Property
    End Class

    Public Class Table
        Public ReadOnly Rows As Rows

        Friend Sub New(ByVal Types As Dictionary(Of String, String))
            Rows = New Rows(Types)
        End Sub
    End Class

    ''' <summary>
    ''' The rows of a table, by position from 1.
    ''' </summary>
    Public Class Rows
        Implements IEnumerable

        Private ReadOnly mTypes As Dictionary(Of String, String)
        Private ReadOnly mRows As New List(Of RfcStructure)

        Friend Sub New(ByVal Types As Dictionary(Of String, String))
            mTypes = Types
        End Sub

        Public Function Add() As RfcStructure
            mRows.Add(New RfcStructure(mTypes))
            Return mRows(mRows.Count - 1)
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As RfcStructure
            Get
                Return mRows(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mRows.Count
            End Get
        End Property

        Public Sub RemoveAll()
            mRows.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mRows.GetEnumerator()
        End Function
    End Class

End Namespace
