' Runs an ordered list of work steps one after another on the UI thread, pausing when a step is
' asynchronous, fails or may be suspended, and raising events to report progress. Workflow keeps a
' cursor into its list, and exec invokes each step's Proc from the cursor onward, passing the
' WorkItem itself so the step can set ErrorCode. An asynchronous step leaves onSchedule True. The
' next exec call clears that flag and lets a 100 ms timer tick re-enter exec to continue. suspend,
' resume, restart, stepBack and advanceToNextSyncpoint move the cursor or the suspend flag to
' choose where exec continues.
Imports System.Windows.Forms

Public Class WorkItem
  Private async_ As Boolean
  Private canSuspend_ As Boolean
  Private name_ As String
  Private parms_ As Object     ' may be nothing
  Private proc_ As WorkProcess
  Public Sub New(ByVal name As String, ByVal proc As WorkProcess)
    name_ = name
    proc_ = proc
  End Sub
  Public Sub New(ByVal name As String, ByVal proc As WorkProcess, ByVal async As Boolean)
    name_ = name
    proc_ = proc
    async_ = async
  End Sub
  Public Sub New(ByVal name As String, ByVal proc As WorkProcess, ByVal async As Boolean, ByVal parms As Object)
    name_ = name
    proc_ = proc
    async_ = async
    parms_ = parms
  End Sub
  Public Sub New(ByVal name As String, ByVal proc As WorkProcess, ByVal async As Boolean, ByVal parms As Object, ByVal canSuspend As Boolean)
    name_ = name
    proc_ = proc
    async_ = async
    canSuspend_ = canSuspend
    parms_ = parms
  End Sub
  ''' <summary>
  ''' MemberwiseClone is shallow, so the clone shares the parms_ object and the proc_ delegate with
  ''' the original.
  ''' </summary>
  Public Function Clone() As WorkItem
    Return MemberwiseClone()
  End Function
  ''' <summary>
  ''' Only method names are compared, so delegates to same-named methods on different objects or
  ''' types count as a match.
  ''' </summary>
  Public Function isProc(ByVal m As WorkProcess) As Boolean
    If proc_ IsNot Nothing Then
      Return m.Method.Name = proc_.Method.Name
    End If
    Return False
  End Function
  Public Property ErrorCode As Integer
  Public Property ErrorMessage As String
  Public ReadOnly Property async As Boolean
    Get
      Return async_
    End Get
  End Property
  Public ReadOnly Property canSuspend As Boolean
    Get
      Return canSuspend_
    End Get
  End Property
  Public ReadOnly Property Name As String
    Get
      Return name_
    End Get
  End Property
  Public ReadOnly Property Parms As Object
    Get
      Return parms_
    End Get
  End Property
  Public ReadOnly Property Proc As WorkProcess
    Get
      Return proc_
    End Get
  End Property
  Public Property onSchedule As Boolean
  Public Sub setAsync(ByVal newState As Boolean)
    async_ = newState
  End Sub
  Protected Friend Property syncPoint As Boolean    ' true at last item before a block of processes that can be run concurrently
  Protected Friend Property sequenceNumber As Integer   ' ordinal number of workitem in Workflow
