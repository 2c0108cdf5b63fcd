' Config: the experiment's parameters in force, copied from the settings by EventsSettings.OnSet.
Public Module Config

    Public glStimLength As Integer ' ms
    Public glInterRepNum As Integer ' interferers before and after the target (STREAMED)
    Public glNoiseLength As Integer ' ms
    Public glIntervalNum As Integer
    Public gdPulsePeriod As Double ' us
    Public gszInterElectrodeL As String
    Public gszInterElectrodeR As String
    Public gdTargetInterDelay As Double ' us
    Public gdNoiseAmpL As Double
    Public gdNoiseAmpR As Double
    Public gdNoisePeriod As Double
    Public gdNoiseJitter As Double

    ' The variables, one entry each; Nothing when the variable is empty
    Public gCondition() As String
    Public gTargetITD() As Double
    Public gInterITD() As Double
    Public gTargetAmpL() As Double
    Public gTargetAmpR() As Double
    Public gInterAmpL() As Double
    Public gInterAmpR() As Double
    Public gLongInterStimBreak() As Double
    Public gLongInterNum() As Double

End Module
