''' <summary>
''' Checks that values typed into the settings window reach Config, and that wrong values are
''' refused with a message naming the setting. Also checks that connecting and the INI file change
''' the settings. Values go in through ApplySettings, which clicks Apply and collects the message
''' boxes.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub DefaultsReachConfig()
        StartProgram()
        Assert.Equal(250, Config.glStimLength)
        Assert.Equal(5, Config.gTargetITD.Length)
        Assert.Equal(New String() {"C", "I", "S", "A", "200"}, Config.gCondition)
    End Sub

    <Fact>
    Public Sub AppliedValuesReachConfig()
        StartProgram()
        Assert.Empty(ApplySettings("Target ITD", "-300;0;300", "Stimulus Duration", "500", "Condition", "c;s"))
        Assert.Equal(New Double() {-300, 0, 300}, Config.gTargetITD)
        Assert.Equal(500, Config.glStimLength)
        ' The lower-case entry is stored in upper case.
        Assert.Equal(New String() {"C", "S"}, Config.gCondition)
    End Sub

    <Fact>
    Public Sub WrongValuesAreRefusedByName()
        StartProgram()
        ' The Target ITD in the same Apply is refused along with the bad duration, since Apply
        ' stores nothing when one value fails; the asserts below check that both kept their
        ' defaults.
        Assert.Equal({"Stimulus Duration must lie between 1 and 1000 ms."}, ApplySettings("Stimulus Duration", "2000", "Target ITD", "0"))
        Assert.Equal({"Target ITD: ""x"" is not a number."}, ApplySettings("Target ITD", "0;x"))
        Assert.Equal({"Noise Duration: a value is required."}, ApplySettings("Noise Duration", ""))
        Assert.Equal(250, Config.glStimLength)
        Assert.Equal(5, Config.gTargetITD.Length)
    End Sub

    <Fact>
    Public Sub EmptyVariableLeavesItsArrayNothing()
        StartProgram()
        Assert.Empty(ApplySettings("Long: # of Interferers", ""))
        Assert.Null(Config.gLongInterNum)
    End Sub

    <Fact>
    Public Sub ConnectMakesThePulsePeriodReadOnly()
        StartProgram()
        frmSettings.Show()
        OnConnect()
        ' Row 0 is the first constant; connecting marks it read-only, and the open window shows
        ' this.
        Assert.True(frmSettings.grdSettings.Rows(0).ReadOnly)
        OnDisconnect()
        Assert.False(frmSettings.grdSettings.Rows(0).ReadOnly)
        frmSettings.Close()
    End Sub

    <Fact>
    Public Sub IniFileSetsTheSettings()
        IO.File.WriteAllLines("ExpSuite.ini", {"glInterStimBreak=250", "gStimOutput=1"})
        INISettings.Load()
        IO.File.Delete("ExpSuite.ini")
        Assert.Equal(250, INISettings.glInterStimBreak)
        Assert.Equal(STIM.GENMODE.genAcoustical, INISettings.gStimOutput)
        ' Sets the values back to 100 and electrical output for the tests that follow.
        INISettings.glInterStimBreak = 100
        INISettings.gStimOutput = STIM.GENMODE.genElectrical
    End Sub

End Class
