''' <summary>
''' A hidden updater form that lets only one copy run at a time by holding a named mutex from load
''' until the form closes. It takes six values that follow "&lt;stt&gt;" on the command line and
''' asks UpdaterUtils.b_WebUpx whether an update is needed. It records "nec" or "non" in the
''' registry, then polls the registry every 500 ms. On "upd" it downloads the listed files into a
''' temp folder, runs cpy.exe with the temp folder and the application folder as arguments, shows
''' the result, deletes the temp folder and restarts the application executable. On "end" it clears
''' the registry value and closes.
''' </summary>
Public Class MainForm

#Region "Help_CODE"
    'メンバ============================================================
    Private Const z2AppId As String = "upx1"
    ''' <summary>
    ''' Started from the application folder with two quoted arguments: the temp folder first, then
    ''' the application folder.
    ''' </summary>
    Private Const z2ExeCpy As String = "cpy.exe"
    '*** 以下はアプリケーション毎に修正
    Private Const z2FrmTtl As String = "自動更新"   'このフォームのTitle
    ''' <summary>
    ''' Seconds passed to a_Sleep; an update pauses up to four times.
    ''' </summary>
    Private Const z2TmeSpan As Integer = 3 '保険のTick間隔（秒）
    ''' <summary>
    ''' Filled through the b_WebUpx call at load, then read by bUpx_UpdDwl, which uses q2FilA(1) to
    ''' q2FilA(n2FilS) and never reads index 0.
    ''' </summary>
    Private n2FilS As Integer = 0
    Private q2FilA() As String

#End Region

#Region "Public_CODE"

    '公開メンバ==========================================================
    Public o1Cmd As CmdStr

    '構造体＝＝＝＝＝＝＝＝＝＝＝＝＝＝＝
    Public Structure CmdStr
        ''' <summary>
        ''' Filled in this order by bUpx_Cmd from the arguments after "&lt;stt&gt;".
        ''' </summary>
        Dim AppId As String  'aplication ID
        Dim Version As String  'Version
        Dim ExeName As String  '実行ファイル名
        Dim AppName As String
        ''' <summary>
        ''' Joined to file names by plain concatenation, so it must end with its own separator.
        ''' </summary>
        Dim SourcePath As String  'Webフォルダーのパス 
        Dim UpdateFileName As String  'Webフォルダーの中のアップデーター名(upx1)
    End Structure
#End Region

#Region "Ｓub"
    Public Shared Sub Main()
        Application.Run(MainForm)
    End Sub
#End Region

#Region "Form_Event"

    'フォームロードイベント
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim bRet As Boolean

        ' "stt" succeeds only when the mutex is free, so a second instance closes at once.
        If bUpx_AppOne("stt") Then
            UpdaterUtils.a_FrmHid(Me)

            If Not (bUpx_Cmd()) Then 'フォームロード時にコマンド確認
                Call aUpx_end()
            Else
                ' A True result means files must be fetched; the timer then waits for the registry
                ' value to become "upd" or "end".
                bRet = UpdaterUtils.b_WebUpx(o1Cmd.SourcePath + o1Cmd.UpdateFileName, o1Cmd.Version, n2FilS, q2FilA)
                If bRet Then
                    Call aUpx_Reg(2, "nec") '必要なファイルがあったので、Update実行
                    With TmrWai1
                        .Interval = 500
                        .Enabled = True
                    End With
                Else
                    Call aUpx_Reg(2, "non") '必要なファイルがなかったので、Update不要
                    ' Closing raises FormClosed, which releases the mutex.
                    Me.Close()
                End If
            End If
        Else
            Me.Close() '既に起動中なので終了
        End If
    End Sub

    'フォームクローズイベント（更新が終わるまでMutexを持ち続ける）
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' In the instance that never got the mutex, ReleaseMutex throws inside bUpx_AppOne and is
        ' swallowed there.
        UpdaterUtils.b0Dmy = bUpx_AppOne("end")
    End Sub

    '＠終了検知タイマー
    Private Sub TmrWai1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrWai1.Tick
        ' An empty string from a failed read, or any other value, leaves the timer running so it
        ' polls again.
        Dim qGet As String = ""
        Call aUpx_Reg(1, qGet)
        Select Case qGet
            Case "upd"   'アップなので
                ' The timer is stopped first so a later tick cannot start a second update while
                ' this one runs.
                TmrWai1.Enabled = False
                Call aUpx_Upd()
            Case "end"
                TmrWai1.Enabled = False
                Call aUpx_end()
            Case Else
        End Select
    End Sub

