Option Strict Off
Option Explicit On
Module Events

    ' This event is called when the application is loaded. It initialises the conditions,
    ' the default presentation and the variables for the parameters.
    Public Sub OnLoad()

        'DD Section
        DataDirectory.AddDir("Default data directory", "D:\Share")
        DataDirectory.AddDir("my directory number 2", "C:\Windows")

        ' Configure Target and Intereferer
        SignalDefault(0, 1, 2, 3, 4, 5, 6, 20)

        ' Note: As an example, we refer to one test conditions (Test_type = 0) in ms
        '       The name of test condition is Lateralization
        gszExpTypeNames(0) = "Lateralization"
        ' With 31 positions, index 15 is the centre and there are 15 positions on each side.
        glExpAFC(0) = 31 ' Number of possible responses to choose from
        glExpIFC(0) = 1   ' Number of "Intervals' in experiment
        glExpMode(0) = 3
        ' Thirty semicolons split this into 31 captions, one per response in glExpAFC(0). Only the
        ' middle one, index 15, shows "0". Keep the number of entries equal to glExpAFC.
        gszExpResponseNames(0) = ";;;;;;;;;;;;;;;0;;;;;;;;;;;;;;;" 'semicolon separates a list of responses
        gszExpRequestText(0) = "Drücken Sie auf die Position" & vbCrLf & "von der Sie den Ton hörten" 'for visually present responses
        'end of Test Condition 1


        'sets up the list of items
        'that are going to be stimulated.
        With ItemList
            .Reset()              'Delete all columns
            'Add a column which contains the index number of this row (column 1)
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger, "", 0, 0)
            'Column 2
            .AddCol("Condition", clsItemList.ItemListFlags.ifUpperCase, "", 0, 0)
            .AddCol("T ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
            .AddCol("T Amp L", clsItemList.ItemListFlags.ifNumeric, "dB FS or cu", 0, 0) 'Target amplitude, left
            .AddCol("T Amp R", clsItemList.ItemListFlags.ifNumeric, "dB FS or cu", 0, 0) 'Target amplitude, right
            .AddCol("I ITD", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
            .AddCol("I Amp L", clsItemList.ItemListFlags.ifNumeric, "dB FS or cu", 0, 0) 'Intereferer amplitude, left
            .AddCol("I Amp R", clsItemList.ItemListFlags.ifNumeric, "dB FS or cu", 0, 0) 'Intereferer amplitude, right
            .AddCol("Response", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)
        End With

        'do not change this line below
        gconstExp = New ExpConstant(11) {}

        'Pulse Period
        With gconstExp(0)
            .szName = "Stimulus Pulse Period"
            .szDescription = "Sets the pulse period of the target and interferer."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfElectric Or _
                    VariableFlags.vfRequired Or _
                    VariableFlags.vfMidLevelInit
            .varDefault = CStr(10000)
        End With

        'light stimulus duration
        With gconstExp(1)
            .szName = "Stimulus Duration"
            .szDescription = "Sets the duration of stimulus. Offset is not included."
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfTemporal Or _
                    VariableFlags.vfRequired Or _
                    VariableFlags.vfMidLevelInit
            .varDefault = CStr(250)
            ' Stimulus duration is limited to 1 to 1000 ms.
            .dMin = 1
            .dMax = 1000
        End With

        'Interferer Electrode Left
        With gconstExp(2)
            .szName = "Interferer Electrode Left"
            .szDescription = "Sets the left interferer electrode."
            .szUnit = ""
            .Flags = VariableFlags.vfElectrodeL
            .varDefault = CStr(1)
        End With

        'Interferer Electrode Right
        With gconstExp(3)
            .szName = "Interferer Electrode Right"
            .szDescription = "Sets the right interferer electrode."
            .szUnit = ""
            .Flags = VariableFlags.vfElectrodeR
            .varDefault = CStr(1)
        End With

        '# of interferers in each half (STREAMED)
        With gconstExp(4)
            .szName = "# of Interferers" '# Preceding Interferers"
            .szDescription = "Sets the number of preceding and the number of following interferers (STREAMED condition)."
            .szUnit = ""
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfRequired Or _
                    VariableFlags.vfDontSplit
            .varDefault = CStr(7)
        End With

        'Target Interferer Delay
        With gconstExp(5)
            .szName = "Target Interferer Delay"
            .szDescription = "Sets the delay between the target and interferer pulses."
            .szUnit = "µs"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfTemporal Or _
                    VariableFlags.vfRequired
            .varDefault = CStr(5000)
        End With

        'Noise Amplitude Left
        With gconstExp(6)
            .szName = "Noise Amplitude Left"
            .szDescription = "Sets the left amplitude of the noise (ADAPTATION condition)."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric
            .varDefault = CStr(0)
        End With

        'Noise Amplitude Right
        With gconstExp(7)
            .szName = "Noise Amplitude Right"
            .szDescription = "Sets the right amplitude of the noise (ADAPTATION condition)."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric
            .varDefault = CStr(0)
        End With

        'Noise Pulse Period
        With gconstExp(8)
            .szName = "Noise Pulse Period"
            .szDescription = "(ADAPTATION condition). In electric mode, sets the pulse period of the noise." & _
                  " In acoustic mode, sets the center frequency of the noise."
            .szUnit = "Hz or us"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfElectric Or _
                    VariableFlags.vfRequired Or _
                    VariableFlags.vfMidLevelInit
            .varDefault = CStr(660)
        End With

        'Noise Duration
        With gconstExp(9)
            .szName = "Noise Duration"
            .szDescription = "Sets the duration of preceding and following noise (ADAPTATION condition)."
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfTemporal Or _
                    VariableFlags.vfRequired Or _
                    VariableFlags.vfMidLevelInit
            .varDefault = CStr(2050)
            ' Noise duration is limited to 100 to 10000 ms.
            .dMin = 100
            .dMax = 10000
        End With

        'Noise Jitter
        With gconstExp(10)
            .szName = "Noise Jitter"
            .szDescription = "(ADAPTATION condition). In electric mode, sets the amount of jitter for the noise." & _
                    " In acoustic mode, sets the bandwidth of the noise."
            .szUnit = "Hz or fraction of IPI"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfElectric Or _
                    VariableFlags.vfRequired
            ' CStr uses the current culture, so the decimal separator in this default follows the
            ' system locale.
            .varDefault = CStr(0.99)
        End With

        'Number of Intervals
        With gconstExp(11)
            .szName = "Number of Intervals"
            .szDescription = "How many times to play the whole signals?"
            .szUnit = ""
            .Flags = VariableFlags.vfNumeric _
                    Or VariableFlags.vfElectric Or _
                    VariableFlags.vfRequired
            .varDefault = CStr(1)
        End With

        'sets up the variables with the values they have to cover.
        'do not change this line below.
        gvarExp = New ExpVariable(8) {}

        'Condition
        With gvarExp(0)
            .szName = "Condition"
            .szUnit = "C;I;S;A;L"
            .Flags = VariableFlags.vfUpperCase
            ' The default mixes four letter conditions with a numeric one. "200" is the async
            ' condition with a 200 ms prolongation, which also lengthens the timeout.
            .szDefault = "C;I;S;A;200"
            .szDescription = "Sets the conditions. C: Control; I: Interferer; S: Streamed; A: Adaptation; L: Long breaks; any numeric: Async with prolongation in ms."
        End With

        'Target ITD
        'Beccare: ITD muss unterhalb von 800ms (wir wollen ja auch ILD machen!)
        With gvarExp(1)
            .szName = "Target ITD"
            ' In ILD items the target ITD is always entry 0 of this list.
            .szDescription = "Set the target ITDs. The first entry is the default ITD in ILD-conditions."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric
            ' Five target ITDs is more than one, so the ITD block is generated. The single "0"
            ' amplitude defaults leave the ILD block empty.
            .szDefault = "-600;-300;0;300;600"
        End With

        'Interferer ITD
        With gvarExp(2)
            .szName = "Interferer ITD"
            .szDescription = "Sets the interferer ITDs."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric
            .szDefault = "0"
        End With

        ' Configure amplitude according to title
        ' Conditions when varying ...	Config fixed at 70 dB FS
        ' ITDs (1.1)			70:70
        ' ILDs (2.1)			80:60
        '
        ' Conditions when varying ...	Config fixed at 60 dB FS
        ' ITDs (1.2)			60:60
        ' ILDs (2.2)			70:50
        'Target Amplitude Left
        With gvarExp(3)
            .szName = "Target Amplitude Left"
            ' In ITD items the target amplitude is always entry 0 of this list.
            .szDescription = "Sets the target left amplitude. The first entry is the default amplitude in ITD-conditions."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric
            .szDefault = "0"
        End With

        'Target Amplitude Right
        With gvarExp(4)
            .szName = "Target Amplitude Right"
            .szDescription = "Sets the target right amplitude. The first entry is the default amplitude in ITD-conditions."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfDontSplit Or _
                    VariableFlags.vfListed
            .szDefault = "0"
        End With

        'Interferer Amplitude Left
        With gvarExp(5)
            .szName = "Interferer Amplitude Left"
            .szDescription = "Sets the interferer left amplitude. Required but ignored in CONTROL conditions."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfDontSplit Or _
                    VariableFlags.vfListed
            .szDefault = "0"
        End With

        'Interferer Amplitude Right
        With gvarExp(6)
            .szName = "Interferer Amplitude Right"
            .szDescription = "Sets the interferer right amplitude. Required but ignored in CONTROL conditions."
            .szUnit = "dB FS or cu"
            .Flags = VariableFlags.vfNumeric Or _
                    VariableFlags.vfListed
            .szDefault = "0"
        End With

        With gvarExp(7)
            .szName = "Long: Interstimulus Break"
            .szDescription = "Sets the interstimulus breakm (ms) in the LONG condition."
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric
            .szDefault = "170"
        End With


        With gvarExp(8)
            .szName = "Long: # of Interferers"
            .szDescription = "Sets the number of preceding and following interferers in the LONG condition."
            .szUnit = ""
            .Flags = VariableFlags.vfNumeric
            .szDefault = "5"
        End With

        ' Semicolons separate the entries of the result list.
        frmMain.SetResultList("Shuffle each condition;Show and plot results")


        frmSettings.SetOnSetCallback(New OnSetDelegate(AddressOf EventsSettings.OnSet))
    End Sub

    ' OnExpShow is called whenever a experiment type is selected.
    ' OnExpShow initializes the experiment form.
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)

        Dim msg As String
        Dim lResponsePos() As Integer
        Dim iLoop1 As Integer
        Dim szHeading(0) As String

        ' Initialise the experiment form
        msg = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        ' A non-empty message from Init means the form could not be set up, so it is not shown.
        If Len(msg) Then
            MsgBox(msg, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Initialise the name of the keys 
        ' Make it be -1 for no keys...
        'Always present the buttons with the same graphic; use a separate nomenclature
        ' for the key caption.
        frmExp.SetResponseNames(Split(gszExpResponseNames(lType), ";"), Nothing, Nothing, Nothing)

        ' Initialise the positions of the response buttons. -1 for no button
        ReDim lResponsePos(glExpAFC(lType) - 1)
        For iLoop1 = 0 To UBound(lResponsePos)
            lResponsePos(iLoop1) = -1
        Next iLoop1

        'Do Neither draw buttons nor connect keyboard to buttons
        frmExp.SetResponseButtons(lResponsePos, 0, 0)

        'change the first element with the keycode for the first key to be '
        'used and the following ones with the keycodes for the other keys
        '
        ' AFC 2
        ' 49 50
        '
        ' AFC 3
        ' 49 50 51
        ReDim lResponsePos(glExpAFC(lType) - 1)
        lResponsePos(0) = 220

        'horizontally equidistant
        lResponsePos(3) = Asc("1")
        lResponsePos(6) = Asc("2")
        lResponsePos(9) = Asc("3")
        lResponsePos(12) = Asc("4")
        lResponsePos(15) = Asc("5")
        lResponsePos(18) = Asc("6")
        lResponsePos(21) = Asc("7")
        lResponsePos(24) = Asc("8")
        lResponsePos(27) = Asc("9")
        lResponsePos(30) = Asc("0")


        ' Connect the response keys with the responses
        frmExp.SetResponseKeys(lResponsePos, Asc(" "), Asc(" "))

        szHeading(0) = "!"
        Call frmExp.SetVisuCaption(szHeading)

        ' Display the test type in the main application
        Call frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Empty)


        Call frmExp.Show()


        'Display the test type with an offset:
        Call frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

    End Sub

    ' OnCreateItemList is called whenever the item list has to be created, before starting an experiment
    Public Function OnCreateItemList() As Integer

        Dim lTargetITD As Integer
        Dim lTargetAMP As Integer
        Dim lInterITD As Integer
        Dim lCondition As Integer ' index for all gCondition values
        Dim lItemNum As Integer ' Index for all items
        Dim szErr As String

        If IsNothing(gCondition) Then
            szErr = "No conditions defined"
        ElseIf IsNothing(gTargetITD) Then
            szErr = "No target ITDs defined"
        ElseIf IsNothing(gInterITD) Then
            szErr = "No interferer ITDs defined"
        ElseIf IsNothing(gTargetAmpL) Then
            szErr = "No target amplitudes defined"
        ElseIf IsNothing(gTargetAmpR) Then
            szErr = "No target amplitudes defined"
        ElseIf IsNothing(gInterAmpL) Then
            szErr = "No interferer amplitudes defined"
        ElseIf IsNothing(gInterAmpR) Then
            szErr = "No interferer amplitudes defined"
        ElseIf UBound(gTargetAmpL) <> UBound(gTargetAmpR) Then
            szErr = "Number of left and right target amplitudes not equal"
        ElseIf UBound(gTargetAmpL) <> UBound(gInterAmpR) Then
            szErr = "Number of the target and interferer amplitudes not equal"
        ElseIf UBound(gInterAmpL) <> UBound(gInterAmpR) Then
            szErr = "Number of left and right interferer amplitudes not equal"
        Else

            ' Reset and update the item list.
            With ItemList
                .Clear()

                ' Number of targets for ITD conditions.
                lTargetITD = UBound(gTargetITD) + 1

                ' Number of targets for ILD conditions.
                lTargetAMP = UBound(gTargetAmpL) + 1

                ' Create the correct number of items.
                .ItemCount = (UBound(gCondition) + 1) * _
                        (lTargetITD * -CShort(lTargetITD > 1) * (UBound(gInterITD) + 1) + _
                         lTargetAMP * -CShort(lTargetAMP > 1))

                lItemNum = 0  ' Var for item index is reset

                ' Add ITD conditions.
                If UBound(gTargetITD) > 0 Then
                    For lCondition = 0 To UBound(gCondition)
                        For lInterITD = 0 To UBound(gInterITD)
                            ' Add all targets for the ITD conditions
                            For lTargetITD = 0 To UBound(gTargetITD)
                                ' The index of the items begin with 1 (instead of the standard 0 value).
                                .Item(lItemNum, "INDEX") = TStr(lItemNum + 1)
                                .Item(lItemNum, "CONDITION") = gCondition(lCondition)
                                .Item(lItemNum, "I ITD") = TStr(gInterITD(lInterITD))
                                .Item(lItemNum, "T ITD") = TStr(gTargetITD(lTargetITD))

                                ' ITD items take the first entry of each amplitude list.
                                .Item(lItemNum, "T AMP L") = TStr(gTargetAmpL(0))
                                .Item(lItemNum, "T AMP R") = TStr(gTargetAmpR(0))
                                .Item(lItemNum, "I AMP L") = TStr(gInterAmpL(0))
                                .Item(lItemNum, "I AMP R") = TStr(gInterAmpR(0))
                                lItemNum = lItemNum + 1
                            Next lTargetITD
                        Next lInterITD
                    Next lCondition
                End If

                ' Add ILD conditions.
                If UBound(gTargetAmpL) > 0 Then
                    For lCondition = 0 To UBound(gCondition)
                        ' Add all targets for the ILD conditions
                        For lTargetAMP = 0 To UBound(gTargetAmpL)
                            ' The index of the items begin with 1 (instead of the standard 0 value).
                            .Item(lItemNum, "INDEX") = TStr(lItemNum + 1)
                            .Item(lItemNum, "CONDITION") = gCondition(lCondition)
                            ' ILD items take the first target ITD and the first interferer ITD.
                            .Item(lItemNum, "I ITD") = TStr(gInterITD(0))
                            .Item(lItemNum, "T ITD") = TStr(gTargetITD(0))

                            .Item(lItemNum, "T AMP L") = TStr(gTargetAmpL(lTargetAMP))
                            .Item(lItemNum, "T AMP R") = TStr(gTargetAmpR(lTargetAMP))
                            .Item(lItemNum, "I AMP L") = TStr(gInterAmpL(lTargetAMP))
                            .Item(lItemNum, "I AMP R") = TStr(gInterAmpR(lTargetAMP))
                            lItemNum = lItemNum + 1
                        Next lTargetAMP
                    Next lCondition
                End If
            End With
            OnCreateItemList = 0
            Exit Function
        End If


        If Len(szErr) = 0 Then szErr = TStr(lTargetITD)
        MsgBox(szErr, MsgBoxStyle.Critical, "Create Item List")
        'create Item List error
        If lTargetITD = 0 Then lTargetITD = 1
        OnCreateItemList = lTargetITD
    End Function

    ' OnStimulateSelected is called whenever an item is selected for stimulation. The item index is 
    ' lRow. The timeout for the stimulation is returned in lTO.
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String


        Dim szErr As String
        Dim dWait As Decimal


        With ItemList
            ' This is checked before any stimulus file is made, because the L timeout below reads
            ' element 0 of both arrays.
            If UCase(.Item(lRow, "Condition")) = "L" Then
                If IsNothing(gLongInterNum) Then
                    szErr = "# of interferers for the LONG condition required."
                    GoTo StimError
                ElseIf IsNothing(gLongInterStimBreak) Then
                    szErr = "Break between interferers for the LONG condition required."
                    GoTo StimError
                End If
            End If
        End With

        ' dWait is shared with every later WaitHP call in this function. A WaitHP result of True
        ' sends the code to the cancel path.
        WaitHP(dWait, 0)

        ' Check that stimulus left and right exists; create if necessary.
        szLeft = CreateStimFileName(lRow, 0)
        ' This is reset so the Len tests below only see errors from creating the stimulus files.
        szErr = ""

        If Not CheckStimulationFile(szLeft) Then szErr = CreateStimulus(lRow, 0, szLeft)
        If Len(szErr) Then GoTo StimError

        szRight = CreateStimFileName(lRow, 1)
        If Not CheckStimulationFile(szRight) Then szErr = CreateStimulus(lRow, 1, szRight)
        If Len(szErr) Then GoTo StimError


        ' Calculate the total duration of the stimulus for the call to WaitForReady with a timeout.
        ' The '+1000' gives an additional second of margin before the time out occurs.
        With ItemList
            Select Case UCase(.Item(lRow, "Condition"))
                Case "C"
                    ' glOffsetL is divided by 1000 before it is added to glStimLength. The Double
                    ' result is rounded when it is stored in the Integer lTO.
                    lTO = Config.glStimLength + INISettings.glOffsetL / 1000
                Case "I"
                    lTO = Config.glStimLength + INISettings.glOffsetL / 1000
                Case "S"
                    ' This is the target plus 2 × glInterRepNum interferers, each one stimulus
                    ' length plus offset, and 2 × glInterRepNum - 1 breaks. Example: a 250 ms
                    ' stimulus with no offset, 7 interferers and a 170 ms break give 250 + 250×14
                    ' + 170×14 - 170 = 5960 ms.
                    lTO = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glStimLength + INISettings.glOffsetL / 1000) * 2 * Config.glInterRepNum + INISettings.glInterStimBreak * 2 * Config.glInterRepNum - INISettings.glInterStimBreak
                Case "A"   'ADAPTATION
                    ' This is the target plus one noise before it and one after it, each with
                    ' offset, and two breaks. Example: 250 + 2050×2 + 2×100 = 4550 ms for a 100 ms
                    ' break and no offset.
                    lTO = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glNoiseLength + INISettings.glOffsetL / 1000) * 2 + INISettings.glInterStimBreak * 2
                Case "L"
                    ' This has the same shape as S, but it uses element 0 of the LONG interferer
                    ' count and break. That is why those arrays are checked at the top of the
                    ' function.
                    lTO = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glStimLength + INISettings.glOffsetL / 1000) * 2 * Config.gLongInterNum(0) + Config.gLongInterStimBreak(0) * 2 * Config.gLongInterNum(0) - Config.gLongInterStimBreak(0)
                Case Else
                    If Not IsNumeric(.Item(lRow, "Condition")) Then
                        szErr = "Condition must be C, S, A, I, L, or numeric."
                        GoTo StimError
                    End If
                    ' A numeric condition adds its value as extra length. The default "200" gives
                    ' 250 + 200 = 450 ms before the margin.
                    lTO = Config.glStimLength + Val(.Item(lRow, "Condition")) + INISettings.glOffsetL / 1000
            End Select
        End With

        lTO = lTO + 1000 ' Add one second timeout

        ' Load the stimulus on the output devices
        szErr = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
        If Len(szErr) Then GoTo StimError

        frmMain.SetOutputStatus(0, 3)
        frmMain.SetOutputStatus(1, 3)

        ' A cancel during the pre-stimulus break ends with a message box and an empty result, just
        ' like a finished stimulation.
        If WaitHP(dWait, INISettings.glPreStimBreak) Then GoTo StimCanceled

        'Resume the recently paused DACs
        If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
            Output.Send("/DAC/SetVol/0", 100)
            Output.Send("/DAC/SetVol/1", 100)
        End If

        ' Because a cancel returns an empty result, callers must test gblnCancel themselves, as
        ' OnStimulateAll does.
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            OnStimulateSelected = ""
            Exit Function
        End If

        ' Start the stimulation.
        szErr = Output.StartStimulation()
        If Len(szErr) Then GoTo StimError

        ' Wait for the stimulation to be finished.
        frmMain.SetStatus("Stimulation in process - Please wait...")
        szErr = Output.WaitForReady(lTO, 0)
        If Len(szErr) Then GoTo StimError

        OnStimulateSelected = ""
        Exit Function

