Imports System.IO
Imports Microsoft.Win32

Public Class FontBackupTests

    Private Const sFontKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts"

    Public Sub New()
        File.Delete(sZip)
    End Sub

    Private Function MakeInstallFolder() As String
        Dim sFolder As String = NewFolder()
        WriteMeishiIni(sFolder, "", "BizCard", "127.0.0.1,1")
        Return sFolder
    End Function

    <Fact>
    Public Sub FontBackupCopiesBothRegistryListsOnlyWhenTicked()
        ' The machine's list names files in C:\Windows\Fonts, which Mono, mapping the backslashes
        ' but not the drive letter, finds below the working folder in C:/Windows/Fonts.
        Dim sWindowsFonts As String = Path.Combine(Environment.CurrentDirectory, "C:", "Windows", "Fonts")
        Directory.CreateDirectory(sWindowsFonts)
        File.WriteAllText(Path.Combine(sWindowsFonts, "bcpv3machine.ttf"), "machine")
        Dim sUserFont As String = Path.Combine(NewFolder(), "bcpv3user.ttf")
        File.WriteAllText(sUserFont, "user")
        Try
            Registry.LocalMachine.CreateSubKey(sFontKey).SetValue("Machine Font (TrueType)", "bcpv3machine.ttf")
            Registry.CurrentUser.CreateSubKey(sFontKey).SetValue("User Font (TrueType)", sUserFont)
            Dim sFolder As String = MakeInstallFolder()

            Assert.Equal({"終了"}, PressBackup(sFolder, False, True))
            Dim lstEntry As List(Of String) = ZipEntries()
            Assert.Contains("font/bcpv3machine.ttf", lstEntry)
            Assert.Contains("font/bcpv3user.ttf", lstEntry)

            Assert.Equal({"終了"}, PressBackup(sFolder, False, False))
            Assert.DoesNotContain(ZipEntries(), Function(sName) sName.StartsWith("font/"))
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(sFontKey, False)
            Registry.CurrentUser.DeleteSubKeyTree(sFontKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub GaijiBackupCopiesTheRegistryFilesWithTheEufCompanionAndListsThem()
        Dim sGaijiFolder As String = NewFolder()
        Dim sTte As String = Path.Combine(sGaijiFolder, "EUDC.TTE")
        Dim sOther As String = Path.Combine(sGaijiFolder, "外字.tte")
        File.WriteAllText(sTte, "tte")
        File.WriteAllText(Path.Combine(sGaijiFolder, "EUDC.EUF"), "euf")
        File.WriteAllText(sOther, "other")
        Try
            Using regKey As RegistryKey = Registry.CurrentUser.CreateSubKey("EUDC\932")
                regKey.SetValue("SystemDefaultEUDCFont", sTte)
                regKey.SetValue("ＭＳ 明朝", sOther)
            End Using

            Assert.Equal({"終了"}, PressBackup(MakeInstallFolder(), False, False))

            Dim lstEntry As List(Of String) = ZipEntries()
            Assert.Contains("gaiji/EUDC.TTE", lstEntry)
            Assert.Contains("gaiji/EUDC.EUF", lstEntry)
            Assert.Contains("gaiji/外字.tte", lstEntry)
            Using zip As Compression.ZipArchive = Compression.ZipFile.OpenRead(sZip)
                Using reader As New StreamReader(zip.GetEntry("gaiji/gaiji.txt").Open(), Text.Encoding.UTF8)
                    Assert.Equal("SystemDefaultEUDCFont" & vbTab & sTte & Environment.NewLine & "ＭＳ 明朝" & vbTab & sOther & Environment.NewLine, reader.ReadToEnd())
                End Using
            End Using
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("EUDC", False)
        End Try
    End Sub

End Class
