''' <summary>
''' Checks the stimulus files made for items of the default list, and the stimulation runs over all
''' items. Trains makes one ear's file for a row, asserts that creation succeeded, and returns each
''' data line split into fields. The tests can then pick a train by index and a field by position.
''' </summary>
Public Class StimuliTests

    ' The lines of an item's stimulus file, split at ";", without the header
    Private Function Trains(ByVal lRow As Integer, ByVal lChannel As Integer) As String()()
        Dim szFile As String = CreateStimFileName(lRow, lChannel)
        Assert.Equal("", CreateStimulus(lRow, lChannel, szFile))
        Trains = Array.ConvertAll(Linq.Enumerable.ToArray(Linq.Enumerable.Skip(IO.File.ReadAllLines(szFile), 1)), Function(sz) Split(sz, ";"))
    End Function

    <Fact>
    Public Sub StreamedItemHoldsFifteenTrains()
        Dim szTrain()() As String
        StartProgram()
        OnCreateItemList()
        ' Rows run in blocks of five per condition over five ITDs: 12 \ 5 = 2 gives S, and 12 mod
        ' 5 = 2 gives ITD 0.
        szTrain = Trains(12, 0) ' S, T ITD 0
        Assert.Equal(15, szTrain.Length)
        Assert.Equal("T", szTrain(7)(0))
        Assert.Equal({"I", "350000", "250000", "1", "0", "10000", "0"}, szTrain(1))
    End Sub

    <Fact>
    Public Sub TargetItdDelaysTheRightEar()
        StartProgram()
        OnCreateItemList()
        ' Row 3 has ITD 300: the left ear's first train starts at 0, the right ear's at 300.
        Assert.Equal("0", Trains(3, 0)(0)(1)) ' C, T ITD 300
        Assert.Equal("300", Trains(3, 1)(0)(1))
        Assert.Equal({"N", "0", "2050000", "", "0", "660", ".99"}, Trains(15, 0)(0)) ' A, T ITD -600
        Assert.Equal({"T", "2150600", "250000", "", "0", "10000", "0"}, Trains(15, 0)(1))
        Assert.Equal({"N", "2500000", "2050000", "", "0", "660", ".99"}, Trains(15, 0)(2))
    End Sub

    <Fact>
    Public Sub LongItemNeedsItsInterferers()
        StartProgram()
        ApplySettings("Condition", "L", "Long: # of Interferers", "")
        OnCreateItemList()
        ' An L condition with no interferer count fails with a message and a non-empty result.
        Assert.Equal({"# of interferers for the LONG condition required."}, MessagesOf(Sub() Assert.NotEqual("", OnStimulateSelected(0, 0, "", ""))))
    End Sub

    <Fact>
    Public Sub MissingDataDirectoryStopsTheStimulation()
        StartProgram()
        OnCreateItemList()
        DataDirectory.Path = IO.Path.Combine(DataDirectory.Path, "missing")
        Assert.Equal({"Data directory not found: " & DataDirectory.Path}, MessagesOf(Sub() OnCreateAllStimuli()))
    End Sub

    <Fact>
    Public Sub StimulateAllPlaysEveryItem()
        StartProgram()
        ApplySettings("Condition", "C", "Target ITD", "0;300")
        OnCreateItemList()
        Assert.Empty(MessagesOf(Sub() OnStimulateAll()))
        Assert.Equal("All items stimulated.", frmMain.lblStatus.Text)
        Assert.Equal(100, frmMain.prgProgress.Value)
    End Sub

    <Fact>
    Public Sub CreateAllStimuliMakesEveryFile()
        StartProgram()
        OnCreateItemList()
        OnCreateAllStimuli()
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            Assert.True(IO.File.Exists(CreateStimFileName(lRow, 0)))
            Assert.True(IO.File.Exists(CreateStimFileName(lRow, 1)))
        Next lRow
        ' The fresh data directory holds just the two files of each of the 25 items.
        Assert.Equal(50, IO.Directory.GetFiles(DataDirectory.Path).Length)
    End Sub

End Class
