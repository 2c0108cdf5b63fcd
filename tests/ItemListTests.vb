''' <summary>
''' Checks how the item list is built from the settings, refused when the settings are wrong,
''' stepped through and shuffled. Each test starts the program afresh, so the defaults hold unless
''' ApplySettings changes them.
''' </summary>
Public Class ItemListTests

    <Fact>
    Public Sub DefaultsGiveTwentyFiveItems()
        StartProgram()
        Assert.Equal(0, OnCreateItemList())
        ' Five default conditions times five default target ITDs give 25 items.
        Assert.Equal(25, ItemList.ItemCount)
        Assert.Equal("1", ItemList.Item(0, "Index"))
        ' The column is found even though its name is written here in lower case.
        Assert.Equal("C", ItemList.Item(0, "condition"))
        Assert.Equal("-600", ItemList.Item(0, "T ITD"))
        Assert.Equal(25, frmMain.grdItems.RowCount)
    End Sub

    <Fact>
    Public Sub AmplitudeListsAddTheIldItems()
        StartProgram()
        ApplySettings("Target Amplitude Left", "0;3", "Target Amplitude Right", "0;-3", "Interferer Amplitude Left", "0;1", "Interferer Amplitude Right", "0;2")
        OnCreateItemList()
        ' The amplitude lists add ten items to the 25 of the defaults; the last one carries the
        ' right target amplitude -3 and the lowest ITD.
        Assert.Equal(35, ItemList.ItemCount)
        Assert.Equal("-3", ItemList.Item(34, "T Amp R"))
        Assert.Equal("-600", ItemList.Item(34, "T ITD"))
    End Sub

    <Fact>
    Public Sub WrongListsAreRefused()
        Dim lResult As Integer

        StartProgram()
        OnCreateItemList()
        ApplySettings("Target Amplitude Left", "0;3")
        ' Two left target amplitudes against one right are refused, and the old list of 25 items
        ' stays.
        Assert.Equal({"Number of left and right target amplitudes not equal"}, MessagesOf(Sub() lResult = OnCreateItemList()))
        Assert.NotEqual(0, lResult)
        Assert.Equal(25, ItemList.ItemCount)
        ApplySettings("Condition", "")
        Assert.Equal({"No conditions defined"}, MessagesOf(Sub() OnCreateItemList()))
    End Sub

    <Fact>
    Public Sub NextItemEndsAfterTheLastItem()
        StartProgram()
        OnCreateItemList()
        Assert.False(ItemList.NextItem(23))
        Assert.Equal(clsItemList.Status.Done, ItemList.ItemStatus(0, ""))
        Assert.False(ItemList.NextItem(-1))
        Assert.Equal(24, frmMain.grdItems.CurrentRow.Index)
        Assert.True(ItemList.NextItem(-1))
    End Sub

    <Fact>
    Public Sub ShuffleKeepsEachItemWithinItsCondition()
        StartProgram()
        OnCreateItemList()
        frmMain.mnuResults.DropDownItems(0).PerformClick()
        Application.DoEvents()
        Dim szIndex As New List(Of String)
        For lRow As Integer = 0 To 24
            ' Shuffling stays inside blocks of five rows per condition: row 7 gives 7 \ 5 = 1, the
            ' second condition.
            Assert.Equal(gCondition(lRow \ 5), ItemList.Item(lRow, "Condition"))
            szIndex.Add(ItemList.Item(lRow, "Index"))
        Next lRow
        Assert.Equal(25, Linq.Enumerable.Count(Linq.Enumerable.Distinct(szIndex)))
        Assert.NotEqual(Array.ConvertAll(Linq.Enumerable.ToArray(Linq.Enumerable.Range(1, 25)), Function(l) TStr(l)), szIndex.ToArray())
    End Sub

End Class
