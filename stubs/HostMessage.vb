' Stand-in of the host program's message handler: it hands the plug-in the scale's port,
' prints each status message and holds the form's two buttons.
Public Class HostMessage
    Implements IMessage

    Private port As commport
    Private mdelete As New Button
    Private mdownload As New Button

    Sub New(ByVal port As commport)
        Me.port = port
    End Sub

    Public Function getSessionDevice() As commport Implements IMessage.getSessionDevice
        Return port
    End Function

    Public Sub StatusMessage(ByVal s As String) Implements IMessage.StatusMessage
        Console.WriteLine(s)
    End Sub

    Public ReadOnly Property buttonDelete() As Button Implements IMessage.buttonDelete
        Get
            Return mdelete
        End Get
    End Property

    Public ReadOnly Property buttonDownload() As Button Implements IMessage.buttonDownload
        Get
            Return mdownload
        End Get
    End Property
End Class
