''' <summary>
''' Data structure that supports Back and Forward methods.
''' </summary>
''' <typeparam name="T">Data type</typeparam>
Public Class BoundedHistory(Of T As New)
    ''' <summary>
    ''' Size of the half-stack. We assume both half-stack have the same size.
    ''' </summary>
    Public ReadOnly Limit As Integer

    ''' <summary>
    ''' Underlying data storage for both left and right half-stacks.
    ''' </summary>
    Private pool As Stack(Of T) = New Stack(Of T)(), pool2 As Stack(Of T) = New Stack(Of T)()

    ''' <summary>
    ''' Construct a new BoundedHistory.
    ''' </summary>
    ''' <param name="limit">Size of the half-stack.</param>
    Public Sub New(limit As Integer)
        Me.Limit = limit
    End Sub

    ''' <summary>
    ''' Whether there is an element to go back to.
    ''' </summary>
    Public ReadOnly Property CanGoBack As Boolean
        Get
            ' The top of the back stack is the current element, so going back needs at least one
            ' element beneath it.
            Return pool.Count > 1
        End Get
    End Property

    ''' <summary>
    ''' Whether there is an element to go forward to.
    ''' </summary>
    Public ReadOnly Property CanGoForward As Boolean
        Get
            Return pool2.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasHistory As Boolean
        Get
            ' True as soon as any element is stored, including the current one.
            Return pool.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Move the focus one element back and return the element under focus. Use
    ''' <see cref="CanGoBack">CanGoBack</see> to check whether or not this is possible.
    ''' </summary>
    ''' <returns>Element under focus or Nothing if there is no element can be found on left.</returns>
    Public Function Back() As T
        If Not CanGoBack Then
            ' For a value type T this returns its default rather than a null reference.
            Return Nothing
        End If

        ' Trimming before the push keeps each half-stack at no more than 2 * Limit elements. With
        ' Limit 5, a half holding 10 drops to 5, then grows to 6.
        If pool2.Count >= 2 * Limit Then PackBalance(pool2)

        ' The current element moves to the forward stack, and the one below it becomes current.
        pool2.Push(pool.Pop())
        Return pool.Peek()
    End Function

    ''' <summary>
    ''' Move the focus one element forward and return the element under focus. Use
    ''' <see cref="CanGoForward">CanGoForward</see> to check whether or not this is possible.
    ''' </summary>
    ''' <returns>Element under focus or Nothing if there is no element can be found on right.</returns>
    Public Function Forward() As T
        If Not CanGoForward Then
            Return Nothing
        End If

        If pool.Count >= 2 * Limit Then PackBalance(pool)

        pool.Push(pool2.Pop())
        Return pool.Peek()
    End Function

    ''' <summary>
    ''' Store an element. If adding exceeds the size limit, the oldest elements are discarded first.
    ''' </summary>
    ''' <param name="ctx">Element to be added.</param>
    Public Sub Push(ctx As T)
        ' Push leaves the forward stack untouched. With Limit 0, every push empties the back stack
        ' first, so it holds one element.
        If pool.Count >= 2 * Limit Then PackBalance(pool)
        pool.Push(ctx)
    End Sub

    ''' <summary>
    ''' Discard all but the newest elements of a half-stack, keeping at most the size limit.
    ''' </summary>
    ''' <param name="stat">Half-stack to trim</param>
    Private Sub PackBalance(stat As Stack(Of T))
        ' Popping into tmp reverses the order, and popping back restores it, so the newest Limit
        ' elements stay in their original order. Example: with Limit 3, a stack 1..6 becomes
        ' 4,5,6. If Limit is zero or less, the stack is emptied.
        Dim tmp As New Stack(Of T)()
        For i = 1 To Limit
            If stat.Count <= 0 Then Exit For
            tmp.Push(stat.Pop())
        Next

        stat.Clear()
        For j = 1 To Limit
            If tmp.Count <= 0 Then Exit For
            stat.Push(tmp.Pop())
        Next
    End Sub
End Class
