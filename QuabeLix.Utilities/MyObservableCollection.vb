''' <summary>
''' Observable collection with batched updates: between BeginEdit and EndEdit no change is
''' notified, and EndEdit raises one Reset. AddRange and Sort notify with one Reset as well.
''' </summary>
Public Class MyObservableCollection(Of T)
    Inherits ObservableCollection(Of T)

    Private _editing As Boolean

    Public Sub BeginEdit()
        _editing = True
    End Sub

    Public Sub EndEdit()
        _editing = False
        RaiseReset()
    End Sub

    Public Sub AddRange(items As IEnumerable(Of T))
        For Each item As T In items
            Me.Items.Add(item)
        Next
        RaiseReset()
    End Sub

    ''' <summary>
    ''' Reorders the items in place by key. Items with equal keys keep their order.
    ''' </summary>
    Public Sub Sort(Of TKey)(keySelector As Func(Of T, TKey), direction As ListSortDirection)
        Dim sorted = If(direction = ListSortDirection.Ascending,
                        Me.Items.OrderBy(keySelector), Me.Items.OrderByDescending(keySelector)).ToList()
        Me.Items.Clear()
        For Each item As T In sorted
            Me.Items.Add(item)
        Next
        RaiseReset()
    End Sub

    ''' <summary>
    ''' Inserts the item after every item whose key is not greater, so a list sorted ascending by
    ''' the same key stays sorted.
    ''' </summary>
    Public Sub InsertSortedAscending(Of TKey)(keySelector As Func(Of T, TKey), item As T)
        Dim comparer = Collections.Generic.Comparer(Of TKey).Default
        Dim key = keySelector(item)
        Dim low = 0
        Dim high = Me.Count
        While low < high
            Dim middle = (low + high) \ 2
            If comparer.Compare(keySelector(Me.Items(middle)), key) <= 0 Then
                low = middle + 1
            Else
                high = middle
            End If
        End While
        Me.Insert(low, item)
    End Sub

    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        If Not _editing Then MyBase.OnCollectionChanged(e)
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        If Not _editing Then MyBase.OnPropertyChanged(e)
    End Sub

    Private Sub RaiseReset()
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))
        OnPropertyChanged(New PropertyChangedEventArgs("Item[]"))
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

End Class
