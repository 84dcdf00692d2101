Imports System.Threading

''' <summary>
''' Global gate bounding the number of external processes running at any one time,
''' so an optimisation run does not spawn too many concurrent children and thrash
''' the machine. The cap is one below the logical core count (but at least one);
''' a waiting worker takes the next slot as soon as any process releases it.
''' </summary>
Public Module ProcessPool

    ''' <summary>
    ''' Maximum number of gated external processes permitted at any one time.
    ''' One logical core is left free for the rest of the machine.
    ''' </summary>
    Public ReadOnly MaxConcurrentProcesses As Integer = Math.Max(1, Environment.ProcessorCount - 1)

    ''' <summary>
    ''' The initial and maximum counts are equal, so every slot starts free, and a Release beyond
    ''' the cap throws SemaphoreFullException.
    ''' </summary>
    Private ReadOnly _slots As New SemaphoreSlim(MaxConcurrentProcesses, MaxConcurrentProcesses)

    ''' <summary>
    ''' Blocks until a process slot is free. Checks cancellation roughly every
    ''' 100 ms so that a waiting worker stops promptly when the caller's token
    ''' is cancelled rather than waiting for a slot that may never come.
    ''' </summary>
    ''' <param name="cancelled">Cancellation check, or Nothing if there is no token.</param>
    Public Sub Acquire(cancelled As Func(Of Boolean))
        ' With no abandon check, TryAcquire only returns True or throws, so its result can be
        ' ignored here.
        TryAcquire(cancelled, Nothing)
    End Sub

    ''' <summary>
    ''' Attempts to take a process slot, polling at ~100 ms so the wait stays
    ''' responsive. On cancellation an OperationCanceledException is raised; if
    ''' <paramref name="abandoned"/> reports True the attempt gives up, returning
    ''' False, when there is nothing left to spawn for.
    ''' </summary>
    ''' <param name="cancelled">Cancellation check, or Nothing if there is no token.</param>
    ''' <param name="abandoned">Check for an exhausted work queue, or Nothing.</param>
    ''' <returns>True if a slot was acquired; False if the attempt was abandoned.</returns>
    Public Function TryAcquire(cancelled As Func(Of Boolean), abandoned As Func(Of Boolean)) As Boolean
        ' Each Wait(100) gives up after 100 ms without a slot, so both checks run again. A slot
        ' taken by Wait belongs to the caller until Release.
        Do
            ' Cancellation is checked before abandonment, so a cancelled caller gets the exception
            ' even when the queue is also empty.
            If cancelled IsNot Nothing AndAlso cancelled() Then
                Throw New OperationCanceledException("Optimisation was cancelled")
            End If
            If abandoned IsNot Nothing AndAlso abandoned() Then
                Return False
            End If
        Loop Until _slots.Wait(100)
        Return True
    End Function

    ''' <summary>
    ''' Returns a process slot to the pool. Must be called exactly once per
    ''' successful Acquire, typically from a Finally block.
    ''' </summary>
    Public Sub Release()
        _slots.Release()
    End Sub

End Module
