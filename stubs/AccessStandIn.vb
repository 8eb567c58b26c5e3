'Stand-in for Microsoft Access and for its Access Runtime 2010 installer, which this machine lacks.
'Given a database it acts as MSACCESS.EXE: opens it, prints its full path and adds it to MSACCESS.log beside itself.
'Given no arguments it acts as the installer: puts itself as MSACCESS.EXE into the folder Office14 beside itself
'and writes that folder as Path of the Access 14.0 InstallRoot key, where Form1.GetAccessPath looks.
Module AccessStandIn
  Function Main(args As String()) As Integer
    Dim ownPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
    Dim ownDirectory As String = Path.GetDirectoryName(ownPath)

    If args.Length = 0 Then
      Dim installFolder As String = Path.Combine(ownDirectory, "Office14")
      Directory.CreateDirectory(installFolder)
      File.Copy(ownPath, Path.Combine(installFolder, "MSACCESS.EXE"), True)
      Using registryKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot")
        registryKey.SetValue("Path", installFolder)
      End Using
      Return 0
    End If

    Dim mdbFilePath As String = Path.GetFullPath(args(0))
    If Not File.Exists(mdbFilePath) Then
      Console.Error.WriteLine("No se encuentra la base de datos " & mdbFilePath)
      Return 1
    End If
    Using File.OpenRead(mdbFilePath)
      Console.WriteLine(mdbFilePath)
      File.AppendAllText(Path.Combine(ownDirectory, "MSACCESS.log"), mdbFilePath & Environment.NewLine)
    End Using
    Return 0
  End Function
End Module
