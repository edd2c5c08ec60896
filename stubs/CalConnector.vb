' Stand-in for the calendar synchronisation host's connector interfaces, namespace CalConnector:
' the write outcome and its collection, and the enum of write actions, as the host defines them.

Namespace CalConnector

    Public NotInheritable Class ICalEnums
        Public Enum CItemActions
            Undefined
            Insert
            Update
            Delete
        End Enum
    End Class

    Public Interface IConnectorResult
        ReadOnly Property ResultNumber() As Integer
        ReadOnly Property Description() As String
        ReadOnly Property Action() As ICalEnums.CItemActions
        ReadOnly Property ResultCItem() As CalBase.CItem
    End Interface

    Public Interface IConnectorResults
        Function Add(ByVal lngResNr As Integer, ByVal ciaAction As ICalEnums.CItemActions, _
                     ByVal strDescription As String, ByVal objCItem As CalBase.CItem, _
                     Optional ByVal sKey As String = "") As IConnectorResult
        ReadOnly Property Count() As Integer
        Default ReadOnly Property Item(ByVal vntIndexKey As String) As IConnectorResult
        Default ReadOnly Property Item(ByVal vntIndexKey As Integer) As IConnectorResult
        Function GetEnumerator() As IEnumerator
        Sub Remove(ByVal vntIndexKey As String)
        Sub Remove(ByVal vntIndexKey As Integer)
    End Interface

End Namespace
