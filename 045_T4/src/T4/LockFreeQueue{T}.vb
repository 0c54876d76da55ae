Imports System.Threading

Namespace T4
''' <summary>
''' A lock-free queue implementation.  This class provides a lock-free FIFO
''' queue implementation using Compare-And-Swap.  This is the classic Michael &
''' Scott Lock-Free Queue algorithm.
''' </summary>
''' <typeparam name="T">The type of item held by this queue.</typeparam>
Public NotInheritable Class LockFreeQueue(Of T As Class)

#Region " Internal Class "

    ''' <summary>
    ''' The Node class is used to hold an item in the message queue.
    ''' </summary>
    Friend NotInheritable Class LockFreeQueueNode(Of Q As Class)

        ''' <summary>
        ''' Next is Nothing only on the last node; enqueuers append by swapping it from Nothing to
        ''' their new node. Q is always T in this class.
        ''' </summary>
        Public [Next] As LockFreeQueue(Of T).LockFreeQueueNode(Of Q)
        Public Item As Q

    End Class

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' mHead always points at a dummy node whose item has already been handed out; the first
    ''' waiting item is mHead.Next.
    ''' </summary>
    Private mHead As LockFreeQueueNode(Of T)
    ''' <summary>
    ''' mTail points at the last node or lags one behind; any thread that sees it lagging moves it
    ''' forward.
    ''' </summary>
    Private mTail As LockFreeQueueNode(Of T)

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Constructor. Creates a new message queue implemented as a 
    ''' linked list.
    ''' </summary>
    Public Sub New()

        ' One dummy node shared by head and tail keeps both non-Nothing, so no empty-list special
        ' case is needed.
        mHead = New LockFreeQueueNode(Of T)()
        mTail = mHead

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Adds an item to the end of the queue.  This item is added 
    ''' using a CAS loop to prevent interference from other threads.
    ''' </summary>
    ''' <param name="item">The object to be added to the end of the queue.</param>
    Public Sub Enqueue(ByVal item As T)

        Dim localTail As LockFreeQueueNode(Of T) = Nothing

        'Create a new node to hold the enqueued item.
        Dim localEnqueue As New LockFreeQueueNode(Of T)()
        localEnqueue.Item = item

        Dim bEnqueued As Boolean = False
        While bEnqueued = False

            ' Tail and its Next are read and then mTail is checked again, so a snapshot changed by
            ' another thread is discarded and the loop retries.
            localTail = mTail
            Dim localTailNext As LockFreeQueueNode(Of T) = localTail.Next

            If mTail Is localTail Then
                'Is this the last node in the queue
                If localTailNext Is Nothing Then
                    'It is the last node, so try to append the new node to the end of the queue.
                    bEnqueued = CAS(mTail.Next, localEnqueue, Nothing)
                Else
                    'It is not the last node, somebody beat us to the enqueue operation.  Try 
                    'to swing the mTail variable to the new end since we already know that the 
                    'last node changed.
                    CAS(mTail, localTailNext, localTail)
                End If
            End If
        End While

        'We were successful in adding a new node.  Update the mTail variable.  If this
        'CAS fails, then another thread already performed this task for us, so no
        'further work is required.
        CAS(mTail, localEnqueue, localTail)

    End Sub

    ''' <summary>
    ''' Add a IEnumerable of items to this queue.
    ''' </summary>
    ''' <param name="c">The IEnumerable of items to add.</param>
    Public Sub EnqueueRange(ByVal c As IEnumerable(Of T))

        For Each l As T In c
            Dim localItem As T = l
            Enqueue(localItem)
        Next

    End Sub

    ''' <summary>
    ''' Takes an item from the front of the queue.  This item is removed using
    ''' a CAS loop to prevent interference from other threads. 
    ''' </summary>
    ''' <returns>The item removed from the queue, or default(T) if no item is available.</returns>
    Public Function Dequeue() As T

        ' Nothing is returned both for an empty queue and for an enqueued Nothing; the ByRef
        ' overload tells them apart.
        Dim retVal As T = Nothing
        Dequeue(retVal)
        Return retVal

    End Function

    ''' <summary>
    ''' Takes an item from the front of the queue.  This item is removed using
    ''' a CAS loop to prevent interference from other threads. 
    ''' </summary>
    ''' <param name="item">The returned item from the queue.</param>
    ''' <returns>True if an item is returned, false otherwise.</returns>
    Public Function Dequeue(ByRef item As T) As Boolean

        'The item is null until a successful dequeue occurs
        item = Nothing

        'repeat until we manage to update the head link to point to
        'the next node or we determine that the queue is empty
        Dim bDequeued As Boolean = False
        While bDequeued = False

            'Read head, tail, and next pointers
            Dim localHead As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = mHead
            Dim localTail As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = mTail
            Dim localHeadNext As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = localHead.Next

            'Are head, tail, and next consistent?
            If mHead Is localHead Then
                'Is tail falling behind?
                If localHead Is localTail Then
                    'Is the queue empty?
                    If localHeadNext Is Nothing Then
                        'Queue is empty, couldn't dequeue
                        Return False
                    End If

                    'Tail is falling behind by > 1, try to update
                    'and keep trying
                    CAS(mTail, localHeadNext, localTail)

                Else
                    'No need to deal with the tail, use CAS to try to 'swing head to the next node.
                    item = localHeadNext.Item
                    ' On failure the item read above is overwritten on the next pass. On success
                    ' localHeadNext becomes the new dummy, keeping its item reference until a
                    ' later dequeue passes it.
                    bDequeued = CAS(mHead, localHeadNext, localHead)

                End If
            End If
        End While

        'Dequeue is done, return
        Return True

    End Function

    ''' <summary>
    ''' Takes all items from the queue and returns an IList of T items
    ''' </summary>
    ''' <returns>IList(Of T)</returns>
    Public Function DequeueAll() As IEnumerable(Of T)

        'The nodes dequeued by this thread
        Dim oStartNode As LockFreeQueueNode(Of T) = Nothing
        Dim oEndNode As LockFreeQueueNode(Of T) = Nothing

        'repeat until we manage to update the head link to point to
        'the next node or we determine that the queue is empty
        Dim bDequeued As Boolean = False
        While bDequeued = False

            'Read head, tail, and next pointers
            Dim localHead As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = mHead
            Dim localTail As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = mTail
            Dim localHeadNext As LockFreeQueue(Of T).LockFreeQueueNode(Of T) = localHead.Next

            'Are head, tail, and next consistent?
            If mHead Is localHead Then
                'Is tail falling behind?
                If localHead Is localTail Then
                    'Is the queue empty?
                    If localHeadNext Is Nothing Then
                        'Queue is empty, couldn't dequeue
                        Return New List(Of T)()
                    End If

                    'Tail is falling behind by > 1, try to update
                    'and keep trying
                    CAS(mTail, localHeadNext, localTail)

                Else
                    'No need to deal with the tail, use CAS to try to 'swing head to the tail node.
                    bDequeued = CAS(mHead, localTail, localHead)
                    'store the nodes that we dequeued
                    oStartNode = localHead
                    oEndNode = localTail

                End If
            End If
        End While

        'Create an IList of T, create a temp node
        Dim list As New List(Of T)
        Dim oNode As LockFreeQueueNode(Of T) = oStartNode
        'walk the nodes that we dequeued and place them into the list
        While oNode IsNot oEndNode
            ' The walk starts at the spent dummy, so each item comes from Next. For dummy D, then
            ' A, then B with tail B, the result is A, B and B becomes the dummy.
            list.Add(oNode.Next.Item)
            oNode = oNode.Next
        End While

        'now return
        Return list

    End Function

    ''' <summary>
    ''' Removes all items from the message queue, making it empty.
    ''' All it does is releases all references
    ''' to the objects in this queue, allowing them to be garbage collected.
    ''' </summary>
    Public Sub Clear()

        ' Only nodes up to the tail seen at that moment are removed; concurrent enqueues can
        ' survive.
        DequeueAll()

    End Sub

    ''' <summary>
    ''' The atomic CompareExchange operation. Saves the entire object since
    ''' it may be required in its entirety after the swap.
    ''' </summary>
    ''' <param name="location">Where the operation should be done.</param>
    ''' <param name="newvalue">The new value to be placed in location.</param>
    ''' <param name="comparand">The value to check location against.</param>
    Private Function CAS( _
        ByRef location As LockFreeQueueNode(Of T), _
        ByVal newvalue As LockFreeQueueNode(Of T), _
        ByVal comparand As LockFreeQueueNode(Of T)) As Boolean

        ' CompareExchange returns the previous value, so identity with comparand means the swap
        ' happened.
        Return comparand Is _
            Interlocked.CompareExchange(Of LockFreeQueueNode(Of T))(location, newvalue, comparand)

    End Function

#End Region

    ''' <summary>
    ''' Unsynchronised walk: a point-in-time count under concurrent use, and -1 if the walk throws.
    ''' </summary>
    Public Function GetCount() As Integer

        Try
            'we have to over count by 1 because the head points to an empty object!
            If mHead Is mTail AndAlso mHead.Next Is Nothing Then
                Return 0
            End If

            Dim iRetVal As Integer = 0
            Dim oCurr As LockFreeQueueNode(Of T) = mHead
            While oCurr IsNot Nothing
                ' Counting only nodes with a successor excludes the last node, so dummy plus n
                ' items gives n.
                If oCurr.Next IsNot Nothing Then
                    iRetVal = iRetVal + 1
                End If
                oCurr = oCurr.Next
            End While

            Return iRetVal
        Catch ex As Exception
            Return -1
        End Try

    End Function

End Class
End Namespace
