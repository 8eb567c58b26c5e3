Imports System.IO
Imports System.Net
Imports Microsoft.Win32


Public Class Form1
  ''' <summary>
  ''' Hides the form and acts only as a launcher: it requires valbevik.mdb beside the executable,
  ''' looks for MSACCESS.EXE, offers to download and install the runtime when none is found, opens
  ''' the database, and then closes the form on every path.
  ''' </summary>
  Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Me.Hide()
    Dim executionDirectory As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    Dim mdbFilePath As String = System.IO.Path.Combine(executionDirectory, "valbevik.mdb")

    ' The database is checked before any registry lookup or download, so a missing file ends the
    ' run without offering an installer.
    If Not System.IO.File.Exists(mdbFilePath) Then
      MessageBox.Show("El archivo valbevik.mdb no se encuentra en la ubicación especificada.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Me.Close()
      Return
    End If

    Dim accessPath As String = GetAccessPath()
    Dim runtimeInstallerPath As String
    Dim runtimeDirectory As String
    ' An empty path from GetAccessPath means no listed registry key pointed at an existing
    ' MSACCESS.EXE.
    If String.IsNullOrEmpty(accessPath) Then
      runtimeDirectory = System.IO.Path.Combine(executionDirectory, "prerrequisitos")
      runtimeInstallerPath = System.IO.Path.Combine(runtimeDirectory, "accessRuntime2010.exe")

      If Not Directory.Exists(runtimeDirectory) Then
        Directory.CreateDirectory(runtimeDirectory)
      End If

      Dim userResponse = MessageBox.Show("La descarga de Access Runtime puede tardar varios minutos, la descarga se realizará en segundo plano. Después de la descarga, la instalación continuará automáticamente. ¿Desea continuar?", "Descarga de Access Runtime", MessageBoxButtons.OKCancel, MessageBoxIcon.Information)

      If userResponse = DialogResult.OK Then
        ' An installer already sitting in prerrequisitos is reused, so the download is skipped on
        ' later runs that find the file there.
        If Not File.Exists(runtimeInstallerPath) Then
          DownloadAccessRuntime(runtimeInstallerPath)
        End If
        ' The installer is run and waited on before the registry is searched again, so the second
        ' GetAccessPath call sees the new installation only after the installer process exits.
        RunAccessRuntimeInstaller(runtimeInstallerPath)
        accessPath = GetAccessPath()
      Else
        MessageBox.Show("La instalación no se pudo completar porque el usuario canceló el proceso.", "Cancelado", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Close()
        Return
      End If
    End If

    ' Reached both when Access was already present and after an install attempt; an install that
    ' leaves no detectable executable falls into the error branch.
    If Not String.IsNullOrEmpty(accessPath) Then
      RunMDBFile(accessPath, mdbFilePath)
    Else
      MessageBox.Show("No se pudo encontrar o instalar Microsoft Access Runtime.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End If
    Me.Close()
  End Sub

  ''' <summary>
  ''' Returns the full path of the first existing MSACCESS.EXE, checking keys in array order: the
  ''' Office 14.0 to 18.0 keys first, then their WOW6432Node counterparts. Returns an empty string
  ''' if none match.
  ''' </summary>
  Private Function GetAccessPath() As String
    Dim registryPaths As String() = {
            "SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot",
            "SOFTWARE\Microsoft\Office\15.0\Access\InstallRoot",
            "SOFTWARE\Microsoft\Office\16.0\Access\InstallRoot",
            "SOFTWARE\Microsoft\Office\17.0\Access\InstallRoot",
            "SOFTWARE\Microsoft\Office\18.0\Access\InstallRoot",
            "SOFTWARE\WOW6432Node\Microsoft\Office\14.0\Access\InstallRoot",
            "SOFTWARE\WOW6432Node\Microsoft\Office\15.0\Access\InstallRoot",
            "SOFTWARE\WOW6432Node\Microsoft\Office\16.0\Access\InstallRoot",
            "SOFTWARE\WOW6432Node\Microsoft\Office\17.0\Access\InstallRoot",
            "SOFTWARE\WOW6432Node\Microsoft\Office\18.0\Access\InstallRoot"
        }

    For Each key In registryPaths
      Using registryKey As RegistryKey = Registry.LocalMachine.OpenSubKey(key)
        If registryKey IsNot Nothing Then
          ' A missing Path value defaults to an empty string, so ToString never sees Nothing, and
          ' that key is skipped.
          Dim installFolder As String = registryKey.GetValue("Path", String.Empty).ToString()
          If Not String.IsNullOrEmpty(installFolder) Then
            Dim accessExePath As String = System.IO.Path.Combine(installFolder, "MSACCESS.EXE")
            If System.IO.File.Exists(accessExePath) Then
              Return accessExePath
            End If
          End If
        End If
      End Using
    Next

    Return String.Empty
  End Function

  Private Sub RunMDBFile(accessPath As String, mdbFilePath As String)
    Try
      Dim startInfo As New ProcessStartInfo()
      startInfo.FileName = accessPath
      ' The database path is wrapped in quotes so that a folder containing spaces is passed as a
      ' single argument.
      startInfo.Arguments = """" & mdbFilePath & """"
      startInfo.WindowStyle = ProcessWindowStyle.Hidden
      startInfo.CreateNoWindow = True
      startInfo.UseShellExecute = False

      ' Blocks until Access exits, which keeps the Load handler from reaching Me.Close until the
      ' database session ends.
      Using proceso As Process = System.Diagnostics.Process.Start(startInfo)
        proceso.WaitForExit()
      End Using
    Catch ex As Exception
      MessageBox.Show("Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

  Private Sub DownloadAccessRuntime(installerPath As String)
    Try
      ' The source address is read from application settings, so it can be changed without editing
      ' this code.
      Dim downloadUrl As String = My.Settings.DownloadUrl

      Dim webClient As New System.Net.WebClient()
      webClient.DownloadFile(downloadUrl, installerPath)
    Catch ex As Exception
      MessageBox.Show("Error al descargar el instalador de Access Runtime: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

  Private Sub RunAccessRuntimeInstaller(installerPath As String)
    Try
      Dim startInfo As New ProcessStartInfo()
      startInfo.FileName = installerPath
      startInfo.Arguments = ""
      startInfo.WindowStyle = ProcessWindowStyle.Normal
      startInfo.CreateNoWindow = False
      ' Unlike RunMDBFile, this starts the installer through the shell and in a normal visible
      ' window, so the user can follow its setup screens while this method waits for it to exit.
      startInfo.UseShellExecute = True

      Using proceso As Process = System.Diagnostics.Process.Start(startInfo)
        proceso.WaitForExit()
      End Using
    Catch ex As Exception
      MessageBox.Show("Error al ejecutar el instalador de Access Runtime: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub

End Class
