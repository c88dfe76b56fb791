' Lists, finds and terminates running processes through the native toolhelp snapshot functions and
' the coredll process calls. Every member is Shared and the constructor is private. Each lookup
' takes a process snapshot, reads the first record with Process32First and walks the rest with
' Process32Next. A Finally block releases the snapshot whether the walk ends, returns early or
' throws. The newer lookups pass a 564-byte buffer that the nested dzPROCESSENTRY32 class builds
' and then decodes at fixed offsets after each native call, and Kill acts on a process id such as
' one GetProcessId returns.
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Namespace Win32Processes
    Public Class dzProcesses
#Region "API Functions"
        ''' <summary>
        ''' Two overloads share each entry point: the ByRef structure form serves
        ''' OLD_GetProcessByName, and the byte-array form lets the caller lay out the record itself
        ''' through dzPROCESSENTRY32.
        ''' </summary>
        <DllImport("toolhelp.dll", EntryPoint:="Process32First")> _
        Private Shared Function Process32First(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
        End Function

        <DllImport("toolhelp.dll", EntryPoint:="Process32Next")> _
        Private Shared Function Process32Next(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
        End Function

        <DllImport("toolhelp.dll", EntryPoint:="Process32First")> _
        Private Shared Function Process32First(ByVal hSnapshot As IntPtr, ByVal pe() As Byte) As Integer
        End Function

        <DllImport("toolhelp.dll", EntryPoint:="Process32Next")> _
        Private Shared Function Process32Next(ByVal hSnapshot As IntPtr, ByVal pe() As Byte) As Integer
        End Function

        <DllImport("toolhelp.dll", SetLastError:=True)> _
        Private Shared Function CreateToolhelp32Snapshot(ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As IntPtr
        End Function

        <DllImport("toolhelp.dll")> _
        Public Shared Function CloseToolhelp32Snapshot(ByVal handle As IntPtr) As Integer
        End Function

        <DllImport("coredll.dll", SetLastError:=True)> _
        Public Shared Function CloseHandle(ByVal hSnapshot As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Structured record used only by OLD_GetProcessByName; the other lookups read the same
        ''' data from a raw byte buffer instead.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Private Structure PROCESSENTRY32
            Public dwSize As Integer
            Public cntUsage As Integer
            Public th32ProcessID As Integer
            Public th32DefaultHeapID As IntPtr
            Public th32ModuleID As Integer
            Public cntThreads As Integer
            Public th32ParentProcessID As Integer
            Public pcPriClassBase As Integer
            Public dwFlags As Integer
            Public szExeFile As String
        End Structure

        ''' <summary>
        ''' Both flags are ORed together into dwFlags in every snapshot call in this class.
        ''' </summary>
        Private Const TH32CS_SNAPPROCESS As Integer = 2
        Private Const TH32CS_SNAPNOHEAPS As Integer = &H40000000

        <DllImport("coredll.dll")> _
        Private Shared Function GetCurrentProcessId() As Integer
        End Function

        <DllImport("coredll.dll", SetLastError:=True)> _
        Private Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal uExitCode As Integer) As Boolean
        End Function

        Public Const PROCESS_KILLRIGHTS As Integer = &H1

        <DllImport("coredll.dll")> _
        Public Shared Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal dwProcessId As Integer) As IntPtr
        End Function
#End Region

        ''' <summary>
        ''' Private so the class cannot be instantiated; all its members are Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        Private Shared Function KillProcess(ByVal hProcess As IntPtr) As Boolean
            Return TerminateProcess(hProcess, 0)
        End Function

        ''' <summary>
        ''' Opens the process with PROCESS_KILLRIGHTS, terminates it with exit code 0 and closes the
        ''' handle; the return value is TerminateProcess's own, so False means the termination call
        ''' reported failure.
        ''' </summary>
        Protected Friend Shared Function Kill(ByVal uiProcessId As Integer) As Boolean
            Dim hProcess As IntPtr
            Dim bRetValue As Boolean
            hProcess = OpenProcess(PROCESS_KILLRIGHTS, False, uiProcessId)
            bRetValue = KillProcess(hProcess)
            ' The handle is closed after the kill attempt whatever its result.
            CloseHandle(hProcess)
            Return bRetValue
        End Function

        ''' <summary>
        ''' Older lookup that returns matching ids as strings. Both the requested name and each
        ''' process name are cut to their first 15 characters before a case-insensitive compare, so
        ''' a 20-character request matches any process whose name shares those first 15 characters.
        ''' A failed first read or any exception gives the single entry "0", and no match leaves the
        ''' array Nothing.
        ''' </summary>
        Private Shared Function OLD_GetProcessByName(ByVal applicationName As String) As String()
            Dim pids() As String
            If applicationName.Length > 15 Then
                applicationName = applicationName.Substring(0, 15)
            End If

            Dim hSnapshot As IntPtr = System.IntPtr.Zero
            Try
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                Dim i As Integer
                Dim pe32 As PROCESSENTRY32 = New PROCESSENTRY32()
                ' The record size is filled in before the first native call so that call is told
                ' how large the structure is.
                pe32.dwSize = Marshal.SizeOf(GetType(PROCESSENTRY32))

                Dim ret As Integer = Process32First(hSnapshot, pe32)
                If ret = 0 Then
                    ReDim Preserve pids(0)
                    pids(0) = "0"
                    Return pids
                End If
                i = 0
                Dim name As String
                Do
                    name = Path.GetFileNameWithoutExtension(pe32.szExeFile)
                    If name.Length > 15 Then
                        name = name.Substring(0, 15)
                    End If
                    If (0 = String.Compare(name, applicationName, True)) Then
                        ReDim Preserve pids(i)
                        ' The integer id is converted to a string when it is stored in the String
                        ' array.
                        pids(i) = pe32.th32ProcessID
                        i = i + 1
                    End If
                Loop While (Process32Next(hSnapshot, pe32) <> 0)

            Catch
                ReDim Preserve pids(0)
                pids(0) = "0"
                Return pids
            Finally
                ' This path releases the snapshot with CloseHandle, whereas the newer lookups use
                ' CloseToolhelp32Snapshot.
                CloseHandle(hSnapshot)
                hSnapshot = System.IntPtr.Zero
            End Try
            Return pids
        End Function

        ''' <summary>
        ''' Returns the ids of processes whose file name without extension matches applicationName,
        ''' ignoring case. For example, "\Windows\foo.exe" matches "FOO". Returns Nothing when
        ''' nothing matches or the snapshot gives no first record.
        ''' </summary>
        Private Shared Function GetProcessByName(ByVal applicationName As String) As Integer()
            Dim pids() As Integer
            ' The extension is stripped from the request as well, so "foo.exe" and "foo" give the
            ' same matches.
            Dim AppName As String = Path.GetFileNameWithoutExtension(applicationName)
            Dim hSnapshot As IntPtr = System.IntPtr.Zero
            Try
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                Dim pe32 As dzPROCESSENTRY32 = New dzPROCESSENTRY32
                ' One buffer is reused for every record. Each native call overwrites it, so it
                ' must be decoded into a new dzPROCESSENTRY32 before Process32Next runs again.
                Dim peData() As Byte = pe32.ToByteArray
                Dim ret As Integer = Process32First(hSnapshot, peData)
                If ret = 0 Then Return pids
                Dim i As Integer
                i = 0
                Do
                    Dim pe32Item As dzPROCESSENTRY32 = New dzPROCESSENTRY32(peData)
                    Dim name As String = Path.GetFileNameWithoutExtension(pe32Item.Name)
                    If (0 = String.Compare(name, AppName, True)) Then
                        ' The array grows by one element per match, so two matches give a
                        ' two-element array in snapshot order.
                        ReDim Preserve pids(i)
                        pids(i) = pe32Item.th32ProcessID
                        i = i + 1
                    End If
                Loop While (Process32Next(hSnapshot, peData) <> 0)

            Catch
                ' Rethrows unchanged; the Finally block still closes the snapshot.
                Throw
            Finally
                CloseToolhelp32Snapshot(hSnapshot)
                hSnapshot = System.IntPtr.Zero
            End Try
            Return pids
        End Function

        ''' <summary>
        ''' Returns the executable name of every process in the snapshot, extension included and in
        ''' snapshot order. If the first record cannot be read, it returns the single entry "0"
        ''' rather than an empty array.
        ''' </summary>
        Protected Friend Shared Function GetProcess() As String()
            Dim l_Processes() As String
            Dim hSnapshot As IntPtr = System.IntPtr.Zero
            Try
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                Dim i As Integer
                Dim l_PE32 As dzPROCESSENTRY32 = New dzPROCESSENTRY32
                Dim l_Data() As Byte = l_PE32.ToByteArray
                Dim ret As Integer = Process32First(hSnapshot, l_Data)
                If ret = 0 Then
                    ReDim Preserve l_Processes(0)
                    l_Processes(0) = "0"
                    Return l_Processes
                End If
                i = 0
                Do
                    ReDim Preserve l_Processes(i)
                    Dim pe32Item As dzPROCESSENTRY32 = New dzPROCESSENTRY32(l_Data)
                    l_Processes(i) = pe32Item.Name
                    i = i + 1
                Loop While (Process32Next(hSnapshot, l_Data) <> 0)
            Catch
                Throw
            Finally
                CloseToolhelp32Snapshot(hSnapshot)
                hSnapshot = System.IntPtr.Zero
            End Try
            Return l_Processes
        End Function

        ''' <summary>
        ''' Returns the id of the first process, in snapshot order, whose file name without
        ''' extension equals the request ignoring case. It returns 0 when nothing matches or the
        ''' first record cannot be read.
        ''' </summary>
        Protected Friend Shared Function GetProcessId(ByVal applicationName As String) As Integer
            Dim appName As String = Path.GetFileNameWithoutExtension(applicationName)
            Dim hSnapshot As IntPtr = System.IntPtr.Zero
            Try
                hSnapshot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                Dim l_PE32 As dzPROCESSENTRY32 = New dzPROCESSENTRY32
                Dim l_Data() As Byte = l_PE32.ToByteArray
                Dim l_Ret As Integer = Process32First(hSnapshot, l_Data)
                If l_Ret = 0 Then Return 0
                Do
                    Dim l_pe32Item As dzPROCESSENTRY32 = New dzPROCESSENTRY32(l_Data)
                    Dim name As String = Path.GetFileNameWithoutExtension(l_pe32Item.Name)
                    If (0 = String.Compare(name, appName, True)) Then
                        ' Returning from inside the Try still runs the Finally block, so the
                        ' snapshot is closed on this path too.
                        Return l_pe32Item.th32ProcessID
                    End If
                Loop While (Process32Next(hSnapshot, l_Data) <> 0)
            Catch
                Throw
            Finally
                CloseToolhelp32Snapshot(hSnapshot)
                hSnapshot = System.IntPtr.Zero
            End Try
            Return 0
        End Function

