Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Text
Imports System.Runtime.Serialization
Imports Microsoft.Win32
Imports System.IO

Public NotInheritable Class RegistrySettings

    ''' <summary>
    ''' Serializable settings record. SerializeBySoap and DeserializeBySoap turn it into text and
    ''' back, the form DebugTrace expects in its pipe reply.
    ''' </summary>
    <Serializable()> Public NotInheritable Class SettingsData
        Public TraceLogEnable As Boolean
        Public TraceLogPath As String
        Public TraceLogMaxSize As Integer
        Public TraceLogFilter() As String
    End Class

    ''' <summary>
    ''' The service whose Parameters key holds the settings; set it before Load or Save.
    ''' </summary>
    Public ApplicationName As String = My.Application.Info.AssemblyName
    ''' <summary>
    ''' Path and handle of the Parameters key. Regkey is non-Nothing only between RegKeyOpen and
    ''' RegKeyClose.
    ''' </summary>
    Private StrKeyName As String
    Private Regkey As RegistryKey

    Public Settings As New SettingsData

    ''' <summary>
    ''' Reads every setting from
    ''' HKLM\SYSTEM\CurrentControlSet\Services\&lt;ApplicationName&gt;\Parameters. A missing or
    ''' wrongly typed value is replaced by its default, both in Settings and in the registry.
    ''' </summary>
    Public Sub Load()
        RegKeyOpen()

        With Settings
            Read("TraceLogEnable", .TraceLogEnable, False)
            Read("TraceLogPath", .TraceLogPath, "")
            Read("TraceLogMaxSize", .TraceLogMaxSize, 1024 * 1024)
            Read("TraceLogFilter", .TraceLogFilter, New String() {})
        End With

        RegKeyClose()

    End Sub

    Public Sub Save()
        RegKeyOpen()
        With Settings
            Write("TraceLogEnable", .TraceLogEnable)
            Write("TraceLogPath", .TraceLogPath)
            Write("TraceLogMaxSize", .TraceLogMaxSize)
            Write("TraceLogFilter", .TraceLogFilter)
        End With
        RegKeyClose()
    End Sub


    ''' <summary>
    ''' Booleans are stored as integers: -CInt(True) is 1 and -CInt(False) is 0.
    ''' </summary>
    Private Sub Write(ByVal Name As String, ByVal Value As Boolean)
        Write(Name, -CInt(Value))
    End Sub

    Private Sub Write(ByVal Name As String, ByVal Value As Object)
        Regkey.SetValue(Name, Value)
    End Sub

    ''' <summary>
    ''' Reads the integer back; only a stored 1 means True, and any other integer means False.
    ''' </summary>
    Private Sub Read(ByVal Name As String, ByRef Value As Boolean, ByVal defaultValue As Boolean)
        Value = (Read_(Name, -CInt(defaultValue)) = 1)
    End Sub

    Private Sub Read(ByVal Name As String, ByRef Value As Object, ByVal defaultValue As Object)
        Value = Read_(Name, defaultValue)
    End Sub

    ''' <summary>
    ''' Returns the stored value when its type matches the default's type, e.g. Integer for
    ''' TraceLogMaxSize. A value of another type, such as a string stored there, is overwritten with
    ''' the default.
    ''' </summary>
    Private Function Read_(ByVal Name As String, ByVal defaultValue As Object) As Object
        Dim R As Object = Regkey.GetValue(Name)
        If R Is Nothing OrElse (Not R.GetType.Equals(defaultValue.GetType)) Then
            Regkey.SetValue(Name, defaultValue)
            R = defaultValue
        End If

        Return R

    End Function

    ''' <summary>
    ''' Opens the key for writing so Read_ can store defaults, and creates the key when it is
    ''' absent. This needs write access under HKLM.
    ''' </summary>
    Private Sub RegKeyOpen()
        If Regkey Is Nothing Then
            StrKeyName = "SYSTEM\CurrentControlSet\Services\" & ApplicationName & "\Parameters"
            Regkey = Registry.LocalMachine.OpenSubKey(StrKeyName, True)
            If Regkey Is Nothing Then
                Regkey = Registry.LocalMachine.CreateSubKey(StrKeyName)
            End If
        End If
    End Sub

    Private Sub RegKeyClose()
        If Not Regkey Is Nothing Then
            Regkey.Close()
            Regkey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the SOAP XML as a UTF-8 string, the form DeserializeBySoap reads back.
    ''' </summary>
    Public Shared Function SerializeBySoap(ByVal serializeObject As SettingsData) As String
        Dim bytData() As Byte

        Using stm As New MemoryStream()
            Dim fmt As New SoapFormatter()
            fmt.Serialize(stm, serializeObject)
            bytData = stm.ToArray()
            stm.Close()
        End Using

        SerializeBySoap = Encoding.UTF8.GetString(bytData)

    End Function

    ''' <summary>
    ''' A Nothing binder keeps the formatter's default type resolution. The final cast throws if the
    ''' text holds some other type.
    ''' </summary>
    Public Shared Function DeserializeBySoap(ByVal strData As String, ByVal binder As Runtime.Serialization.SerializationBinder) As SettingsData
        Dim bytData() As Byte = Encoding.UTF8.GetBytes(strData)
        Dim objDeserialize As Object

        Using stm As New MemoryStream(bytData)
            Dim fmt As New SoapFormatter()
            fmt.Binder = binder
            objDeserialize = fmt.Deserialize(stm)
            stm.Close()
        End Using

        Return CType(objDeserialize, SettingsData)

    End Function

End Class