End Class
Public Class Workflow

  ' events...

  Public Event aborted(sender As Workflow, lastprocessed As WorkItem)
  Public Event errorExit(sender As Workflow, lastprocessed As WorkItem)
  Public Event onSchedule(sender As Workflow, current As WorkItem)
  Public Event suspended(sender As Workflow, lastProcessed As WorkItem)
  Public Event terminated(sender As Workflow, lastProcessed As WorkItem)

  Private index As Integer = 0
  Private suspended_ As Boolean

  Dim WithEvents tmr As New Timer

  Private all As New List(Of WorkItem)
  Private wfi As WorkItem

  Private sequenceNumber As Integer = 0

  Public Sub New()
    tmr.Interval = 100
  End Sub
  ''' <summary>
  ''' The cursor is reset only when the list is empty, and sequence numbers keep counting until
  ''' reset.
  ''' </summary>
  Public Function append(ByVal o As WorkItem, Optional ByVal syncPoint As Boolean = False) As WorkItem
    If all.Count = 0 Then
      index = 0
    End If
    all.Add(o)
    o.sequenceNumber = sequenceNumber
    o.syncPoint = syncPoint
    sequenceNumber += 1
    Return o
  End Function
  Public ReadOnly Property current As WorkItem
    Get
      Return wfi
    End Get
  End Property
  Public Sub exec()
    ' A step still on schedule means exec is being called on its completion, so the flag is
    ' cleared and continuation is deferred to a fresh timer tick.
    If wfi IsNot Nothing AndAlso wfi.onSchedule Then
      wfi.onSchedule = False
      tmr.Start()
      Return
    End If
    ' A nonzero Count converts to True, and an empty list runs nothing and raises no event.
    If all.Count Then
      If index = all.Count Then
        RaiseEvent terminated(Me, wfi)
      Else
        Do
          wfi = all(index)
          ' The cursor moves past a step before it runs, which is why resume and restart subtract
          ' one to run that step again.
          index = index + 1
          If wfi.Proc IsNot Nothing Then
            ' When suspended, the loop stops before running the first step that allows suspension.
            If suspended_ And wfi.canSuspend Then
              ' we will not attempt to process any more
              Exit Sub
            End If
            wfi.onSchedule = True   ' for asynchronous WorkItems, this flag is set False in the
            ' processing loop when the WorkItem returns.
            ' Asynchronous WorkItems abort the loop
            wfi.ErrorCode = 0
            wfi.ErrorMessage = String.Empty
            RaiseEvent onSchedule(Me, wfi)
            wfi.Proc.Invoke(wfi)
            ' Only positive codes stop the run, so zero or negative codes count as success.
            If wfi.ErrorCode > 0 Then
              RaiseEvent errorExit(Me, wfi)
              Exit Sub
            End If
            ' An asynchronous step leaves onSchedule True until its completion calls exec again.
            If wfi.async Then
              ' onSchedule property is reset by child thread
              Exit Sub
            Else ' current process is synchronous, and has already completed (we are running in the main thread now)
              wfi.onSchedule = False
            End If
          End If
        Loop While index < all.Count
        RaiseEvent terminated(Me, wfi)
      End If
    End If
  End Sub
  Public ReadOnly Property [next] As WorkItem
    Get
      If index = all.Count Then Return Nothing
      Return all(index)
    End Get
  End Property
  Public Sub abort()
    RaiseEvent aborted(Me, wfi)
    reset()
  End Sub
  ''' <summary>
  ''' The item at the cursor counts if it is a sync point. If there is none, the cursor ends at
  ''' Count.
  ''' </summary>
  Public Sub advanceToNextSyncpoint()
    Do While index < all.Count
      If all(index).syncPoint Then
        Exit Sub
      End If
      index += 1
    Loop
  End Sub
  Public Sub stepBack()
    index -= 1
  End Sub
  ''' <summary>
  ''' With the cursor at 0, this sets it to -1 and runs nothing.
  ''' </summary>
  Public Shadows Sub restart()
    suspended_ = False
    index -= 1
    If index > -1 Then
      ' users restarting after an error condition will need to reacquire data that may have been cleared
      ' on the previous trip through the work loop
      exec()
    End If
  End Sub
  ''' <summary>
  ''' The flag is set only if some remaining step allows suspension, and the event reports the first
  ''' such step.
  ''' </summary>
  Public Sub suspend()
    If suspended_ Then  ' re-entry issue solved 7oct2015
      Exit Sub
    End If
    Dim w As WorkItem
    For ix As Integer = index To all.Count - 1
      w = all(ix)
      If w.canSuspend Then
        suspended_ = True
        RaiseEvent suspended(Me, w)
        Return
      End If
    Next
  End Sub
  ''' <summary>
  ''' When not suspended, this just calls exec, which continues from the cursor or resumes an
  ''' asynchronous step.
  ''' </summary>
  Public Shadows Sub [resume]()
    If suspended_ Then
      suspended_ = False
      index -= 1
    End If
    exec()
  End Sub
  Public ReadOnly Property hasItems As Boolean
    Get
      Return all.Count > index
    End Get
  End Property
  ''' <summary>
  ''' wfi is left untouched, so current still returns the last step run.
  ''' </summary>
  Public Sub reset()
    all.Clear()
    index = 0
    sequenceNumber = 0
    suspended_ = False
  End Sub
  Public ReadOnly Property pending As Boolean
    Get
      Return index < all.Count
    End Get
  End Property
  Public Function scheduled(ByVal m As WorkProcess) As Boolean
    ' True only while the current step is still on schedule and its method name matches m.
    If wfi IsNot Nothing AndAlso wfi.onSchedule Then
      Return wfi.isProc(m)
    End If
    Return False
  End Function
  Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
    ' The timer is stopped first so each Start yields one exec call.
    tmr.Stop()
    exec()
  End Sub
End Class
