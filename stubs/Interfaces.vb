' Stand-in of the host program's plug-in API: only the members that session plug-ins call.
Namespace IO.Serial.Devices.Interfaces

    Public Interface ISession
        Property Message() As IMessage
        Function listSessions(ByRef count As Integer) As struct_SessionObj()
        Function getSessionRecords(ByVal session_id As String, ByRef ds As dsSession) As Integer
        Function canClearSession(ByVal session_id As String) As Boolean
        Function clearSession(ByVal session_id As String) As Boolean
        Function setSession(ByVal session_id As String) As Boolean
        Function connect() As Boolean
        Sub disConnect()
        ReadOnly Property isConnected() As Boolean
    End Interface

    Public Interface IDevice
        Enum eDev
            Scale
        End Enum
        Enum eState
            enabled
            busyIn
            busyOut
            readFull
        End Enum
        ReadOnly Property name() As String
        Property state() As eState
        ReadOnly Property isOpen() As Boolean
        Sub Open()
        Sub Write(ByVal s As String)
        ''' <summary>milliseconds to wait between a command and its answer</summary>
        ReadOnly Property writeRead_Delay() As Integer
        ''' <summary>reads the next byte of the answer; -1 once nothing is left to read</summary>
        Function Read(ByRef b As Byte) As Integer
        ''' <summary>a regular expression that the device's record lines match</summary>
        ReadOnly Property pattern() As String
    End Interface

    Public Interface IMessage
        Function getSessionDevice() As commport
        Sub StatusMessage(ByVal s As String)
        ReadOnly Property buttonDelete() As Button
        ReadOnly Property buttonDownload() As Button
    End Interface

End Namespace

Namespace IO.Serial.Devices

    Public Class commport
        Public ReadOnly driver As IDevice

        Sub New(ByVal driver As IDevice)
            Me.driver = driver
        End Sub

        Public ReadOnly Property available() As Boolean
            Get
                Return driver IsNot Nothing
            End Get
        End Property
    End Class

    Public Structure struct_SessionObj
        Dim id As String
        Dim name As String
        Dim num As Integer
    End Structure

    ''' <summary>marks a session plug-in class for the host to find</summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class sessionPlugin
        Inherits Attribute
        Public ReadOnly name As String
        Public ReadOnly models As String
        Public ReadOnly device As IDevice.eDev
        Public ReadOnly ownConnection As Boolean

        Sub New(ByVal name As String, ByVal models As String, ByVal device As IDevice.eDev, ByVal ownConnection As Boolean)
            Me.name = name
            Me.models = models
            Me.device = device
            Me.ownConnection = ownConnection
        End Sub
    End Class

End Namespace
