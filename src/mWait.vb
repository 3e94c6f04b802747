' Blocks the caller for a delay while keeping the message loop running, using a Win32 waitable
' timer. Wait creates a manual-reset timer, converts the delay into a negative, relative due time
' packed into a FILETIME, and arms the timer. It then loops on MsgWaitForMultipleObjects and
' DoEvents until the timer signals, and closes the handle afterwards.
Imports System.Runtime.InteropServices

Module mWait

    Private Const WAIT_ABANDONED As Long = 128
    Private Const WAIT_ABANDONED_0 As Long = 128
    Private Const WAIT_FAILED As Long = -1
    Private Const WAIT_IO_COMPLETION As Long = 192
    Private Const WAIT_OBJECT_0 As Long = 0
    Private Const WAIT_OBJECT_1 As Long = 1
    Private Const WAIT_TIMEOUT As Long = 258
    Private Const INFINITE As Integer = 65535
    Private Const ERROR_ALREADY_EXISTS As Long = 183
    Private Const QS_HOTKEY As Long = 128
    Private Const QS_KEY As Long = 1
    Private Const QS_MOUSEBUTTON As Long = 4
    Private Const QS_MOUSEMOVE As Long = 2
    Private Const QS_PAINT As Long = 32
    Private Const QS_POSTMESSAGE As Long = 8
    Private Const QS_SENDMESSAGE As Long = 64
    Private Const QS_TIMER As Long = 16
    Private Const QS_MOUSE As Long = 6
    Private Const QS_INPUT As Long = 7
    Private Const QS_ALLEVENTS As Long = 191
    Private Const QS_ALLINPUT As Long = 255

    Private Declare Function CreateWaitableTimer Lib "kernel32" Alias "CreateWaitableTimerA" (ByVal lpSemaphoreAttributes As IntPtr, ByVal bManualReset As Boolean, ByVal lpName As String) As IntPtr
    Private Declare Function OpenWaitableTimer Lib "kernel32" Alias "OpenWaitableTimerA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal lpName As String) As Long

    <DllImport("kernel32.dll", EntryPoint:="SetWaitableTimer")>
    Private Function SetWaitableTimer(ByVal hTimer As IntPtr, <[In]> ByRef pDueTime As FILETIME, ByVal lPeriod As Integer, ByVal pfnCompletionRoutine As IntPtr, ByVal lpArgToCompletionRoutine As IntPtr, ByVal fResume As Boolean) As Boolean
    End Function

    Private Declare Function CancelWaitableTimer Lib "kernel32" (ByVal hTimer As IntPtr) As Object
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal handle As IntPtr, ByVal milliseconds As UInteger) As UInteger
    Private Declare Function MsgWaitForMultipleObjects Lib "user32" (ByVal nCount As UInteger, ByRef pHandles As IntPtr, ByVal fWaitAll As Boolean, ByVal dwMilliseconds As UInteger, ByVal dwWakeMask As UInteger) As UInteger

    Public Sub Wait(ByVal lNumberOfSeconds As Long)
        Dim lDelay As Long
        Dim lDelayLow As Long
        Dim lUnits As Long
        Dim ft As FILETIME
        Dim hTimer As IntPtr
        Dim lBusy As Integer
        Dim lResult As Integer

        ' An empty name gives an unnamed timer, so each call, nested or in another instance,
        ' waits on its own. Declare functions record the Win32 error, which LastDllError reads next.
        hTimer = CreateWaitableTimer(IntPtr.Zero, True, "")
        If Err.LastDllError <> ERROR_ALREADY_EXISTS Then
            ft.dwLowDateTime = -1
            ft.dwHighDateTime = -1
            lResult = CInt(SetWaitableTimer(hTimer, ft, 0, IntPtr.Zero, IntPtr.Zero, False))
        End If

        ' lUnits is 2^32, the span of the low 32-bit half. For lNumberOfSeconds 5, lDelay is
        ' 50000; lDelay / lUnits rounds to 0, so the high half is -1 and the low half is -50000,
        ' which together read as the 64-bit value -50000, a relative due time.
        lUnits = 4294967296
        lDelay = CLng(lNumberOfSeconds * 1.0 * 10000.0)
        ft.dwHighDateTime = CInt(-CLng(lDelay / lUnits) - 1)
        lDelayLow = CLng(-lUnits * (lDelay / lUnits - Fix(lDelay / lUnits)))
        ' A low half below the Int32 range is wrapped by adding 2^32 and carrying one into the
        ' high half, so it fits CInt.
        If lDelayLow < -2147483648.0 Then
            lDelayLow = lUnits + lDelayLow
            ft.dwHighDateTime = ft.dwHighDateTime + 1
        End If
        ft.dwLowDateTime = CInt(lDelayLow)
        lResult = CInt(SetWaitableTimer(hTimer, ft, 0, IntPtr.Zero, IntPtr.Zero, False))

        Do
            ' Returns WAIT_OBJECT_0 when the timer signals. Any other return, such as pending
            ' input or a timeout, runs DoEvents and waits again, so window messages keep being
            ' handled during the delay and their handlers can re-enter code meanwhile.
            lBusy = CInt(MsgWaitForMultipleObjects(1, hTimer, False, INFINITE, QS_ALLINPUT))
            System.Windows.Forms.Application.DoEvents()
        Loop Until lBusy = WAIT_OBJECT_0

        CloseHandle(hTimer)
    End Sub

    ''' <summary>
    ''' Sequential layout with the low half first matches the 64-bit due time that SetWaitableTimer
    ''' reads through the ByRef pointer.
    ''' </summary>
    Private Structure FILETIME
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

End Module
