Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the program's forms on a thread of their own, with a message loop as the program has, and
''' answers every window that opens above them (the folder dialog, a message box) as a user would.
''' </summary>
Friend Module FormDriver

    ''' <summary>Where the program writes BCPV3Backup.zip and its temp folder: beside itself.</summary>
    Friend ReadOnly sProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory

    Sub New()
        ' Mono keeps the registry in files: the current user's under $HOME/.mono/registry and the
        ' machine's under MONO_REGISTRY_PATH. Both point into a temporary folder before the first
        ' registry access, so that the tests never touch the machine's own.
        Dim sHome As String = NewFolder()
        Environment.SetEnvironmentVariable("HOME", sHome)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sHome, "machine"))
    End Sub

    Friend Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "bcpv3test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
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
