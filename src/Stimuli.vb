' Stimuli: the stimulus files of the items, one file of pulse trains for each ear.
Public Module Stimuli

    ' The file of the item lRow for the channel lChannel (0 left, 1 right) in the data directory
    Public Function CreateStimFileName(ByVal lRow As Integer, ByVal lChannel As Integer) As String
        With ItemList
            CreateStimFileName = IO.Path.Combine(DataDirectory.Path, .Item(lRow, "Condition") & "_T" & .Item(lRow, "T ITD") & "_" & .Item(lRow, "T Amp L") & "_" & .Item(lRow, "T Amp R") & _
                    "_I" & .Item(lRow, "I ITD") & "_" & .Item(lRow, "I Amp L") & "_" & .Item(lRow, "I Amp R") & "_" & IIf(lChannel = 0, "L", "R") & ".stm")
        End With
    End Function

    Public Function CheckStimulationFile(ByVal szFile As String) As Boolean
        CheckStimulationFile = IO.File.Exists(szFile)
    End Function

    ' Writes the stimulus of the item lRow for the channel lChannel into szFile: one pulse train
    ' a line, times in us. Returns "" or an error.
    Public Function CreateStimulus(ByVal lRow As Integer, ByVal lChannel As Integer, ByVal szFile As String) As String
        Dim szLines As New List(Of String)
        Dim dTrain As Double = Config.glStimLength * 1000
        Dim dNoise As Double = Config.glNoiseLength * 1000
        Dim dSlot As Double = dTrain + INISettings.glOffsetL + INISettings.glInterStimBreak * 1000
        Dim lNum As Integer = Config.glInterRepNum
        Dim lSlot As Integer
        Dim szCondition As String = UCase(ItemList.Item(lRow, "Condition"))

        If Not IO.Directory.Exists(DataDirectory.Path) Then Return "Data directory not found: " & DataDirectory.Path
        szLines.Add("Signal;Onset;Duration;Electrode;Amplitude;Period;Jitter")
        Select Case szCondition
            Case "C"
                szLines.Add(TrainLine(lRow, lChannel, "T", 0, dTrain))
            Case "I"
                szLines.Add(TrainLine(lRow, lChannel, "T", 0, dTrain))
                szLines.Add(TrainLine(lRow, lChannel, "I", Config.gdTargetInterDelay, dTrain))
            Case "S", "L"
                ' The target in the middle of 2N+1 slots, interferers in the others
                If szCondition = "L" Then
                    If IsNothing(Config.gLongInterNum) Or IsNothing(Config.gLongInterStimBreak) Then Return "# of interferers and break for the LONG condition required."
                    lNum = Config.gLongInterNum(0)
                    dSlot = dTrain + INISettings.glOffsetL + Config.gLongInterStimBreak(0) * 1000
                End If
                For lSlot = 0 To 2 * lNum
                    szLines.Add(TrainLine(lRow, lChannel, IIf(lSlot = lNum, "T", "I"), lSlot * dSlot, dTrain))
                Next lSlot
            Case "A"
                ' Noise, target, noise
                szLines.Add(TrainLine(lRow, lChannel, "N", 0, dNoise))
                szLines.Add(TrainLine(lRow, lChannel, "T", dNoise + dSlot - dTrain, dTrain))
                szLines.Add(TrainLine(lRow, lChannel, "N", dNoise + 2 * dSlot - dTrain, dNoise))
            Case Else
                If Not IsNumeric(szCondition) Then Return "Condition must be C, S, A, I, L, or numeric."
                ' The interferer is prolonged by the condition's ms.
                szLines.Add(TrainLine(lRow, lChannel, "T", 0, dTrain))
                szLines.Add(TrainLine(lRow, lChannel, "I", Config.gdTargetInterDelay, dTrain + Val(szCondition) * 1000))
        End Select
        IO.File.WriteAllLines(szFile, szLines)
        CreateStimulus = ""
    End Function

    ' One pulse train: T target, I interferer, N noise
    Private Function TrainLine(ByVal lRow As Integer, ByVal lChannel As Integer, ByVal szSignal As String, ByVal dOnset As Double, ByVal dDuration As Double) As String
        Dim szEar As String = IIf(lChannel = 0, "L", "R")
        Dim dITD As Double
        Dim szAmp As String
        Dim szElectrode As String = ""
        Dim dPeriod As Double = Config.gdPulsePeriod
        Dim dJitter As Double

        With ItemList
            Select Case szSignal
                Case "T"
                    dITD = Val(.Item(lRow, "T ITD"))
                    szAmp = .Item(lRow, "T Amp " & szEar)
                Case "I"
                    dITD = Val(.Item(lRow, "I ITD"))
                    szAmp = .Item(lRow, "I Amp " & szEar)
                    szElectrode = IIf(lChannel = 0, Config.gszInterElectrodeL, Config.gszInterElectrodeR)
                Case Else
                    szAmp = TStr(IIf(lChannel = 0, Config.gdNoiseAmpL, Config.gdNoiseAmpR))
                    dPeriod = Config.gdNoisePeriod
                    dJitter = Config.gdNoiseJitter
            End Select
        End With
        ' The lagging ear: the right one for a positive ITD, the left one for a negative ITD
        If (dITD > 0 And lChannel = 1) Or (dITD < 0 And lChannel = 0) Then dOnset = dOnset + Math.Abs(dITD)
        TrainLine = szSignal & ";" & TStr(dOnset) & ";" & TStr(dDuration) & ";" & szElectrode & ";" & szAmp & ";" & TStr(dPeriod) & ";" & TStr(dJitter)
    End Function

End Module
