' Reads the storage and database settings from meishi.ini through the Win32
' GetPrivateProfileString call, and adds trailing separators to folder paths so callers can append
' names directly.
Option Strict On

Module mdCommon


    ''' <summary>
    ''' The ANSI entry point writes into the passed String buffer; the usable result is the text up
    ''' to the first null character.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" _
    Alias "GetPrivateProfileStringA" _
   (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) _
    As Integer

    ''' <summary>
    ''' Keys are read in order, and each later key only when the one before is non-empty, so True
    ''' means database, user, password and server are all set; BASEPATH may be empty. One 1024-space
    ''' buffer is reused: each call writes from its start and ends the value with a null, so IndexOf
    ''' finds the new value's end before any leftover text.
    ''' </summary>
    Function LoadV3IniFile(sBizCardInstallPath As String, ByRef sBasePath As String, ByRef sServer As String, ByRef sDatabase As String, ByRef sID As String, ByRef sPass As String) As Boolean

        Dim ReturnedString As String = New String(" "c, 1024)
        Dim ApplicationName As String
        Dim KeyName As String
        Dim sIniFile As String = sBizCardInstallPath & "meishi.ini"
        LoadV3IniFile = False

        If System.IO.File.Exists(sIniFile) = True Then

            '' BasePath(保存場所)  ''
            ApplicationName = "EPSDIR"
            KeyName = "BASEPATH"
            GetPrivateProfileString(ApplicationName, KeyName, "", ReturnedString, ReturnedString.Length, sIniFile)
            sBasePath = ReturnedString.Substring(0, ReturnedString.IndexOf(vbNullChar))

            ApplicationName = "CONNECT"

            '' データーベース名 ''
            KeyName = "ODBCDB"
            GetPrivateProfileString(ApplicationName, KeyName, "", ReturnedString, ReturnedString.Length, sIniFile)
            sDatabase = ReturnedString.Substring(0, ReturnedString.IndexOf(vbNullChar))
            If sDatabase <> "" Then
                '' データーベース ID ''
                KeyName = "ODBCUSER"
                GetPrivateProfileString(ApplicationName, KeyName, "", ReturnedString, ReturnedString.Length, sIniFile)
                sID = ReturnedString.Substring(0, ReturnedString.IndexOf(vbNullChar))
                If sID <> "" Then
                    '' データーベース パスワード ''
                    KeyName = "USERPASS"
                    GetPrivateProfileString(ApplicationName, KeyName, "", ReturnedString, ReturnedString.Length, sIniFile)
                    sPass = ReturnedString.Substring(0, ReturnedString.IndexOf(vbNullChar))
                    If sPass <> "" Then
                        '' データーベース サーバー ''
                        KeyName = "BCSRV"
                        GetPrivateProfileString(ApplicationName, KeyName, "", ReturnedString, ReturnedString.Length, sIniFile)
                        sServer = ReturnedString.Substring(0, ReturnedString.IndexOf(vbNullChar))
                        If sServer <> "" Then
                            LoadV3IniFile = True
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' An empty string is returned unchanged rather than becoming just the separator; e.g. "C:\App"
    ''' gives "C:\App\", while "C:\App\" stays as it is.
    ''' </summary>
    Public Function gf_Path_EndsWith(ByVal sStr As String, ByVal sEndsWith As String) As String

        '=========================================================================='
        ' 機能：文字列の末尾に指定文字列を付加する
        '
        ' 関数名：gf_Path_EndsWith
        ' 引数: sStr : 検査文字列
        '       sEndsWith : 末尾文字列
        ' 戻り値: 末尾文字列で終わる文字列
        '
        ' 機能説明： 検査文字列が末尾文字列で終わっていない場合、検査文字列の最後に付加する
        '           
        ' 備考： 
        '
        '**************************************************************************
        If sStr <> "" AndAlso sStr.EndsWith(sEndsWith) = False Then sStr = sStr & sEndsWith
        Return sStr

    End Function

End Module
