' DataDirectory: the data directories offered to the user and the one in use.
Public Module DataDirectory

    Public Dirs As New List(Of String)
    Public Path As String = "" ' the data directory in use

    ' Offers a data directory; the first one is the default.
    Public Sub AddDir(ByVal szName As String, ByVal szPath As String)
        If Dirs.Count = 0 Then Path = szPath
        Dirs.Add(szPath)
    End Sub

End Module
