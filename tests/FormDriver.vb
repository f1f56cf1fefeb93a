Imports System.IO
Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' Runs the program's forms on a thread of their own, with a message loop as the program has, and
''' answers every window that opens above them (the folder dialog, a message box) as a user would.
''' </summary>
Friend Module FormDriver

    ''' <summary>
    ''' The program writes BCPV3Backup.zip and its temp folder BCPV3Backup beside itself, joined to
    ''' the base folder by plain concatenation. The test host's base folder has no trailing
    ''' separator under Mono, so both land in tests/bin/Debug, named net48BCPV3Backup….
    ''' </summary>
    Friend ReadOnly sZip As String = AppDomain.CurrentDomain.BaseDirectory & "BCPV3Backup.zip"
    Friend ReadOnly sTempFolder As String = AppDomain.CurrentDomain.BaseDirectory & "BCPV3Backup"

    Friend Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "bcpv3test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Writes meishi.ini into sFolder: BASEPATH in [EPSDIR], and the four CONNECT keys with the
    ''' database name and server given.
    ''' </summary>
    Friend Sub WriteMeishiIni(sFolder As String, sBasePath As String, sDatabase As String, sServer As String)
        File.WriteAllText(Path.Combine(sFolder, "meishi.ini"),
                          "[EPSDIR]" & vbCrLf & "BASEPATH=" & sBasePath & vbCrLf &
                          "[CONNECT]" & vbCrLf & "ODBCDB=" & sDatabase & vbCrLf & "ODBCUSER=bcuser" & vbCrLf &
                          "USERPASS=bcpass" & vbCrLf & "BCSRV=" & sServer & vbCrLf)
    End Sub

    ''' <summary>The entry names of the zip the program made, read as Shift_JIS.</summary>
    Friend Function ZipEntries() As List(Of String)
        Using zip As ZipArchive = ZipFile.Open(sZip, ZipArchiveMode.Read, Text.Encoding.GetEncoding("shift_jis"))
            Return zip.Entries.Select(Function(entry) entry.FullName).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Runs action on a new UI thread; each form that opens is handed to answer once, as it opens.
    ''' </summary>
    Friend Sub RunOnUi(action As Action, answer As Action(Of Form))
        Dim exError As Exception = Nothing
        Dim thUi As New Thread(
            Sub()
                Dim lstSeen As New HashSet(Of Form)
                Dim tmWatch As New System.Windows.Forms.Timer() With {.Interval = 100}
                AddHandler tmWatch.Tick,
                    Sub()
                        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().ToList()
                            If frmOpen.Visible AndAlso lstSeen.Add(frmOpen) Then answer(frmOpen)
                        Next
                    End Sub
                tmWatch.Start()
                Try
                    action()
                Catch ex As Exception
                    exError = ex
                End Try
                tmWatch.Stop()
            End Sub)
        thUi.Start()
        If Not thUi.Join(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("the UI thread did not finish")
        If exError IsNot Nothing Then Throw New InvalidOperationException(exError.Message, exError)
    End Sub

    ''' <summary>
    ''' Shows frmMain, sets the folder and the two boxes, presses バックアップ and closes each
    ''' message box. Returns the captions of the message boxes in the order they opened.
    ''' </summary>
    Friend Function PressBackup(sFolder As String, bDatabase As Boolean, bFont As Boolean) As List(Of String)
        Dim lstCaption As New List(Of String)
        RunOnUi(Sub()
                    Using frm As New frmMain()
                        frm.Show()
                        frm.txtFolder.Text = sFolder
                        frm.chkBackupDB.Checked = bDatabase
                        frm.chkBackupFont.Checked = bFont
                        frm.btnBackup.PerformClick()
                    End Using
                End Sub,
                Sub(frmOpen)
                    If TypeOf frmOpen Is frmMain Then Return
                    lstCaption.Add(frmOpen.Text)
                    frmOpen.Close()
                End Sub)
        Return lstCaption
    End Function

End Module
