' frmResults: plots the RESPONSE of each answered item against its T ITD, one mark per condition:
' the condition's name.
Public Class frmResults
    Inherits Form

    ''' <summary>
    ''' Double buffering draws each repaint off screen first, so the marks do not flicker when the
    ''' window is resized or covered.
    ''' </summary>
    Public Sub New()
        Text = "Results"
        Size = New Size(640, 480)
        BackColor = Color.White
        DoubleBuffered = True
    End Sub

    Private Sub frmResults_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles Me.Paint
        Dim lRow As Integer
        ' Starting at 1 keeps the divisor in the x mapping above zero when every T ITD is 0 or the
        ' list is empty.
        Dim dMaxITD As Double = 1
        ' The response axis runs from minus to plus this value; for example, 31 gives (31 - 1) / 2
        ' = 15.
        Dim dMaxResponse As Double = (glExpAFC(0) - 1) / 2
        Dim rectPlot As New Rectangle(60, 20, ClientSize.Width - 80, ClientSize.Height - 60)
        Dim sngX, sngY As Single
        Dim fntMark As New Font(FontFamily.GenericSansSerif, 9)

        With ItemList
            For lRow = 0 To .ItemCount - 1
                dMaxITD = Math.Max(dMaxITD, Math.Abs(Val(.Item(lRow, "T ITD"))))
            Next lRow
            ' Axes through the centre: T ITD across, RESPONSE up
            e.Graphics.DrawRectangle(Pens.Black, rectPlot)
            e.Graphics.DrawLine(Pens.Gray, rectPlot.Left, rectPlot.Top + rectPlot.Height \ 2, rectPlot.Right, rectPlot.Top + rectPlot.Height \ 2)
            e.Graphics.DrawLine(Pens.Gray, rectPlot.Left + rectPlot.Width \ 2, rectPlot.Top, rectPlot.Left + rectPlot.Width \ 2, rectPlot.Bottom)
            e.Graphics.DrawString("T ITD [us]: " & TStr(-dMaxITD) & " to " & TStr(dMaxITD), fntMark, Brushes.Black, rectPlot.Left, rectPlot.Bottom + 5)
            e.Graphics.DrawString("RESPONSE", fntMark, Brushes.Black, 0, rectPlot.Top)
            e.Graphics.DrawString(TStr(dMaxResponse), fntMark, Brushes.Black, 30, rectPlot.Top + 15)
            e.Graphics.DrawString(TStr(-dMaxResponse), fntMark, Brushes.Black, 30, rectPlot.Bottom - 15)
            For lRow = 0 To .ItemCount - 1
                ' Only answered items, those with a non-empty Response, get a mark.
                If Len(.Item(lRow, "Response")) Then
                    ' Maps -dMaxITD to the left edge, 0 to the centre and dMaxITD to the right;
                    ' with dMaxITD 600, an ITD of 300 gives (0.5 + 1) / 2, three quarters across.
                    sngX = rectPlot.Left + rectPlot.Width * (Val(.Item(lRow, "T ITD")) / dMaxITD + 1) / 2
                    ' Screen y grows downward, hence the 1 minus: a response of dMaxResponse lands
                    ' at the top, 0 on the centre line and -dMaxResponse at the bottom.
                    sngY = rectPlot.Top + rectPlot.Height * (1 - Val(.Item(lRow, "Response")) / dMaxResponse) / 2
                    e.Graphics.DrawString(.Item(lRow, "Condition"), fntMark, Brushes.Blue, sngX - 5, sngY - 7)
                End If
            Next lRow
        End With
    End Sub

End Class
