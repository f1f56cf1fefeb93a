Imports System.IO

Public Class BackupTests

    Public Sub New()
        File.Delete(sZip)
    End Sub

    ''' <summary>An install folder with meishi.ini, NameCard.ini and the six data folders.</summary>
    Private Function MakeInstallFolder(sBasePath As String) As String
        Dim sFolder As String = NewFolder()
        WriteMeishiIni(sFolder, sBasePath, "BizCard", "127.0.0.1,1")
        File.WriteAllText(Path.Combine(sFolder, "NameCard.ini"), "[NameCard]")
        For Each sData As String In {"ftf", "ftf/sub", "image", "pattern", "rule", "systemdef", "userdef"}
            Dim sDataFolder As String = Path.Combine(sFolder, sData)
            Directory.CreateDirectory(sDataFolder)
            File.WriteAllText(Path.Combine(sDataFolder, "install.dat"), sData)
        Next
        File.WriteAllText(Path.Combine(sFolder, "rule", "名刺.txt"), "meishi")
        Return sFolder
    End Function

    <Fact>
    Public Sub BackupZipsTheDataFoldersAndIniFiles()
        Dim sFolder As String = MakeInstallFolder("")

        Assert.Equal({"終了"}, PressBackup(sFolder, False, False))

        Assert.Equal({"NameCard.ini", "ftf/install.dat", "ftf/sub/install.dat", "gaiji/gaiji.txt", "image/install.dat",
                      "meishi.ini", "pattern/install.dat", "rule/install.dat", "rule/名刺.txt", "systemdef/install.dat",
                      "userdef/install.dat"}, ZipEntries().Where(Function(sName) Not sName.EndsWith("/")).OrderBy(Function(sName) sName, StringComparer.Ordinal))
        Assert.False(Directory.Exists(sTempFolder))
    End Sub

    <Fact>
    Public Sub BackupTakesTheFoldersFromBasePathAndTheIniFilesFromTheInstallFolder()
        Dim sBase As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(sBase, "rule"))
        File.WriteAllText(Path.Combine(sBase, "rule", "base.dat"), "base")
        Dim sFolder As String = MakeInstallFolder(sBase)

        Assert.Equal({"終了"}, PressBackup(sFolder, False, False))

        Dim lstEntry As List(Of String) = ZipEntries()
        Assert.Contains("rule/base.dat", lstEntry)
        Assert.DoesNotContain("rule/install.dat", lstEntry)
        Assert.DoesNotContain("image/install.dat", lstEntry)
        Assert.Contains("meishi.ini", lstEntry)
        Assert.Contains("NameCard.ini", lstEntry)
    End Sub

    <Fact>
    Public Sub BackupStopsWithAnErrorOnAMissingFolderOrIniFileOrKey()
        Dim sNoIni As String = NewFolder()
        Dim sEmptyKey As String = NewFolder()
        WriteMeishiIni(sEmptyKey, "", "BizCard", "")

        For Each sFolder As String In {Path.Combine(sNoIni, "missing"), sNoIni, sEmptyKey}
            Assert.Equal({"エラー"}, PressBackup(sFolder, False, False))
            Assert.False(File.Exists(sZip), sFolder)
        Next
    End Sub

    <Fact>
    Public Sub ASecondBackupHoldsTheSecondRunsFiles()
        Dim sFolder As String = MakeInstallFolder("")
        Assert.Equal({"終了"}, PressBackup(sFolder, False, False))
        File.WriteAllText(Path.Combine(sFolder, "rule", "second.dat"), "second")

        Assert.Equal({"終了"}, PressBackup(sFolder, False, False))

        Assert.Contains("rule/second.dat", ZipEntries())
        Assert.False(Directory.Exists(sTempFolder))
    End Sub

    <Fact>
    Public Sub BackupShowsAnErrorWhenTheZipCannotBeMade()
        Dim sFolder As String = MakeInstallFolder("")
        ' A folder standing where the zip goes makes the zip's creation fail.
        Directory.CreateDirectory(sZip)
        Try
            Assert.Equal({"エラー"}, PressBackup(sFolder, False, False))
        Finally
            Directory.Delete(sZip)
        End Try
    End Sub

    <Fact>
    Public Sub AFolderCopyThatFailsInASubfolderReturnsFalse()
        Dim sFrom As String = NewFolder()
        Dim sTo As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(sFrom, "sub"))
        File.WriteAllText(Path.Combine(sFrom, "sub", "install.dat"), "sub")
        ' A file standing where the subfolder's copy goes makes its file's copy fail.
        File.WriteAllText(Path.Combine(sTo, "sub"), "")
        Dim bCopied As Boolean = True

        RunOnUi(Sub() bCopied = gf_Folder_Copy(sFrom, sTo, True), Sub(frmOpen) frmOpen.Close())

        Assert.False(bCopied)
    End Sub

End Class
