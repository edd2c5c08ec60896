Option Explicit

Imports System.Runtime.InteropServices
Imports CalBase.utils
Imports CalConnector
Imports CalConnector.ICalEnums

<ProgIdAttribute("Results_NET.Results")> Public Class Results
    Implements IConnectorResults

    Private Const CLASS_NAME As String = "Results"

    Private mCol As Collection

    Public Sub New() 
        Log("entering", CLASS_NAME, "Class_Initialize")
        mCol = New Collection
    end sub

    ''' <summary>
    ''' Builds a Result from the four values, stores it and returns it. With an empty key it is
    ''' stored without one, so it can only be reached by position or enumeration. A key already
    ''' present makes the collection throw, and nothing is stored.
    ''' </summary>
    Private Function Add(ByVal lngResNr As Integer, ByVal ciaAction As CItemActions, _
                        ByVal strDescription As String, ByVal objCItem As CalBase.CItem, _
                        optional ByVal sKey As String = "") As CalConnector.IConnectorResult Implements IConnectorResults.Add

        Dim objNewMember As Result
    
        'create a new object
        objNewMember = New Result

        objNewMember.ResultNumber = lngResNr
        objNewMember.Action = ciaAction
        objNewMember.Description = strDescription
        objNewMember.ResultCItem = objCItem
        'set the properties passed into the method
    
        If Len(sKey) > 0 then
            mCol.add(objNewMember, sKey)
            ' New members go at the end, so the count is this item's 1-based position.
            Log("item " + CStr(mCol.count) + " added using key " + sKey, CLASS_NAME, "Item_Insertion")
        Else
            mCol.add(objNewMember)
            Log("item " + CStr(mCol.count) + " added", CLASS_NAME, "Item_Insertion")
        End If
        
        Add = objNewMember
        objNewMember = Nothing
    
    End Function

    Private ReadOnly Property Count() As Integer Implements IConnectorResults.Count
        Get
            'used when retrieving the number of elements in the
            'collection. Syntax: Debug.Print x.Count
            Count = mCol.count()
        End Get
    End Property

    ''' <summary>
    ''' Key lookup ignores case. A missing key throws before the log line, so only successful reads
    ''' are logged.
    ''' </summary>
    Private ReadOnly Property Item(ByVal vntIndexKey As String) As CalConnector.IConnectorResult Implements IConnectorResults.Item
        Get
            'used when referencing an element in the collection
            'vntIndexKey contains the Key to the collection
            Item = CType(mCol.Item(vntIndexKey), CalConnector.IConnectorResult)
            Log("key " + vntIndexKey.ToString + " accessd", CLASS_NAME, "Item_Access")
        End Get
    End Property

    ''' <summary>
    ''' Positions start at 1; an index outside 1 to Count throws.
    ''' </summary>
    Private ReadOnly Property Item(ByVal vntIndexKey As Integer) As CalConnector.IConnectorResult Implements IConnectorResults.Item
        Get
            'used when referencing an element in the collection
            'vntIndexKey contains the Index to the collection
            Item = CType(mCol.Item(vntIndexKey), CalConnector.IConnectorResult)
            Log("key " + vntIndexKey.ToString + " accessd", CLASS_NAME, "Item_Access")
        End Get
    End Property

    Private Function GetEnumerator() As System.Collections.IEnumerator Implements IConnectorResults.GetEnumerator
        'this function allows you to enumerate
        'this collection with the For...Each syntax
        GetEnumerator = mCol.GetEnumerator
    End Function

    Private Sub Remove(ByVal vntIndexKey As String) Implements IConnectorResults.Remove
        'used when removing an element from the collection
        'vntIndexKey contains the Key
        'Syntax: x.Remove(xyz)
        mCol.Remove(vntIndexKey)
        Log("key " + vntIndexKey.ToString + " removed", CLASS_NAME, "Item_Deletion")
    End Sub

    ''' <summary>
    ''' Removing by position shifts every later member down by one, so indexes held by callers then
    ''' point elsewhere.
    ''' </summary>
    Private Sub Remove(ByVal vntIndexKey As Integer) Implements IConnectorResults.Remove
        'used when removing an element from the collection
        'vntIndexKey contains the Index to the collection
        'Syntax: x.Remove(xyz)
        mCol.Remove(vntIndexKey)
        Log("key " + vntIndexKey.ToString + " removed", CLASS_NAME, "Item_Deletion")
    End Sub

End Class