StimError:
        MsgBox(szErr, MsgBoxStyle.Critical, "Stimulate Selected Item")
        ' A non-empty return marks an error, and OnStimulateAll stops on it.
        OnStimulateSelected = "Stimulate Selected Item: " & szErr
        Exit Function

StimCanceled:
        MsgBox("Stimulation canceled", MsgBoxStyle.Critical, "Stimulate Selected Item")
        OnStimulateSelected = ""
    End Function

    ' OnCreateAllStimuli is called whenever the stimuli of all items are to be created.
    Public Sub OnCreateAllStimuli()

        Dim szErr As String
        Dim lItem As Integer
        Dim lChannel As Integer
        Dim szFile As String

        With ItemList
            frmMain.SetProgressbar(0)
            For lItem = 0 To .ItemCount - 1
                ' Create the left and right stimulus when it does not exist yet.
                For lChannel = 0 To 1
                    szFile = CreateStimFileName(lItem, lChannel)
                    szErr = ""
                    If Not CheckStimulationFile(szFile) Then szErr = CreateStimulus(lItem, lChannel, szFile)
                    If Len(szErr) Then
                        MsgBox(szErr, MsgBoxStyle.Critical, "Create All Stimuli")
                        Exit Sub
                    End If
                Next lChannel
                frmMain.SetProgressbar(CSng(lItem + 1) / .ItemCount * 100)
                System.Windows.Forms.Application.DoEvents()
            Next lItem
        End With

        frmMain.SetStatus("All stimuli created.")
    End Sub

    ' OnStimulateAll is called whenever all items are to be stimulated.
    Public Sub OnStimulateAll()

        Dim lTO As Integer
        Dim szErr As String
        Dim lItem As Integer
        Dim szLeft As String
        Dim szRight As String

        With ItemList
            frmMain.SetProgressbar(0)
            For lItem = 0 To .ItemCount - 1
                ' ItemIndex follows the item being played.
                .ItemIndex = lItem
                szErr = OnStimulateSelected(lItem, lTO, szLeft, szRight)
                If Len(szErr) > 0 Then
                    MsgBox(szErr, MsgBoxStyle.Critical, "Stimulate All")
                    Exit Sub
                End If
                System.Windows.Forms.Application.DoEvents()
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    Exit Sub
                End If

                'show bar after each item
                frmMain.SetProgressbar(CSng(lItem + 1) / .ItemCount * 100)
            Next lItem

        End With

        frmMain.SetStatus("All items stimulated.")
    End Sub

    Public Function OnStartExperiment(ByRef lRow As Integer) As String

        Dim dWait As Decimal
        Dim lStimLength As Integer
        Dim lIntervalIndex As Integer
        Dim lResponse As Integer
        Dim szMsg As String

        'Added for the breaks
        Dim szLeft As String
        Dim szRight As String

        ' Check whether a LONG condition follows; it requires its parameters.
        With ItemList
            ' Scan from the current row to the end. If no L item is found, the loop leaves
            ' lIntervalIndex equal to ItemCount and the check is skipped. It runs once, up front,
            ' because the L timeout inside the item loop reads element 0 of both arrays.
            For lIntervalIndex = lRow To .ItemCount - 1
                If UCase(.Item(lIntervalIndex, "Condition")) = "L" Then Exit For
            Next lIntervalIndex
            If lIntervalIndex < .ItemCount Then
                If IsNothing(gLongInterNum) Then
                    szMsg = "# of interferers for the LONG condition required."
                    GoTo ExpError
                ElseIf IsNothing(gLongInterStimBreak) Then
                    szMsg = "Break between interferers for the LONG condition required."
                    GoTo ExpError
                End If
            End If
        End With

        ' Clear the progress bar
        frmExp.SetProgress(0, "")

        ' Display the name of the experiment in the main application
        Call frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Empty)

        ' Display a blank screen
        Call frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)

        ' Disable response
        Call frmExp.DisableResponse()

        ' Display the start screen
        Call frmExp.ShowStartScreen()

        ' Do the experiment
        With ItemList
            Do
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                frmMain.SetStatus("Waiting for subject...")

                ' Wait for the subject to start the experiment
                Call frmExp.EnableResponse(False)
                lResponse = -1
                Do
                    System.Windows.Forms.Application.DoEvents()
                    Call frmExp.GetResponse(lResponse)
                Loop Until lResponse = frmExp.RESPONSE.ccResponse_RUNSTART Or lResponse = frmExp.RESPONSE.ccResponse_RUNSTOP Or lResponse = frmExp.RESPONSE.ccResponse_RUNCONT Or gblnCancel
                Call frmExp.DisableResponse()

                ' Quit if we have canceled the experiment.
                If gblnCancel Then GoTo ExpCanceled

                ' Quit if the stop button has been hit
                If lResponse = frmExp.RESPONSE.ccResponse_RUNSTOP Then GoTo ExpCanceled


                ' disable the green button
                frmExp.ShowStimScreen(frmExp.RESPONSE.ccResponse_RUNSTART, False)

                WaitHP(dWait, 0)

                'assign the item index of the Item List to the variable lRow
                lRow = .ItemIndex

                szLeft = CreateStimFileName(lRow, 0)
                szMsg = ""
                If Not CheckStimulationFile(szLeft) Then szMsg = CreateStimulus(lRow, 0, szLeft)
                If Len(szMsg) Then GoTo ExpError

                szRight = CreateStimFileName(lRow, 1)

                If Not CheckStimulationFile(szRight) Then szMsg = CreateStimulus(lRow, 1, szRight)
                If Len(szMsg) Then GoTo ExpError

                ' Calculate the total duration of the stimulus for the call to WaitForReady with a timeout.
                ' The '+1000' gives an additional second of margin before the time out occurs.
                With ItemList
                    Select Case UCase(.Item(lRow, "Condition"))
                        Case "C"
                            lStimLength = Config.glStimLength + INISettings.glOffsetL / 1000
                        Case "I"
                            lStimLength = Config.glStimLength + INISettings.glOffsetL / 1000
                        Case "S"
                            lStimLength = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glStimLength + INISettings.glOffsetL / 1000) * 2 * Config.glInterRepNum + INISettings.glInterStimBreak * 2 * Config.glInterRepNum - INISettings.glInterStimBreak
                        Case "A"   'ADAPTATION
                            lStimLength = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glNoiseLength + INISettings.glOffsetL / 1000) * 2 + INISettings.glInterStimBreak * 2
                        Case "L"
                            lStimLength = Config.glStimLength + INISettings.glOffsetL / 1000 + (Config.glStimLength + INISettings.glOffsetL / 1000) * 2 * Config.gLongInterNum(0) + Config.gLongInterStimBreak(0) * 2 * Config.gLongInterNum(0) - Config.gLongInterStimBreak(0)
                        Case Else
                            If Not IsNumeric(.Item(lRow, "Condition")) Then
                                szMsg = "Condition must be C, S, A, I, L, or numeric."
                                GoTo ExpError
                            End If
                            lStimLength = Config.glStimLength + CInt(Val(.Item(lRow, "Condition"))) + INISettings.glOffsetL / 1000
                    End Select
                End With

                lStimLength = lStimLength + 1000     ' additional second margin in stimulus length

                ' Run a fixed number of repetitions unless canceled
                For lIntervalIndex = 0 To Config.glIntervalNum - 1 'number list for repeating stimulus

                    ' Send the stimulation file to the two channels
                    szMsg = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
                    If Len(szMsg) Then GoTo ExpError

                    frmMain.SetOutputStatus(0, 3)
                    frmMain.SetOutputStatus(1, 3)

                    ' In the first pass throught the loop, wait for PreStimBreak
                    ' milliseconds; in consecutive passes, wait for 500 ms
                    If lIntervalIndex = 0 Then
                        If WaitHP(dWait, INISettings.glPreStimBreak) Then GoTo ExpCanceled
                    Else
                        If WaitHP(dWait, 500) Then GoTo ExpCanceled
                    End If

                    'blank screen
                    If WaitHP(dWait, INISettings.glPreStimVisu) Then GoTo ExpCanceled

                    'Show stimulus
                    frmMain.SetStatus("Starting stimulation")

                    'Resume the DACs that were recently paused
                    If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                        Output.Send("/DAC/SetVol/0", 100)
                        Output.Send("/DAC/SetVol/1", 100)
                    End If

                    ' Start the stimulation for one interval
                    szMsg = Output.StartStimulation()
                    If Len(szMsg) Then GoTo ExpError

                    ' Wait for the stimulation to be finished.
                    szMsg = Output.WaitForReady(lStimLength, 0)
                    If Len(szMsg) Then GoTo ExpError

                    'Just like blank in between interstim...
                    If WaitHP(dWait, 0) Then GoTo ExpCanceled

                    If WaitHP(dWait, INISettings.glPostStimVisu) Then GoTo ExpCanceled
                    frmExp.ShowStimScreen(frmExp.RESPONSE.ccResponse_RUNSTART, False)
                Next lIntervalIndex

                frmExp.EnableResponse(True)

                frmMain.SetStatus("Waiting for subject response...")

                ' Wait for response - Allow pause
                lResponse = -1
                Do
                    System.Windows.Forms.Application.DoEvents()
                    Call frmExp.GetResponse(lResponse)
                Loop Until lResponse >= 0 And lResponse < glExpAFC(INISettings.glExpType) Or lResponse = frmExp.RESPONSE.ccResponse_RUNSTOP Or gblnCancel
                Call frmExp.DisableResponse()

                ' Quit if we have canceled the experiment.
                If gblnCancel Then GoTo ExpCanceled
                If lResponse = frmExp.RESPONSE.ccResponse_RUNSTOP Then GoTo ExpCanceled

                ' The stored response is signed around the centre position: ((31 - 1) / 2) -
                ' lResponse, so index 15 stores 0, index 0 stores 15 and index 30 stores -15. The
                ' count is read from glExpAFC(0), not from the current experiment type.
                .Item(.ItemIndex, "RESPONSE") = TStr(((glExpAFC(0) - 1) / 2) - lResponse)
                frmExp.ShowNextScreen("Weiter", Color.Empty)

            Loop While Not .NextItem(-1) ' Next experiment item
            frmMain.SetStatus("Experiment finished.")
            OnStartExperiment = ""
        End With

        Exit Function

