' StackMachine holds a nested growable array list that also works as a stack. Add and Pop act at
' the end of the list, and Insert shifts later items one place to the right. The indexer and Peek
' read items without removing them. Only the first _count slots of _items are in use, and
' EnsureCapacity enlarges the array when an add or insert finds it full.
Partial Public Class StackMachine

    Partial Private NotInheritable Class GenericList(Of T)
        Private _count As Integer
        Private _items As T()

        Public Sub New()
            _items = New T() {}
        End Sub

        Public Sub Insert(index As Integer, item As T)
            ' An index equal to _count is allowed and appends the item at the end.
            If index > _count Then
                Throw New IndexOutOfRangeException()
            End If
            If _items.Length = _count Then
                EnsureCapacity(_count + 1)
            End If
            If index < _count Then
                ' Shift the items from index onward one slot right to open a gap; for example,
                ' with count 3 and index 1, items 1 and 2 move to slots 2 and 3.
                Array.Copy(_items, index, _items, index + 1, _count - index)
            End If
            _items(index) = item
            _count += 1
        End Sub

        Public Sub Add(item As T)
            If _items.Length = _count Then
                EnsureCapacity(_count + 1)
            End If
            _items(_count) = item
            _count += 1
        End Sub

        Public Function IndexOf(item As T) As Integer
            ' Search only the used slots, so cleared tail slots never match; the result is -1 when
            ' the item is absent.
            Return Array.IndexOf(_items, item, 0, _count)
        End Function

        Private Sub EnsureCapacity(min As Integer)
            If _items.Length < min Then
                Dim newCapacity As Integer
                If _items.Length = 0 Then
                    newCapacity = 4
                Else
                    ' Capacity goes 4, 8, 16 and so on, is capped at &H7FEFFFFF, and is never
                    ' allowed below min.
                    newCapacity = _items.Length * 2
                End If
                If newCapacity > &H7FEFFFFF Then
                    newCapacity = &H7FEFFFFF
                End If
                If newCapacity < min Then
                    newCapacity = min
                End If
                Array.Resize(_items, newCapacity)
            End If
        End Sub

        Public Function GetCount() As Integer
            Return _count
        End Function

        Public Sub Clear()
            If _count > 0 Then
                ' Clearing the used slots drops their references, while the array keeps its
                ' capacity.
                Array.Clear(_items, 0, _count)
                _count = 0
            End If
        End Sub

        Public Function Pop() As T
            If _count = 0 Then
                Throw New IndexOutOfRangeException()
            End If
            _count -= 1
            Dim item As T = _items(_count)
            ' Reset the vacated slot so the array no longer references the popped item.
            _items(_count) = Nothing
            Return item
        End Function

        Default Public Property Item(index As Integer) As T
            Get
                If index < 0 OrElse index >= _count Then
                    Throw New IndexOutOfRangeException()
                End If
                Return _items(index)
            End Get
            Set(value As T)
                If index < 0 OrElse index >= _count Then
                    Throw New IndexOutOfRangeException()
                End If
                _items(index) = value
            End Set
        End Property

        Public Function Peek() As T
            If _count = 0 Then
                Throw New IndexOutOfRangeException()
            End If
            Return _items(_count - 1)
        End Function

    End Class
End Class
