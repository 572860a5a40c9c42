' Stand-in of the host program: it loads the session plug-in beside it, hands it a message
' handler with the Aleis scale stand-in, and runs the commands given to it on that one plug-in.
Public Module Host
    Const PLUGIN_FILE As String = "saltbushIOSerialDevicesControlSe.dll"

    ''' <summary>
    ''' Finds the class marked with sessionPlugin in the plug-in assembly beside the host and
    ''' creates it with the message handler.
    ''' </summary>
    Public Function loadPlugin(ByVal msg As IMessage) As ISession
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        For Each t As Type In Reflection.Assembly.LoadFrom(Path.Combine(dir, PLUGIN_FILE)).GetTypes()
            Dim plugin As sessionPlugin = CType(Attribute.GetCustomAttribute(t, GetType(sessionPlugin)), sessionPlugin)
            If plugin IsNot Nothing Then
                Console.WriteLine("Loaded session plug-in " & t.Name & ": " & plugin.name & ", " & plugin.models & ", " & plugin.device.ToString)
                Return CType(Activator.CreateInstance(t, msg), ISession)
            End If
        Next
        Return Nothing
    End Function

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("usage: saltbushHost.exe <scale memory file> [list | download <id> | delete <id>]...")
            Return
        End If
        Dim msg As New HostMessage(New commport(New AleisScale(File.ReadAllLines(args(0)))))
        Dim session As ISession = loadPlugin(msg)
        Dim i As Integer = 1
        Do While i < args.Length
            Select Case args(i)
                Case "list"
                    Dim count As Integer
                    Dim sessions() As struct_SessionObj = session.listSessions(count)
                    Console.WriteLine(count & " sessions")
                    For n As Integer = 0 To count - 1
                        Console.WriteLine(sessions(n).num & ": id " & sessions(n).id & ", " & sessions(n).name)
                    Next
                    Console.WriteLine("buttons: " & msg.buttonDelete.Text & ", " & msg.buttonDownload.Text)
                Case "download"
                    i += 1
                    Dim ds As New dsSession
                    Console.WriteLine(session.getSessionRecords(args(i), ds) & " records read")
                    For Each table As DataTable In ds.Tables
                        For Each row As DataRow In table.Rows
                            Console.WriteLine(table.TableName & ": " & String.Join(",", row.ItemArray))
                        Next
                    Next
                Case "delete"
                    i += 1
                    Dim can As Boolean = session.canClearSession(args(i))
                    Console.WriteLine("canClearSession(" & args(i) & "): " & can)
                    If can Then Console.WriteLine("clearSession(" & args(i) & "): " & session.clearSession(args(i)))
                Case Else
                    Console.WriteLine("unknown command: " & args(i))
            End Select
            i += 1
        Loop
    End Sub
End Module
