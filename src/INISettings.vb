' INISettings: the program's settings, read from ExpSuite.ini in the current folder.
Public Module INISettings

    Public glOffsetL As Integer = 0 ' us, after each pulse train
    Public glInterStimBreak As Integer = 100 ' ms
    Public glPreStimBreak As Integer = 500 ' ms
    Public glPreStimVisu As Integer = 0 ' ms
    Public glPostStimVisu As Integer = 0 ' ms
    Public gStimOutput As STIM.GENMODE = STIM.GENMODE.genElectrical
    Public glExpType As Integer = 0
    Public gblnExpOnTop As Boolean = False

    ' Reads the Name=Value lines of ExpSuite.ini, if there is one, into the fields above.
    Public Sub Load()
        Dim szLine As String
        Dim lPos As Integer
        Dim fiSetting As Reflection.FieldInfo

        If Not IO.File.Exists("ExpSuite.ini") Then Exit Sub
        For Each szLine In IO.File.ReadAllLines("ExpSuite.ini")
            lPos = InStr(szLine, "=")
            If lPos > 1 Then
                fiSetting = GetType(INISettings).GetField(Trim(Left(szLine, lPos - 1)), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
                If Not IsNothing(fiSetting) Then fiSetting.SetValue(Nothing, CTypeDynamic(Trim(Mid(szLine, lPos + 1)), fiSetting.FieldType))
            End If
        Next
    End Sub

End Module
