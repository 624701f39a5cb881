Imports IxleRen.RegistrySettings
Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>
''' Typed list of trace listeners built on CollectionBase; DebugTrace loops over it to write each
''' record, and removes entries whose write fails.
''' </summary>
Public Class DebugTraceLisners
    Inherits CollectionBase

    Default Public ReadOnly Property Item(ByVal index As Integer) As TraceListener
        Get
            Return CType(List(index), TraceListener)
        End Get
    End Property

    Public Overloads Function Add(ByVal value As TraceListener) As Integer
        Return List.Add(value)
    End Function

    Public Overloads Function Contains(ByVal value As TraceListener) As Boolean
        Return List.Contains(value)
    End Function

    Public Overloads Sub Remove(ByVal value As TraceListener)
        List.Remove(value)
    End Sub

End Class

''' <summary>
''' One trace record held as six strings in the order Name, Msg, Type, Date, SessionId, StackTrace.
''' The record can be joined into a single NUL-separated string, sent through a named pipe and
''' rebuilt on the other side.
''' </summary>
Public Class DebugTracePrintData

    'Name,Msg,Type,Date,SessionId,StackTrace

    Private StrArrData() As String
    ''' <summary>
    ''' Typed copy of the Type field, so the event log write can pass the enum without parsing the
    ''' string again.
    ''' </summary>
    Private eType As EventLogEntryType

    ''' <summary>
    ''' Name starts as "Unknown" so that PrintFilter can replace it with the calling method, and the
    ''' stack trace starts empty. The date gets three-digit milliseconds, e.g. 7 ms gives
    ''' "&lt;date&gt;.007".
    ''' </summary>
    Public Sub New(ByVal Msg As String, ByVal type As EventLogEntryType)
        Dim d As Date = Date.Now
        StrArrData = {"Unknown", Msg, type.ToString, d.ToString & "." & d.Millisecond.ToString("000"), Process.GetCurrentProcess.SessionId.ToString, ""}
        eType = type
    End Sub

    ''' <summary>
    ''' Reverses ToSerialData: it splits on NUL and parses the enum from field 2. The string must
    ''' hold the fields in serial order, and a message containing a NUL character would shift the
    ''' later fields.
    ''' </summary>
    Public Sub New(ByVal SerialData As String)
        StrArrData = SerialData.Split(ControlChars.NullChar)
        ' eType.GetType gives the enum type even before eType is assigned, because eType is a
        ' value-type field.
        eType = System.Enum.Parse(eType.GetType, sType)
    End Sub

    Public Function ToSerialData() As String
        Return Join(StrArrData, ControlChars.NullChar)
    End Function

    Public Property sName() As String
        Get
            Return StrArrData(0)
        End Get
        Set(ByVal value As String)
            StrArrData(0) = value
        End Set
    End Property

    Public ReadOnly Property sMsg() As String
        Get
            Return StrArrData(1)
        End Get
    End Property

    Public ReadOnly Property sType() As String
        Get
            Return StrArrData(2)
        End Get
    End Property

    Public ReadOnly Property sDate() As String
        Get
            Return StrArrData(3)
        End Get
    End Property

    Public ReadOnly Property sSessionId() As String
        Get
            Return StrArrData(4)
        End Get
    End Property

    Public Property sStackTrace() As String
        Get
            Return StrArrData(5)
        End Get
        Set(ByVal value As String)
            StrArrData(5) = value
        End Set
    End Property

    Public ReadOnly Property Type() As EventLogEntryType
        Get
            Return eType
        End Get
    End Property

End Class

