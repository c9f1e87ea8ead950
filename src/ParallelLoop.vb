' Runs task lists and index ranges on a per-instance set of ProcessorCount worker threads, and
' runs single callbacks on a shared, growing pool of background threads. An entry point takes an
' instance from the _activeInstances pool, or builds one. For a range it either runs the work
' inline or stores the delegate and bounds in fields, resets _tasksCompletedSignal and sets every
' worker's event; each woken worker runs its share and signals the countdown. Release waits on
' that countdown, clears the stored delegates and returns the instance to the pool, so every
' allocation needs exactly one Release; the Begin functions leave that call to the caller.
Imports System.Diagnostics
Imports System.Threading

#Region "ParallelLoop"
Partial Friend NotInheritable Class ParallelLoop
	Private ReadOnly _type As LoopOptions
	''' <summary>
	''' Set by AllocateInstance and cleared by Release; the asserts in both check that allocations
	''' and releases stay paired.
	''' </summary>
	Friend InUse As Boolean = False
	Private _currentTask As String = StringResolver.Lookup(-2108065165)
	Private ReadOnly _threadList() As Thread = {}
	Private ReadOnly _threadEvents() As AutoResetEvent = {} ' Used to notify each thread that a new task is available
	''' <summary>
	''' One slot per worker holding the context built by _initWorkerContext; Release clears all
	''' slots so contexts are not kept alive between runs.
	''' </summary>
	Private ReadOnly _workerPrivateStorage() As Object = {}
	Private _tasks As List(Of Object)
	Private _onParallelFor As RangeAction
	Private _onTask As ItemAction
	Private _initWorkerContext As ItemFactory
	''' <summary>
	''' Counts workers still to finish the current dispatch; inline paths reset it to one and signal
	''' at once so Release's Wait returns immediately.
	''' </summary>
	Private ReadOnly _tasksCompletedSignal As CountdownEvent = New CountdownEvent(Helpers.ProcessorCount)
	''' <summary>
	''' Shared cursor that workers advance with Interlocked.Increment, so each task index is claimed
	''' by only one worker.
	''' </summary>
	Private _currentTaskIndex As Integer = 0
	Private _currentParallelForType As LoopMode
	Private _parallelForFirstIndex As Integer = 0
	Private _parallelForAfterLastIndex As Integer = 0
	''' <summary>
	''' Length of each worker's contiguous slice of the range, computed in StartParallelFors.
	''' </summary>
	Private _parallelForRangeSize As Integer = 0
	''' <summary>
	''' Set by StopInstance; a worker that wakes and sees it leaves its loop instead of running
	''' work.
	''' </summary>
	Private _needStopAllWorkers As Boolean = False
	''' <summary>
	''' A per-instance number taken from the shared counter, used in worker thread names and in the
	''' stop log message.
	''' </summary>
	Private ReadOnly _instance As Integer = Interlocked.Increment(_activeInstanceCount)
	Private Shared _activeInstanceCount As Integer = 0
	''' <summary>
	''' Pool of idle instances used as a stack, so the most recently released instance is reused
	''' first; all access locks on the list itself.
	''' </summary>
	Private Shared ReadOnly _activeInstances As New List(Of ParallelLoop)()
	''' <summary>
	''' Background work items, each at the index its thread was started with; the shown code only
	''' ever adds entries.
	''' </summary>
	Private Shared ReadOnly _workers As New List(Of WorkItem)()
	Private Shared _mustExitAllInstances As Boolean = False

	''' <summary>
	''' Builds one event and one below-normal-priority thread per processor; each thread receives
	''' its index and blocks on its own event until work is posted.
	''' </summary>
	Public Sub New()
		ReDim _threadList(Helpers.ProcessorCount - 1)
		ReDim _threadEvents(Helpers.ProcessorCount - 1)
		ReDim _workerPrivateStorage(Helpers.ProcessorCount - 1)
		For i = 0 To Helpers.ProcessorCount - 1
			_threadEvents(i) = New AutoResetEvent(False)

			_threadList(i) = New Thread(Sub(a) Me.WorkerThreadProc(CInt(a))) With {.Priority = ThreadPriority.BelowNormal}
			_threadList(i).Name = String.Format(StringResolver.Lookup(-2108049396), _instance, i)
			_threadList(i).Start(i)
		Next
	End Sub

	''' <summary>
	''' Workers at or above CachedProcessorCount return at once, but WorkerThreadProc still signals
	''' the countdown for them, so Release's Wait is not left short.
	''' </summary>
	Private Sub RunAllTasksImpl(workerIndex As Integer)
		If workerIndex >= Helpers.CachedProcessorCount Then
			Exit Sub
		End If

		If _initWorkerContext IsNot Nothing Then
			_workerPrivateStorage(workerIndex) = _initWorkerContext.Invoke(workerIndex)
		End If

		Do
			Dim taskIndex As Integer = Interlocked.Increment(_currentTaskIndex)
			' Stops claiming once the cursor passes the last task or tracing is turned on; the
			' other workers stop at the same check on their next claim.
			If taskIndex >= _tasks.Count OrElse Helpers.TraceEnabled Then
				Exit Sub
			End If
			_onTask(_workerPrivateStorage(workerIndex), _tasks(taskIndex), workerIndex)
		Loop
	End Sub

	''' <summary>
	''' Worker loop: wait for the event, stop if asked, run the mode set before the wake-up, then
	''' signal the countdown once for this dispatch.
	''' </summary>
	Private Sub WorkerThreadProc(workerIndex As Integer)
		Do
			_threadEvents(workerIndex).WaitOne()

			If Helpers.TraceEnabled Or _needStopAllWorkers Then
				Exit Do
			End If

			Try
				Select Case _currentParallelForType
					Case LoopMode.TaskList
						RunAllTasksImpl(workerIndex)
					Case LoopMode.ParallelFor
						Me.RunAllParallelForsImpl(workerIndex)
					Case Else
						Throw New Helpers.EngineException()
				End Select
			Catch e As Exception
				' The failure is logged with the mode and task name before the exception is
				' rethrown on this worker thread.
				TraceLog.LogMessage(StringResolver.Lookup(-2108049382), _currentParallelForType, _currentTask, e.Message, e.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
				Throw
			End Try

			_tasksCompletedSignal.Signal()
		Loop While Not (Helpers.TraceEnabled Or _needStopAllWorkers)
	End Sub

	''' <summary>
	''' Returns the instance while the tasks may still be running; the caller must pass it to
	''' Release, which waits for them. Returns Nothing under tracing.
	''' </summary>
	Friend Shared Function Begin(
			currentTask As String, tasks As List(Of Object), initWorkerContext As ItemFactory, onTask As ItemAction, options As LoopOptions
	) As ParallelLoop
		If Helpers.TraceEnabled Then
			Return Nothing
		End If

		Dim instance = AllocateInstance(currentTask)

		instance.StartTasks(tasks, initWorkerContext, onTask, options)

		Return instance
	End Function

	''' <summary>
	''' The same as Begin, but Release is called here, so the call returns only after every worker
	''' has signalled.
	''' </summary>
	Friend Shared Sub Execute(currentTask As String, tasks As List(Of Object), initWorkerContext As ItemFactory, onTask As ItemAction, options As LoopOptions)
		If Helpers.TraceEnabled Then
			Return
		End If

		Dim instance = AllocateInstance(currentTask)

		instance.StartTasks(tasks, initWorkerContext, onTask, options)

		Release(instance)
	End Sub

	''' <summary>
	''' Hands the instance and the four arguments, in this order, to the dispatcher as one object
	''' array.
	''' </summary>
	Private Sub StartTasks(tasks As List(Of Object), initWorkerContext As ItemFactory, onTask As ItemAction, options As LoopOptions)
		Dim args As Object() = New Object(4) {}
		args(0) = Me
		args(1) = tasks
		args(2) = initWorkerContext
		args(3) = onTask
		args(4) = options
		ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "7@T^4T:VTH", args)
	End Sub

	#Region "cause parallel for"
	''' <summary>
	''' Ranges shorter than ten items per processor run inline on the caller with worker index 0 and
	''' take no instance. With 8 processors, 0..50 runs inline and 0..80 is dispatched. Empty or
	''' reversed ranges do nothing.
	''' </summary>
	Friend Shared Sub ParallelFor2(currentTask As String, firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions)
		If Not Helpers.TraceEnabled Then
			Dim count As Integer = afterLastIndex - firstIndex
			If count > 0 Then
				If count < 10 * Helpers.ProcessorCount Then
					For i = firstIndex To afterLastIndex - 1
						onParallelFor.Invoke(i, 0)
					Next
					Return
				End If

				Dim instance = AllocateInstance(currentTask)

				instance.PrepareParallelFor(firstIndex, afterLastIndex, onParallelFor, options)

				Release(instance)
			End If
		End If
	End Sub

	Friend Shared Function BeginParallelFor(currentTask As String, firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions) As ParallelLoop
		If Helpers.TraceEnabled Then
			Return Nothing
		End If

		Dim instance = AllocateInstance(currentTask)

		instance.PrepareParallelFor(firstIndex, afterLastIndex, onParallelFor, options)
		Return instance
	End Function

	''' <summary>
	''' Both inline paths set the countdown to one and signal it, so a later Release does not block
	''' on a countdown that no worker will signal.
	''' </summary>
	Private Sub PrepareParallelFor(firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions)
		Dim count As Integer = afterLastIndex - firstIndex
		If count <= 0 Then
			_tasksCompletedSignal.Reset(1)
			_tasksCompletedSignal.Signal()
			Exit Sub
		End If

		If count < 10 * Helpers.ProcessorCount Then
			For i = firstIndex To afterLastIndex - 1
				onParallelFor.Invoke(i, 0)
			Next
			_tasksCompletedSignal.Reset(1)
			_tasksCompletedSignal.Signal()
			Exit Sub
		End If

		StartParallelFors(firstIndex, afterLastIndex, onParallelFor, options)
	End Sub

	''' <summary>
	''' Unlike BeginParallelFor, this skips the small-range inline threshold and goes straight to
	''' StartParallelFors.
	''' </summary>
	Friend Shared Function BeginRangeFor(currentTask As String, firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions) As ParallelLoop
		If Helpers.TraceEnabled Then
			Return Nothing
		End If

		Dim instance = AllocateInstance(currentTask)

		instance.StartParallelFors(firstIndex, afterLastIndex, onParallelFor, options)
		Return instance
	End Function

	Friend Shared Sub ParallelRange(currentTask As String, firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions)
		' Under tracing BeginRangeFor returns Nothing, and Release returns before it touches its
		' argument.
		Release(BeginRangeFor(currentTask, firstIndex, afterLastIndex, onParallelFor, options))
	End Sub

	Private Sub StartParallelFors(firstIndex As Integer, afterLastIndex As Integer, onParallelFor As RangeAction, options As LoopOptions)
		If firstIndex >= afterLastIndex Then
			_tasksCompletedSignal.Reset(1)
			_tasksCompletedSignal.Signal()
			Exit Sub
		End If

		Dim i As Integer
		Dim k As Integer
		Dim j As Integer
		' The larger of the instance type and the call's options wins: 0 dispatches to workers, 1
		' runs inline with cycling worker indexes, 2 runs inline with index 0. For example,
		' options Inline on a Workers instance runs inline.
		Dim num As Integer = Math.Max(CInt(Me._type), CInt(options))
		Select Case num
			Case 1
				For i = firstIndex To afterLastIndex - 1
					' Cycling keeps the worker index inside 0..ProcessorCount-1; with 4
					' processors, item 6 gets worker index 2.
					onParallelFor.Invoke(i, i Mod Helpers.ProcessorCount)
				Next
				_tasksCompletedSignal.Reset(1)
				_tasksCompletedSignal.Signal()
			Case 2
				For k = firstIndex To afterLastIndex - 1
					onParallelFor.Invoke(k, 0)
				Next
				_tasksCompletedSignal.Reset(1)
				_tasksCompletedSignal.Signal()
			Case 0
				_currentParallelForType = LoopMode.ParallelFor
				Me._onParallelFor = onParallelFor
				Me._parallelForFirstIndex = firstIndex
				Me._parallelForAfterLastIndex = afterLastIndex
				' Each worker takes a slice of this size, and RunAllParallelForsImpl clamps only
				' the end, so the size must be at least count divided by ProcessorCount for the
				' slices to cover the range.
				Me._parallelForRangeSize = CInt(Fix(SizeFormatter.AlignUp(Me._parallelForAfterLastIndex - Me._parallelForFirstIndex, Helpers.ProcessorCount) / Helpers.ProcessorCount))
				' The countdown is reset before any event is set, so no worker can signal against
				' the previous count.
				_tasksCompletedSignal.Reset(Helpers.ProcessorCount)

				For j = 0 To Helpers.ProcessorCount - 1
					_threadEvents(j).Set()
				Next
			Case Else
				Throw New Helpers.EngineException()
		End Select
	End Sub

	''' <summary>
	''' With first index 0, range size 13, afterLastIndex 100 and 8 workers, worker 7 starts at 91
	''' and its end is clamped from 104 to 100. A worker whose start is at or past the end runs
	''' nothing.
	''' </summary>
	Private Sub RunAllParallelForsImpl(workerIndex As Integer)
		Dim startIndex As Integer = (Me._parallelForFirstIndex + workerIndex * Me._parallelForRangeSize)
		Dim num As Integer = Math.Min((startIndex + Me._parallelForRangeSize), Me._parallelForAfterLastIndex)
		Dim i As Integer
		For i = startIndex To num - 1
			_onParallelFor(i, workerIndex)
		Next
	End Sub
	#End Region

	''' <summary>
	''' Under the pool lock, pops the most recently released instance, or constructs a new one,
	''' which starts ProcessorCount more threads.
	''' </summary>
	Private Shared Function AllocateInstance(currentTask As String) As ParallelLoop
		SyncLock _activeInstances
			Dim instance As ParallelLoop = Nothing
			If _activeInstances.Count = 0 Then
				instance = New ParallelLoop()
			Else
				Dim index As Integer = _activeInstances.Count - 1
				instance = _activeInstances(index)
				_activeInstances.RemoveAt(index)
			End If
			Trace.Assert(Not instance.InUse)
			instance.InUse = True
			instance._currentTask = currentTask
			Return instance
		End SyncLock
	End Function

	Friend Shared Sub Release(instance As ParallelLoop)
		If Helpers.TraceEnabled Then
			Return
		End If
		Trace.Assert(instance.InUse)

		' The wait comes before the fields are cleared, because running workers still read the
		' delegates, tasks and storage.
		instance._tasksCompletedSignal.Wait()
		instance._tasks = Nothing
		instance.InUse = False
		instance._onTask = Nothing
		instance._initWorkerContext = Nothing
		instance._onParallelFor = Nothing
		Array.Clear(instance._workerPrivateStorage, 0, instance._workerPrivateStorage.Length)
		SyncLock _activeInstances
			_activeInstances.Add(instance)
		End SyncLock
	End Sub

	Friend Shared Sub TraceBegin()
		ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), ".@Z`mT:VTN", Nothing)
	End Sub

	Friend Shared Sub TraceEnd()
		ScriptHost.GetDispatcher().csh(ScriptHost.GetResourceStream(), "rL94BT:VTJ", Nothing)
	End Sub

	#Region "Background Tasks"
	''' <summary>
	''' The flag is set before the events, so each woken worker sees it and exits rather than
	''' running stale work.
	''' </summary>
	Private Sub StopInstance()
		TraceLog.WriteToFile(StringResolver.Lookup(-2108049224), _instance, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		_needStopAllWorkers = True
		For i = 0 To _threadEvents.Length - 1
			_threadEvents(i).Set()
		Next
	End Sub

	Private Shared Sub BackgroundThreadProc(threadIndex As Integer)
		Dim workerStorage As WorkItem = Nothing
		' Taking the lock here waits until AllocateBackgroundInstance, which starts this thread
		' while holding the same lock, has added the item at this index.
		SyncLock _workers
			workerStorage = _workers(threadIndex)
		End SyncLock

		Do
			workerStorage.Signal.WaitOne()

			If _mustExitAllInstances Then
				Exit Do
			End If
			Trace.Assert(workerStorage.Busy)

			' With a debugger attached there is no handler, so an exception breaks where it is
			' thrown; otherwise it is logged with the owner name and rethrown.
			If Debugger.IsAttached Then
				ExecuteBackgroundTask(workerStorage)
			Else
				Try
					ExecuteBackgroundTask(workerStorage)
				Catch ex As Exception
					TraceLog.LogMessage(StringResolver.Lookup(-2108048543), workerStorage.OwnerName, ex.Message, ex.StackTrace, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
					Throw
				End Try
			End If

			' Busy is cleared under the same lock that AllocateBackgroundInstance scans under;
			' from here on the item can be handed to a new caller.
			SyncLock _workers
				workerStorage.Busy = False
			End SyncLock
		Loop
	End Sub

	''' <summary>
	''' Runs the first callback that is set, in the order plain, integer, object, then clears it so
	''' the next job on this item finds only its own. If none is set, it throws.
	''' </summary>
	Private Shared Sub ExecuteBackgroundTask(workerStorage As WorkItem)
		With workerStorage
			If .Callback IsNot Nothing Then
				.Callback.Invoke()
				.Callback = Nothing
			ElseIf .IntCallback IsNot Nothing Then
				.IntCallback.Invoke(.IntArgument)
				.IntCallback = Nothing
			ElseIf .ObjectCallback IsNot Nothing Then
				.ObjectCallback.Invoke(.ObjectArgument)
				.ObjectCallback = Nothing
				.ObjectArgument = Nothing
			Else
				Throw New Helpers.EngineException()
			End If
		End With
	End Sub

	''' <summary>
	''' State for one background thread; each job sets exactly one of the three callbacks before the
	''' signal is raised.
	''' </summary>
	Private NotInheritable Class WorkItem
		Friend Worker As Thread
		Friend OwnerName As String = String.Empty
		Friend Signal As New AutoResetEvent(False)
		Friend Callback As VoidAction
		Friend IntCallback As IndexAction
		Friend IntArgument As Integer
		Friend ObjectCallback As ObjectAction
		Friend ObjectArgument As Object
		Friend Busy As Boolean
	End Class

	''' <summary>
	''' Reuses the first idle item, else starts a new thread. The item is marked Busy under the
	''' lock, so two callers never receive the same item.
	''' </summary>
	Private Shared Function AllocateBackgroundInstance() As WorkItem
		SyncLock _workers
			For i = 0 To _workers.Count - 1
				Dim result = _workers(i)
				If Not result.Busy Then
					result.Busy = True
					Return result
				End If
			Next

			Dim workerStorage As WorkItem = New WorkItem()
			With workerStorage
				.Worker = New Thread(Sub(a) BackgroundThreadProc(CInt(a)))
				' The count before the Add equals the index the new item will get, which the
				' thread uses to find it.
				.Worker.Start(_workers.Count)
				.Busy = True
			End With
			_workers.Add(workerStorage)
			Return workerStorage
		End SyncLock
	End Function

	''' <summary>
	''' The callback and owner are stored before the signal is set, so the woken thread finds them
	''' ready.
	''' </summary>
	Friend Shared Sub QueueAction(currentTask As String, asyncAction As VoidAction)
		Dim workerStorage As WorkItem = AllocateBackgroundInstance()
		workerStorage.Callback = asyncAction
		workerStorage.OwnerName = currentTask
		workerStorage.Signal.Set()
	End Sub

	''' <summary>
	''' Like QueueAction, but stores an integer callback and its argument before waking the thread.
	''' </summary>
	Friend Shared Sub QueueIntAction(currentTask As String, asyncAction As IndexAction, parameter As Integer)
		Dim workerStorage As WorkItem = AllocateBackgroundInstance()
		workerStorage.IntCallback = asyncAction
		workerStorage.OwnerName = currentTask
		workerStorage.IntArgument = parameter
		workerStorage.Signal.Set()
	End Sub

	''' <summary>
	''' Like QueueAction, but stores an object callback and its argument; the argument is cleared
	''' after the call.
	''' </summary>
	Friend Shared Sub QueueObjectAction(currentTask As String, asyncFunc As ObjectAction, obj As Object)
		Dim workerStorage As WorkItem = AllocateBackgroundInstance()
		workerStorage.ObjectCallback = asyncFunc
		workerStorage.OwnerName = currentTask
		workerStorage.ObjectArgument = obj
		workerStorage.Signal.Set()
	End Sub
	#End Region

	''' <summary>
	''' The context is the calling worker's private storage, and the item is the task taken from the
	''' list.
	''' </summary>
	Friend Delegate Sub ItemAction(context As Object, item As Object, workerIndex As Integer)

	''' <summary>
	''' How a range is run: on the worker threads, inline with the worker index cycling, or inline
	''' with worker index 0.
	''' </summary>
	Friend Enum LoopOptions
		Workers = 0
		InlineCycling = 1
		Inline = 2
	End Enum

	''' <summary>
	''' Chooses which routine a woken worker runs in WorkerThreadProc.
	''' </summary>
	Private Enum LoopMode As Integer
		TaskList = 0
		ParallelFor = 1
	End Enum

	''' <summary>
	''' Called once per worker at the start of each task-list run to build that worker's context.
	''' </summary>
	Friend Delegate Function ItemFactory(workerIndex As Integer) As Object

	Friend Delegate Sub ObjectAction(argument As Object)

	''' <summary>
	''' Receives the item index and the worker index, which is 0 for inline runs.
	''' </summary>
	Friend Delegate Sub RangeAction(index As Integer, workerIndex As Integer)

	Friend Delegate Sub IndexAction(argument As Integer)

	Friend Delegate Sub VoidAction()
End Class
#End Region
