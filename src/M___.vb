Module M_汎用

    Public Sub get_UserAgent_auto()
        Dim has As String = get_html_by_webclient("http://useragent.example/useragent_firefox.txt", "UTF-8", UserAgent_auto, 0).Trim
        ' Only text containing both "Mozilla" and "Firefox" is accepted. An empty or unexpected
        ' reply leaves UserAgent_auto unchanged.
        If has.IndexOf("Mozilla") >= 0 And has.IndexOf("Firefox") >= 0 Then
            If has <> UserAgent_auto Then
                UserAgent_auto = has
                log1write("UserAgent_autoを更新しました。" & vbCrLf & "    " & UserAgent_auto)
                ' The standard agent follows the fetched one only while combo index 0 is selected.
                If Form4_ComboBoxUserAgent_index = 0 And UserAgent_default <> UserAgent_auto Then
                    UserAgent_default = UserAgent_auto
                    log1write("標準UserAgentを設定しました。" & vbCrLf & "    " & UserAgent_default)
                End If
            Else
                log1write("UserAgent_autoをチェックしました。更新はありませんでした")
            End If
        Else
            log1write("【エラー】UserAgent_autoの更新に失敗しました")
        End If

    End Sub

End Module
