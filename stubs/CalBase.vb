' Stand-in for the calendar synchronisation host's framework, namespace CalBase: the item, its
' collection, user properties and attendees, the module utils and DataClient, with only the
' members that the connector calls. The host itself hands these in; this lets the connector run.

Namespace CalBase

    ''' <summary>
    ''' One calendar entry as the host exchanges it; dates are kept as text.
    ''' </summary>
    Public Class CItem
        Public Enum CItemActionsStatus
            Added
            Modified
            Deleted
        End Enum

        Public UID As String
        Public Subject As String
        Public Description As String
        Public Location As String
        Public Classification As String
        Public Transparency As String
        Public Priority As String
        Public Status As String
        Public URL As String
        Public StartDate As String
        Public EndDate As String
        Public Created As String
        Public LastModified As String
        Public SyncAction As CItemActionsStatus
        Public Attendees As New Attendees
        Public UserProperties As New UserProperties

        ''' <summary>
        ''' Copies this item's values into Target.
        ''' </summary>
        Public Sub copy(ByVal Target As CItem)
            For Each objField As Reflection.FieldInfo In GetType(CItem).GetFields()
                objField.SetValue(Target, objField.GetValue(Me))
            Next
        End Sub
    End Class

    Public Class CItems
        Implements IEnumerable

        Private ReadOnly mItems As New List(Of CItem)

        Public Sub AddExistingItem(ByVal Item As CItem)
            mItems.Add(Item)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>
        ''' The first item with this UID, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As CItem
            Get
                Return mItems.Find(Function(objItem) objItem.UID = Key)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class UserProperty
        Public Value As Object
        Public ValueType As String
    End Class

    Public Class UserProperties
        Private ReadOnly mProperties As New Dictionary(Of String, UserProperty)(StringComparer.OrdinalIgnoreCase)

        Public Function Add(ByVal Name As String) As UserProperty
            mProperties(Name) = New UserProperty
            Return mProperties(Name)
        End Function

        ''' <summary>
        ''' The property of that name, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Name As String) As UserProperty
            Get
                Return If(mProperties.ContainsKey(Name), mProperties(Name), Nothing)
            End Get
        End Property
    End Class

    Public Class Attendee
        Public Address As String
        Public Name As String
        Public CUType As String
        Public Expect As String
        Public Role As String
        Public RSVP As String
        Public Status As String
    End Class

    Public Class Attendees
        Implements IEnumerable

        Private ReadOnly mAttendees As New List(Of Attendee)

        Public Function Add(ByVal Address As String) As Attendee
            mAttendees.Add(New Attendee With {.Address = Address})
            Return mAttendees(mAttendees.Count - 1)
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return mAttendees.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mAttendees.GetEnumerator()
        End Function
    End Class

    Public Module utils
        Public Sub Log(ByVal Text As String, ByVal ClassName As String, ByVal Method As String)
            Trace.WriteLine(ClassName & "." & Method & ": " & Text)
        End Sub

        ''' <summary>
        ''' Reads what VB's own Date-to-String conversion writes.
        ''' </summary>
        Public Function convertStrToDate(ByVal Value As String) As Date
            Return CDate(Value)
        End Function

        ''' <summary>
        ''' VB's own conversion: a date-only value comes out with no blank in it.
        ''' </summary>
        Public Function convertDateToStr(ByVal Value As Date) As String
            Return CStr(Value)
        End Function

        Public Function Date2UTC(ByVal Value As Date) As Date
            Return Value.ToUniversalTime()
        End Function
    End Module

    ''' <summary>
    ''' The host's password store; Nothing clears it.
    ''' </summary>
    Public Class DataClient
        Public Shared Property Password() As String
    End Class

End Namespace
