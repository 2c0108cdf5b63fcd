' Main: the start of the program.
Module Main

    Public Sub Main()
        StartUp()
        Output.Listen()
        Application.Run(frmMain)
    End Sub

    ' Loads the settings and the experiment; every constant and variable takes its default.
    Public Sub StartUp()
        Dim szValues As New List(Of String)
        Dim lIndex As Integer

        INISettings.Load()
        Events.OnLoad()
        For lIndex = 0 To UBound(gconstExp)
            szValues.Add(CStr(gconstExp(lIndex).varDefault))
        Next lIndex
        For lIndex = 0 To UBound(gvarExp)
            szValues.Add(gvarExp(lIndex).szDefault)
        Next lIndex
        frmSettings.Apply(szValues.ToArray())
    End Sub

End Module
