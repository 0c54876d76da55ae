Imports System.Threading

Namespace T4
''' <summary>
''' 
''' THIS IS FOR DEPRECATED METHOD
''' 
''' A lock-free queue implementation.  This class provides a lock-free FIFO
''' queue implementation using Compare-And-Swap.  This is the classic Michael &
''' Scott Lock-Free Queue algorithm.
''' </summary>
Public NotInheritable Class LockFreeQueue

#Region " Internal Class "

    ''' <summary>
    ''' The Node class is used to hold an item in the message queue.
    ''' </summary>
    Friend NotInheritable Class LockFreeQueueNode

        ''' <summary>
        ''' Next is Nothing only on the last node of the list; enqueuers append by swapping this
        ''' field from Nothing to their new node.
        ''' </summary>
        Public [Next] As Object
        Public Item As Object

    End Class

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' mHead always points at a dummy node whose item has already been handed out; the first
    ''' waiting item lives in mHead.Next.
    ''' </summary>
    Private mHead As Object
    ''' <summary>
    ''' mTail points at the last node or lags one node behind it; any thread that sees it lagging
    ''' moves it forward before going on.
    ''' </summary>
    Private mTail As Object

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Constructor. Creates a new message queue implemented as a 
    ''' linked list.
    ''' </summary>
    Public Sub New()
        ' Starting with one dummy node shared by head and tail means neither is ever Nothing, so
        ' enqueue and dequeue need no empty-list special case.
        mHead = New LockFreeQueueNode
        mTail = mHead
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Adds an item to the end of the queue.  This item is added 
    ''' using a CAS loop to prevent interference from other threads.
    ''' </summary>
    ''' <param name="item">The object to be added to the end of the queue.</param>
    Public Sub Enqueue(ByVal item As Object)

        Dim localTail As Object = Nothing

        'Create a new node to hold the enqueued item.
        Dim localEnqueue As Object = New LockFreeQueueNode
        CType(localEnqueue, LockFreeQueueNode).Item = item

        Dim bEnqueued As Boolean = False
        While bEnqueued = False

            ' Tail and its Next are read first and mTail is then checked again, so a snapshot
            ' changed by another thread in between is thrown away and the loop retries.
            localTail = mTail
            Dim localTailNext As Object = CType(localTail, LockFreeQueueNode).[Next]

            If mTail Is localTail Then
                'Is this the last node in the queue
                If localTailNext Is Nothing Then
                    'It is the last node, so try to append the new node to the end of the queue.
                    bEnqueued = CAS(CType(mTail, LockFreeQueueNode).[Next], localEnqueue, Nothing)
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
    ''' Add a collection of items to this queue.
    ''' </summary>
    ''' <param name="c">The collection of items to add.</param>
    Public Sub EnqueueRange(ByVal c As ICollection)

        For Each l As Object In c
            Dim localItem As Object = l
            Enqueue(localItem)
        Next

    End Sub

    ''' <summary>
    ''' Takes an item from the front of the queue.  This item is removed using
    ''' a CAS loop to prevent interference from other threads. 
    ''' </summary>
    ''' <returns>The item removed from the queue.</returns>
    Public Function Dequeue() As Object

        ' Nothing comes back both for an empty queue and for an enqueued Nothing; use the ByRef
        ' overload to tell them apart.
        Dim retVal As Object = Nothing
        Dequeue(retVal)
        Return retVal

    End Function

    ''' <summary>
    ''' Takes an item from the front of the queue.  This item is removed using
    ''' a CAS loop to prevent interference from other threads. 
    ''' </summary>
    ''' <param name="item">The returned item from the queue.</param>
    ''' <returns>True if an item is returned, false otherwise.</returns>
    Public Function Dequeue(ByRef item As Object) As Boolean

        'The item is null until a successful dequeue occurs
        item = Nothing

        'repeat until we manage to update the head link to point to
        'the next node or we determine that the queue is empty
        Dim bDequeued As Boolean = False
        While bDequeued = False

            'Read head, tail, and next pointers
            Dim localHead As Object = mHead
            Dim localTail As Object = mTail
            Dim localHeadNext As Object = CType(localHead, LockFreeQueueNode).[Next]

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
                    item = CType(localHeadNext, LockFreeQueueNode).Item
                    ' If this CAS fails, the item read above is overwritten on the next pass. On
                    ' success localHeadNext becomes the new dummy and still holds its item
                    ' reference until a later dequeue moves past it.
                    bDequeued = CAS(mHead, localHeadNext, localHead)

                End If
            End If
        End While

        'Dequeue is done, return
        Return True

    End Function

    ''' <summary>
    ''' Takes all items from the queue and returns them as a collection
    ''' </summary>
    ''' <returns>ICollection, or Nothing if the queue is empty</returns>
    Public Function DequeueAll() As ICollection

        'The nodes dequeued by this thread
        Dim oStartNode As LockFreeQueueNode = Nothing
        ' oStartNode is the old dummy and oEndNode the tail seen at swap time; together they bound
        ' the detached run of nodes.
        Dim oEndNode As LockFreeQueueNode = Nothing

        'repeat until we manage to update the head link to point to
        'the next node or we determine that the queue is empty
        Dim retVal As ICollection
        Dim bDequeued As Boolean = False
        While bDequeued = False

            'Read head, tail, and next pointers
            Dim localHead As Object = mHead
            Dim localTail As Object = mTail
            Dim localHeadNext As Object = CType(localHead, LockFreeQueueNode).[Next]

            'Are head, tail, and next consistent?
            If mHead Is localHead Then
                'Is tail falling behind?
                If localHead Is localTail Then
                    'Is the queue empty?
                    If localHeadNext Is Nothing Then
                        'Queue is empty, couldn't dequeue
                        Return Nothing
                    End If

                    'Tail is falling behind by > 1, try to update
                    'and keep trying
                    CAS(mTail, localHeadNext, localTail)

                Else
                    'No need to deal with the tail, use CAS to try to 'swing head to the tail node.
                    bDequeued = CAS(mHead, localTail, localHead)
                    'store the nodes that we dequeued
                    oStartNode = CType(localHead, LockFreeQueueNode)
                    oEndNode = CType(localTail, LockFreeQueueNode)

                End If
            End If
        End While

        'Create a list, create a temp node
        Dim list As New ArrayList
        Dim oNode As LockFreeQueueNode = oStartNode
        'walk the nodes that we dequeued and place them into the list
        While oNode IsNot oEndNode
            ' Items are read from each node's Next because oStartNode is the spent dummy. Example:
            ' dummy D, then A, then B with tail at B yields A, B, and B becomes the new dummy.
            list.Add(CType(oNode.[Next], LockFreeQueueNode).Item)
            oNode = CType(oNode.[Next], LockFreeQueueNode)
        End While

        'now return
        If list.Count > 0 Then
            ' This version returns Nothing rather than an empty list when nothing was taken, so
            ' callers test for Nothing.
            retVal = list
        Else
            retVal = Nothing
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Removes all items from the message queue, making it empty.
    ''' All it does is releases all references
    ''' to the objects in this queue, allowing them to be garbage collected.
    ''' </summary>
    Public Sub Clear()

        ' Only nodes up to the tail seen at that moment are removed; items enqueued at the same
        ' time can survive.
        DequeueAll()

    End Sub

    ''' <summary>
    ''' The atomic CompareExchange operation. Saves the entire object since
    ''' it may be required in its entirety after the swap.
    ''' </summary>
    ''' <param name="location">Where the operation should be done.</param>
    ''' <param name="newvalue">The new value to be placed in location.</param>
    ''' <param name="comparand">The value to check location against.</param>
    Private Shared Function CAS( _
        ByRef location As Object, _
        ByVal newvalue As Object, _
        ByVal comparand As Object) As Boolean

        ' CompareExchange returns the value that was in location, so identity with comparand means
        ' the swap took place.
        Return comparand Is _
            Interlocked.CompareExchange(location, newvalue, comparand)

    End Function

#End Region

    ''' <summary>
    ''' Walks the list without synchronisation, so under concurrent use the result is a
    ''' point-in-time figure. An exception during the walk gives -1.
    ''' </summary>
    Public Function GetCount() As Integer

        Try
            'we have to over count by 1 because the head points to an empty object!
            If mHead Is mTail AndAlso CType(mHead, LockFreeQueueNode).[Next] Is Nothing Then
                Return 0
            End If

            Dim iRetVal As Integer = 0
            'we have to over count by 1 because the head points to an empty object!
            Dim oCurr As LockFreeQueueNode = CType(mHead, LockFreeQueueNode)
            While oCurr IsNot Nothing
                ' Only nodes that have a successor are counted, which leaves out the last node.
                ' With the dummy plus n items this gives n, for example dummy, A, B gives 2.
                If oCurr.[Next] IsNot Nothing Then
                    iRetVal = iRetVal + 1
                End If
                oCurr = CType(oCurr.[Next], LockFreeQueueNode)
            End While

            Return iRetVal
        Catch ex As Exception
            Return -1
        End Try

    End Function

End Class
End Namespace
