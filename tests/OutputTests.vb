Public Class OutputTests

    ' Sends the datagram to the program and returns the message boxes that it brings.
    Private Function MessagesOfDatagram(ByVal szDatagram As String) As List(Of String)
        Dim udpDevice As New Net.Sockets.UdpClient
        Dim dWait As Decimal

        MessagesOfDatagram = MessagesOf(Sub()
                                            udpDevice.Send(Text.Encoding.UTF8.GetBytes(szDatagram), Len(szDatagram), "127.0.0.1", 7000)
                                            WaitHP(dWait, 0)
                                            WaitHP(dWait, 500)
                                        End Sub)
    End Function

    <Fact>
    Public Sub MidiMessageNeedsThreeArguments()
        StartProgram()
        Output.Listen()
        Assert.Equal({"MIDI In: 3 parameters expected."}, MessagesOfDatagram("/MIDI/NoteOn 1 60"))
        Assert.Empty(MessagesOfDatagram("/MIDI/NoteOn 1 60 100"))
        ' A failure after the message does not reach the test through the device, so once directly
        Assert.Equal({"MIDI In: 3 parameters expected."}, MessagesOf(Sub() OnOutputResponse("/MIDI/NoteOn", New Object() {"1", "60"})))
    End Sub

End Class