ExpCanceled:
        OnStartExperiment = "Experiment Canceled"
        Exit Function

ExpError:
        OnStartExperiment = "Experiment Error: " & szMsg
        Exit Function
    End Function

    ' OnSnapshot is called whenever a result has to be displayed.
    Public Sub OnSnapshot()

        Dim lRow As Integer
        Dim lFirst As Integer

        Select Case frmMain.ResultIndex
            Case 0 ' Shuffle each condition
                With ItemList
                    ' Shuffle each run of items of one condition.
                    For lRow = 1 To .ItemCount
                        If lRow = .ItemCount OrElse .Item(lRow, "Condition") <> .Item(lFirst, "Condition") Then
                            .Shuffle(lFirst, lRow - 1)
                            lFirst = lRow
                        End If
                    Next lRow
                End With
            Case 1 ' Show and plot results
                Call New frmResults().Show()
        End Select
    End Sub

    ' OnConnect is called when the device is connected.
    Public Sub OnConnect()

        gblnConnectLeft = True
        gblnConnectRight = True
        ' While a device is connected, the pulse period becomes read-only. Keep these flags equal
        ' to the ones set in OnLoad plus vfReadOnly. Keep the flags in OnDisconnect equal to the
        ' ones in OnLoad.
        gconstExp(0).Flags = VariableFlags.vfNumeric Or _
                VariableFlags.vfElectric Or _
                VariableFlags.vfRequired Or _
                VariableFlags.vfMidLevelInit Or _
                VariableFlags.vfReadOnly
        ' The settings form is refreshed only when gblnSettingsForm is set.
        If gblnSettingsForm Then frmSettings.UpdateConstants()
    End Sub

    ' OnDisconnect is called when the device is disconnected.
    Public Sub OnDisconnect()

        gconstExp(0).Flags = VariableFlags.vfNumeric Or _
                VariableFlags.vfElectric Or _
                VariableFlags.vfRequired Or _
                VariableFlags.vfMidLevelInit
        ' The settings form is refreshed only when gblnSettingsForm is set.
        If gblnSettingsForm Then frmSettings.UpdateConstants()
    End Sub

    ' This procedure is an event handler that gets called every time the
    ' output device sends a message.
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)

        Dim lNote As Integer
        Dim lVelocity As Integer

        Dim szSection As String
        szSection = ""

        OSC.SeparateCommand(szCmd, szSection)

        ' Only the MIDI section is handled. A wrong argument count shows a message and ends the
        ' handler, and so does a non-numeric note or velocity.
        If szSection = "MIDI" Then
            If varArgs.Length <> 3 Then MsgBox("MIDI In: 3 parameters expected.") : Exit Sub
            If IsNumeric(varArgs(1)) Then lNote = Val(varArgs(1)) Else Exit Sub
            If IsNumeric(varArgs(2)) Then lVelocity = varArgs(2) Else Exit Sub
        End If

    End Sub

End Module
