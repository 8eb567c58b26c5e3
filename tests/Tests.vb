'Tests of tordenix. Each case runs in a folder and a registry (MONO_REGISTRY_PATH) of its own, into which
'tordenix.exe, this program and the Access stand-in AccessRuntime2010.exe are copied. Form1 runs in a process of
'its own ("form"), which answers its message boxes in turn and prints each as "[caption] text".
Module Tests
  ''' <summary>
  ''' Each case's folder is a numbered subfolder of root, and root carries this process's id so that
  ''' two test runs at once keep apart.
  ''' </summary>
  Private binDirectory As String = AppDomain.CurrentDomain.BaseDirectory
  Private root As String = Path.Combine(Path.GetTempPath(), "tordenix-tests-" & Process.GetCurrentProcess().Id)
  Private downloadUrl As String
  Private folderCount, passed, failed As Integer

  Function Main(args As String()) As Integer
    ' In "reg" mode args(1) is the key and args(2) the Path value; because Run points
    ' MONO_REGISTRY_PATH into the case folder, the key lands only in that folder's registry.
    If args.Length > 0 AndAlso args(0) = "reg" Then
      Using registryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(args(1))
        registryKey.SetValue("Path", args(2))
      End Using
      Return 0
    ElseIf args.Length > 0 AndAlso args(0) = "form" Then
      ' Arguments after "form" become the answers given to the message boxes, in the order the
      ' boxes appear.
      ShowForm(New Queue(Of String)(args.Skip(1)))
      Return 0
    End If

    ' Binding to port 0 lets the system pick a free port, which is freed again at once; until the
    ' python server starts at that port, every download fails.
    Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    listener.Start()
    Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
    listener.Stop()
    downloadUrl = "http://127.0.0.1:" & port & "/AccessRuntime2010.exe"
    Dim folder, output As String

    'With no Access either, looking for it would ask for the download.
    folder = NewFolder(False)
    ' With no database, exactly two lines may appear: the error box and the closed form, so any
    ' prompt to download Access would fail the case.
    Check("base de datos ausente: error y cierre, Access no se busca", Run(folder, "tests.exe", "form"), "[Error] El archivo valbevik.mdb no se encuentra", "cerrado: True")

    folder = NewFolder(True)
    output = Run(folder, "tests.exe", "form", "Cancel")
    Check("Access ausente y cancelado: nada se descarga", output, "[Descarga de Access Runtime]", "[Cancelado]", "cerrado: True")
    Report("Access ausente y cancelado: sin instalador", Not File.Exists(InstallerPath(folder)), output)

    folder = NewFolder(True)
    Directory.CreateDirectory(Path.Combine(folder, "Office16"))
    File.Copy(Path.Combine(folder, "AccessRuntime2010.exe"), Path.Combine(folder, "Office16", "MSACCESS.EXE"))
    ' Registers the copied executable as Access 16.0 under WOW6432Node in this folder's own
    ' registry.
    Run(folder, "tests.exe", "reg", "SOFTWARE\WOW6432Node\Microsoft\Office\16.0\Access\InstallRoot", Path.Combine(folder, "Office16"))
    Check("Access hallado bajo WOW6432Node 16.0", Run(folder, "tests.exe", "form"), Path.Combine(folder, "valbevik.mdb"), "cerrado: True")
    ' The key stays but now names a folder without MSACCESS.EXE, which must count as no Access.
    File.Delete(Path.Combine(folder, "Office16", "MSACCESS.EXE"))
    Check("carpeta sin MSACCESS.EXE: Access ausente", Run(folder, "tests.exe", "form", "Cancel"), "[Descarga de Access Runtime]", "[Cancelado]", "cerrado: True")

    'Nothing is served yet: a download would fail.
    folder = NewFolder(True)
    Directory.CreateDirectory(Path.Combine(folder, "prerrequisitos"))
    File.Copy(Path.Combine(folder, "AccessRuntime2010.exe"), InstallerPath(folder))
    ' The download box still appears and is answered OK by default, yet the installer already in
    ' prerrequisitos must be used, since no server is running yet.
    Check("instalador ya en prerrequisitos: se instala sin descargar", Run(folder, "tests.exe", "form"), "[Descarga de Access Runtime]", Path.Combine(folder, "valbevik.mdb"), "cerrado: True")

    folder = NewFolder(True)
    Check("instalación fallida", Run(folder, "tests.exe", "form"), "[Descarga de Access Runtime]", "[Error] Error al descargar", "[Error] Error al ejecutar el instalador", "[Error] No se pudo encontrar o instalar", "cerrado: True")

    folder = NewFolder(True)
    ' With no arguments this executable installs itself as MSACCESS.EXE and registers it, so
    ' tordenix.exe then finds Access at once.
    Run(folder, "AccessRuntime2010.exe")
    Check("inicio: tordenix.exe abre la base de datos y termina", Run(folder, "tordenix.exe"), Path.Combine(folder, "valbevik.mdb"))

    Dim server As Process = Process.Start(New ProcessStartInfo("python3", "-m http.server " & port & " --bind 127.0.0.1 --directory " & binDirectory) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    Try
      ' Polls up to 50 times at 100 ms, about 5 seconds, until the server accepts a connection.
      For attempt = 1 To 50
        Try
          Using New Net.Sockets.TcpClient("127.0.0.1", port)
          End Using
          Exit For
        Catch ex As Net.Sockets.SocketException
          Threading.Thread.Sleep(100)
        End Try
      Next
      folder = NewFolder(True)
      output = Run(folder, "tests.exe", "form")
      Check("Access instalado a petición: descarga, instala y abre", output, "[Descarga de Access Runtime]", Path.Combine(folder, "valbevik.mdb"), "cerrado: True")
      Report("Access instalado a petición: instalador descargado", File.Exists(InstallerPath(folder)), output)
    Finally
      ' Killed in Finally so the server never outlives the tests, even when a case throws.
      server.Kill()
    End Try

    Console.WriteLine(passed & " passed, " & failed & " failed")
    ' On any failure root is kept so the case folders can be inspected.
    If failed = 0 Then Directory.Delete(root, True)
    Return If(failed = 0, 0, 1)
  End Function

  Sub ShowForm(answers As Queue(Of String))
    ' No Application.Run is called, so this timer fires only while a message box's modal loop is
    ' running.
    Dim timer As New Timer With {.Interval = 100}
    AddHandler timer.Tick,
      Sub()
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
          ' Skipping boxes whose DialogResult is already set keeps each box from being printed or
          ' answered twice before it closes.
          If TypeOf box Is Form1 OrElse box.DialogResult <> DialogResult.None Then Continue For
          'msgbox_text is where Mono's message box keeps its text.
          Console.WriteLine("[" & box.Text & "] " & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
          ' For example the answer "Cancel" parses to DialogResult.Cancel; once the queue is empty
          ' every box gets OK.
          box.DialogResult = If(answers.Count > 0, [Enum].Parse(GetType(DialogResult), answers.Dequeue()), DialogResult.OK)
        Next
      End Sub
    timer.Start()
    Dim form As New Form1()
    form.Show()
    ' IsDisposed shows whether Form1 closed itself during loading.
    Console.WriteLine("cerrado: " & form.IsDisposed)
  End Sub

  Function NewFolder(withDatabase As Boolean) As String
    folderCount += 1
    Dim folder As String = Path.Combine(root, folderCount.ToString())
    Directory.CreateDirectory(folder)
    For Each name In {"tordenix.exe", "tests.exe", "AccessRuntime2010.exe"}
      File.Copy(Path.Combine(binDirectory, name), Path.Combine(folder, name))
    Next
    Dim config As String = File.ReadAllText(Path.Combine(binDirectory, "tests.exe.config"))
    ' Puts this run's local URL into the config's value, so a download in the form process goes to
    ' the test server's port.
    File.WriteAllText(Path.Combine(folder, "tests.exe.config"), Text.RegularExpressions.Regex.Replace(config, "<value>.*</value>", "<value>" & downloadUrl & "</value>"))
    ' An empty file is enough, since the Access program only opens it and logs its path.
    If withDatabase Then File.WriteAllText(Path.Combine(folder, "valbevik.mdb"), "")
    Return folder
  End Function

  Function InstallerPath(folder As String) As String
    Return Path.Combine(folder, "prerrequisitos", "accessRuntime2010.exe")
  End Function

  Function Run(folder As String, program As String, ParamArray args As String()) As String
    ' Each argument is quoted so that paths with spaces stay one argument.
    Dim startInfo As New ProcessStartInfo(Path.Combine(folder, program), String.Join(" ", args.Select(Function(arg) """" & arg & """")))
    startInfo.UseShellExecute = False
    startInfo.RedirectStandardOutput = True
    startInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "registry")
    Using proceso As Process = Process.Start(startInfo)
      ' Output is read while waiting, so a full pipe cannot block the child; after 30 s it is
      ' killed and "sin terminar" is appended.
      Dim output = proceso.StandardOutput.ReadToEndAsync()
      Dim finished As Boolean = proceso.WaitForExit(30000)
      If Not finished Then proceso.Kill()
      Return output.Result & If(finished, "", "sin terminar")
    End Using
  End Function

  'Passes when the output's lines begin, one by one, with the expected ones.
  Sub Check(name As String, output As String, ParamArray expected As String())
    Dim lines As String() = output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    ' The line count must match exactly, so an extra message box fails the case even if every
    ' expected line is present.
    Report(name, lines.Length = expected.Length AndAlso lines.Zip(expected, Function(line, start) line.StartsWith(start)).All(Function(match) match), output)
  End Sub

  Sub Report(name As String, ok As Boolean, output As String)
    If ok Then passed += 1 Else failed += 1
    Console.WriteLine(If(ok, "ok: ", "FAIL: ") & name & If(ok, "", vbLf & output))
  End Sub
End Module
