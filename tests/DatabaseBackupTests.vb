Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>The database backup, against stubs/SqlServerStandIn started for each test.</summary>
Public Class DatabaseBackupTests
    Implements IDisposable

    Private ReadOnly sData As String = NewFolder()
    Private ReadOnly sServer As String
    Private ReadOnly prcServer As Process
    Private ReadOnly database As Byte() = {1, 2, 3, 0, 255}

    Public Sub New()
        File.Delete(sZip)
        File.WriteAllBytes(Path.Combine(sData, "BizCard.mdf"), database)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        prcServer = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" bcuser bcpass",
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe"), iPort, sData)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        prcServer.StandardOutput.ReadLine()
        sServer = "127.0.0.1," & iPort
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        prcServer.Kill()
        prcServer.WaitForExit()
    End Sub

    <Fact>
    Public Sub DatabaseBackupPutsTheBackupSetIntoTheZip()
        Dim sFolder As String = NewFolder()
        WriteMeishiIni(sFolder, "", "BizCard", sServer)

        Assert.Equal({"終了"}, PressBackup(sFolder, True, False))

        Using zip As Compression.ZipArchive = Compression.ZipFile.OpenRead(sZip)
            Using bak As New MemoryStream()
                zip.GetEntry("SQLServer.bak").Open().CopyTo(bak)
                Assert.Equal(Text.Encoding.UTF8.GetBytes("Full Backup of BizCard" & vbLf).Concat(database), bak.ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseBackupOfAnUnknownDatabaseStopsWithAnError()
        Dim sFolder As String = NewFolder()
        WriteMeishiIni(sFolder, "", "Other", sServer)

        Assert.Equal({"エラー", "エラー"}, PressBackup(sFolder, True, False))
        Assert.False(File.Exists(sZip))
    End Sub

End Class
