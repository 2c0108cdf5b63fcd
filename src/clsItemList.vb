' clsItemList: the items of the experiment, one row each, in named columns.
Public Class clsItemList

    Public Enum ItemListFlags
        ifInteger = 1
        ifUpperCase = 2
        ifNumeric = 4
        ifString = 8
    End Enum

    Public Enum Status
        Waiting
        Processing
        Done
    End Enum

    ' Raised whenever the items, their status or the current item change
    Public Event Changed()

    Private mszColName As New List(Of String)
    Private mszColUnit As New List(Of String)
    Private mColFlags As New List(Of ItemListFlags)
    Private mszItems As New List(Of String())
    Private mItemStatus As New List(Of Status)
    Private mlItemIndex As Integer

    ' Deletes all columns and items.
    Public Sub Reset()
        mszColName.Clear()
        mszColUnit.Clear()
        mColFlags.Clear()
        Clear()
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal Flags As ItemListFlags, ByVal szUnit As String, ByVal lWidth As Integer, ByVal lPrecision As Integer)
        mszColName.Add(szName)
        mColFlags.Add(Flags)
        mszColUnit.Add(szUnit)
    End Sub

    Public ReadOnly Property ColCount() As Integer
        Get
            ColCount = mszColName.Count
        End Get
    End Property

    ' "name [unit]", or the name alone
    Public ReadOnly Property ColCaption(ByVal lCol As Integer) As String
        Get
            ColCaption = mszColName(lCol)
            If Len(mszColUnit(lCol)) Then ColCaption = ColCaption & " [" & mszColUnit(lCol) & "]"
        End Get
    End Property

    ' Deletes all items.
    Public Sub Clear()
        mszItems.Clear()
        mItemStatus.Clear()
        mlItemIndex = 0
        RaiseEvent Changed()
    End Sub

    ' Setting it adds empty items or drops the last ones.
    Public Property ItemCount() As Integer
        Get
            ItemCount = mszItems.Count
        End Get
        Set(ByVal lCount As Integer)
            Do While mszItems.Count < lCount
                mszItems.Add(Array.ConvertAll(New String(mszColName.Count - 1) {}, Function(sz) ""))
                mItemStatus.Add(Status.Waiting)
            Loop
            If mszItems.Count > lCount Then
                mszItems.RemoveRange(lCount, mszItems.Count - lCount)
                mItemStatus.RemoveRange(lCount, mItemStatus.Count - lCount)
            End If
            RaiseEvent Changed()
        End Set
    End Property

    ' The text of an item in the named column; the name is matched without regard to case.
    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Item = mszItems(lRow)(ColIndex(szCol))
        End Get
        Set(ByVal szValue As String)
            Dim lCol As Integer = ColIndex(szCol)
            If mColFlags(lCol) And ItemListFlags.ifUpperCase Then szValue = UCase(szValue)
            mszItems(lRow)(lCol) = szValue
            RaiseEvent Changed()
        End Set
    End Property

    ' The text of an item in the column lCol, for the grid
    Public ReadOnly Property Cell(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Get
            Cell = mszItems(lRow)(lCol)
        End Get
    End Property

    Private Function ColIndex(ByVal szCol As String) As Integer
        ColIndex = mszColName.FindIndex(Function(sz) String.Equals(sz, szCol, StringComparison.OrdinalIgnoreCase))
        If ColIndex < 0 Then Throw New ArgumentException("No column " & szCol)
    End Function

    ' The current item
    Public Property ItemIndex() As Integer
        Get
            ItemIndex = mlItemIndex
        End Get
        Set(ByVal lIndex As Integer)
            If lIndex = mlItemIndex Then Exit Property
            mlItemIndex = lIndex
            RaiseEvent Changed()
        End Set
    End Property

    Public Property ItemStatus(ByVal lRow As Integer, ByVal szInfo As String) As Status
        Get
            ItemStatus = mItemStatus(lRow)
        End Get
        Set(ByVal lStatus As Status)
            mItemStatus(lRow) = lStatus
            RaiseEvent Changed()
        End Set
    End Property

    ' The current item is done and the item lItem (-1: the next one) becomes current.
    ' Returns True when there is no such item.
    Public Function NextItem(ByVal lItem As Integer) As Boolean
        ItemStatus(mlItemIndex, "") = Status.Done
        If lItem < 0 Then lItem = mlItemIndex + 1
        If lItem >= mszItems.Count Then Return True
        ItemIndex = lItem
        NextItem = False
    End Function

    ' Puts the items lFirst to lLast in a random order.
    Public Sub Shuffle(ByVal lFirst As Integer, ByVal lLast As Integer)
        Dim rnd As New Random
        Dim lRow, lOther As Integer
        Dim szItem() As String
        Dim lStatus As Status

        For lRow = lLast To lFirst + 1 Step -1
            lOther = rnd.Next(lFirst, lRow + 1)
            szItem = mszItems(lRow) : mszItems(lRow) = mszItems(lOther) : mszItems(lOther) = szItem
            lStatus = mItemStatus(lRow) : mItemStatus(lRow) = mItemStatus(lOther) : mItemStatus(lOther) = lStatus
        Next lRow
        RaiseEvent Changed()
    End Sub

End Class
