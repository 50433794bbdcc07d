' Extends ObservableCollection so that each mutation runs inside a delegate handed to the
' application dispatcher's InvokeIfRequired at DataBind priority, under a write lock. AddRange and
' RemoveRange hold one write lock across the whole batch. They set a flag so that the single-item
' overrides they reach do not take the lock again.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports Talmedor.Collections.Exceptions
Imports Talmedor.Util

Namespace Collections
Public Class ThreadSafeObservableCollection(Of T)
	Inherits ObservableCollection(Of T)

	''' <summary>
	''' Read once at construction, so an instance can only be created while Application.Current is
	''' set.
	''' </summary>
	Private ReadOnly _dispatcher As Dispatcher = Application.Current.Dispatcher
	Private ReadOnly _lock As New ReaderWriterLockSlim()

	''' <summary>
	''' True only while AddRange holds the write lock. ReaderWriterLockSlim rejects recursive entry
	''' by default, so InsertItem must skip EnterWriteLock during a batch.
	''' </summary>
	Private _addRangeMode As Boolean
	Private _removeRangeMode As Boolean

	Protected Overrides Sub ClearItems()
		_dispatcher.InvokeIfRequired(Sub()
										 _lock.EnterWriteLock()
										 Try
											 MyBase.ClearItems()
										 Finally
											 _lock.ExitWriteLock()
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Protected Overrides Sub InsertItem(index As Integer, itemToInsert As T)
		_dispatcher.InvokeIfRequired(Sub()
										 ' An index past the end is ignored silently, before any
										 ' lock is taken. An index equal to Count appends, for
										 ' example inserting at 3 into a three-item list.
										 If index > Count Then
											 Return
										 End If

										 If Not _addRangeMode Then
											 _lock.EnterWriteLock()
										 End If

										 Try
											 MyBase.InsertItem(index, itemToInsert)
										 Finally
											 If Not _addRangeMode Then
												 _lock.ExitWriteLock()
											 End If
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Protected Overrides Sub MoveItem(oldIndex As Integer, newIndex As Integer)
		_dispatcher.InvokeIfRequired(Sub()
										 _lock.EnterWriteLock()

										 Try
											 Dim itemCount = Me.Count

											 ' Out-of-range or identical indexes make the move a
											 ' no-op that raises no change notification. Returning
											 ' from inside Try still runs Finally, so the lock is
											 ' released.
											 If oldIndex >= itemCount OrElse newIndex >= itemCount OrElse oldIndex = newIndex Then
												 Return
											 End If

											 MyBase.MoveItem(oldIndex, newIndex)
										 Finally
											 _lock.ExitWriteLock()
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Protected Overrides Sub RemoveItem(index As Integer)
		_dispatcher.InvokeIfRequired(Sub()
										 ' Indexes at or beyond Count are dropped without an
										 ' exception.
										 If index >= Count Then
											 Return
										 End If

										 If Not _removeRangeMode Then
											 _lock.EnterWriteLock()
										 End If

										 Try
											 MyBase.RemoveItem(index)
										 Finally
											 If Not _removeRangeMode Then
												 _lock.ExitWriteLock()
											 End If
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Protected Overrides Sub SetItem(index As Integer, newItem As T)
		_dispatcher.InvokeIfRequired(Sub()
										 _lock.EnterWriteLock()

										 Try
											 MyBase.SetItem(index, newItem)
										 Finally
											 _lock.ExitWriteLock()
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Public Overridable Sub AddRange(newItems As IEnumerable(Of T))
		_dispatcher.InvokeIfRequired(Sub()
										 _lock.EnterWriteLock()
										 ' The lock is taken before the flag is set, so each Add
										 ' (which ends in InsertItem) runs under this one write
										 ' lock.
										 _addRangeMode = True

										 Try
											 For Each item As T In newItems
												 Me.Add(item)
											 Next
										 Finally
											 _lock.ExitWriteLock()
											 _addRangeMode = False
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub

	Public Overridable Sub RemoveRange(itemsToRemove As IEnumerable(Of T))
		_dispatcher.InvokeIfRequired(Sub()
										 _lock.EnterWriteLock()
										 _removeRangeMode = True

										 Try
											 For Each item As T In itemsToRemove
												 ' Remove finds each item by equality and skips any
												 ' item it does not find. Each match reaches
												 ' RemoveItem, which reuses the held lock because the
												 ' flag is set.
												 Me.Remove(item)
											 Next
										 Finally
											 _lock.ExitWriteLock()
											 _removeRangeMode = False
										 End Try
									 End Sub, DispatcherPriority.DataBind)
	End Sub
End Class
End Namespace
