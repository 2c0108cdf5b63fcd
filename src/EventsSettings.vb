Module EventsSettings

    ' OnSet is called whenever the settings have been applied. It copies the values in force
    ' into Config.
    Public Sub OnSet()
        Dim szFile As String

        Config.gdPulsePeriod = gconstExp(0).varValue
        Config.glStimLength = gconstExp(1).varValue
        Config.gszInterElectrodeL = gconstExp(2).varValue
        Config.gszInterElectrodeR = gconstExp(3).varValue
        Config.glInterRepNum = gconstExp(4).varValue
        Config.gdTargetInterDelay = gconstExp(5).varValue
        Config.gdNoiseAmpL = gconstExp(6).varValue
        Config.gdNoiseAmpR = gconstExp(7).varValue
        Config.gdNoisePeriod = gconstExp(8).varValue
        Config.glNoiseLength = gconstExp(9).varValue
        Config.gdNoiseJitter = gconstExp(10).varValue
        Config.glIntervalNum = gconstExp(11).varValue

        Config.gCondition = SplitVariable(0)
        Config.gTargetITD = SplitNumbers(1)
        Config.gInterITD = SplitNumbers(2)
        Config.gTargetAmpL = SplitNumbers(3)
        Config.gTargetAmpR = SplitNumbers(4)
        Config.gInterAmpL = SplitNumbers(5)
        Config.gInterAmpR = SplitNumbers(6)
        Config.gLongInterStimBreak = SplitNumbers(7)
        Config.gLongInterNum = SplitNumbers(8)

        ' Stimuli made under the old values must not be played.
        If IO.Directory.Exists(DataDirectory.Path) Then
            For Each szFile In IO.Directory.GetFiles(DataDirectory.Path, "*.stm")
                IO.File.Delete(szFile)
            Next
        End If
    End Sub

    ' The entries of a variable, or Nothing when it is empty
    Private Function SplitVariable(ByVal lIndex As Integer) As String()
        If Len(gvarExp(lIndex).szValue) = 0 Then Return Nothing
        SplitVariable = Split(gvarExp(lIndex).szValue, ";")
    End Function

    Private Function SplitNumbers(ByVal lIndex As Integer) As Double()
        Dim szEntries() As String = SplitVariable(lIndex)
        If IsNothing(szEntries) Then Return Nothing
        SplitNumbers = Array.ConvertAll(szEntries, Function(szEntry) CDbl(szEntry))
    End Function

End Module
