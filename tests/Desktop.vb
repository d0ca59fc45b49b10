' Runs one program as its caller does, through the caller stand-in, against a fresh stand-in
' site, on the X display that tests/run starts, and reads its windows with wmctrl, xdotool and
' xclip.
Friend NotInheritable Class Desktop
    Implements IDisposable

    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly exe As String
    Private ReadOnly site As Process
    Private ReadOnly siteText As New StringBuilder
    Private ReadOnly address As String
    Private program As Process

    ' items: the site's items, one a line: id, title, price, buyout and description, tab-separated.
    Public Sub New(exeName As String, items As String, Optional password As String = "")
        exe = IO.Path.Combine(Folder, exeName)
        Dim itemsFile = IO.Path.GetTempFileName()
        IO.File.WriteAllText(itemsFile, items)
        Dim free = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        address = "http://127.0.0.1:" & port & "/"
        site = Start(siteText, IO.Path.Combine(Folder, "site.exe"), CStr(port), itemsFile, password)
        Wait(Function() SiteOutput().Contains("listening"))
    End Sub

    Public ReadOnly Property HandOffFile As String
        Get
            Return IO.Path.Combine(Folder, If(exe.EndsWith("mbokSAI.exe"), "mbok_sai.txt", "mbok_sin.txt"))
        End Get
    End Property

    ' Hand-off values: the defaults but for the changes, given as line, value, line, value...
    Public Shared Function Values(defaults As String(), changes As String()) As String()
        Dim lines = defaults.ToArray()
        For i = 0 To changes.Length - 1 Step 2
            lines(CInt(changes(i))) = changes(i + 1)
        Next
        Return lines
    End Function

    ' Starts the program through the caller stand-in with these hand-off values, or alone.
    Public Sub Run(Optional values As String() = Nothing)
        IO.File.Delete(ResultFile)
        If values Is Nothing Then
            IO.File.Delete(HandOffFile)
            program = Start(Nothing, exe)
        Else
            Dim valuesFile = IO.Path.GetTempFileName()
            IO.File.WriteAllLines(valuesFile, values)
            program = Start(Nothing, IO.Path.Combine(Folder, "caller.exe"), exe, valuesFile)
        End If
    End Sub

    ' The id of the first window whose title fits, once there is one.
    Public Function Window(fits As Func(Of String, Boolean)) As String
        Dim id As String = Nothing
        Wait(Function()
                 id = (From line In Tool("wmctrl", "-l").Split(ChrW(10))
                       Let parts = Regex.Match(line, "^(\S+)\s+\S+\s+\S+ (.*)$")
                       Where parts.Success AndAlso fits(parts.Groups(2).Value)
                       Select parts.Groups(1).Value).FirstOrDefault()
                 Return id IsNot Nothing
             End Function)
        Return id
    End Function

    Public Function MainWindow() As String
        Return Window(Function(title) title.StartsWith("["))
    End Function

    ' The text of the message box that the program shows (copied with Ctrl+C), then closed.
    Public Function Message() As String
        Dim id = Window(Function(title) Not title.StartsWith("["))
        Dim text = ""
        Wait(Function()
                 Tool("xdotool", "windowactivate", id, "sleep 0.2 key ctrl+c")
                 text = Tool("xclip", "-o -selection clipboard")
                 Return text.Contains("-----")
             End Function)
        Tool("xdotool", "key Return")
        Return text.Split({"---------------------------"}, StringSplitOptions.None)(2).Trim()
    End Function

    ' The text on the system clipboard, once the program shows a message box.
    Public Function ClipboardOnMessage() As String
        Window(Function(title) Not title.StartsWith("["))
        Return Tool("xclip", "-o -selection clipboard")
    End Function

    ' Clicks 出品停止: Button1 stands at (734, 12), 110 x 39, on the designer's 884 x 461 client
    ' area, which Mono scales with the font.
    Public Sub PressStop()
        Dim id = MainWindow()
        Dim size = Regex.Match(Tool("xdotool", "getwindowgeometry", id), "Geometry: (\d+)x(\d+)")
        Tool("xdotool", "mousemove --window", id, CStr(789 * CInt(size.Groups(1).Value) \ 884), CStr(31 * CInt(size.Groups(2).Value) \ 461), "click 1")
    End Sub

    ' The text of the message box that the program shows; its main window is closed after it.
    Public Function MessageThenClose() As String
        Dim text = Message()
        Tool("wmctrl", "-i -c", MainWindow())
        Return text
    End Function

    ' The result code that the program wrote on close, once it has closed.
    Public Function Result() As String
        Assert.True(program.WaitForExit(60000), "the program is still running")
        Return IO.File.ReadAllText(ResultFile)
    End Function

    ' The last listing that the site stored, field by field as it printed it, once the program has
    ' closed; Nothing where it stored none.
    Public Function Listing() As Dictionary(Of String, String)
        Result()
        Dim lines = SiteOutput().Split({vbCrLf, vbLf}, StringSplitOptions.None).ToList()
        lines = lines.Skip(lines.FindLastIndex(Function(line) line.StartsWith("listing: "))).ToList()
        If Not lines(0).StartsWith("listing: ") Then Return Nothing
        Dim fields = lines.Skip(1).TakeWhile(Function(line) line.StartsWith("  ")).ToDictionary(
            Function(line) line.Trim().Split("="c)(0), Function(line) line.Substring(line.IndexOf("="c) + 1))
        fields("listing") = lines(0).Substring(9)
        Return fields
    End Function

    ' What the site stored in these fields of the listing, in order.
    Public Function Stored(ParamArray names As String()) As String()
        Dim fields = Listing()
        Return names.Select(Function(name) If(fields.ContainsKey(name), fields(name), "(not sent)")).ToArray()
    End Function

    Private ReadOnly Property ResultFile As String
        Get
            Return IO.Path.Combine(Folder, "re_" & IO.Path.GetFileName(HandOffFile))
        End Get
    End Property

    Private Function SiteOutput() As String
        SyncLock siteText
            Return siteText.ToString()
        End SyncLock
    End Function

    ' Starts a program of the build under Mono, keeping what it prints in output where given.
    Private Function Start(output As StringBuilder, path As String, ParamArray arguments As String()) As Process
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {path}.Concat(arguments).Select(Function(argument) """" & argument & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MBOK_SITE") = address
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim started = Process.Start(info)
        AddHandler started.OutputDataReceived, Sub(sender, e)
                                                   If output Is Nothing Then Return
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        started.BeginOutputReadLine()
        started.BeginErrorReadLine()
        Return started
    End Function

    Private Shared Function Tool(name As String, ParamArray arguments As String()) As String
        Using run = Process.Start(New ProcessStartInfo(name, String.Join(" ", arguments)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim output = run.StandardOutput.ReadToEnd()
            run.WaitForExit()
            Return output
        End Using
    End Function

    Private Shared Sub Wait(done As Func(Of Boolean))
        Dim timeout = DateTime.Now.AddSeconds(30)
        Do Until done()
            If DateTime.Now > timeout Then Throw New TimeoutException()
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running In {program, site}
            If running IsNot Nothing AndAlso Not running.HasExited Then running.Kill()
        Next
        Tool("pkill", "-f", IO.Path.GetFileName(exe))
    End Sub
End Class
