' Stand-in of an Aleis livestock scale on a serial port: the real device can't be had here.
' Its memory is the text of its answer to "SA", a line a line; a line with "Session" starts a session.
Public Class AleisScale
    Implements IDevice

    Private memory As List(Of String)
    Private answer As New Queue(Of Byte)
    Private mstate As IDevice.eState = IDevice.eState.enabled
    Private mopen As Boolean

    Sub New(ByVal lines As IEnumerable(Of String))
        memory = New List(Of String)(lines)
    End Sub

    Public ReadOnly Property name() As String Implements IDevice.name
        Get
            Return "Aleis scale"
        End Get
    End Property

    Public Property state() As IDevice.eState Implements IDevice.state
        Get
            Return mstate
        End Get
        Set(ByVal value As IDevice.eState)
            mstate = value
        End Set
    End Property

    Public ReadOnly Property isOpen() As Boolean Implements IDevice.isOpen
        Get
            Return mopen
        End Get
    End Property

    Public Sub Open() Implements IDevice.Open
        mopen = True
    End Sub

    ''' <summary>
    ''' "SA" queues the whole memory, each line ended by CRLF; "C" drops the newest session.
    ''' A command discards what is left unread of the answer before it.
    ''' </summary>
    Public Sub Write(ByVal s As String) Implements IDevice.Write
        answer.Clear()
        Select Case s.TrimEnd(ControlChars.Cr, ControlChars.Lf)
            Case "SA"
                For Each b As Byte In Text.Encoding.ASCII.GetBytes(String.Join(vbCrLf, memory) & vbCrLf)
                    answer.Enqueue(b)
                Next
            Case "C"
                Dim newest As Integer = memory.FindLastIndex(Function(l) l.Contains("Session"))
                If newest >= 0 Then memory.RemoveRange(newest, memory.Count - newest)
        End Select
    End Sub

    Public ReadOnly Property writeRead_Delay() As Integer Implements IDevice.writeRead_Delay
        Get
            Return 5
        End Get
    End Property

    Public Function Read(ByRef b As Byte) As Integer Implements IDevice.Read
        If answer.Count = 0 Then Return -1
        b = answer.Dequeue()
        Return b
    End Function

    Public ReadOnly Property pattern() As String Implements IDevice.pattern
        Get
            Return "^\d"
        End Get
    End Property
End Class
