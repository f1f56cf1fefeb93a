' File and folder helpers for the backup form: create, copy, list and delete files and folders,
' pick a folder and write a text file. Most report failure by returning False instead of throwing,
' so a caller that ignores the result skips failed items silently. gf_Folder_Copy differs: it
' throws when its source is missing and shows a message box when a file fails.
' gf_Folder_AllFileDelete combines the listing, attribute and delete helpers to empty a folder
' while keeping the folder itself.
Imports System.Text

Module mdFile

    ''' <summary>
    ''' Returns True when the folder already exists or is created together with any missing parent
    ''' folders; any exception yields False.
    ''' </summary>
    Function gf_Folder_Create(ByVal sFolderName As String) As Boolean

        '=========================================================================='
        ' 機能：フォルダー作成
        '
        ' 関数名：gf_Folder_Create
        ' 引数: sFolderName : 作成するフォルダ
        ' 戻り値: True成功 Falseエラー
        '
        ' 機能説明： 
        '
        ' 備考：
        '**************************************************************************
        gf_Folder_Create = True

        Try
            '指定されたフォルダが存在しない時
            If System.IO.Directory.Exists(sFolderName) = False Then
                'フォルダを作成する
                System.IO.Directory.CreateDirectory(sFolderName)
            End If

        Catch ex As Exception
            gf_Folder_Create = False
        End Try

    End Function

    ''' <summary>
    ''' Copies the files first, overwriting targets, then recurses into subfolders when asked. A
    ''' missing source throws instead of returning False, and a failed file copy shows the exception
    ''' text and returns False at once, leaving the target partly copied.
    ''' </summary>
    Function gf_Folder_Copy(sFolderFrom As String, sFolderTo As String, bCopySubFolder As Boolean) As Boolean
        '=========================================================================='
        ' 機能：フォルダー配下をコピー
        '
        ' 関数名：gf_Folder_Copy()
        ' 引数:  sFolderFrom コピー元フォルダー
        '        sFolderTo   コピー先フォルダー
        '        bCopySubFolder True-サブフォルダーコピー ※サブフォルダーの有無は確認せず
        ' 戻り値: True/False
        '
        ' 機能説明： 
        '
        ' 備考：
        '**************************************************************************
        Dim dir As New System.IO.DirectoryInfo(sFolderFrom)

        gf_Folder_Copy = False

        If dir.Exists = False Then Throw New System.IO.DirectoryNotFoundException("Source directory does not exist or could not be found: " & sFolderFrom)

        Dim subdirs() As System.IO.DirectoryInfo = dir.GetDirectories()

        '' コピー先のフォルダーがまだ存在しないなら作る
        Call gf_Folder_Create(sFolderTo)

        ''コピー元にあるすべてのファイルを ''
        Dim files As System.IO.FileInfo() = dir.GetFiles()
        For Each file As System.IO.FileInfo In files
            Dim sFileTo As String = System.IO.Path.Combine(sFolderTo, file.Name) 'コピー先のパス
            Try
                file.CopyTo(sFileTo, True)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Exit Function
            End Try

        Next file

        If bCopySubFolder = True Then ''コピー元にあるすべてのサブフォルダーを ''
            Dim subdir As System.IO.DirectoryInfo
            For Each subdir In subdirs
                ' コピー
                Dim sSubFolderTo As String = System.IO.Path.Combine(sFolderTo, subdir.Name)
                ' The same flag is passed down, so the whole tree below the source is copied. A
                ' failure in a subfolder stops the copy and returns False, as a failed file does.
                If gf_Folder_Copy(subdir.FullName, sSubFolderTo, bCopySubFolder) = False Then Exit Function
            Next
        End If

        gf_Folder_Copy = True

    End Function

    ''' <summary>
    ''' Without bOverWrite an existing target makes File.Copy throw, so the result is False and the
    ''' target is left unchanged; a missing source also gives False.
    ''' </summary>
    Function gf_File_Copy(ByVal sPathFrom As String, ByVal sPathTo As String, Optional bOverWrite As Boolean = False) As Boolean

        '=========================================================================='
        ' 機能：ファイルコピー
        '
        ' 関数名：gf_File_Copy
        ' 引数: ByVal sPathFrom As String : コピー元ディレクトリ
        '       ByVal sPathTo As String : コピー先ディレクトリ
        '       ByVal bOverWrite As Boolean : 上書き
        ' 戻り値: True成功 Falseエラー
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************
        gf_File_Copy = True

        Try
            System.IO.File.Copy(sPathFrom, sPathTo, bOverWrite)

        Catch ex As Exception
            gf_File_Copy = False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the files directly in the folder, then empties and deletes each subfolder, leaving
    ''' the folder itself in place; a missing folder gives an empty file list and nothing to do.
    ''' </summary>
    Function gf_Folder_AllFileDelete(sFolderPath As String) As Boolean

        '=========================================================================='
        ' 機能：該当するフォルダー内の全てのファイルを検索し、ファイル削除を行う
        '
        ' 関数名：gf_Folder_AllFileDelete(sFolderPath As String) As Boolean
        ' 引数: 
        ' 戻値: OK:True/Ng:False
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************
        Dim df As New List(Of String)
        Dim sFile As String
        gf_Folder_AllFileDelete = False

        ' ".*" becomes the pattern "*.*", which matches every file; only the top level is listed
        ' here, and deeper files are reached through the recursion below.
        df = gf_File_GetFolderAllFile(sFolderPath, ".*")
        For Each sFile In df
            Call gf_File_Attrbutes_ChangeNormal(sFile)
            Call gf_File_Delete(sFile)
        Next

        If System.IO.Directory.Exists(sFolderPath) Then
            Dim objSubFolder As String
            ' AllDirectories lists nested folders too, so a folder removed together with its
            ' parent can still be visited later; that call finds no files, and its delete just
            ' returns False.
            Dim objFolderCol As String() = System.IO.Directory.GetDirectories(sFolderPath, "*", System.IO.SearchOption.AllDirectories)

            For Each objSubFolder In objFolderCol
                Call gf_Folder_AllFileDelete(objSubFolder)
                Call gf_Folder_Delete(objSubFolder)
            Next
        End If

        ' True is returned whatever the individual deletes report.
        gf_Folder_AllFileDelete = True

    End Function

    ''' <summary>
    ''' Only a read-only file is changed, and then all its attributes are replaced by Normal so that
    ''' File.Delete can remove it.
    ''' </summary>
    Private Sub gf_File_Attrbutes_ChangeNormal(sFilePath As String)

        '=========================================================================='
        ' 機能：ファイル属性をチェックし、読み取り専用が設定されている場合解除する
        '
        ' 関数名：gf_File_Attrbutes_ChangeNormal
        ' 引数: sFilePath：ファイルパス
        ' 戻り値: なし
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************

        Dim fi As System.IO.FileInfo
        fi = New System.IO.FileInfo(sFilePath)
        If (fi.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
            fi.Attributes = System.IO.FileAttributes.Normal
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty list when the folder is missing, otherwise the matches of every pattern,
    ''' sorted. The type gets a leading "*", e.g. ".txt" becomes "*.txt", and in a ';' list each
    ''' piece gets another "*" in front.
    ''' </summary>
    Function gf_File_GetFolderAllFile(ByVal sFolder As String, ByVal sFileType As String, Optional bGetFullPath As Boolean = True, Optional bSubFolderSearch As Boolean = False) As List(Of String)

        '=========================================================================='
        ' 機能：フォルダ内に存在している全てのファイルを取得する
        '
        ' 関数名：gf_File_GetFolderAllFile
        ' 引数:  sFolder : 
        '        sFileType : 対象ファイル
        '        bGetFullPath: True：フォルダー込みのファイル取得 False：ファイルのみ取得
        '        bSubFolderSearch True-サブフォルダー対象に含める False-トップディレクトリのみ
        ' 戻り値: 取得ファイル
        '
        ' 機能説明：
        '
        ' 備考：
        '**************************************************************************
        Dim sFolderFileNames As New List(Of String)
        Dim df As New List(Of String)
        Dim sFileNames As String()

        sFileType = "*" & sFileType        '先頭には条件は付加

        gf_File_GetFolderAllFile = sFolderFileNames
        If IO.Directory.Exists(sFolder) = False Then Exit Function

        Dim objDirectory As System.IO.DirectoryInfo
        objDirectory = New System.IO.DirectoryInfo(sFolder)

        '' 複数ファイル(;区切り) ''
        If sFileType.IndexOf(";") > 0 Then
            sFileNames = sFileType.Split(";"c)
            For iCnt As Integer = 0 To sFileNames.Count - 1
                df.Add("*" & sFileNames(iCnt))
            Next
        Else
            '' 単体ファイル ''
            df.Add(sFileType)
        End If

        Dim objFileInfo As System.IO.FileInfo()
        For iCnt = 0 To df.Count - 1

            objFileInfo = objDirectory.GetFiles(df(iCnt), If(bSubFolderSearch = True, System.IO.SearchOption.AllDirectories, System.IO.SearchOption.TopDirectoryOnly))
            For Each objSubFile In objFileInfo
                If bGetFullPath = True Then
                    ' Full paths are rebuilt as folder, backslash and name; a file matched by two
                    ' patterns is listed twice.
                    sFolderFileNames.Add(objSubFile.DirectoryName & "\" & objSubFile.Name)
                Else
                    sFolderFileNames.Add(objSubFile.Name)
                End If
            Next
        Next
        sFolderFileNames.Sort()

        Return sFolderFileNames

    End Function

    ''' <summary>
    ''' File.Delete does not throw for a missing file, so that case still returns True; a read-only
    ''' or locked file gives False.
    ''' </summary>
    Function gf_File_Delete(ByVal sFileName As String) As Boolean

        '=========================================================================='
        ' 機能：ファイル削除
        '
        ' 関数名：gf_File_Delete
        ' 引数: ByVal sFileName As String : 対象ファイル名
        ' 戻り値: True成功 Falseエラー
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************
        gf_File_Delete = True

        Try
            System.IO.File.Delete(sFileName)

        Catch ex As Exception
            gf_File_Delete = False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the folder with all its contents; a missing folder, a read-only file or a file in
    ''' use gives False instead of an exception.
    ''' </summary>
    Function gf_Folder_Delete(ByVal sFolderName As String) As Boolean

        '=========================================================================='
        ' 機能：指定されたフォルダーとすべての子フォルダー、ファイル削除
        '
        ' 関数名：gf_Folder_Delete
        ' 引数: sFolderName : 削除するフォルダ
        ' 戻り値: True成功 Falseエラー
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************
        gf_Folder_Delete = True

        Try
            Dim di As New System.IO.DirectoryInfo(sFolderName)
            di.Delete(True)

        Catch ex As Exception
            gf_Folder_Delete = False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the dialog is cancelled, which callers test for; an empty start path is
    ''' replaced by C:\Program Files\.
    ''' </summary>
    Public Function gf_Dialog_FolderSelect(ByVal sSelectedPath As String) As String

        '=========================================================================='
        ' 機能：フォルダーを選択するダイアログを表示し、選択したフォルダーの内容を返す
        '
        ' 関数名：gf_Dialog_FolderSelect
        ' 引数:  sSelectedPath : 開始フォルダー ""の場合 C:\Program Files\
        ' 戻り値: 選択フォルダー ""の場合 キャンセル
        '
        ' 機能説明： 
        '
        ' 備考： 
        '
        '**************************************************************************
        Dim frmDialog As New System.Windows.Forms.FolderBrowserDialog()

        gf_Dialog_FolderSelect = ""

        'フォルダーを選択するダイアログの説明を設定する
        frmDialog.Description = "フォルダを選択して下さい"

        'ルートフォルダーを設定する
        '指定しない場合、「マイコンピュータ」
        frmDialog.RootFolder = Environment.SpecialFolder.MyComputer

        '"新しいフォルダー"ボタンのある/なしを設定する
        frmDialog.ShowNewFolderButton = False

        'デフォルトのフォルダーを指定する
        '指定しない（空の文字列の場合）、「C:\Program Files\」
        If sSelectedPath = "" Then
            sSelectedPath = "C:\Program Files\"
        End If
        frmDialog.SelectedPath = sSelectedPath

        'ダイアログを表示する
        If frmDialog.ShowDialog() = DialogResult.OK Then

            gf_Dialog_FolderSelect = frmDialog.SelectedPath

        End If

        'オブジェクトを破棄する
        frmDialog.Dispose()

    End Function

    ''' <summary>
    ''' Writes one line per list item with Encoding.UTF8, which StreamWriter prefixes with a byte
    ''' order mark at the start of the file; with bAppend False any existing file is replaced. The
    ''' list is only read, and any exception, such as a missing folder, returns False.
    ''' </summary>
    Public Function gf_TextFile_Save(ByVal sFileName As String, ByRef lstWrite As List(Of String), ByVal bAppend As Boolean) As Boolean

        '=========================================================================='
        '機能：テキストファイルに書込みを行う
        '
        ' 関数名：gf_TextFile_Save
        ' 引数: sFileName:ファイル名
        '       lstWrite:書込みを行うテキストの格納されたList<String>
        ' 戻り値: bool OK:True/NG:False
        '
        ' 機能説明：
        '   テキストファイルをUTF8で保存する
        '
        ' 備考： 
        '
        '**************************************************************************
        Dim sSave As String
        Dim i As Integer
        gf_TextFile_Save = False
        '保存文書の処理

        Dim sEncording As Encoding = Encoding.UTF8

        Try
            '指定したファイル名の書き込み用オープン
            ' Using closes the file on a failed write as well.
            Using sw As New System.IO.StreamWriter(sFileName, bAppend, sEncording)

                '書き込みの実行
                For i = 0 To lstWrite.Count - 1
                    sSave = lstWrite(i)
                    sw.WriteLine(sSave)
                Next

                'ファイルのクローズ
                sw.Close()
            End Using

        Catch ex As Exception
            Exit Function
        End Try
        gf_TextFile_Save = True

    End Function


End Module
