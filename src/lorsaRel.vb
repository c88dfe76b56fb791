' Exposes Windows CE system calls from coredll.dll to callers that work with plain Integer handles
' and strings. It covers finding and changing windows, posting messages, listing and killing
' processes, soft reset, beeps, tick count and battery status. Each public wrapper widens an
' Integer handle to IntPtr before the native call and narrows returned IntPtr handles with
' ToInt32, so handles travel through callers as 32-bit integers. Several lookups accept the text
' "NULL" in place of a null string. Apart from one InputPanel instance, which Dispose releases,
' and a flag set by the InputPanel property, the wrappers share no state.
Imports Microsoft.WindowsCE.Forms
Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Imports lorsaRel.Win32Processes

Public Class lorsaRel
Implements System.IDisposable

    ''' <summary>
    ''' Created with the instance and released in Dispose; the InputPanel property reads and writes
    ''' its Enabled state, which shows or hides the soft input panel.
    ''' </summary>
    Dim mInputPanel As Microsoft.WindowsCE.Forms.InputPanel = New Microsoft.WindowsCE.Forms.InputPanel
    ''' <summary>
    ''' Set to True the first time the InputPanel setter runs; nothing shown clears it again.
    ''' </summary>
    Dim mSipDefined As Boolean

    ''' <summary>
    ''' Inputs to CTL_CODE when SoftReset builds its I/O control code.
    ''' </summary>
    Const FILE_DEVICE_HAL = &H101   ' From CEDDK.H
    Const METHOD_BUFFERED = 0       ' From WINBASE.H
    Const FILE_ANY_ACCESS = 0       ' From NTDDK.H

    ''' <summary>
    ''' Sound types a caller can pass as wType to MessageBeep.
    ''' </summary>
    Const MB_ICONASTERISK = &H40
    Const MB_ICONEXCLAMATION = &H30
    Const MB_ICONHAND = &H10
    Const MB_ICONQUESTION = &H20
    Const MB_OK = &H0

    ''' <summary>
    ''' Relationship codes passed as wCmd to GetWindow; GetWindowFirst, GetWindowNext and
    ''' GetWindowChild use FIRST, NEXT and CHILD.
    ''' </summary>
    Const GW_HWNDFIRST = 0
    Const GW_HWNDLAST = 1
    Const GW_HWNDNEXT = 2
    Const GW_HWNDPREV = 3
    Const GW_OWNER = 4
    Const GW_CHILD = 5

    ''' <summary>
    ''' Native imports carry a dz prefix so the public wrappers below can use the plain API names;
    ''' the W aliases select the wide-character entry points.
    ''' </summary>
    Private Declare Function dzSetWindowLong Lib "coredll.dll" Alias "SetWindowLongW" ( _
        ByVal hwnd As IntPtr, _
        ByVal nIndex As Integer, _
        ByVal dwNewLong As Integer) As Integer

    Private Declare Function dzSetWindowPos Lib "coredll.dll" Alias "SetWindowPos" ( _
        ByVal hwnd As IntPtr, _
        ByVal hWndInsertAfter As Integer, _
        ByVal x As Integer, _
        ByVal y As Integer, _
        ByVal cx As Integer, _
        ByVal cy As Integer, _
        ByVal wFlags As Integer) As Integer

    Private Declare Function dzGetWindowLong Lib "coredll.dll" Alias "GetWindowLongW" ( _
        ByVal hwnd As IntPtr, _
        ByVal nIndex As Integer) As Integer

    Private Declare Function dzGetParent Lib "coredll.dll" Alias "GetParent" ( _
        ByVal hWnd As IntPtr) As IntPtr

    Private Declare Function dzIsWindow Lib "coredll.dll" Alias "IsWindow" ( _
        ByVal hWnd As IntPtr) As Boolean

    Private Declare Function dzIsWindowVisible Lib "coredll.dll" Alias "IsWindowVisible" ( _
        ByVal hWnd As IntPtr) As Boolean


    Private Declare Function dzGetModuleHandle Lib "Coredll.dll" Alias "GetModuleHandle" ( _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpModuleName As String) As IntPtr


    Private Declare Function GetActiveWindow Lib "coredll.dll" ( _
    ) As IntPtr


    Private Declare Function dzShowWindow Lib "coredll.dll" Alias "ShowWindow" ( _
        ByVal hwnd As IntPtr, _
        ByVal nCmdShow As Integer) As Integer

    Private Declare Function dzPostMessage Lib "coredll.dll" Alias "PostMessage" ( _
        ByVal hWnd As IntPtr, _
        ByVal wMsg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As Integer) As Boolean

    Const WM_CLOSE = &H10

    Private Declare Function dzGetWindowText Lib "coredll.dll" Alias "GetWindowText" ( _
        ByVal hwnd As IntPtr, _
        ByVal lpString As System.Text.StringBuilder, _
        ByVal cch As Integer) As Integer

    Private Declare Function dzSetWindowText Lib "coredll.dll" Alias "SetWindowText" ( _
        ByVal hwnd As IntPtr, _
        ByVal lpString As String, _
        ByVal cch As Integer) As Integer

    Private Declare Function dzGetClassName Lib "coredll.dll" Alias "GetClassName" ( _
        ByVal hwnd As IntPtr, _
        ByVal lpClassName As StringBuilder, _
        ByVal nMaxCount As Integer) As Integer

    ''' <summary>
    ''' Declared to return Integer rather than IntPtr, so the GetWindow wrappers return the handle
    ''' without a ToInt32 conversion.
    ''' </summary>
    Private Declare Function dzGetWindow Lib "coredll.dll" Alias "GetWindow" ( _
        ByVal hwnd As IntPtr, _
        ByVal wCmd As Integer) As Integer

    ''' <summary>
    ''' Fills lpRect in place, so RECT below must keep its four Integer fields in this order to
    ''' match the native structure.
    ''' </summary>
    Private Declare Function dzGetWindowRect Lib "coredll.dll" Alias "GetWindowRect" ( _
        ByVal hwnd As IntPtr, _
        ByRef lpRect As RECT _
    ) As Integer

    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("coredll.dll", EntryPoint:="GetCapture", SetLastError:=True)> _
    Private Shared Function GetCapture() As IntPtr
    End Function

    ''' <summary>
    ''' Sends an I/O control code to the kernel; SoftReset calls it with no input or output buffers.
    ''' </summary>
    <DllImport("Coredll.dll", EntryPoint:="KernelIoControl")> _
    Private Shared Function KernelIoControl(ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf As IntPtr, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer
    End Function

    Private Declare Function dzMessageBeep Lib "coredll.dll" Alias "MessageBeep" ( _
        ByVal wType As Integer) As Integer

    ' --------------------------------------------------------------------
    Private Declare Function dzGetTickCount Lib "coredll.dll" Alias "GetTickCount" ( _
    ) As Integer

    ''' <summary>
    ''' Aliased to the Ex variant, which fills the extended SPS structure; passing True for fUpdate
    ''' asks for fresh readings rather than cached ones.
    ''' </summary>
    Private Declare Function GetSystemPowerStatus Lib "coredll.dll" Alias "GetSystemPowerStatusEx" (ByRef ps As SPS, ByVal fUpdate As Boolean) As Boolean

    ''' <summary>
    ''' Passed ByRef to the native call, so field order and sizes must match the native structure;
    ''' the Reserved bytes keep each Integer field on a four-byte boundary (offsets 4, 8, 16 and
    ''' 20).
    ''' </summary>
    Protected Friend Structure SPS
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Integer
        Public BatteryFullLifeTime As Integer
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As Integer
        Public BackupBatteryFullLifeTime As Integer
    End Structure

    Private Declare Function FindWindow Lib "coredll.dll" ( _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String _
        ) As IntPtr

    Private Declare Function SetForegroundWindow _
        Lib "coredll.dll" ( _
        ByVal hWnd As IntPtr _
        ) As Boolean

    ''' <summary>
    ''' Returns False if Assembly.LoadFrom throws for any reason, such as a missing or invalid file,
    ''' and True once the assembly has loaded.
    ''' </summary>
    Private Function LoadAssembly(ByVal AssemblyName As String) As Boolean
        Try
            System.Reflection.Assembly.LoadFrom(AssemblyName)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '----------------------------------------------------------------------------------------

    Public Function GetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer
        ' Like the wrappers that follow, this widens the Integer handle to IntPtr and returns the
        ' native result unchanged.
        Return dzGetWindowLong(New IntPtr(hWnd), nIndex)
    End Function

    Public Function SetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
        Return dzSetWindowLong(New IntPtr(hWnd), nIndex, dwNewLong)
    End Function

    Public Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        Return dzSetWindowPos(New IntPtr(hwnd), hWndInsertAfter, x, y, cx, cy, wFlags)
    End Function

    Public Function GetParent(ByVal hWnd As Integer) As Integer
        ' ToInt32 turns the parent handle back into an Integer; zero means there is no parent or
        ' the call failed.
        Return dzGetParent(New IntPtr(hWnd)).ToInt32
    End Function

    Public Function IsWindow(ByVal hWnd As Integer) As Boolean
        Return dzIsWindow(New IntPtr(hWnd))
    End Function

    Public Function IsWindowVisible(ByVal hWnd As Integer) As Boolean
        Return dzIsWindowVisible(New IntPtr(hWnd))
    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance; the lookup itself is done by dzProcesses.
    ''' </summary>
    Public Shared Function GetProcessHandle(ByVal ProcessName As String) As Integer
        Return dzProcesses.GetProcessId(ProcessName)
    End Function

    Public Function GetProcesses() As String()
        Return dzProcesses.GetProcess()
    End Function

    Public Function KillProcess(ByVal ProcessName As String) As Boolean
        ' Resolves the name to an id first, then passes that id to Kill; the Boolean comes
        ' straight from Kill.
        Return dzProcesses.Kill(dzProcesses.GetProcessId(ProcessName))
    End Function

    Public Function GetModuleHandle(ByVal ModuleName As String) As Integer
        Dim m As String
        ' The comparison ignores case, so "null" or "Null" also map to Nothing; a null module name
        ' asks the system for the handle of the calling process's own module.
        If ModuleName.ToUpper = "NULL" Then
            m = Nothing
        Else
            m = ModuleName
        End If
        Return dzGetModuleHandle(m).ToInt32
    End Function

    Public Function GetActiveWindowHandle() As Integer
        Return GetActiveWindow().ToInt32
    End Function
    Public Function GetWindowHandle(ByVal ClassName As String, ByVal WindowName As String) As Integer
        Dim c, w As String
        ' Either argument may be "NULL" in any case to leave that criterion open, and FindWindow
        ' then matches on the other one alone; zero is returned when no window matches.
        If ClassName.ToUpper = "NULL" Then
            c = Nothing
        Else
            c = ClassName
        End If
        If WindowName.ToUpper = "NULL" Then
            w = Nothing
        Else
            w = WindowName
        End If
        Return FindWindow(c, w).ToInt32
    End Function

    Public Function GetClassName(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        ' The StringBuilder capacity and the native count both come from StrLen, which includes
        ' the terminator, so at most StrLen - 1 characters come back.
        Dim sb As New StringBuilder("", StrLen)
        dzGetClassName(New IntPtr(hWnd), sb, StrLen)
        Return sb.ToString
    End Function

    Public Function GetWindowText(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        Dim sb As New StringBuilder("", StrLen)
        dzGetWindowText(New IntPtr(hWnd), sb, StrLen)
        Return sb.ToString
    End Function

    Public Function SetWindowText(ByVal hWnd As Integer, ByVal WindowText As String) As String
        Return dzSetWindowText(New IntPtr(hWnd), WindowText, WindowText.Length)
    End Function

    Public Function GetWindowFirst(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_HWNDFIRST)
    End Function

    Public Function GetWindowNext(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_HWNDNEXT)
    End Function

    Public Function GetWindowChild(ByVal hWnd As Integer) As Integer
        Return dzGetWindow(New IntPtr(hWnd), GW_CHILD)
    End Function

    Public Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Try
            ' Returns once the message is queued, without waiting for it to be handled; any
            ' exception raised during the call becomes False.
            Return dzPostMessage(New IntPtr(hWnd), wMsg, wParam, lParam)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ShowWindow(ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
        Return dzShowWindow(New IntPtr(hWnd), nCmdShow)
    End Function

    Public Function GetWindowRect(ByVal hWnd As Integer) As Integer()
        ' Indexes 0 to 3 receive Left, Top, Right and Bottom in screen coordinates.
        Dim r(4) As Integer
        Dim wr As RECT
        dzGetWindowRect(New IntPtr(hWnd), wr)
        r(0) = wr.Left
        r(1) = wr.Top
        r(2) = wr.Right
        r(3) = wr.Bottom
        Return r
    End Function

    Public Function BringWindowToFront(ByVal WindowName As String) As Boolean
        Try
            ' Looks up by window title only; a title that matches no window gives IntPtr.Zero, and
            ' the method returns False without changing the foreground window.
            Dim ph As IntPtr = _
                FindWindow(Nothing, WindowName)
            If ph.Equals(IntPtr.Zero) Then
                Return False
            End If
            Return SetForegroundWindow(ph)
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function BringWindowToFrontC(ByVal ClassName As String) As Boolean
        Try
            ' Same steps as BringWindowToFront, but this matches on class name and ignores the
            ' title.
            Dim ph As IntPtr = _
                FindWindow(ClassName, Nothing)
            If ph.Equals(IntPtr.Zero) Then
                Return False
            End If
            Return SetForegroundWindow(ph)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function PostMessageToWindow(ByVal WindowName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Try
            ' Finds a top-level window with exactly this title and posts to it; False covers both
            ' a missing window and a failed post.
            Dim ph As IntPtr = _
                FindWindow(Nothing, WindowName)
            If ph.Equals(IntPtr.Zero) Then
                Return False
            End If
            Return dzPostMessage(ph, wMsg, wParam, lParam)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function PostMessageToWindowC(ByVal ClassName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Try
            Dim ph As IntPtr = _
                FindWindow(ClassName, Nothing)
            If ph.Equals(IntPtr.Zero) Then
                Return False
            End If
            Return dzPostMessage(ph, wMsg, wParam, lParam)
        Catch ex As Exception
            Return False
        End Try
    End Function


    '----------------------------------------------------------------------------------------

    Public Property InputPanel() As Boolean
        Get
            Return mInputPanel.Enabled
        End Get
        Set(ByVal value As Boolean)
            ' Setting the property also raises the mSipDefined flag, even when the value does not
            ' change.
            mInputPanel.Enabled = value
            mSipDefined = True
        End Set
    End Property

    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer

        ' Packs an I/O control code: device type in bits 16 and up, access in bits 14-15, function
        ' in bits 2-13, and method in bits 0-1. For SoftReset, &H101 << 16 = &H01010000 and 15 <<
        ' 2 = &H3C, which gives &H0101003C.
        Return (DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method
    End Function


    Public Function SoftReset() As Integer
        ' ret receives the byte count from KernelIoControl, but the caller only gets the call's
        ' own result.
        Dim ret As Integer = 0
        Dim IOCTL_HAL_REBOOT As Integer = CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS)

        ' Reboot through HAL
        Return KernelIoControl(IOCTL_HAL_REBOOT, IntPtr.Zero, 0, IntPtr.Zero, 0, ret)
    End Function

    Public Function MessageBeep(ByVal wType As Integer) As Integer
        Try
            ' Exceptions are reported as 0, the same value the native call returns on failure.
            Return dzMessageBeep(wType)
        Catch ex As Exception
            Return 0
        End Try
    End Function


    Public Function GetTickCount() As Integer
        Try
            ' The value counts milliseconds since the device started and turns negative after
            ' about 24.8 days, so comparisons of differences stay correct where absolute values do
            ' not.
            Return dzGetTickCount()
        Catch ex As Exception
        End Try
    End Function


    Public Function GetACLineStatus() As Integer
        Dim sp As SPS
        Try
            ' sp starts as all zeros.
            GetSystemPowerStatus(sp, True)
            ' ACLineStatus is widened from Byte, and the native call's Boolean result is not
            ' checked, so a failed call returns the initial field value.
            Return sp.ACLineStatus
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetBatteryLifePercent() As Integer
        Dim sp As SPS
        Try
            GetSystemPowerStatus(sp, True)
            ' The native call uses 255 for an unknown level.
            Return sp.BatteryLifePercent
        Catch ex As Exception
            ' Exceptions map to 0, which cannot be told apart from an empty-battery reading.
            Return 0
        End Try
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Releases the InputPanel component created with the instance; the wrappers need no other
        ' cleanup.
        mInputPanel.Dispose()
    End Sub
End Class
