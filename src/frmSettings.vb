' frmSettings: lists the constants and variables of the experiment and applies the user's values.
Public Class frmSettings
    Inherits Form

    Private Shared mOnSet As OnSetDelegate ' kept when the window is closed and made anew
    Friend WithEvents grdSettings As New DataGridView
    Friend WithEvents btnApply As New Button

    Public Sub New()
        Text = "Settings"
        Size = New Size(800, 500)
        grdSettings.Dock = DockStyle.Fill
        grdSettings.AllowUserToAddRows = False
        grdSettings.RowHeadersVisible = False
        grdSettings.Columns.Add("Name", "Name")
        grdSettings.Columns.Add("Value", "Value")
        grdSettings.Columns.Add("Unit", "Unit")
        grdSettings.Columns.Add("Description", "Description")
        grdSettings.Columns(0).ReadOnly = True
        grdSettings.Columns(2).ReadOnly = True
        grdSettings.Columns(3).ReadOnly = True
        grdSettings.Columns(0).Width = 200
        grdSettings.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        btnApply.Text = "Apply"
        btnApply.Dock = DockStyle.Bottom
        Controls.Add(grdSettings)
        Controls.Add(btnApply)
    End Sub

    Public Sub SetOnSetCallback(ByVal d As OnSetDelegate)
        mOnSet = d
    End Sub

    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim lIndex As Integer

        gblnSettingsForm = True
        grdSettings.Rows.Clear()
        ' The constants' values and read-only state are shown by UpdateConstants below.
        For lIndex = 0 To UBound(gconstExp)
            With gconstExp(lIndex)
                grdSettings.Rows.Add(.szName, Nothing, .szUnit, .szDescription)
            End With
        Next lIndex
        For lIndex = 0 To UBound(gvarExp)
            With gvarExp(lIndex)
                grdSettings.Rows.Add(.szName, .szValue, .szUnit, .szDescription)
                grdSettings.Rows(grdSettings.RowCount - 1).ReadOnly = .Flags And VariableFlags.vfReadOnly
            End With
        Next lIndex
        UpdateConstants()
    End Sub

    Private Sub frmSettings_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        gblnSettingsForm = False
    End Sub

    ' Shows the constants again: their values and whether they can be edited.
    Public Sub UpdateConstants()
        Dim lIndex As Integer

        For lIndex = 0 To UBound(gconstExp)
            grdSettings.Rows(lIndex).Cells(1).Value = CStr(gconstExp(lIndex).varValue)
            grdSettings.Rows(lIndex).ReadOnly = gconstExp(lIndex).Flags And VariableFlags.vfReadOnly
        Next lIndex
    End Sub

    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApply.Click
        Dim szValues(grdSettings.RowCount - 1) As String
        Dim szErr As String
        Dim lIndex As Integer

        grdSettings.EndEdit()
        For lIndex = 0 To UBound(szValues)
            szValues(lIndex) = Trim(CStr(grdSettings.Rows(lIndex).Cells(1).Value))
        Next lIndex
        szErr = Apply(szValues)
        If Len(szErr) Then
            MsgBox(szErr, MsgBoxStyle.Critical, "Settings")
        Else
            frmSettings_Load(Me, e)
        End If
    End Sub

    ' Checks the values, the constants' first and then the variables', each in the order of the
    ' settings. When all are right, they come into force and the callback runs; else the
    ' message names the value that failed and nothing is applied.
    Public Function Apply(ByVal szValues() As String) As String
        Dim lIndex As Integer
        Dim lConst As Integer = UBound(gconstExp) + 1
        Dim szEntry As String
        Dim szName As String
        Dim Flags As VariableFlags

        For lIndex = 0 To UBound(szValues)
            If lIndex < lConst Then
                szName = gconstExp(lIndex).szName
                Flags = gconstExp(lIndex).Flags
            Else
                szName = gvarExp(lIndex - lConst).szName
                Flags = gvarExp(lIndex - lConst).Flags
            End If
            If Flags And VariableFlags.vfUpperCase Then szValues(lIndex) = UCase(szValues(lIndex))
            If Len(szValues(lIndex)) = 0 Then
                If Flags And VariableFlags.vfRequired Then Return szName & ": a value is required."
            ElseIf Flags And VariableFlags.vfNumeric Then
                ' A constant holds one number, a variable one number in each entry.
                For Each szEntry In IIf(lIndex < lConst, New String() {szValues(lIndex)}, Split(szValues(lIndex), ";"))
                    If Not IsNumeric(szEntry) Then Return szName & ": """ & szEntry & """ is not a number."
                Next
                If lIndex < lConst Then
                    With gconstExp(lIndex)
                        If .dMax > .dMin And (CDbl(szValues(lIndex)) < .dMin Or CDbl(szValues(lIndex)) > .dMax) Then
                            Return szName & " must lie between " & .dMin & " and " & .dMax & " " & .szUnit & "."
                        End If
                    End With
                End If
            End If
        Next lIndex

        For lIndex = 0 To UBound(szValues)
            If lIndex < lConst Then gconstExp(lIndex).varValue = szValues(lIndex) Else gvarExp(lIndex - lConst).szValue = szValues(lIndex)
        Next lIndex
        mOnSet.Invoke()
        Return ""
    End Function

End Class
