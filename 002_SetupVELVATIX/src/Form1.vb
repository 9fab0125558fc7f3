''' <summary>
''' Sets up a local install folder under Program Files against a server machine picked from a drive
''' list. On the form's first activation a one-second timer fires once, and its tick scans the
''' logical drives for the database file. The scan fills the server combo box with entries of the
''' form "D:  \\machine\share)" and then enables OK. The OK handler parses the machine name back out
''' of the selected entry, silently imports a registry file, and refreshes DLLs in an existing web
''' server bin folder. It then runs a trust batch file, writes a dated marker file and ends the
''' application.
''' </summary>
Public Class Form1

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim sWinFolder As Object
        Dim fs As System.IO.FileStream
        Dim s1 As String
        Dim regEditProcess As Process
        Dim sTemp As Object
        Dim W As System.IO.StreamWriter

        s1 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        sWinFolder = s1 & "\velvatix\"

        Dim sDisplayDrive As String

        ' A selection is demanded only when the scan found candidates; with an empty list setup
        ' continues, and the later trust step is skipped by the same count check.
        If cmbPeachServerDrive.Items.Count > 0 Then
            If cmbPeachServerDrive.SelectedIndex < 0 Then
                MsgBox("Please select the Peach Server computer ...")
                cmbPeachServerDrive.Focus()
                Return
            End If
        End If

        ' Extracts the machine name from the entry format built by getComputers. For example, "D:
        ' \\SERVER1\D)" gives "\\" at position 5; Mid from 7 yields "SERVER1\D)"; the next "\" is
        ' at 8, leaving "SERVER1".
        sDisplayDrive = cmbPeachServerDrive.SelectedItem
        Dim iLoc As Integer
        iLoc = InStr(sDisplayDrive, "\\")
        sDisplayDrive = Mid(sDisplayDrive, iLoc + 2, 100)
        iLoc = InStr(sDisplayDrive, "\")
        If iLoc > 0 Then
            sDisplayDrive = Mid(sDisplayDrive, 1, iLoc - 1)
        End If

        regEditProcess = New Process
        Process.Start("RegEdit", "/s " & Chr(34) & sWinFolder & "DAO2535.reg" & Chr(34)).WaitForExit(15000)
        txtStatus.Text = "Adding Registry Entries ...."
        Application.DoEvents()
        regEditProcess.StartInfo.FileName = "RegEdit"
        regEditProcess.StartInfo.Arguments = "/s " & Chr(34) & sWinFolder & "DAO2535.reg" & Chr(34)
        regEditProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        regEditProcess.StartInfo.CreateNoWindow = 1
        regEditProcess.Start()
        regEditProcess.WaitForExit(15000)
        txtStatus.Text = "Registry settings completed  ..."
        Application.DoEvents()

        ' Dir returns an empty string when a file is absent. The DLLs are copied only when the
        ' source folder has online.dll and the web bin folder already holds one, so this refreshes
        ' an existing web install and never creates one. FileCopy overwrites the target files.
        If Dir(sWinFolder & "online.dll") > "" Then
            If Dir("c:\inetpub\wwwroot\peachwebserver\bin\online.dll") > "" Then
                FileCopy(sWinFolder & "online.dll", "c:\inetpub\wwwroot\peachwebserver\bin\online.dll")
                FileCopy(sWinFolder & "sqlceoledb35.dll", "c:\inetpub\wwwroot\peachwebserver\bin\sqlceoledb35.dll")
                FileCopy(sWinFolder & "sqlceer35EN.dll", "c:\inetpub\wwwroot\peachwebserver\bin\sqlceer35EN.dll")
                FileCopy(sWinFolder & "sqlceme35.dll", "c:\inetpub\wwwroot\peachwebserver\bin\sqlceme35.dll")
                FileCopy(sWinFolder & "sqlceqp35.dll", "c:\inetpub\wwwroot\peachwebserver\bin\sqlceqp35.dll")
                FileCopy(sWinFolder & "sqlcese35.dll", "c:\inetpub\wwwroot\peachwebserver\bin\sqlcese35.dll")
                FileCopy(sWinFolder & "System.Data.SqlServerCe.dll", "c:\inetpub\wwwroot\peachwebserver\bin\System.Data.SqlServerCe.dll")
                FileCopy(sWinFolder & "M4USMS.dll", "c:\inetpub\wwwroot\peachwebserver\bin\M4USMS.dll")
            End If
        End If


        ' The batch file path is quoted on the Shell command line, because the space in the full
        ' folder name would split the argument.
        If cmbPeachServerDrive.Items.Count > 0 Then
            ' The trust step is skipped when the chosen server is this computer, compared
            ' case-insensitively after trimming.
            If LCase(Trim(sDisplayDrive)) <> LCase(Trim(Environment.MachineName)) Then
                txtStatus.Text = "Setting Trust Level for " & Trim(sDisplayDrive) & " ..."
                Application.DoEvents()
                ' The batch file runs only for names made of letters, digits, dot, underscore or
                ' hyphen; other names skip it, but the status line still reports success.
                If System.Text.RegularExpressions.Regex.IsMatch(sDisplayDrive, "^[A-Za-z0-9._-]+$") Then
                    ' Shell starts the batch and returns its process id without waiting for it to
                    ' finish.
                    sTemp = Shell(Chr(34) & sWinFolder & "SetTrust.Bat" & Chr(34) & " " & sDisplayDrive)
                End If
                txtStatus.Text = "Trust Level for " & sDisplayDrive & " now set ..."
                Application.DoEvents()
            End If
        End If

        If chkPeachSoftwareTrust.Checked = True Then
            txtStatus.Text = "Setting Trust Level for VendorPortal.example ..."
            Application.DoEvents()
            sTemp = Shell(Chr(34) & sWinFolder & "SetTrust.Bat" & Chr(34) & " " & "http://www.vendorportal.example")
            txtStatus.Text = "Trust Level for VendorPortal.example  now set ..."
            Application.DoEvents()
        End If

        ' FileMode.Create truncates or creates the marker file, so it always holds just the date
        ' of the last run.
        fs = New System.IO.FileStream(sWinFolder & "NetSetup.velvatix", IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        W = New System.IO.StreamWriter(fs)
        W.WriteLine(Today.ToString("dd/MMM/yyyy"))
        W.Close()


        ' After the message is dismissed, End terminates the whole application at once.
        MsgBox("Peach Setup is completed ...")
        End
    End Sub

    ''' <summary>
    ''' Lists fixed or network drives that hold \pbsvb\velvatix.mdb. When exactly one is found, it is
    ''' preselected.
    ''' </summary>
    Private Sub getComputers()
        Dim strDrive As String
        Dim iSuccess As Integer
        Dim objFileSystem As New Scripting.FileSystemObject
        Dim s As String
        Dim oDrives As Scripting.Drives
        Dim oDrive As Scripting.Drive

        Dim sCurrentMC As Object

        sCurrentMC = LCase(Trim(Environment.MachineName))

        iSuccess = 0

        ' A drive qualifies if it is fixed or has a non-empty share name, and it holds the
        ' database file at \pbsvb\velvatix.mdb.
        For Each strDrive In IO.Directory.GetLogicalDrives
            oDrive = objFileSystem.GetDrive(strDrive.ToString)
            If LCase(oDrive.DriveType.ToString) = "fixed" Or oDrive.ShareName > "" Then
                If Dir(oDrive.DriveLetter & ":\pbsvb\velvatix.mdb") > "" Then
                    iSuccess = iSuccess + 1
                    If oDrive.ShareName > "" Then
                        cmbPeachServerDrive.Items.Add(oDrive.DriveLetter & ":" & "  " & oDrive.ShareName & ")")
                    Else
                        ' Local drives get a UNC-style path built from this machine's lowercase
                        ' name, so the OK handler can parse both kinds of entry the same way.
                        cmbPeachServerDrive.Items.Add(oDrive.DriveLetter & ":" & "  " & "\\" & sCurrentMC & "\" & oDrive.DriveLetter & ")")
                    End If
                End If
            End If
        Next strDrive
        ' One match is preselected, none only warns, and several require a choice.
        If iSuccess = 1 Then
            cmbPeachServerDrive.SelectedIndex = 0
        End If
        If iSuccess = 0 Then
            MsgBox("Peach Software was not detected on the drive or network, however you may still proceed to update...")
        End If
        If iSuccess > 1 Then
            MsgBox("Peach Software was detected on more than one drive. Please select the Peach Server drive first ...")
            cmbPeachServerDrive.Focus()
        End If
        ' OK is enabled in every case, including when nothing was found.
        btnOK.Enabled = True

    End Sub

    ''' <summary>
    ''' Activated fires each time the window regains focus, so this flag starts the timer only once.
    ''' </summary>
    Dim FormActivated As Boolean = False
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If FormActivated = False Then
            FormActivated = True

            ' The timer defers the drive scan until after the form has been shown, rather than
            ' running it during Load.
            Timer1.Enabled = True
            Timer1.Interval = 1000
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer is disabled first so the scan runs exactly once; the scan blocks the UI thread
        ' while it runs.
        Timer1.Enabled = False
        txtStatus.Text = "Detecting Peach Software..."
        getComputers()
        txtStatus.Text = ""
        btnOK.Focus()
    End Sub


End Class