''' <summary>
''' Central trace writer with two modes. Built from settings, it owns the listeners and writes
''' records locally. Built from a pipe name, it fetches the settings over the pipe and forwards each
''' accepted record there instead of writing it.
''' </summary>
Public NotInheritable Class DebugTrace

    ''' <summary>
    ''' Sequence number shown in each record header; it is advanced and wrapped by GetPrintCount.
    ''' </summary>
    Private PrintCount As Integer

    Private RegSettings As SettingsData
    Private Listeners As New DebugTraceLisners
    Private StrWritePipeName As String = Nothing

    ''' <summary>
    ''' Filled from the settings by UpdateValuesFromRegSettings. The three collections hold filter
    ''' entries written as +name, -name and #name, stored with the prefix removed.
    ''' </summary>
    Private EnablePrint As Boolean
    Private ColFilterPermission As New Collection
    Private ColFilterPermissionDenied As New Collection
    Private ColFilterStackTrace As New Collection
    ''' <summary>
    ''' Byte limit for the log file; after UpdateValuesFromRegSettings it is never below
    ''' TraceLogMinSize (102,400 bytes).
    ''' </summary>
    Private TraceLogMaxSize As Integer
    Private Const TraceLogMinSize As Integer = 1024 * 100

    ''' <summary>
    ''' Sorts each filter entry by its first character: '+' allows names that contain the rest, '-'
    ''' denies them, and '#' asks for a full stack trace. Entries starting with any other character
    ''' are ignored.
    ''' </summary>
    Private Sub UpdateValuesFromRegSettings()
        EnablePrint = RegSettings.TraceLogEnable
        ColFilterPermission.Clear()
        ColFilterPermissionDenied.Clear()
        For Each S As String In RegSettings.TraceLogFilter
            If S.Substring(0, 1) = "+" Then
                ColFilterPermission.Add(S.Substring(1))
            ElseIf S.Substring(0, 1) = "-" Then
                ColFilterPermissionDenied.Add(S.Substring(1))
            ElseIf S.Substring(0, 1) = "#" Then
                ColFilterStackTrace.Add(S.Substring(1))
            End If
        Next
        TraceLogMaxSize = RegSettings.TraceLogMaxSize
        If TraceLogMaxSize < TraceLogMinSize Then TraceLogMaxSize = TraceLogMinSize
    End Sub

    ''' <summary>
    ''' Pipe mode: asks the other end for its settings. The reply must be "GetRegSettings=" followed
    ''' by SOAP text, or construction throws. No listeners are added here, because PrintInternals
    ''' forwards records through the pipe.
    ''' </summary>
    Sub New(ByVal writePipeName As String)
        StrWritePipeName = writePipeName
        Dim S As String = ClassNamedPipe.CommunicatePipeVar(StrWritePipeName, "GetRegSettings")
        If S.StartsWith("GetRegSettings=") Then
            S = S.Substring("GetRegSettings=".Length)
            RegSettings = RegistrySettings.DeserializeBySoap(S, Nothing)
        Else
            Throw New Exception("CommunicatePipe Error [" & writePipeName & "]")
        End If
        UpdateValuesFromRegSettings()
    End Sub

    ''' <summary>
    ''' Local mode: writes to the debug output and to the application event log, and also to a log
    ''' file when file logging is enabled.
    ''' </summary>
    Sub New(ByVal reg As SettingsData)
        RegSettings = reg

        Dim Err As String = ""

        PrintCount = 0

        Listeners.Clear()
        Listeners.Add(New DefaultTraceListener)
        Listeners.Add(New EventLogTraceListener(My.Application.Info.AssemblyName))

        UpdateValuesFromRegSettings()
        If RegSettings.TraceLogEnable Then
            Try
                ' OpenOrCreate followed by a seek to the end appends to an existing log instead of
                ' overwriting it.
                Dim F As New FileStream(RegSettings.TraceLogPath, FileMode.OpenOrCreate)
                F.Seek(0, SeekOrigin.End)
                Dim SW As New StreamWriter(F)

                Dim Ltl As New TextWriterTraceListener(SW)
                ' The listener name becomes the full file path, which later write-error messages
                ' show.
                Ltl.Name = CType(SW.BaseStream, FileStream).Name
                Listeners.Add(Ltl)
            Catch ex As Exception
                If Err <> "" Then Err &= vbCrLf
                Err &= "[TextWriterTraceListener] Init Error" & vbCrLf & " TraceLogPath: " & RegSettings.TraceLogPath & vbCrLf & " ErrMsg: " & ex.Message
            End Try
        End If

        ' Setup errors are printed only after all listeners exist, so they reach the ones that did
        ' open. The Error type forces them past the filter.
        If Err <> "" Then Print(Err, EventLogEntryType.Error)

    End Sub

    ''' <summary>
    ''' Walks the stack from the top and counts the leading frames whose declaring type is named
    ''' DebugTrace. It then returns either the first frame outside that type (the caller's method)
    ''' or the whole stack from that frame down.
    ''' </summary>
    Private Function GetCallerName(ByVal AllStackTrace As Boolean) As String
        Dim St As New StackTrace
        Dim i As Integer = 0
        For Each Sf As StackFrame In St.GetFrames
            If Sf.GetMethod.DeclaringType.Name <> "DebugTrace" Then Exit For
            i += 1
        Next
        If AllStackTrace Then
            Return New StackTrace(i, False).ToString
        Else
            Return New StackTrace(New StackFrame(i, False)).ToString.Trim
        End If
    End Function

    ''' <summary>
    ''' Increments the shared counter and formats it as five digits. After 99999 the counter wraps,
    ''' so the next call returns "00000".
    ''' </summary>
    Private Function GetPrintCount() As String
        Static ObjPrintCountLock As New Object
        SyncLock ObjPrintCountLock
            SyncLock PrintCount.GetType
                PrintCount += 1
                If PrintCount >= 100000 Then PrintCount = 0
                GetPrintCount = PrintCount.ToString("00000")
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns True when the record should be written. With no '+' entries every name is allowed; a
    ''' '+' match allows a name, and any '-' match then denies it. Example: with +Net and -NetDebug,
    ''' "App.NetDebug.Run" is denied and "App.Net.Open" allowed. With ForcePrint the record passes
    ''' even when printing is disabled or the name is denied. A '#' match also fills the stack
    ''' trace. The method changes data.sName and data.sStackTrace.
    ''' </summary>
    Private Function PrintFilter(ByVal data As DebugTracePrintData, ByVal ForcePrint As Boolean) As Boolean
        PrintFilter = False

        If EnablePrint Or ForcePrint Then
            ' Records rebuilt from serial data already carry the name the sender resolved, so they
            ' keep it.
            If data.sName = "Unknown" Then data.sName = GetCallerName(False)

            Dim PermissionFlg As Boolean = (ColFilterPermission.Count <= 0)
            For Each perm As String In ColFilterPermission
                If data.sName.Contains(perm) Then
                    PermissionFlg = True
                    Exit For
                End If
            Next

            For Each perm As String In ColFilterPermissionDenied
                If data.sName.Contains(perm) Then
                    PermissionFlg = False
                    Exit For
                End If
            Next

            If PermissionFlg Or ForcePrint Then
                Dim PermissionStackTrace As Boolean = False
                For Each perm As String In ColFilterStackTrace
                    If data.sName.Contains(perm) Then
                        PermissionStackTrace = True : Exit For
                    End If
                Next
                If PermissionStackTrace Then
                    data.sStackTrace = GetCallerName(True)
                End If
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Changes the event log source of each listener whose exact type is EventLogTraceListener.
    ''' </summary>
    Public Sub SetEventLogSource(ByVal source As String)
        For Each tl As TraceListener In Listeners
            If tl.GetType.Equals(GetType(EventLogTraceListener)) Then CType(tl, EventLogTraceListener).EventLog.Source = source
        Next
    End Sub

    ''' <summary>
    ''' Flushes every listener.
    ''' </summary>
    Public Sub Print()
        For Each tl As TraceListener In Listeners
            tl.Flush()
        Next
    End Sub

    Public Sub Print(ByVal message As String)
        PrintInternals(New DebugTracePrintData(message, EventLogEntryType.Information))
    End Sub

    Public Sub Print(ByVal message As String, ByVal type As EventLogEntryType)
        PrintInternals(New DebugTracePrintData(message, type))
    End Sub

    Public Sub Print(ByVal data As DebugTracePrintData)
        PrintInternals(data)
    End Sub

    Private Sub PrintInternals(ByVal data As DebugTracePrintData)
        ' Error and Warning records bypass both the enable flag and the name filters.
        Dim forceTrace As Boolean = (data.Type = EventLogEntryType.Error Or data.Type = EventLogEntryType.Warning)

        ' Prints come from several threads, and a For Each over the filter Collections is not safe
        ' on two threads at once.
        Static ObjPrintFilterLock As New Object
        Dim Filtered As Boolean
        SyncLock ObjPrintFilterLock
            Filtered = PrintFilter(data, forceTrace)
        End SyncLock
        If Filtered Then

            ' In pipe mode the record is forwarded as serial data, including the name and stack
            ' trace the filter just set, and nothing is written locally.
            If StrWritePipeName Is Nothing Then
                If data.sStackTrace <> "" Then data.sStackTrace = "<StackTrace List>" & vbCrLf & data.sStackTrace


                ' A number is taken only for records that passed the filter, so the numbers in the
                ' output stay consecutive.
                Dim HeadNo As String = GetPrintCount()

                ' Failing listeners are collected here and removed after the loop, because
                ' removing from Listeners while For Each runs over it would break the enumeration.
                Dim ColBadTL As New Collection
                Dim ErrMsg As String = ""

                For Each tl As TraceListener In Listeners
                    Try
                        PrintInternal(tl, HeadNo, data)
                    Catch ex As Exception
                        ColBadTL.Add(tl)

                        If ErrMsg <> "" Then ErrMsg &= vbCrLf
                        ErrMsg &= "[" & tl.GetType.Name & "] Write Error" & vbCrLf & " Name: " & tl.Name & vbCrLf & " ErrMsg: " & ex.Message
                    End Try
                Next

                For Each tl As TraceListener In ColBadTL
                    Listeners.Remove(tl)
                    Try
                        tl.Close()
                    Catch ex As Exception
                        ' Its write error is already in ErrMsg.
                    End Try
                Next

                ' The failure is reported as an Error through the remaining listeners. The failing
                ' ones are already removed, so this report does not reach them again.
                If ErrMsg <> "" Then Print(ErrMsg, EventLogEntryType.Error)

            Else
                ClassNamedPipe.CommunicatePipe(StrWritePipeName, "DebugTrace.Print|" & data.ToSerialData)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Formats one record for one listener. The event log gets a plain header and the entry type;
    ''' every other listener gets a header framed with asterisks.
    ''' </summary>
    Private Sub PrintInternal(ByVal tl As TraceListener, ByVal HeaderNo As String, ByVal data As DebugTracePrintData)
        Dim tmpStr As String = ""
        If tl.GetType.Equals(GetType(EventLogTraceListener)) Then
            tmpStr = HeaderNo + " [" & data.sType & "] " & data.sDate & " (Session" & data.sSessionId & ")" & vbCrLf & _
                      data.sName & vbCrLf & New String("-"c, 60) & vbCrLf & _
                      data.sMsg & vbCrLf & data.sStackTrace

            CType(tl, EventLogTraceListener).EventLog.WriteEntry(tmpStr, data.Type)
        Else
            tmpStr = "*" & New String("*"c, 60) & vbCrLf & _
                      "* " & HeaderNo + " [" & data.sType & "] " & data.sDate & " (Session" & data.sSessionId & ")" & vbCrLf & _
                      "* " & data.sName & vbCrLf & "*" & New String("-"c, 60) & vbCrLf & _
                      data.sMsg & vbCrLf & data.sStackTrace

            ' Locking the listener keeps a record and its flush from interleaving with another
            ' thread's record.
            SyncLock tl
                tl.WriteLine(tmpStr)
                tl.Flush()
            End SyncLock

            ' This checks the exact type, so only the file listener created in the constructor is
            ' trimmed.
            If tl.GetType.Equals(GetType(TextWriterTraceListener)) Then
                SyncLock tl
                    Dim F As FileStream = CType(CType(CType(tl, TextWriterTraceListener).Writer, StreamWriter).BaseStream, FileStream)
                    ' Once the file is larger than the limit, its last half-limit bytes are kept
                    ' and the rest is dropped. Example: with the 1,048,576 default, a
                    ' 1,050,000-byte file is cut to its final 524,288 bytes.
                    If F.Length > TraceLogMaxSize Then
                        Dim bufRemaindData(TraceLogMaxSize \ 2 - 1) As Byte
                        Dim Retv As Long = F.Seek(-bufRemaindData.Length, SeekOrigin.End)
                        Retv = F.Read(bufRemaindData, 0, bufRemaindData.Length)
                        ' Truncating to zero also moves the position to the start, so the kept
                        ' bytes are written from offset 0.
                        F.SetLength(0)
                        F.Write(bufRemaindData, 0, bufRemaindData.Length)
                        F.Flush()
                    End If
                End SyncLock
            End If

        End If

    End Sub

End Class