#Region "dzPROCESSENTRY32"
        ''' <summary>
        ''' Decodes a 564-byte process record by fixed byte offsets. ToByteArray builds the empty
        ''' buffer for the native calls, and the byte-array constructor copies each field back out
        ''' after a call.
        ''' </summary>
        Private Class dzPROCESSENTRY32
            Private Const SizeOffset As Integer = 0
            Private Const UsageOffset As Integer = 4
            Private Const ProcessIDOffset As Integer = 8
            Private Const DefaultHeapIDOffset As Integer = 12
            Private Const ModuleIDOffset As Integer = 16
            Private Const ThreadsOffset As Integer = 20
            Private Const ParentProcessIDOffset As Integer = 24
            Private Const PriClassBaseOffset As Integer = 28
            Private Const dwFlagsOffset As Integer = 32
            ''' <summary>
            ''' The name field spans MAX_PATH UTF-16 characters: 36 + 260 * 2 = 556, where the
            ''' memory base field begins. The access key follows at 560, for a total of 564 bytes.
            ''' </summary>
            Private Const ExeFileOffset As Integer = 36
            Private Const MemoryBaseOffset As Integer = 556
            Private Const AccessKeyOffset As Integer = 560
            Private Const Size As Integer = 564
            Private Const MAX_PATH As Integer = 260

            Public dwSize As Integer
            Public cntUsage As Integer
            Public th32ProcessID As Integer
            Public th32DefaultHeapID As Integer
            Public th32ModuleID As Integer
            Public cntThreads As Integer
            Public th32ParentProcessID As Integer
            Public pcPriClassBase As Long
            Public dwFlags As Integer
            Public szExeFile As String
            Public th32MemoryBase As Integer
            Public th32AccessKey As Integer

            Protected Friend Sub New()
            End Sub

            ''' <summary>
            ''' Reads each 4-byte field with BitConverter at its offset. The name is decoded from
            ''' 520 bytes as UTF-16, so it keeps any trailing NUL characters for Name to strip.
            ''' </summary>
            Protected Friend Sub New(ByVal aData() As Byte)
                dwSize = GetUInt(aData, SizeOffset)
                cntUsage = GetUInt(aData, UsageOffset)
                th32ProcessID = GetUInt(aData, ProcessIDOffset)
                th32DefaultHeapID = GetUInt(aData, DefaultHeapIDOffset)
                th32ModuleID = GetUInt(aData, ModuleIDOffset)
                cntThreads = GetUInt(aData, ThreadsOffset)
                th32ParentProcessID = GetUInt(aData, ParentProcessIDOffset)
                ' pcPriClassBase is a Long here but is read as a 4-byte value and widened.
                pcPriClassBase = GetUInt(aData, PriClassBaseOffset)
                dwFlags = GetUInt(aData, dwFlagsOffset)
                szExeFile = GetString(aData, ExeFileOffset, MAX_PATH * 2)
                th32MemoryBase = GetUInt(aData, MemoryBaseOffset)
                th32AccessKey = GetUInt(aData, AccessKeyOffset)
            End Sub

            Private Shared Function GetUInt(ByVal aData() As Byte, ByVal Offset As Integer) As Integer
                Return BitConverter.ToInt32(aData, Offset)
            End Function

            Private Shared Sub SetUInt(ByVal aData() As Byte, ByVal Offset As Integer, ByVal Value As Integer)
                Dim lBytes() As Byte = BitConverter.GetBytes(Value)
                Buffer.BlockCopy(lBytes, 0, aData, Offset, lBytes.Length)
            End Sub

            Private Shared Function GetUShort(ByVal aData() As Byte, ByVal Offset As Integer) As Integer
                Return BitConverter.ToInt16(aData, Offset)
            End Function

            Private Shared Sub SetUShort(ByVal aData() As Byte, ByVal Offset As Integer, ByVal Value As Integer)
                ' Values outside the Int16 range throw on conversion.
                Dim lBytes() As Byte = BitConverter.GetBytes(CType(Value, Int16))
                Buffer.BlockCopy(lBytes, 0, aData, Offset, lBytes.Length)
            End Sub

            Private Shared Function GetString(ByVal aData() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As String
                Return System.Text.Encoding.Unicode.GetString(aData, Offset, Length)
            End Function

            ''' <summary>
            ''' Writes Value as ASCII, one byte per character, starting at Offset.
            ''' </summary>
            Private Shared Sub SetString(ByVal aData() As Byte, ByVal Offset As Integer, ByVal Value As String)
                Dim lBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Value)
                Buffer.BlockCopy(lBytes, 0, aData, Offset, lBytes.Length)
            End Sub

            ''' <summary>
            ''' Returns a zeroed 564-byte buffer whose first four bytes hold the size 564, the
            ''' record size the native first and next calls are given to fill.
            ''' </summary>
            Protected Friend Function ToByteArray() As Byte()
                Dim lData(Size - 1) As Byte
                SetUInt(lData, SizeOffset, Size)
                Return lData
            End Function

            Protected Friend ReadOnly Property Name() As String
                Get
                    ' Cuts the name at its first NUL character, so "app.exe" followed by padding
                    ' NULs gives "app.exe". If the 260 characters hold no NUL, IndexOf returns -1
                    ' and Substring throws.
                    Return szExeFile.Substring(0, szExeFile.IndexOf(Chr(0)))
                End Get
            End Property

            Protected Friend ReadOnly Property PID() As Integer
                Get
                    Return th32ProcessID
                End Get
            End Property

            ''' <summary>
            ''' Widens the 4-byte memory base field to Long.
            ''' </summary>
            Protected Friend ReadOnly Property BaseAddress() As Long
                Get
                    Return th32MemoryBase
                End Get
            End Property

            Protected Friend ReadOnly Property ThreadCount() As Long
                Get
                    Return cntThreads
                End Get
            End Property
        End Class
#End Region
    End Class
End Namespace
