'HostApp：自動更新を使うアプリケーションの代わり（スタブ）。本物のアプリケーションではない。
'  HostApp.exe AppId Version ExeName AppName SourcePath UpdateFileName [upd|end]
'  横の AutoUpdater.exe を起動し、"nec"/"non" を待って表示、"nec" なら最後の引数（無ければ upd）を返し、終わるまで待つ。
'  引数なし（更新後の再起動）では起動したことを表示するだけ。
Module HostApp
    Private Const z2Sec As String = "zzz"
    Private Const z2Key As String = "upx"

    Sub Main(ByVal qArg() As String)
        Dim qGet As String = ""
        If qArg.Length < 6 Then
            Console.WriteLine("HostApp: 起動しました")
            Return
        End If
        Try
            DeleteSetting(qArg(0), z2Sec, z2Key)
        Catch ex As Exception
        End Try
        Dim oPrc As Process = Process.Start(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AutoUpdater.exe"), "<stt> " + String.Join(" ", qArg, 0, 6) + " <end>")
        For i As Integer = 1 To 60 '最大30秒待つ
            qGet = GetSetting(qArg(0), z2Sec, z2Key, "")
            If qGet = "nec" Or qGet = "non" Then Exit For
            System.Threading.Thread.Sleep(500)
        Next
        Console.WriteLine("HostApp: " + qGet)
        If qGet = "nec" Then SaveSetting(qArg(0), z2Sec, z2Key, If(qArg.Length > 6, qArg(6), "upd"))
        oPrc.WaitForExit(60000) '更新が終わるまで待つ（最大60秒）
    End Sub
End Module
