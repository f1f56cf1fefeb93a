' Builds a support backup of an installed application and packs it into BCPV3Backup.zip next to
' the executable. The Backup button runs BackUp. BackUp calls LoadV3IniFile first, because its
' outputs choose both the root of the data folders and the database connection. It then copies
' data folders, meishi.ini, NameCard.ini, an optional SQL Server backup, optional installed fonts
' and the EUDC character files into a temporary BCPV3Backup folder, zips that folder and deletes
' it. gf_Database_BackUp has the server write its .bak file and then copies that file into the
' same temporary folder.
Imports System.IO.Compression
Imports System.Text

Public Class frmMain

    ''' <summary>
    ''' Runs the whole backup; BackUp reports its outcome itself through message boxes, so the
    ''' handler needs no result.
    ''' </summary>
    Private Sub btnBackup_Click(sender As Object, e As EventArgs) Handles btnBackup.Click

        BackUp()

    End Sub

    Private Sub btnReference_Click(sender As Object, e As EventArgs) Handles btnReference.Click

        Dim sPath As String
        ' An empty start path makes the dialog open at C:\Program Files\; an empty result means
        ' the user cancelled, so the text box keeps its previous value.
        sPath = gf_Dialog_FolderSelect("")

        If sPath <> "" Then
            txtFolder.Text = sPath
        End If

    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: check the folder, read the ini settings, reset the temporary
    ''' folder, copy data, then zip and clean up. An early exit before zipping leaves the temporary
    ''' folder in place, and the next run empties it again before use.
    ''' </summary>
    Private Sub BackUp()

        '=========================================================================='
        ' 機能：バックアップ作成
        '
        ' 関数名：backup
        ' 引数:
        ' 戻値: なし
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************

        Dim sBizCardInstallPath As String

        Dim sBasePath As String = ""
        Dim sServer As String = ""
        Dim sDatabase As String = ""
        Dim sID As String = ""
        Dim sPass As String = ""

        Dim sBasePathLast As String
        Dim sBackup As String

        Dim sTargetFolder As String
        Dim str_Folder As String
        Dim str_File As String

        '' BizCardProV3のインストール場所 ''
        sBizCardInstallPath = txtFolder.Text
        ' The folder must be given and must exist before the ini file is looked up, since
        ' LoadV3IniFile only reports a plain False.
        If sBizCardInstallPath = "" Then
            MessageBox.Show("BizCardProV3インストールフォルダが指定されていません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        If System.IO.Directory.Exists(sBizCardInstallPath) = False Then
            MessageBox.Show("指定したフォルダが存在しません", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The trailing separator lets later lines append names directly, e.g. "C:\App" becomes
        ' "C:\App\", and the ini path becomes "C:\App\meishi.ini".
        sBizCardInstallPath = gf_Path_EndsWith(sBizCardInstallPath, "\")

        ' Fills the five ByRef settings. False means the ini file is missing or one of the
        ' database, user, password or server values is empty, and that is taken as a sign of a
        ' wrong folder.
        If LoadV3IniFile(sBizCardInstallPath, sBasePath, sServer, sDatabase, sID, sPass) = False Then
            MessageBox.Show("設定ファイルの読込に失敗しました" & vbCrLf & "指定したフォルダがBizCardProV3インストールフォルダではない可能性があります", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        '''' バックアップ作成用の一時フォルダ ''
        sBackup = System.AppDomain.CurrentDomain.BaseDirectory & "BCPV3Backup"
        ' An existing folder is emptied rather than recreated, so files from an earlier run do not
        ' end up in the new zip; the folder itself is kept.
        If System.IO.Directory.Exists(sBackup) Then
            gf_Folder_AllFileDelete(sBackup)
        Else
            If gf_Folder_Create(sBackup) = False Then
                MessageBox.Show("バックアップデータ作成用の一時フォルダの作成に失敗しました", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If
        sBackup = gf_Path_EndsWith(sBackup, "\")

        ' The wait cursor is reset on the failure paths handled below as well as at the end.
        Cursor = Cursors.WaitCursor

        ' Data folders are read from BASEPATH when the ini sets one, otherwise from the
        ' installation folder, e.g. BASEPATH "D:\Data" gives "D:\Data\ftf".
        If sBasePath <> "" Then
            '' ベースパスがある場合 ''
            sBasePath = gf_Path_EndsWith(sBasePath, "\")
            sBasePathLast = sBasePath
        Else
            sBasePathLast = sBizCardInstallPath
        End If

        '''' ベースパスにある実体データフォルダ 
        '''' ftFフォルダがあればバックアップ対象 ''
        str_Folder = "ftf"
        ' Each data folder is copied with its whole subtree only when it exists, so a missing
        ' folder is not an error and is simply absent from the zip.
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' 上記以外のimageフォルダがあればバックアップ対象 ''
        str_Folder = "image"
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' パターンファイル ''
        str_Folder = "pattern"
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' ruleフォルダがあればバックアップ対象 ''
        str_Folder = "rule"
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' systemdefフォルダがあればバックアップ対象 ''
        str_Folder = "systemdef"
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' userdefフォルダがあればバックアップ対象 ''
        str_Folder = "userdef"
        sTargetFolder = sBasePathLast & str_Folder
        If System.IO.Directory.Exists(sTargetFolder) Then
            Call gf_Folder_Copy(sTargetFolder, sBackup & str_Folder, True)
        End If

        ''' meishi.iniファイルがあればバックアップ対象 ''
        str_File = "meishi.ini"
        ' The two ini files are always taken from the installation folder, never from the base
        ' path.
        sTargetFolder = sBizCardInstallPath & str_File
        If System.IO.File.Exists(sTargetFolder) Then
            Call gf_File_Copy(sTargetFolder, sBackup & str_File, True)
        End If

        ''' NameCard.iniファイルがあればバックアップ対象 ''
        str_File = "NameCard.ini"
        sTargetFolder = sBizCardInstallPath & str_File
        If System.IO.File.Exists(sTargetFolder) Then
            Call gf_File_Copy(sTargetFolder, sBackup & str_File, True)
        End If

        '' データベースのバックアップ ''
        If chkBackupDB.Checked Then

            ' Only this failure aborts the backup; the boolean results of the data, font and EUDC
            ' copy helpers are not checked, so those steps continue regardless of them.
            If Me.gf_Database_BackUp(sBizCardInstallPath, sBackup, sServer, sID, sPass, sDatabase) = False Then
                Cursor = Cursors.Default
                MessageBox.Show("データベースのバックアップに失敗しました", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        '' フォントのバックアップ:[サードパーティフォント] ''
        If chkBackupFont.Checked Then

            str_Folder = "font"
            ' The font folder is created only when fonts are backed up, so it appears in the zip
            ' only then.
            If System.IO.Directory.Exists(sBackup & str_Folder) = False Then
                Call gf_Folder_Create(sBackup & str_Folder)
            End If

            Dim df_Type1 As New Dictionary(Of String, String)
            Dim df_Type2 As New Dictionary(Of String, String)
            df_Type1 = gf_GetRegistryFontInfo(0) '' "Windows NT\CurrentVersion\Fonts" から取得したフォントレジストリ
            df_Type2 = gf_GetRegistryFontInfo(1) '' 現在のユーザーの "Windows NT\CurrentVersion\Fonts" から取得したフォントレジストリ

            ' Values of the first dictionary are used as bare file names under the fixed Windows
            ' Fonts folder; copies do not overwrite, and a font missing there is skipped because
            ' gf_File_Copy just returns False.
            For Each FontName In df_Type1.Keys

                '' C:\WINDOWS\Fonts フォントファイル:[サードパーティフォント] ''
                str_File = df_Type1.Item(FontName)   '' フォントファイル名
                sTargetFolder = "C:\Windows\Fonts\" & str_File
                Call gf_File_Copy(sTargetFolder, sBackup & str_Folder & "\" & str_File)
            Next

            '' フォントのバックアップ:[ユーザー単位のフォント] ''
            For Each FontName In df_Type2.Keys

                sTargetFolder = df_Type2.Item(FontName)     '' フォントのフルパス
                ' Values of the second dictionary are used as full paths, so only the file name is
                ' kept for the target; a name already copied by the loop above is not overwritten
                ' and keeps the first copy.
                Call gf_File_Copy(sTargetFolder, sBackup & str_Folder & "\" & System.IO.Path.GetFileName(df_Type2.Item(FontName)))
            Next

        End If

        '' 外字のバックアップ ''
        '' A:フォントのバックアップ:[外字] ''
        str_Folder = "gaiji"
        ' The EUDC folder is created on every run, even with no registry entries, so gaiji.txt
        ' always has a folder to go to.
        If System.IO.Directory.Exists(sBackup & str_Folder) = False Then
            Call gf_Folder_Create(sBackup & str_Folder)
        End If

        Dim dfReg As New Dictionary(Of String, String)
        Dim lstFile As New List(Of String)
        dfReg = gf_GetRegistryGaijiInfo() '' "EUDC\932" から取得した外字レジストリ
        ' Each registry value is used as a full file path: the file is copied under its own name,
        ' and one line of key, tab and path is recorded for it.
        For Each FontID In dfReg.Keys

            '' C:\WINDOWS\Fonts\外字(XXX.tte,xxx.bcf)のコピー 
            sTargetFolder = dfReg.Item(FontID)
            Call gf_File_Copy(sTargetFolder, sBackup & str_Folder & "\" & System.IO.Path.GetFileName(dfReg.Item(FontID)))
            lstFile.Add(FontID & ControlChars.Tab & dfReg.Item(FontID))

            '' 外字定義ファイルのコピー(XXX.tteが入っていれば変換された外字定義ファイル(XXX.EUF)をコピー) ''
            If System.IO.Path.GetFileName(dfReg.Item(FontID)).ToLower = "eudc.tte" Then
                sTargetFolder = System.IO.Path.ChangeExtension(dfReg.Item(FontID), ".EUF")
                Call gf_File_Copy(sTargetFolder, sBackup & str_Folder & "\" & "EUDC.EUF")
            End If


        Next
        ' Written once after the loop as UTF-8, replacing any earlier file; an empty dictionary
        ' gives an empty list file.
        Call gf_TextFile_Save(sBackup & str_Folder & "\gaiji.txt", lstFile, False)


        '' 作成されたバックアップのzipファイル化 ''
        Const caZipFilename As String = "BCPV3Backup.zip"
        ' The zip is placed next to the executable, where the closing message tells the user to
        ' find it.
        Dim sZipFileName As String = System.AppDomain.CurrentDomain.BaseDirectory & caZipFilename
        Try
            ' CreateFromDirectory does not overwrite, so an earlier run's zip is deleted first.
            ' False keeps the temp folder name out of entry paths, so ftf, image and the other
            ' items sit at the zip root. Entry names are encoded as Shift_JIS rather than UTF-8.
            gf_File_Delete(sZipFileName)
            ZipFile.CreateFromDirectory(sBackup, sZipFileName, CompressionLevel.Optimal, False, System.Text.Encoding.GetEncoding("shift_jis"))
            '' 作成されたバックアップの一時フォルダの削除 ''
            gf_Folder_AllFileDelete(sBackup)
            ' gf_Folder_AllFileDelete clears read-only flags while deleting files, which the
            ' recursive folder delete alone does not do.
            gf_Folder_Delete(sBackup)
        Catch ex As Exception
            ' An exception while deleting the old zip, zipping or cleaning up shows its text and
            ' skips the completion message.
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Cursor = Cursors.Default

        MessageBox.Show("バックアップが完了しました" & vbCrLf &
                        "このプログラムと同じ階層にバックアップファイルが生成されていますので、" &
                        "そのファイルを送付して下さい" & vbCrLf &
                        "バックアップファイル [ " & caZipFilename & " ]", "終了", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Returns True once the BACKUP statement has run without an exception and the copy into the
    ''' temporary folder has been attempted; any exception shows its message and returns False.
    ''' </summary>
    Function gf_Database_BackUp(sBizCardInstallPath As String, sBackup As String, sServer As String, sID As String, sPassword As String, sDatabase As String) As Boolean

        '=========================================================================='
        ' 機能：SQLServerデータをBAKファイルに保存する
        '
        ' 関数名：gf_Database_BackUp
        ' 引数:
        ' 戻り値: True/False
        '
        ' 機能説明： データベースのバックアップ作成
        '
        ' 備考： 
        '
        '**************************************************************************
        gf_Database_BackUp = False
        ' Declared before Try so that the error path can close it.
        Dim cnt As New SqlClient.SqlConnection

        Try
            Dim str_file As String
            str_file = "SQLServer.bak"


            '' データベース接続設定を行う
            Dim csb As New SqlClient.SqlConnectionStringBuilder
            ' SQL Server authentication is used with the ini values; LoadV3IniFile only returns
            ' True when user and password are both non-empty.
            csb.DataSource = sServer
            csb.InitialCatalog = sDatabase
            csb.UserID = sID
            csb.Password = sPassword
            cnt.ConnectionString = csb.ConnectionString

            ' 接続を開く
            cnt.Open()

            '' BACKUPコマンド(フルバックアップ)
            Dim strSQL As String
            ' Database name and target path are passed as parameters, which BACKUP accepts as
            ' variables; WITH FORMAT overwrites an existing backup file instead of appending to
            ' it.
            strSQL = "BACKUP DATABASE @db TO DISK = @disk WITH FORMAT,NAME = @name;"

            'SQLコマンド
            Dim cmd As New SqlClient.SqlCommand(strSQL, cnt)
            cmd.Parameters.AddWithValue("@db", sDatabase)
            ' The path is resolved by the SQL Server instance, while the copy below reads it from
            ' this machine, so both must reach the same file, e.g. with the server running
            ' locally.
            cmd.Parameters.AddWithValue("@disk", sBizCardInstallPath & str_file)
            cmd.Parameters.AddWithValue("@name", "Full Backup of " & sDatabase)

            'データアダプタ
            Dim da As New SqlClient.SqlDataAdapter(cmd)

            'データセット
            Dim ds As New DataTable
            ' Fill serves only to execute the statement; BACKUP returns no rows, so the table
            ' stays empty.
            da.Fill(ds)

            ' オブジェクトを破棄、接続を閉じる
            da.Dispose()
            cmd.Dispose()
            cnt.Close()

            '' 作成されたBACKUPファイルをバックアップ先に移動 ''
            Call gf_File_Copy(sBizCardInstallPath & str_file, sBackup & str_file, True)
            gf_Database_BackUp = True

        Catch ex As Exception
            ' Close on a connection that never opened does not throw, so this works whichever step
            ' failed.
            cnt.Close()
            MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try


    End Function

End Class
