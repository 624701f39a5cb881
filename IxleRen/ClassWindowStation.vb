' Lists the window stations visible to the process and, if asked, the desktops inside each,
' returning them as string arrays. Names arrive one at a time through Win32 enumeration callbacks,
' which append to two class-level collections. Each public method re-creates its collection before
' starting the enumeration and copies it into a zero-based array afterwards. GetWindowStations
' calls GetDesktops once per station, and each call resets the desktop collection, so a station's
' desktops are read before the next station is opened. Option Compare Text makes the class's
' string comparisons case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices

'Good one for get information to process object
'http://www.allapi.net/apilist/GetUserObjectInformation.shtml

Public Class ClassWindowStation
    Private Const DESKTOP_CREATEMENU As Long = &H4
    Private Const DESKTOP_CREATEWINDOW As Long = &H2
    Private Const DESKTOP_ENUMERATE As Long = &H40
    Private Const DESKTOP_HOOKCONTROL As Long = &H8
    Private Const DESKTOP_JOURNALPLAYBACK As Long = &H20
    Private Const DESKTOP_JOURNALRECORD As Long = &H10
    Private Const DESKTOP_READOBJECTS As Long = &H1
    Private Const DESKTOP_WRITEOBJECTS As Long = &H80
    ''' <summary>
    ''' Each desktop right above is a distinct bit, so the combined mask works out to &amp;HFF.
    ''' </summary>
    Private Const DESKTOP_ALL As Long = DESKTOP_READOBJECTS Or DESKTOP_CREATEWINDOW Or DESKTOP_CREATEMENU Or DESKTOP_HOOKCONTROL Or DESKTOP_JOURNALRECORD Or DESKTOP_JOURNALPLAYBACK Or DESKTOP_ENUMERATE Or DESKTOP_WRITEOBJECTS

    ''' <summary>
    ''' Index values for the nIndex argument of GetUserObjectInformation; each selects which
    ''' attribute of a station or desktop handle is read.
    ''' </summary>
    Private Const UOI_FLAGS As Integer = 1
    Private Const UOI_NAME As Integer = 2
    Private Const UOI_TYPE As Integer = 3
    Private Const UOI_USER_SID As Integer = 4

    Private Const WINSTA_ACCESSCLIPBOARD As Long = &H4
    Private Const WINSTA_ACCESSPUBLICATOMS As Long = &H20
    Private Const WINSTA_CREATEDESKTOP As Long = &H8
    Private Const WINSTA_ENUMDESKTOPS As Long = &H1
    Private Const WINSTA_ENUMERATE As Long = &H100
    Private Const WINSTA_EXITWINDOWS As Long = &H40
    Private Const WINSTA_READATTRIBUTES As Long = &H2
    Private Const WINSTA_READSCREEN As Long = &H200
    Private Const WINSTA_WRITEATTRIBUTES As Long = &H10
    ''' <summary>
    ''' The nine station rights combine to &amp;H37F: the seven low bits give &amp;H7F, plus
    ''' &amp;H100 and &amp;H200.
    ''' </summary>
    Private Const WINSTA_ALL As Long = WINSTA_ACCESSCLIPBOARD Or WINSTA_ACCESSPUBLICATOMS Or WINSTA_CREATEDESKTOP Or WINSTA_ENUMDESKTOPS Or WINSTA_ENUMERATE Or WINSTA_EXITWINDOWS Or WINSTA_READATTRIBUTES Or WINSTA_READSCREEN Or WINSTA_WRITEATTRIBUTES

    ''' <summary>
    ''' Filled by EnumWindowStationProc; when GetWindowStations runs with detail, it is replaced by
    ''' the combined station\desktop list.
    ''' </summary>
    Private colWindowStations As Collection
    ''' <summary>
    ''' Filled by EnumDesktopProc and discarded at the start of every GetDesktops call.
    ''' </summary>
    Private colDesktops As Collection

    Private Declare Function EnumWindowStations Lib "user32" Alias "EnumWindowStationsA" (ByVal lpEnumFunc As EnumWindowStationProcDelegate, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' VBByRefStr passes the VB string as a writable ANSI buffer, which matches the A variant
    ''' chosen by the alias.
    ''' </summary>
    Private Declare Function OpenWindowStation Lib "user32" Alias "OpenWindowStationA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszWinSta As String, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function CloseWindowStation Lib "user32" (ByVal hWinSta As Integer) As Integer
    Private Declare Function GetProcessWindowStation Lib "user32" () As Integer
    Private Declare Function SetProcessWindowStation Lib "user32" (ByVal hWinSta As Integer) As Integer
    Private Declare Function EnumDesktops Lib "user32" Alias "EnumDesktopsA" (ByVal hwinsta As Integer, ByVal lpEnumFunc As EnumDesktopProcDelegate, ByVal lParam As Integer) As Integer

    Private Declare Function OpenDesktop Lib "user32" Alias "OpenDesktopA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDesktop As String, ByVal dwFlags As Integer, _
                                                                    ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function OpenInputDesktop Lib "user32" (ByVal dwFlags As Integer, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer
    Private Declare Function CloseDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    Private Declare Function GetThreadDesktop Lib "user32" (ByVal dwThread As Integer) As Integer
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    Private Declare Function SetThreadDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    Private Declare Function EnumDesktopWindows Lib "user32" (ByVal hDesktop As Integer, ByVal lpfn As EnumWindowsProcDelegate, ByVal lParam As Integer) As Integer
    Private Declare Function GetUserObjectInformation Lib "user32" Alias "GetUserObjectInformationA" (ByVal hObj As Integer, ByVal nIndex As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvInfo As String, ByVal nLength As Integer, ByVal lpnLengthNeeded As Integer) As Integer
    ''' <summary>
    ''' Callback signatures; returning True tells the enumerating API to go on to the next name.
    ''' </summary>
    Private Delegate Function EnumWindowStationProcDelegate(ByVal lpszWindowStation As String, ByVal lParam As Integer) As Boolean
    Private Delegate Function EnumDesktopProcDelegate(ByVal lpszDesktop As String, ByVal lParam As Integer) As Boolean
    Private Delegate Function EnumWindowsProcDelegate(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    ''' <summary>
    ''' Copies the one-based Collection into a zero-based array, so item 1 lands at index 0; an
    ''' empty collection yields Nothing, not a zero-length array.
    ''' </summary>
    Private Function CollectionToStringArray(ByVal col As Collection) As String()
        Dim strResult() As String
        Dim i As Integer
        If col.Count > 0 Then
            ReDim strResult(col.Count - 1)
            For i = 1 To col.Count
                strResult(i - 1) = col.Item(i)
            Next
            CollectionToStringArray = strResult
        Else
            CollectionToStringArray = Nothing
        End If
    End Function

    Public Function GetWindowStations(Optional ByVal GetDetail As Boolean = False) As String()
        Dim result As Integer
        Dim strResult() As String
        Dim DesktopList() As String
        Dim ObjCount As Object
        Dim objCountIdx As Integer
        Dim WindowStationWithDesktopList As Collection

        colWindowStations = New Collection
        ' The enumeration calls back synchronously, so colWindowStations is complete when this
        ' returns; the collection must exist beforehand or the first Add fails.
        result = EnumWindowStations(AddressOf EnumWindowStationProc, 0)
        If GetDetail = True Then
            WindowStationWithDesktopList = New Collection
            ' For example, station WinSta0 with desktops Default and Winlogon adds WinSta0\Default
            ' and WinSta0\Winlogon.
            For Each ObjCount In colWindowStations
                DesktopList = GetDesktops(CType(ObjCount, String))
                If Not (DesktopList Is Nothing) Then
                    For objCountIdx = DesktopList.GetLowerBound(0) To DesktopList.GetUpperBound(0)
                        WindowStationWithDesktopList.Add(ObjCount & "\" & DesktopList(objCountIdx))
                    Next
                Else
                    ' A station whose desktops could not be opened or listed is still reported, by
                    ' its bare name.
                    WindowStationWithDesktopList.Add(ObjCount)
                End If
            Next
            colWindowStations = WindowStationWithDesktopList
        End If
        strResult = CollectionToStringArray(colWindowStations)
        GetWindowStations = strResult
    End Function

    Public Function GetDesktops(ByVal WindowStationName As String) As String()
        Dim WindowStationHandle As Integer
        Dim result As Integer
        Dim strResult() As String

        colDesktops = New Collection
        ' WINSTA_ENUMDESKTOPS is the right EnumDesktops needs on this handle; the station is
        ' closed straight after enumeration so no handle is left open.
        WindowStationHandle = OpenWindowStation(WindowStationName, True, _
                         WINSTA_ENUMDESKTOPS Or WINSTA_ENUMERATE Or WINSTA_READSCREEN)
        ' A zero handle would make EnumDesktops list the current station's desktops instead.
        If WindowStationHandle <> 0 Then
            result = EnumDesktops(WindowStationHandle, AddressOf EnumDesktopProc, 0)
            CloseWindowStation(WindowStationHandle)
        End If
        ' Nothing is returned both when the station cannot be opened and when it has no listable
        ' desktops.
        strResult = CollectionToStringArray(colDesktops)
        GetDesktops = strResult
    End Function

    Private Function EnumWindowStationProc(ByVal lpszWindowStation As String, ByVal lParam As Integer) As Boolean
        EnumWindowStationProc = True
        ' The name is cut at its first null character before storing, so no buffer padding reaches
        ' the results.
        colWindowStations.Add(StrNullCut(lpszWindowStation))
    End Function

    Private Function EnumDesktopProc(ByVal lpszDesktop As String, ByVal lParam As Integer) As Boolean
        EnumDesktopProc = True
        colDesktops.Add(StrNullCut(lpszDesktop))
    End Function

    ''' <summary>
    ''' Returns the text before the first null character, or the whole input if there is none.
    ''' </summary>
    Private Function StrNullCut(ByVal Input As String) As String
        Dim MyPos As Long
        ' InStr is one-based, so for "Default" followed by a null, MyPos is 8 and Left keeps 7
        ' characters.
        MyPos = InStr(Input, vbNullChar)
        If (MyPos > 0) Then
            StrNullCut = Left(Input, MyPos - 1)
        Else
            StrNullCut = Input
        End If
    End Function
End Class
