'cpy.exe の代わり（スタブ）：自動更新が実行する外部のコピー用プログラム。
'  cpy.exe コピー元フォルダー コピー先フォルダー
'  コピー元のファイルをすべてコピー先へ上書きコピーする。
Module Cpy
    Sub Main(ByVal qArg() As String)
        For Each qFil As String In System.IO.Directory.GetFiles(qArg(0))
            System.IO.File.Copy(qFil, System.IO.Path.Combine(qArg(1), System.IO.Path.GetFileName(qFil)), True)
        Next
    End Sub
End Module
