' Steps that the tests share: the program's start, settings applied in the settings window, and
' message boxes closed and read.
Module Helpers

    ' Starts the program as Sub Main does, with a new, empty data directory.
    Public Sub StartProgram()
        Main.StartUp()
        frmMain.Show()
        gblnCancel = False
        DataDirectory.Path = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(DataDirectory.Path)
    End Sub

    ' Types each value into the row of that name in the settings window and clicks Apply;
    ' returns the texts of the message boxes.
    Public Function ApplySettings(ByVal ParamArray szNameValue() As String) As List(Of String)
        Dim lIndex As Integer
        Dim row As DataGridViewRow

        frmSettings.Show()
        For lIndex = 0 To UBound(szNameValue) Step 2
            For Each row In frmSettings.grdSettings.Rows
                If row.Cells(0).Value = szNameValue(lIndex) Then row.Cells(1).Value = szNameValue(lIndex + 1)
            Next
        Next lIndex
        ApplySettings = MessagesOf(Sub() frmSettings.btnApply.PerformClick())
        frmSettings.Close()
    End Function

    ' Runs the action, closing each message box that it shows; returns their texts.
    Public Function MessagesOf(ByVal action As Action) As List(Of String)
        Dim szTexts As New List(Of String)
        Dim tmrClose As New Timer With {.Interval = 50}

        AddHandler tmrClose.Tick, Sub()
                                      For Each frm As Form In Linq.Enumerable.ToArray(Linq.Enumerable.OfType(Of Form)(Application.OpenForms))
                                          If frm.GetType().Name = "MessageBoxForm" Then
                                              szTexts.Add(frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm))
                                              frm.Close()
                                          End If
                                      Next
                                  End Sub
        tmrClose.Start()
        Try
            action()
        Finally
            tmrClose.Stop()
        End Try
        MessagesOf = szTexts
    End Function

End Module
