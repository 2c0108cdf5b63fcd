' Globals: the flags, structures, arrays and helpers that the experiment and the program share.
Public Module Globals

    ' Flags of the constants and variables of an experiment
    Public Enum VariableFlags
        vfNumeric = 1
        vfUpperCase = 2
        vfRequired = 4
        vfReadOnly = 8
        vfElectric = 16
        vfTemporal = 32
        vfMidLevelInit = 64
        vfElectrodeL = 128
        vfElectrodeR = 256
        vfDontSplit = 512
        vfListed = 1024
    End Enum

    ' A constant of the experiment: one value
    Public Structure ExpConstant
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim varDefault As Object
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue As Object ' the value in force
    End Structure

    ' A variable of the experiment: a list of values separated by semicolons
    Public Structure ExpVariable
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim szDefault As String
        Dim szValue As String ' the value in force
    End Structure

    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    Public Class STIM
        Public Enum GENMODE
            genElectrical
            genAcoustical
        End Enum
    End Class

    Public Delegate Sub OnSetDelegate()

    Public gconstExp() As ExpConstant
    Public gvarExp() As ExpVariable

    ' The experiment types, one entry each
    Public gszExpTypeNames(0) As String
    Public glExpAFC(0) As Integer
    Public glExpIFC(0) As Integer
    Public glExpMode(0) As Integer
    Public gszExpResponseNames(0) As String
    Public gszExpRequestText(0) As String

    Public ItemList As New clsItemList

    Public gblnCancel As Boolean ' set by the main window's Cancel, cleared when a command starts
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean
    Public gblnSettingsForm As Boolean ' True while the settings window is open

    ' The number as text, without spaces and with "." as decimal separator
    Public Function TStr(ByVal varX As Object) As String
        TStr = Trim(Str(varX))
    End Function

    ' Waits until lMs ms have passed since the time kept in dWait, keeping the UI alive, then keeps
    ' the present time in dWait. Returns True when the user has canceled.
    Public Function WaitHP(ByRef dWait As Decimal, ByVal lMs As Integer) As Boolean
        Do While Now.Ticks / 10000 < dWait + lMs
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
        dWait = Now.Ticks / 10000
        WaitHP = gblnCancel
    End Function

End Module
