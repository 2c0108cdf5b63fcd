' OSC: the addresses of the output device's messages, such as /SECTION/cmd.
Public Module OSC

    ' Takes the first part of the address in szCmd into szSection and leaves the rest in szCmd.
    Public Sub SeparateCommand(ByRef szCmd As String, ByRef szSection As String)
        Dim lPos As Integer = InStr(2, szCmd, "/")
        If lPos = 0 Then lPos = Len(szCmd) + 1
        szSection = Mid(szCmd, 2, lPos - 2)
        szCmd = Mid(szCmd, lPos)
    End Sub

End Module
