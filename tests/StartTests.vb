<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub StartSetsUpLateralization()
        ' StartUp alone registers the experiment type and the ten columns of the item list.
        Main.StartUp()
        Assert.Equal("Lateralization", gszExpTypeNames(0))
        Assert.Equal(31, glExpAFC(0))
        Assert.Equal(10, ItemList.ColCount)
    End Sub

End Class
