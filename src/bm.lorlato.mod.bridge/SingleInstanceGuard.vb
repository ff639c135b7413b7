' Holds a named system mutex for as long as a guard instance lives, so only one process can own it
' at a time. The constructor waits up to two seconds to acquire the mutex. A timeout or error is
' logged, and the instance is still created without ownership. Dispose releases the mutex only if
' this instance acquired it.
Imports System.Threading
Imports SolnoFen.Global

' ----------------------------------------------------------------------------------- '
Friend NotInheritable Class SingleInstanceGuard
	Inherits Object
	Implements IDisposable

	' Cross-process lock, taken (waiting up to two seconds) when an instance is
	' created and released via Dispose().

	' ============================================================================ '
	' Private Shared (prs_*)
	' ============================================================================ '

	Private Shared ReadOnly prs_Mutex As Mutex = New Mutex(False, StringTable.GetString(1110126655))

	' ============================================================================ '
	' Private (pr_*)
	' ============================================================================ '

	Private pr_HasHandle As Boolean = False

	' ============================================================================ '
	' Constructors / Destructors (C)
	' ============================================================================ '

	Friend Sub New()

		Try
			' If another process keeps the mutex, WaitOne returns False after 2000 ms, and
			' construction completes with pr_HasHandle False.
			Me.pr_HasHandle = SingleInstanceGuard.prs_Mutex.WaitOne(2000)
			If (Not Me.pr_HasHandle) Then
				FileAndHashHelpers.WriteLogEntry(E_Level.Error, StringTable.GetString(1110126627))
			End If
		Catch lo_ex As AbandonedMutexException
			' An abandoned mutex means the previous owner exited without releasing it. The wait
			' still grants ownership, so the flag is set and Dispose will release it.
			Me.pr_HasHandle = True
		Catch lo_ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Critical, String.Format(StringTable.GetString(1110126782), lo_ex.Message))
		End Try

	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose

		' ReleaseMutex throws when the calling thread does not own the mutex. Checking the flag
		' avoids that, and clearing it makes a second Dispose do nothing.
		If (Me.pr_HasHandle) Then
			Try
				SingleInstanceGuard.prs_Mutex.ReleaseMutex()
			Catch
			End Try
			Me.pr_HasHandle = False
		End If

	End Sub

End Class
' ----------------------------------------------------------------------------------- '
