Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

' Run under an X display with a window manager (run-tests.sh starts Xvfb and openbox) and MONO_IOMAP=all.
Public Class SetupTests

    ' A working folder where Mono's root drive "/" (no letter) holds \pbsvb\velvatix.mdb: ":\pbsvb\velvatix.mdb".
    Private Shared Function NewWorkFolder() As String
        ' A GUID in the name keeps each run's folder apart from every other run's folder.
        Dim sDir = Path.Combine(Path.GetTempPath(), "setupvelvatix-" & Guid.NewGuid().ToString("N"))
        ' The folder named ":" sits inside the work folder, so with the current directory set
        ' there, ":\pbsvb" resolves beneath it.
        Directory.CreateDirectory(Path.Combine(sDir, ":/pbsvb"))
        File.WriteAllText(Path.Combine(sDir, ":/pbsvb/velvatix.mdb"), "")
        Return sDir
    End Function

    <Fact>
    Public Sub ScanListsAndPreselectsTheOnlyDriveHoldingTheDatabase()
        ' This is set before the form is created, so its drive scan runs against the work folder.
        Environment.CurrentDirectory = NewWorkFolder()
        Using f As New SetupVELVATIX.Form1
            f.Show()
            Dim cmb = CType(f.Controls("cmbPeachServerDrive"), ComboBox)
            ' The 30-second limit lets a scan that never enables OK fail the assertions instead of
            ' hanging the test.
            Dim dStop = Now.AddSeconds(30)
            Do While Not f.Controls("btnOK").Enabled AndAlso Now < dStop
                ' DoEvents pumps the form's messages on this thread so the scan's handlers can
                ' run, and the sleep keeps the wait from spinning.
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
            ' Exactly one entry is expected: the drive with no letter, followed by the machine
            ' name in lower case.
            Assert.Equal({":  \\" & LCase(Environment.MachineName) & "\)"}, cmb.Items.Cast(Of String)())
            Assert.Equal(0, cmb.SelectedIndex)
        End Using
    End Sub

    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(ByVal name As String) As IntPtr
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XKeysymToKeycode(ByVal display As IntPtr, ByVal keysym As IntPtr) As Byte
    End Function
    <DllImport("libX11.so.6")> Private Shared Function XFlush(ByVal display As IntPtr) As Integer
    End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeKeyEvent(ByVal display As IntPtr, ByVal keycode As Integer, ByVal down As Boolean, ByVal delay As IntPtr) As Integer
    End Function

    ' OK ends the program with End, so the program runs as its own process, on a display of its own;
    ' Return, typed until it ends, presses OK once the scan has given it the focus and then closes
    ' the completion message.
    <Fact>
    Public Sub OkImportsRegistryCopiesDllsSetsTrustAndWritesTheDate()
        Dim sBase = AppDomain.CurrentDomain.BaseDirectory
        Dim sWork = NewWorkFolder()
        Dim sInstall = Path.Combine(sWork, "c:/progra~1/velvatix")
        Dim sWebBin = Path.Combine(sWork, "c:/inetpub/wwwroot/peachwebserver/bin")
        Directory.CreateDirectory(sInstall)
        Directory.CreateDirectory(sWebBin)
        File.Copy(Path.Combine(sBase, "DAO2535.reg"), Path.Combine(sInstall, "DAO2535.reg"))
        File.Copy(Path.Combine(sBase, "SetTrust.Bat"), Path.Combine(sInstall, "SetTrust.Bat"))
        Dim sDlls = {"online.dll", "sqlceoledb35.dll", "sqlceer35EN.dll", "sqlceme35.dll", "sqlceqp35.dll", "sqlcese35.dll", "System.Data.SqlServerCe.dll", "M4USMS.dll"}
        For Each sDll In sDlls
            ' Each file's text names the file, so each copy found in the web bin afterwards can be
            ' matched to its source.
            File.WriteAllText(Path.Combine(sInstall, sDll), "new " & sDll)
        Next
        ' The web bin starts with an older online.dll, so the check below shows that the copy
        ' overwrites an existing file.
        File.WriteAllText(Path.Combine(sWebBin, "online.dll"), "old")
        ' Mono finds the Shell'd "\velvatix\SetTrust.Bat" only when that literal name exists too.
        Process.Start(New ProcessStartInfo("ln", "-s ""c:/progra~1/velvatix/SetTrust.Bat"" ""\\velvatix\\SetTrust.Bat""") With {
            .UseShellExecute = False, .WorkingDirectory = sWork}).WaitForExit()
        ' Program Files is "" on Mono, so the install folder is \velvatix\.
        Process.Start("ln", "-sfn """ & sInstall & """ /velvatix").WaitForExit()
        ' This is set on the test process itself, so the child started below inherits it and the
        ' Registry reads after the run look in the same folder.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sWork, "registry"))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(sBase, "SetupVELVATIX.exe") & """") With {
            .UseShellExecute = False, .WorkingDirectory = sWork}
        psi.EnvironmentVariables("PATH") = sBase & ":" & Environment.GetEnvironmentVariable("PATH")
        ' -displayfd 1 makes Xvfb pick a free display number and write it to standard output, so
        ' reading that line also waits until the server is ready.
        Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        psi.EnvironmentVariables("DISPLAY") = ":" & xvfb.StandardOutput.ReadLine()
        Dim psiWm As New ProcessStartInfo("openbox") With {.UseShellExecute = False}
        psiWm.EnvironmentVariables("DISPLAY") = psi.EnvironmentVariables("DISPLAY")
        Dim wm = Process.Start(psiWm)
        ' The pause gives openbox time to start before the program opens its window.
        Threading.Thread.Sleep(1000)
        Try
            Using p = Process.Start(psi)
                Dim display = XOpenDisplay(psi.EnvironmentVariables("DISPLAY"))
                ' XTestFakeKeyEvent takes a keycode, not a keysym, so the keysym is mapped through
                ' this display's keyboard.
                Dim key = XKeysymToKeycode(display, New IntPtr(&HFF0D))
                Dim dStop = Now.AddSeconds(60)
                ' Each pass waits up to 1.5 s for the program to exit and presses the key again if
                ' it has not; after 60 s the loop stops and the assertion below fails.
                Do Until p.WaitForExit(1500) OrElse Now > dStop
                    XTestFakeKeyEvent(display, key, True, IntPtr.Zero)
                    XTestFakeKeyEvent(display, key, False, IntPtr.Zero)
                    XFlush(display)
                Loop
                Assert.True(p.HasExited)
            End Using
            ' These values come from the registry folder set above, where the program's import of
            ' DAO2535.reg lands.
            Using oKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Jet\3.5\Engines\Jet 3.x")
                Assert.Equal("C:\WINDOWS\SYSTEM\msjet35.dll", oKey.GetValue("Win32"))
                Assert.Equal(5000, oKey.GetValue("PageTimeout"))
            End Using
            For Each sDll In sDlls
                Assert.Equal("new " & sDll, File.ReadAllText(Path.Combine(sWebBin, sDll)))
            Next
            ' SetTrust.Bat runs on its own after the program has ended.
            Dim sLog = Path.Combine(sInstall, "SetTrust.log")
            Dim dLog = Now.AddSeconds(10)
            ' The batch writes its log after the program has ended, so the test polls for up to 10
            ' s until the log holds one line.
            Do Until (File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length = 1) OrElse Now > dLog
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal({"http://www.vendorportal.example"}, File.ReadAllLines(sLog))
            ' The date is formatted with the current culture's month abbreviation and ends with a
            ' newline.
            Assert.Equal(Today.ToString("dd/MMM/yyyy") & Environment.NewLine, File.ReadAllText(Path.Combine(sInstall, "NetSetup.velvatix")))
        Finally
            ' These run even when an assertion fails, so no X server, window manager or /velvatix
            ' link is left behind.
            wm.Kill()
            xvfb.Kill()
            File.Delete("/velvatix")
        End Try
    End Sub

End Class
