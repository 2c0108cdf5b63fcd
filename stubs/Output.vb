' Output: a stand-in for the output device (the stimulator or sound card that plays the stimulus
' files), not the device itself. It prints what the device is told, plays a loaded stimulus for its
' length by waiting, and hands the device's messages, text datagrams "/SECTION/cmd arg arg ..." on
' 127.0.0.1 port 7000, to Events.OnOutputResponse.
Public Module Output

    Private mdLength As Double ' ms, of the loaded stimulus
    Private mdStart As Decimal ' ms, when the stimulation started
    Private mvarSignal() As Object ' the device's signal set-up
    Private mctlUI As Control ' made on the UI thread; the messages are handed on through it

    ' Loads the stimulus files of both ears; its length is the latest onset plus duration.
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lLeft As Integer, ByVal lRight As Integer) As String
        Dim szLine As String
        Dim szPart() As String

        mdLength = 0
        Try
            For Each szLine In Linq.Enumerable.Concat(Linq.Enumerable.Skip(IO.File.ReadAllLines(szLeft), 1), Linq.Enumerable.Skip(IO.File.ReadAllLines(szRight), 1))
                szPart = Split(szLine, ";")
                mdLength = Math.Max(mdLength, (Val(szPart(1)) + Val(szPart(2))) / 1000)
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        Console.WriteLine("Output: loaded " & szLeft & " and " & szRight & ", " & TStr(mdLength) & " ms")
        Return ""
    End Function

    Public Sub Send(ByVal szAddress As String, ByVal varValue As Object)
        Console.WriteLine("Output: " & szAddress & " " & CStr(varValue))
    End Sub

    Public Function StartStimulation() As String
        Console.WriteLine("Output: start")
        mdStart = Now.Ticks / 10000
        Return ""
    End Function

    ' Waits until the loaded stimulus has played; "Time out" after lTimeout ms when it is longer.
    Public Function WaitForReady(ByVal lTimeout As Integer, ByVal lChannel As Integer) As String
        Dim dWait As Decimal = mdStart

        If mdLength > lTimeout Then
            WaitHP(dWait, lTimeout)
            Return "Time out"
        End If
        WaitHP(dWait, CInt(Math.Ceiling(mdLength)))
        Console.WriteLine("Output: ready")
        Return ""
    End Function

    Public Sub SignalDefault(ByVal ParamArray varArgs() As Object)
        mvarSignal = varArgs
        Console.WriteLine("Output: signal set-up " & Join(Array.ConvertAll(varArgs, Function(var) CStr(var)), " "))
    End Sub

    ' Receives the device's messages and hands each to Events.OnOutputResponse on the UI thread.
    Public Sub Listen()
        Dim udpDevice As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 7000))
        Dim thrListen As New Threading.Thread(Sub()
                                                  Dim ipFrom As Net.IPEndPoint = Nothing
                                                  Do
                                                      Dim szParts() As String = Split(Trim(Text.Encoding.UTF8.GetString(udpDevice.Receive(ipFrom))), " ")
                                                      mctlUI.BeginInvoke(New MethodInvoker(Sub() Events.OnOutputResponse(szParts(0), Linq.Enumerable.ToArray(Linq.Enumerable.Skip(Of Object)(szParts, 1)))))
                                                  Loop
                                              End Sub)
        mctlUI = New Control
        mctlUI.CreateControl()
        thrListen.IsBackground = True
        thrListen.Start()
    End Sub

End Module