#End Region

#Region "Private_SUB"
    Private Sub aUpx_end()
        '終了用
        Call aUpx_Reg(4, "")
        Me.Close()
    End Sub
    ''' <summary>
    ''' nKnd 2 writes qRetGet, 4 clears the value, and any other number reads it back into qRetGet,
    ''' giving "" when the read fails.
    ''' </summary>
    Private Sub aUpx_Reg(ByVal nKnd As Integer, ByRef qRetGet As String)

        Dim qRetSrt As String = ""
        Dim qApl, qAut, qSor As String
        'レジストリ処理

        qApl = o1Cmd.AppId

        qAut = "zzz"
        qSor = "upx"
        Select Case nKnd
            Case 2 'open
                UpdaterUtils.b0Dmy = UpdaterUtils.b_Reg(2, qApl, qAut, qSor, qRetGet, 0, "")
            Case 4 'close
                UpdaterUtils.b0Dmy = UpdaterUtils.b_Reg(4, qApl, qAut, qSor, "", 0, "")
            Case Else '1 = Get
                If UpdaterUtils.b_Reg(1, qApl, qAut, qSor, qRetSrt, 0, "") Then
                    qRetGet = qRetSrt
                Else
                    qRetGet = ""
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and blocks through the sleeps and cpy.exe, using Refresh so each
    ''' status screen is drawn.
    ''' </summary>
    Private Sub aUpx_Upd()
        Dim bRet As Boolean = False
        Dim qCmd As String = ""
        Dim qFolTmp As String = ""

        Dim PS1 As System.Diagnostics.Process

        With LblUpx1
            .Text = "更新準備中です・・・" + vbCrLf + "しばらくお待ちください。"
            .Dock = DockStyle.Fill
        End With
        With Me
            .ForeColor = Color.LightYellow
            .BackColor = Color.DimGray
            .TopMost = True
            Call .Refresh()
        End With
        Call UpdaterUtils.a_FrmCtr(Me)
        Call UpdaterUtils.a_Sleep(z2TmeSpan)

        With LblUpx1
            .Text = o1Cmd.AppName + " 更新処理中です・・・" + vbCrLf + "しばらくお待ちください。"
            .Dock = DockStyle.Fill
        End With
        With Me
            .BackColor = Color.Brown
            Call .Refresh()
        End With

        ' The trailing separator lets bUpx_UpdDwl append file names directly, and qUpx_Arg doubles
        ' it when quoting.
        qFolTmp = UpdaterUtils.q_AppPth(True) + "temp" + System.IO.Path.DirectorySeparatorChar   '末尾は必ず区切り文字
        bRet = bUpx_UpdDwl(qFolTmp)
        If bRet Then
            Call UpdaterUtils.a_Sleep(z2TmeSpan)
            Try
                qCmd = qUpx_Arg(qFolTmp) + " " + qUpx_Arg(UpdaterUtils.q_AppPth(True))
                ' If cpy.exe is missing, Start throws and the catch reports the update as failed.
                PS1 = System.Diagnostics.Process.Start(UpdaterUtils.q_AppPth(True) + z2ExeCpy, qCmd)
                With PS1
                    .WaitForExit()                      '終了まで待機します
                    .Dispose()
                End With
            Catch ex As Exception
                bRet = False
            End Try
        End If
        Call UpdaterUtils.a_Sleep(z2TmeSpan)
        If bRet Then
            LblUpx1.Text = "更新を終了しました。 " + vbCrLf + o1Cmd.AppName + "を再起動します。"
            With Me
                .BackColor = Color.Black
                Call .Refresh()
            End With
        Else
            LblUpx1.Text = "更新途中でエラーがあり、更新できませんでした。 " + vbCrLf + o1Cmd.AppName + "を再起動します。"
            With Me '＠再起動エラー対策画面
                .BackColor = Color.DeepPink
                Call .Refresh()
            End With
        End If
        Call UpdaterUtils.a_Sleep(z2TmeSpan)
        ' The temp folder is deleted whether or not the copy succeeded.
        UpdaterUtils.b0Dmy = UpdaterUtils.b_Directory(4, qFolTmp, 0, "")
        Try
            ' The application is restarted even after a failure, and any start error is ignored.
            System.Diagnostics.Process.Start(UpdaterUtils.q_AppPth(True) + o1Cmd.ExeName)
        Catch ex As Exception
        End Try
        Call aUpx_end()
    End Sub

    ''' <summary>
    ''' The Static mutex is created on the first call and kept for later calls, so "end" releases
    ''' the object that "stt" acquired on the same UI thread.
    ''' </summary>
    Private Function bUpx_AppOne(ByVal qFlw As String) As Boolean
        Dim bRet As Boolean = False
        Try
            '名前付きMutexオブジェクトの作成
            Static mtx As New System.Threading.Mutex(False, z2AppId)

            Select Case qFlw
                Case "stt"
                    ' A zero timeout makes the check return at once instead of waiting for another
                    ' instance.
                    If mtx.WaitOne(0, False) = True Then
                        bRet = True
                    Else
                        '※System.Threading.Mutex.WaitOneと
                        '　System.Threading.Mutex.ReleaseMutexは同じスレッドで呼ばないと例外が発生します。
                    End If
                Case Else '"end"
                    ' Set before the release, so "end" returns True even when ReleaseMutex throws.
                    bRet = True
                    mtx.ReleaseMutex() 'Mutexの解放
            End Select
        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Arguments before "&lt;stt&gt;", including the program path, are skipped, and "&lt;end&gt;"
    ''' stops the scan. For example, "&lt;stt&gt; a b c d e f &lt;end&gt;" gives i = 6 and True. A
    ''' seventh value is counted but not stored, and fewer than six returns False.
    ''' </summary>
    Private Function bUpx_Cmd() As Boolean
        Dim bRet As Boolean = False
        Dim bBgn As Boolean = False
        Dim i As Integer
        Dim strCm() As String
        Dim strPartA As String
        '
        i = 0
        strCm = System.Environment.GetCommandLineArgs
        For Each strPartA In strCm
            Select Case strPartA
                Case "<stt>" :  bBgn = True
                Case "<end>" :  GoTo Loop1Exit
                Case Else
                    If bBgn Then
                        i = i + 1
                        Select Case i
                            Case 1 : o1Cmd.AppId = strPartA
                            Case 2 : o1Cmd.Version = strPartA
                            Case 3 : o1Cmd.ExeName = strPartA
                            Case 4 : o1Cmd.AppName = strPartA
                            Case 5 : o1Cmd.SourcePath = strPartA
                            Case 6 : o1Cmd.UpdateFileName = strPartA
                            Case Else
                        End Select
                    End If
            End Select

        Next
Loop1Exit:
        '必須（<stt>の後に6つ）
        bRet = (i >= 6)
        Return bRet
    End Function

    Private Function bUpx_UpdDwl(ByVal qFolTmp As String) As Boolean
        Dim q1WebfN, q1PcFd As String
        Dim i As Integer
        Dim bRet As Boolean = False

        ' The folder is deleted and then recreated so files from an earlier run are not reused.
        UpdaterUtils.b0Dmy = UpdaterUtils.b_Directory(4, qFolTmp, 0, "")
        If Not (UpdaterUtils.b_Directory(1, qFolTmp, 0, "")) Then
            Exit Function
        End If
        '必須ファイルのコピー。
        For i = 1 To n2FilS
            q1WebfN = o1Cmd.SourcePath + q2FilA(i)
            q1PcFd = qFolTmp + q2FilA(i)
            ' Rejects names such as "..\x" that would resolve outside the temp folder.
            If Not (bUpx_InFol(qFolTmp, q1PcFd)) Then
                GoTo ChkEnd
            End If
            If Not (UpdaterUtils.b_WebDwl(q1WebfN, q1PcFd, 0, "")) Then
                GoTo ChkEnd
            End If
        Next
        bRet = True
ChkEnd:
        Return bRet
    End Function

    Private Function qUpx_Arg(ByVal qArg As String) As String
        'コマンドライン引数として""で囲む（末尾の\が閉じの"を打ち消さないよう\\にする）
        If qArg.EndsWith("\") Then qArg = qArg + "\"
        Return """" + qArg + """"
    End Function

    Private Function bUpx_InFol(ByVal qFol As String, ByVal qPth As String) As Boolean
        'ファイルのパスがフォルダー内に収まるか確認
        Try
            ' The trailing separator stops a sibling folder such as C:\App\temp2\x from matching
            ' the prefix C:\App\temp. An invalid path throws and returns False.
            Dim qBase As String = System.IO.Path.GetFullPath(qFol)
            If Not qBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                qBase = qBase + System.IO.Path.DirectorySeparatorChar.ToString()
            End If
            Return System.IO.Path.GetFullPath(qPth).StartsWith(qBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

End Class
