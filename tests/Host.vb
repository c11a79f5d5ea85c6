Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports RKbaseCommon.CommonRes
Imports ReportViewer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Does the host program's part for the tests, and answers the windows a test opens.</summary>
Friend Module Host
    Public ReadOnly Reports As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "reports")
    ''' <summary>
    ''' CreateDirectory also succeeds when the folder exists, and this is the same temp folder the
    ''' host creates, so the tests can read the files that exports and mail attachments leave there.
    ''' </summary>
    Public ReadOnly Temp As String = Directory.CreateDirectory(Path.Combine(Application.StartupPath, "temp")).FullName

    ''' <summary>A form filled as the host fills it: "key=value" strings and DFQFilter entries.</summary>
    Public Function NewForm(ParamArray items() As Object) As frmRepView
        Dim form As New frmRepView With {.ReportsPath = Reports}
        Dim filters As New Collection
        ' Strings are split at the first "=", so "Formula1=TEXT1='North'" gives key Formula1 and
        ' value TEXT1='North'; a string with no "=" makes pos -1 and Substring throws.
        For Each item As Object In items
            If TypeOf item Is DFQFilter Then
                filters.Add(item)
            Else
                Dim pos As Integer = item.IndexOf("=")
                form.ItemProperties(item.Substring(0, pos)) = item.Substring(pos + 1)
            End If
        Next
        ' Without any filter item the Filters key is never set, so frmRepView reads Nothing for
        ' it.
        If filters.Count > 0 Then form.ItemProperties("Filters") = filters
        Return form
    End Function

    Public Function Filter(ByVal condition As String, ByVal field As String, ByVal type As String, ParamArray values() As Object) As DFQFilter
        ' "Orders.Region" gives table Orders and field Region; text with no dot gives IndexOf -1,
        ' so both names get the whole text.
        Dim entry As New DFQFilter With {.Condition = condition, .TableName = field.Split("."c)(0), .FieldName = field.Substring(field.IndexOf("."c) + 1), .FieldType = type}
        For Each value As Object In values
            ' Values are added without keys, so they are only reachable by their 1-based position,
            ' unlike the "%N?" keys that the host gives Query_Def filters.
            entry.FieldValues.Add(value)
        Next
        Return entry
    End Function

    ''' <summary>Answers the modal windows that open next, one action each, in order.</summary>
    Public Sub Answer(ParamArray actions() As Action(Of Form))
        ' This must be called before the call that opens the windows, because ShowDialog and
        ' MsgBox block; the Windows Forms timer still ticks inside their message loops.
        Dim pending As New Queue(Of Action(Of Form))(actions)
        Dim handled As Form = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' Skipping the form answered last stops a box that is still
                                   ' closing from taking the next action.
                                   Dim top As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f IsNot handled)
                                   If top Is Nothing Then Return
                                   handled = top
                                   pending.Dequeue()(top)
                                   ' The timer is disposed once every action has run, so an unused
                                   ' action leaves it ticking.
                                   If pending.Count = 0 Then timer.Dispose()
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>An action that notes a message box's title and text, then closes it with the answer given.</summary>
    Public Function Reply(ByVal said As List(Of String), Optional ByVal answer As DialogResult = DialogResult.OK) As Action(Of Form)
        Return Sub(box)
                   ' The title comes from Text and the message from the box's non-public
                   ' msgbox_text field, giving entries such as "StartReport: Do you want to update
                   ' records..."; setting DialogResult closes the modal box.
                   said.Add(box.Text & ": " & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                   box.DialogResult = answer
               End Sub
    End Function

    Public Function Printed(ByVal action As Action) As String
        Dim out As TextWriter = Console.Out
        Dim text As New StringWriter
        Console.SetOut(text)
        Try
            action()
        Finally
            ' Console.Out is put back even when the action throws, so later tests don't write into
            ' this StringWriter.
            Console.SetOut(out)
        End Try
        Return text.ToString()
    End Function

    ''' <summary>Writes a setting into the program's config file; Nothing takes it away.</summary>
    Public Sub SetSetting(ByVal key As String, ByVal value As String)
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        ' Removing first leaves the key with only the new value; because ConfigStr reopens the
        ' file on each call, the change takes effect without a restart.
        config.AppSettings.Settings.Remove(key)
        If value IsNot Nothing Then config.AppSettings.Settings.Add(key, value)
        config.Save()
    End Sub

    Public Sub SetPreference(ByVal name As String, ByVal value As Object)
        ' This is the registry key SettingStr reads; CreateSubKey opens it or makes it if needed.
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\LANMEVIO\DraroVo\Preferences")
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>A connection to a port where no SQL Server listens.</summary>
    Public Function NoServer() As SqlClient.SqlConnection
        ' Nothing listens on port 1, so opening this connection fails within about the two-second
        ' Connect Timeout.
        Return New SqlClient.SqlConnection("Data Source=127.0.0.1,1;Connect Timeout=2;User ID=rk;Password=x")
    End Function

    ''' <summary>An SMTP server on 127.0.0.1 that takes one session and gives back the messages it received.</summary>
    Public Function MailServer(ByRef port As Integer) As Task(Of String)
        ' Port 0 lets the system pick a free port, which is handed back through port before the
        ' session starts, so the test can store it as a preference first.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Return Task.Run(Function()
                            Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream()), writer As New StreamWriter(client.GetStream())
                                ' The listener stops after the first client, so only one session
                                ' is served.
                                listener.Stop()
                                writer.AutoFlush = True
                                writer.NewLine = vbCrLf
                                writer.WriteLine("220 test")
                                Dim data As New Text.StringBuilder
                                Dim inData As Boolean
                                Do
                                    Dim line As String = reader.ReadLine()
                                    If line Is Nothing Then
                                        Return data.ToString()
                                    ElseIf inData AndAlso line <> "." Then
                                        data.AppendLine(line)
                                    ElseIf line.StartsWith("DATA") Then
                                        inData = True
                                        writer.WriteLine("354 go on")
                                    ElseIf line.StartsWith("QUIT") Then
                                        writer.WriteLine("221 bye")
                                        Return data.ToString()
                                    Else
                                        inData = False
                                        writer.WriteLine("250 ok")
                                    End If
                                Loop
                            End Using
                        End Function)
    End Function
End Module
