' Reads value names and data from the Windows font registration key, either machine-wide or
' per-user, and from the current user's EUDC\932 key, returning each as a name-to-value dictionary
' filled in case-insensitive name order. Any exception is swallowed, so callers get whatever
' entries were added before the failure, often an empty dictionary.
Imports System
Imports Microsoft.Win32


Module mdFont
    Function gf_GetRegistryFontInfo(ByVal iType As Integer) As Dictionary(Of String, String)
        Dim oRetTable As New Dictionary(Of String, String)
        Dim SubKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts" 'レジストリキーへのパス
        Try
            Dim regKey As RegistryKey
            ' An iType other than 0 or 1 leaves regKey Nothing, so the next call throws and an
            ' empty dictionary is returned.
            If iType = 0 Then
                ' OpenSubKey returns Nothing when the key is absent, which also ends in the
                ' empty-result path.
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
            ElseIf iType = 1 Then
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey)
            End If

            Dim keys As String() = regKey.GetValueNames()
            Array.Sort(keys, StringComparer.OrdinalIgnoreCase)
            For Each name As String In keys
                If iType = 0 Then
                    oRetTable.Add(name, regKey.GetValue(name))
                ElseIf iType = 1 Then
                    oRetTable.Add(name, regKey.GetValue(name))
                End If
            Next
            ' On an exception, this Close is skipped.
            regKey.Close()
        Catch ex As Exception
        End Try

        Return oRetTable
    End Function
    Function gf_GetRegistryGaijiInfo() As Dictionary(Of String, String)
        Dim oRetTable As New Dictionary(Of String, String)
        Dim SubKey As String = "EUDC\932" 'レジストリキーへのパス
        Try
            Dim regKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey)

            Dim keys As String() = regKey.GetValueNames()
            Array.Sort(keys, StringComparer.OrdinalIgnoreCase)
            For Each name As String In keys
                oRetTable.Add(name, regKey.GetValue(name))
            Next
            regKey.Close()
        Catch ex As Exception
        End Try


        Return oRetTable
    End Function
End Module
