Imports CalBase
Imports CalConnector
Imports CalConnector.ICalEnums
Imports Xunit

''' <summary>
''' Reading the outcomes of a write batch, through Results as the host sees it.
''' </summary>
Public Class ResultsTests

    <Fact>
    Public Sub OutcomeWithKeyIsFoundByKeyInAnyCaseAndByPosition()
        Dim objResults As IConnectorResults = New CalCR3.Results
        Dim objItem As New CItem With {.UID = "Abc1"}
        ' The last argument is the key. Lookup by key ignores case, so "ABC1" and "abc1" both find
        ' "Abc1".
        objResults.Add(-2147219990, CItemActions.Update, "refused", objItem, objItem.UID)

        Assert.Same(objItem, objResults("ABC1").ResultCItem)
        ' Positions start at 1, not 0.
        Assert.Equal(-2147219990, objResults(1).ResultNumber)
        Assert.Equal(CItemActions.Update, objResults("abc1").Action)
        Assert.Equal("refused", objResults(1).Description)
    End Sub

    <Fact>
    Public Sub OutcomeWithoutKeyIsFoundOnlyByPositionAndForEach()
        Dim objResults As IConnectorResults = New CalCR3.Results
        Dim objItem As New CItem
        objResults.Add(0, CItemActions.Insert, "", objItem)

        Assert.Same(objItem, objResults(1).ResultCItem)
        ' An outcome added without a key cannot be found by the empty string, and the lookup
        ' throws.
        Assert.ThrowsAny(Of Exception)(Function() objResults(""))
        Dim objSeen As New List(Of IConnectorResult)
        ' Enumeration still yields keyless outcomes, so For Each sees every outcome.
        For Each objResult As IConnectorResult In objResults
            objSeen.Add(objResult)
        Next
        Assert.Same(objItem, Assert.Single(objSeen).ResultCItem)
    End Sub

    <Fact>
    Public Sub KeyAlreadyPresentThrowsAndStoresNothing()
        Dim objResults As IConnectorResults = New CalCR3.Results
        objResults.Add(0, CItemActions.Insert, "", New CItem, "K")

        ' "k" collides with "K" because keys ignore case. The add throws, and the original Insert
        ' outcome stays as the only entry.
        Assert.ThrowsAny(Of Exception)(Function() objResults.Add(0, CItemActions.Delete, "", New CItem, "k"))
        Assert.Equal(1, objResults.Count)
        Assert.Equal(CItemActions.Insert, objResults("K").Action)
    End Sub

    <Fact>
    Public Sub RemoveByPositionMovesLaterOutcomesDown()
        Dim objResults As IConnectorResults = New CalCR3.Results
        objResults.Add(1, CItemActions.Insert, "", New CItem, "A")
        objResults.Add(2, CItemActions.Insert, "", New CItem, "B")
        objResults.Add(3, CItemActions.Insert, "", New CItem)

        ' Removing position 1 drops "A", so "B" moves to position 1 and the keyless outcome to 2.
        objResults.Remove(1)

        Assert.Equal(2, objResults.Count)
        Assert.Equal(2, objResults(1).ResultNumber)
        Assert.Equal(3, objResults(2).ResultNumber)
        ' Key and position lookups return the same object after the shift.
        Assert.Same(objResults(1), objResults("B"))
    End Sub

End Class
