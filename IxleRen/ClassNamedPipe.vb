Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Threading


''' <summary>
''' Runs a message-mode named pipe server on its own thread and offers shared client calls for it.
''' Each connection carries one request and one reply. A request that starts with a NUL character is
''' a control command that the class answers itself. Any other request raises Called, and the
''' handler's reply is sent back.
''' </summary>
Public Class ClassNamedPipe
    ''' <summary>
    ''' Error codes from the pipe calls. Busy and not-connected make TimerProc retry, and more-data
    ''' makes the readers fetch the rest of a long message.
    ''' </summary>
    Private Const ERROR_PIPE_BUSY As Integer = 231
    Private Const ERROR_PIPE_NOT_CONNECTED As Integer = 233
    Private Const ERROR_MORE_DATA As Integer = 234

    ''' <summary>
    ''' Handles are kept as Integer, so a failed CreateNamedPipe or CreateFile shows up as -1 here.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const GMEM_FIXED As Integer = &H0
    Private Const GMEM_ZEROINIT As Integer = &H40
    Private Const GPTR As Integer = (GMEM_FIXED Or GMEM_ZEROINIT)
    Private Const SECURITY_DESCRIPTOR_MIN_LENGTH As Integer = 20
    Private Const SECURITY_DESCRIPTOR_REVISION As Integer = 1
    ''' <summary>
    ''' Mirrors the Win32 SECURITY_ATTRIBUTES layout field by field. It is passed ByRef to
    ''' CreateNamedPipe so that the pipe gets the descriptor built in ThreadProc.
    ''' </summary>
    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Integer
    End Structure
    Private Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure

    Private Declare Function GlobalAlloc Lib "kernel32" (ByVal wFlags As Integer, ByVal dwBytes As Integer) As Integer
    Private Declare Function GlobalFree Lib "kernel32" (ByVal hMem As Integer) As Integer
    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal dwRevision As Integer) As Integer
    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal bDaclPresent As Integer, ByVal pDacl As Integer, ByVal bDaclDefaulted As Integer) As Integer
    ''' <summary>
    ''' The ANSI entry point. The descriptor it allocates comes back through the ByRef pointer and
    ''' is released with LocalFree when ThreadProc ends.
    ''' </summary>
    Private Declare Function ConvertStringSecurityDescriptorToSecurityDescriptor Lib "advapi32.dll" Alias "ConvertStringSecurityDescriptorToSecurityDescriptorA" (ByVal StringSecurityDescriptor As String, ByVal StringSDRevision As Integer, ByRef SecurityDescriptor As IntPtr, ByVal SecurityDescriptorSize As IntPtr) As Integer
    Private Declare Function LocalFree Lib "kernel32" (ByVal hMem As IntPtr) As IntPtr
    Private Const PIPE_ACCESS_INBOUND As Integer = &H1
    Private Const PIPE_ACCESS_OUTBOUND As Integer = &H2
    Private Const PIPE_ACCESS_DUPLEX As Integer = &H3
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = -2147483648 'H80000000
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Private Const WRITE_DAC As Integer = &H40000
    Private Const WRITE_OWNER As Integer = &H80000
    Private Const ACCESS_SYSTEM_SECURITY As Integer = &H1000000
    Private Const PIPE_TYPE_BYTE As Integer = &H0
    Private Const PIPE_TYPE_MESSAGE As Integer = &H4
    Private Const PIPE_READMODE_BYTE As Integer = &H0
    Private Const PIPE_READMODE_MESSAGE As Integer = &H2
    Private Const PIPE_WAIT As Integer = &H0
    Private Const PIPE_NOWAIT As Integer = &H1
    Private Const NMPWAIT_NOWAIT As Integer = &H1
    Private Const NMPWAIT_USE_DEFAULT_WAIT As Integer = &H0
    Private Const NMPWAIT_WAIT_FOREVER As Integer = -1
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const FILE_FLAG_NO_BUFFERING As Integer = &H20000000
    Private Const HEAP_ZERO_MEMORY As Integer = &H8
    Private Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As Integer
    Private Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function DisconnectNamedPipe Lib "KERNEL32" (ByVal hNamedPipe As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByRef lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function FlushFileBuffers Lib "KERNEL32" (ByVal hFile As Integer) As Integer
    Private Declare Function CloseHandle Lib "KERNEL32" (ByVal hObject As Integer) As Integer
    Private Declare Function HeapAlloc Lib "kernel32" (ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal dwBytes As Integer) As Integer
    Private Declare Function HeapFree Lib "kernel32" (ByVal hHeap As Integer, ByVal dwFlags As Integer, ByVal lpMem As Integer) As Integer
    Private Declare Function GetProcessHeap Lib "kernel32" () As Integer
    Private Declare Function CallNamedPipe Lib "kernel32" Alias "CallNamedPipeA" (ByVal lpNamedPipeName As String, ByVal lpInBuffer() As Byte, ByVal nInBufferSize As Integer, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal nTimeOut As Integer) As Integer
    Private Declare Function WaitNamedPipe Lib "kernel32" Alias "WaitNamedPipeA" (ByVal lpNamedPipeName As String, ByVal nTimeOut As Integer) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDistribution As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function GetFileSize Lib "kernel32" (ByVal hFile As Integer, ByRef lpFileSizeHigh As Integer) As Integer
    Private Declare Function TransactNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpInBuffer() As Byte, ByVal nInBufferSize As Integer, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesRead As Integer, ByVal lpOverlapped As OVERLAPPED) As Integer
    Private Declare Function SetNamedPipeHandleState Lib "kernel32" (ByVal hNamedPipe As Integer, ByRef lpMode As Integer, ByVal lpMaxCollectionCount As Integer, ByVal lpCollectDataTimeout As Integer) As Integer
    Private Const GENERIC_READ As Integer = -2147483648 'H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3

    ''' <summary>
    ''' Shift_JIS is used for every request and reply on both server and client sides, so both ends
    ''' must agree on it. Byte counts can differ from character counts.
    ''' </summary>
    Private Shared ASCenc As Encoding = Encoding.GetEncoding("shift_jis")

    Private StrPipeName As String
    Private StrPipeFullName As String
    ''' <summary>
    ''' Runs the server loop. The constructor starts it, so the pipe is created as soon as the
    ''' object exists.
    ''' </summary>
    Private ReadOnly PipeThread As Thread = New Thread(AddressOf ThreadProc)
    ''' <summary>
    ''' A manual-reset event, so once it is set every later WaitInit returns at once. It is set when
    ''' the self-test passes, when retries give up, or when the server thread ends.
    ''' </summary>
    Private ReadOnly EvtInit As New ManualResetEvent(False)
    ''' <summary>
    ''' Created with no schedule. ThreadProc arms it once the pipe exists, and TimerProc re-arms it
    ''' as a one-shot for each retry.
    ''' </summary>
    Private ReadOnly TimerWaitInit As New Threading.Timer(AddressOf TimerProc)
    Private IntWaitInitTryCt As Integer = 0
    Private StrInitErr As String = ""
    ''' <summary>
    ''' Starts True, so WaitInit reports failure unless a self-test actually received TEST=OK.
    ''' </summary>
    Private BlnInitErr As Boolean = True
    ''' <summary>
    ''' With a 10 ms delay between tries, this caps the wait at about 100 attempts plus the time the
    ''' calls themselves take.
    ''' </summary>
    Private Const IntWaitInitTryCtMax As Integer = 100

    Public Delegate Sub BeforeInitEventHandler()
    Public Event BeforeInit As BeforeInitEventHandler
    ''' <summary>
    ''' The handler receives the decoded request and sets strOut as the reply. If it leaves strOut
    ''' empty, the server sends an empty message.
    ''' </summary>
    Public Delegate Sub CalledEventHandler(ByVal strIn As String, ByRef strOut As String)
    Public Event Called As CalledEventHandler

    '-----------------------------------------------------------
    Public Sub New(ByVal PipeName As String, Optional ByVal ThreadIsBackground As Boolean = True)
        StrPipeName = PipeName
        ' Builds the local-machine path, so a name of "Foo" becomes \\.\pipe\Foo.
        StrPipeFullName = "\\.\pipe\" & PipeName
        PipeThread.Name = "NamedPipe[" & StrPipeFullName & "]"
        ' A background thread does not keep the process alive when all foreground threads have
        ' finished.
        PipeThread.IsBackground = ThreadIsBackground
        PipeThread.Start()
    End Sub

    Public ReadOnly Property PipeName() As String
        Get
            PipeName = StrPipeName
        End Get
    End Property

    Public ReadOnly Property PipeFullName() As String
        Get
            PipeFullName = StrPipeFullName
        End Get
    End Property

    Public ReadOnly Property InitErr() As String
        Get
            InitErr = StrInitErr
        End Get
    End Property

    ''' <summary>
    ''' Blocks until initialisation is decided. It returns True only when the self-test reached this
    ''' server, and it can be called any number of times.
    ''' </summary>
    Public Function WaitInit() As Boolean
        EvtInit.WaitOne()
        Return Not BlnInitErr
    End Function

    Private Sub TimerProc(ByVal state As Object)
        Dim strRet As String = ""
        ' The NUL prefix marks a control message, which ThreadProc answers itself without raising
        ' Called.
        strRet = Me.CommunicatePipe(ControlChars.NullChar & "TEST")
        IntWaitInitTryCt += 1
        If strRet.ToUpper = "TEST=OK" Then
            BlnInitErr = False
            EvtInit.Set()
        Else
            Dim dwLastError As Integer = Marshal.GetLastWin32Error()
            StrInitErr &= String.Format("Try{0}: GetLastWin32Error={1}" & vbCrLf, _
                                        IntWaitInitTryCt.ToString, dwLastError.ToString)
            ' Busy or not-connected means a server is there but is between clients, so the test is
            ' retried after 10 ms. Any other error ends the wait with BlnInitErr still True.
            Select Case dwLastError
                Case ERROR_PIPE_BUSY, ERROR_PIPE_NOT_CONNECTED
                    If IntWaitInitTryCt < IntWaitInitTryCtMax Then
                        'Retry
                        TimerWaitInit.Change(10, 0)
                    Else
                        EvtInit.Set()
                    End If
                Case Else
                    EvtInit.Set()
            End Select
        End If
    End Sub

    Private Sub ThreadProc()
        Dim hPipe As Integer
        Dim lpBytesRead As Integer
        Dim lResult As Integer
        Dim lpSecurityAttributes As IntPtr
        Dim SetSecurityAttributes As SECURITY_ATTRIBUTES
        Dim lpBuffer() As Byte
        Dim strRcv As String
        Dim strSnd As String
        Dim strCmd As String
        Dim BlnEND As Boolean = False
        Try
            ' Raised on the pipe thread before the pipe exists. An exception from the handler
            ' lands in the outer Catch, so the server never starts and the message goes to
            ' StrInitErr.
            RaiseEvent BeforeInit()
            '//Security descriptor: SYSTEM, Administrators and the owner have full access, interactive users read and write
            lResult = ConvertStringSecurityDescriptorToSecurityDescriptor("D:(A;;GA;;;SY)(A;;GA;;;BA)(A;;GA;;;OW)(A;;GRGW;;;IU)", _
                    SECURITY_DESCRIPTOR_REVISION, lpSecurityAttributes, IntPtr.Zero)
            '//SECURITY_ATTRIBUTES構造体をセット
            SetSecurityAttributes.nLength = Marshal.SizeOf(SetSecurityAttributes)
            SetSecurityAttributes.lpSecurityDescriptor = lpSecurityAttributes
            SetSecurityAttributes.bInheritHandle = True
            ' WaitNamedPipe succeeds only if a pipe with this name already exists. Success
            ' therefore means another server owns the name, and the thread stops; its Finally
            ' still sets EvtInit.
            lResult = WaitNamedPipe(StrPipeFullName, NMPWAIT_WAIT_FOREVER)
            If lResult Then
                Throw New Exception("Already Exists NamedPipe [" & StrPipeFullName & "]")
            End If
            ' The flag bits are disjoint, so adding them equals Or. The pipe is duplex,
            ' message-typed and blocking, with up to 10 instances, a 10000-byte out buffer, a
            ' 2000-byte in buffer and a 10000 ms default timeout.
            hPipe = CreateNamedPipe(StrPipeFullName, PIPE_ACCESS_DUPLEX + FILE_FLAG_WRITE_THROUGH, _
                    PIPE_TYPE_MESSAGE + PIPE_READMODE_MESSAGE + PIPE_WAIT, 10, 10000, 2000, 10000, _
                    SetSecurityAttributes)
            If hPipe = INVALID_HANDLE_VALUE Then
                Throw New Exception("Can not Create NamedPipe [" & StrPipeFullName & "]")
            End If
            ' Starts the self-test now that the pipe exists. The timer thread connects to this
            ' same loop and sends the TEST command.
            TimerWaitInit.Change(0, 0)
            Do
                ' Blocks until a client connects. The result is ignored and reading proceeds
                ' either way.
                lResult = ConnectNamedPipe(hPipe, Nothing)
                ' Reallocated on every pass because the ReDim Preserve below shrinks the buffer to
                ' the previous message's size.
                ReDim lpBuffer(4095)
                lResult = ReadFile(hPipe, lpBuffer, 4096, lpBytesRead, Nothing)
                '//パイプのバッファより振る舞いが変らしく処理追加
                If lResult = 0 AndAlso Marshal.GetLastWin32Error = ERROR_MORE_DATA Then
                    ReadRemain(hPipe, lpBuffer, lpBytesRead)
                End If
                If lpBytesRead > 0 Then
                    ' Trims to the bytes received so that decoding ignores the unused tail. For
                    ' example, 12 bytes read leaves indices 0 to 11.
                    ReDim Preserve lpBuffer(lpBytesRead - 1)
                    strRcv = ASCenc.GetString(lpBuffer)
                    If Not strRcv.StartsWith(ControlChars.NullChar.ToString, StringComparison.Ordinal) Then
                        strSnd = ""
                        Try
                            RaiseEvent Called(strRcv, strSnd)
                        Catch ex As Exception
                            ' Handler errors are recorded, and a reply is still written with
                            ' whatever strSnd holds at that point, so the client is not left
                            ' waiting.
                            StrInitErr &= ex.Message & vbCrLf
                        End Try
                        lResult = pfncWritePipe(hPipe, strSnd)
                    Else
                        ' Drops the NUL and ignores case, so NUL + "end" becomes "END" and ends
                        ' the loop after its reply.
                        strCmd = strRcv.Substring(1).ToUpper
                        If strCmd = "END" Then
                            BlnEND = True
                        End If
                        ' Only END and TEST are acknowledged. Any other control command gets an
                        ' empty reply.
                        Select Case strCmd
                            Case "END", "TEST"
                                strSnd = strCmd & "=OK"
                            Case Else
                                strSnd = ""
                        End Select
                        lResult = pfncWritePipe(hPipe, strSnd)
                    End If
                End If
                ' Disconnecting after each reply frees the instance for the next ConnectNamedPipe,
                ' so each connection carries exactly one exchange.
                lResult = DisconnectNamedPipe(hPipe)
            Loop While BlnEND = False
        Catch ex As ThreadAbortException

        Catch ex As Exception
            ' Setup failures, such as an existing pipe or a failed create, end up here and can be
            ' read through InitErr.
            StrInitErr &= ex.Message & vbCrLf
        Finally
            '完全初期化
            lResult = CloseHandle(hPipe)
            ' Frees the descriptor allocated by
            ' ConvertStringSecurityDescriptorToSecurityDescriptor, and EvtInit is set afterwards
            ' so that WaitInit cannot hang when setup failed before any self-test ran.
            LocalFree(lpSecurityAttributes)
            EvtInit.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Encodes the reply, writes it as one message, then calls FlushFileBuffers, which on a pipe
    ''' waits until the client has read the data. It returns the byte count written, not the status
    ''' of WriteFile.
    ''' </summary>
    Private Function pfncWritePipe(ByVal hPipe As Integer, ByVal strBuffer As String) As Integer
        Dim lResult As Integer
        Dim lpBuffer() As Byte = ASCenc.GetBytes(strBuffer)
        Dim lpNumberOfBytesWritten As Integer
        ' GetUpperBound plus 1 is the byte length, so an empty reply is sent as a zero-byte
        ' message.
        lResult = WriteFile(hPipe, lpBuffer, lpBuffer.GetUpperBound(0) + 1, lpNumberOfBytesWritten, Nothing)
        lResult = FlushFileBuffers(hPipe)
        Return lpNumberOfBytesWritten
    End Function

    ''' <summary>
    ''' Called only after a read filled lpBuffer and reported ERROR_MORE_DATA. It grows lpBuffer and
    ''' updates dwBytesRead to the combined length.
    ''' </summary>
    Private Shared Sub ReadRemain(ByVal hPipe As Integer, ByRef lpBuffer() As Byte, ByRef dwBytesRead As Integer)
        Dim lResult As Integer
        Dim lpBytesRead As Integer
        Dim lpFileSizeHigh As Integer = 0

        ' The second buffer is sized from the low-order count that GetFileSize returns for the
        ' pipe handle.
        Dim hPipeBuff(GetFileSize(hPipe, lpFileSizeHigh) - 1) As Byte
        lResult = ReadFile(hPipe, hPipeBuff, hPipeBuff.Length, lpBytesRead, Nothing)
        If lpBytesRead > 0 Then
            ' Resets the count to the full buffer length because the failing read filled it. For
            ' example, 4096 bytes plus 1000 more gives a 5096-byte array and dwBytesRead of 5096.
            dwBytesRead = lpBuffer.Length
            ReDim Preserve lpBuffer(dwBytesRead + lpBytesRead - 1)
            hPipeBuff.CopyTo(lpBuffer, dwBytesRead)
            dwBytesRead = lpBuffer.Length
        End If
    End Sub

    '-----------------------------------------------------------
    Public Sub Dispose()
        Dim strRet As String = ""
        '//After a failed start the pipe of this name is another server's: send it no END
        If WaitInit() Then strRet = Me.CommunicatePipe(ControlChars.NullChar & "END")
        ' END=OK means the server loop has left on its own, so Join waits for its Finally.
        ' Otherwise the thread is aborted, and ThreadProc swallows the ThreadAbortException.
        If strRet.ToUpper = "END=OK" Then
            PipeThread.Join()
        Else
            PipeThread.Abort()
        End If
        ' Released only after the thread has stopped, because that thread's Finally still sets
        ' EvtInit.
        EvtInit.Close()
        TimerWaitInit.Dispose()
    End Sub

    '-----------------------------------------------------------
    Public Function CommunicatePipe(ByVal strCmd As String) As String
        ' Targets this object's own pipe on the local machine, which is "." in the path.
        Return CommunicatePipe(".", StrPipeName, strCmd)
    End Function

    Public Shared Function CommunicatePipe(ByVal strPipe As String, ByVal strCmd As String) As String
        Return CommunicatePipe(".", strPipe, strCmd)
    End Function

    ''' <summary>
    ''' CallNamedPipe waits, connects, writes, reads one message and closes, all in a single call.
    ''' The reply is received into a 4096-byte buffer, so at most that much comes back.
    ''' </summary>
    Public Shared Function CommunicatePipe(ByVal strHost As String, ByVal strPipe As String, ByVal strCmd As String) As String
        Dim blen As Long
        Dim lpBuffer(4095) As Byte
        Dim lpOutBuffer() As Byte
        ' Nothing is sent as a zero-byte message.
        If strCmd Is Nothing Then strCmd = ""
        lpOutBuffer = ASCenc.GetBytes(strCmd)
        Dim lResult As Integer = CallNamedPipe("\\" & strHost & "\pipe\" & strPipe, _
                                               lpOutBuffer, UBound(lpOutBuffer) + 1, _
                                               lpBuffer, 4096, blen, NMPWAIT_WAIT_FOREVER)
        ' If the call fails, blen stays 0, the array becomes empty and the result is an empty
        ' string.
        ReDim Preserve lpBuffer(blen - 1)
        Return ASCenc.GetString(lpBuffer)
    End Function

    '-----------------------------------------------------------
    Public Function CommunicatePipeVar(ByVal strCmd As String) As String
        Return CommunicatePipeVar(".", StrPipeName, strCmd)
    End Function

    Public Shared Function CommunicatePipeVar(ByVal strPipe As String, ByVal strCmd As String) As String
        Return CommunicatePipeVar(".", strPipe, strCmd)
    End Function

    ''' <summary>
    ''' Opens the pipe as a file, switches it to message reads and does one write and one read.
    ''' Unlike CommunicatePipe, it uses ReadRemain to pick up replies longer than 4096 bytes.
    ''' </summary>
    Public Shared Function CommunicatePipeVar(ByVal strHost As String, ByVal strPipe As String, ByVal strCmd As String) As String
        Dim hPipe As Integer
        Dim lpBytesRead As Integer
        Dim lResult As Integer
        Dim lpBytesWritten As Integer
        Do
            hPipe = CreateFile("\\" & strHost & "\pipe\" & strPipe, _
                               GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, _
                               FILE_FLAG_WRITE_THROUGH, 0)
            If hPipe <> INVALID_HANDLE_VALUE Then Exit Do
            ' Only a busy server is waited for, until an instance frees up. Any other open error
            ' returns an empty string.
            If Marshal.GetLastWin32Error <> ERROR_PIPE_BUSY Then Return ""
            lResult = WaitNamedPipe("\\" & strHost & "\pipe\" & strPipe, NMPWAIT_WAIT_FOREVER)
            If lResult = 0 Then Return ""
        Loop
        '//メッセージモードに設定
        lResult = SetNamedPipeHandleState(hPipe, PIPE_READMODE_MESSAGE, 0, 0)
        ' Client handles start in byte read mode, and message mode is what makes ReadFile report
        ' ERROR_MORE_DATA for a long reply. If the switch fails, the handle is closed and an empty
        ' string is returned.
        If lResult = 0 Then lResult = CloseHandle(hPipe) : Return ""

        Dim lpBuffer(4095) As Byte
        If strCmd Is Nothing Then strCmd = ""
        Dim lpOutBuffer() As Byte = ASCenc.GetBytes(strCmd)
        ' If the write fails, lpBytesRead stays 0 and the trim below turns the reply into an empty
        ' string.
        lResult = WriteFile(hPipe, lpOutBuffer, lpOutBuffer.Length, lpBytesWritten, Nothing)
        If lResult Then
            lResult = ReadFile(hPipe, lpBuffer, lpBuffer.Length, lpBytesRead, Nothing)
            '//パイプのバッファより振る舞いが変らしく処理追加
            If lResult = 0 AndAlso Marshal.GetLastWin32Error = ERROR_MORE_DATA Then
                ReadRemain(hPipe, lpBuffer, lpBytesRead)
            End If
        End If

        ReDim Preserve lpBuffer(lpBytesRead - 1)
        Dim strRet As String = ASCenc.GetString(lpBuffer)

        ' The handle is closed after a single reply, so every call opens a fresh connection.
        lResult = CloseHandle(hPipe)

        Return strRet
    End Function

End Class
