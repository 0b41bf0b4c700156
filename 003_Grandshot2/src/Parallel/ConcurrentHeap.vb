Namespace Parallel
''' <summary>
''' Unordered array store. Remove moves the last item into the gap, so the indexes of other items
''' can change.
''' </summary>
Public Class ConcurrentHeap(Of T)
    Private LockObject As New Object()
    Public Items(0) As T 'Items del heap
    Public Count As Integer 'Cantidad de elementos en el heap
    Private Sub GrowInternal() 'Expande el heap
        SyncLock LockObject
            ' Capacity doubles each time: 1, 2, 4, 8.
            ReDim Preserve Items(Items.Length * 2 - 1)
        End SyncLock
    End Sub
    Public Sub Add(ByVal Item As T) 'Aade un Item
        SyncLock LockObject
            If Count >= Items.Length Then GrowInternal()
            Items(Count) = Item
            Count += 1
        End SyncLock
    End Sub
    Public Sub Remove(ByVal Index As Integer) 'Elimina un item
        SyncLock LockObject
            Items(Index) = Items(Count - 1)
            Count -= 1
        End SyncLock
    End Sub
    Public Sub Clear() 'Limpia
        ' Only Count is reset; old references stay in Items.
        SyncLock LockObject
            Count = 0
        End SyncLock
    End Sub
End Class
End Namespace
