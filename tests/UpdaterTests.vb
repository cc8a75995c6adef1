Imports Xunit

'自動更新のテスト：ビルドした AutoUpdater.exe を専用フォルダーに置き、アプリケーションと同じように起動して
'レジストリの値（AppId\zzz\upx）で応答する。Webフォルダーもテスト毎のローカルフォルダー（パスに空白を含む）。
Public Class UpdaterTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit creates a new instance per test, so each test gets its own folder; the space in "upx
    ''' test" makes quoting of the web path argument matter.
    ''' </summary>
    Private ReadOnly q2Dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "upx test", Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' A unique AppId keeps each test's registry channel apart from other tests and earlier runs.
    ''' </summary>
    Private ReadOnly q2AppId As String = "t" + Guid.NewGuid().ToString("N")
    Private q2Out As String = ""

#Region "Helper"
    Public Sub Dispose() Implements IDisposable.Dispose
        If System.IO.Directory.Exists(q2Dir) Then System.IO.Directory.Delete(q2Dir, True)
        ' DeleteSetting throws when the test never wrote the section, so that failure is ignored.
        Try
            DeleteSetting(q2AppId)
        Catch ex As Exception
        End Try
    End Sub

    Private Function q_App() As String
        Return System.IO.Path.Combine(q2Dir, "app")
    End Function

    Private Function q_Get() As String
        Return GetSetting(q2AppId, "zzz", "upx", "")
    End Function

    'アプリのフォルダーとWebフォルダー（更新リスト upx1 と a.txt, b.txt）を作り、AutoUpdater.exe を起動する
    Private Function o_Start(ByVal qVer As String, ByVal qList As String) As Process
        Dim qWeb As String = System.IO.Path.Combine(q2Dir, "web")
        System.IO.Directory.CreateDirectory(q_App())
        System.IO.Directory.CreateDirectory(qWeb)
        ' Copies the updater, both stubs and System.* assemblies from the test output into the app
        ' folder, so AutoUpdater runs there with HostApp.exe and cpy.exe beside it.
        For Each qFil As String In System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim qNam As String = System.IO.Path.GetFileName(qFil)
            If qNam.StartsWith("AutoUpdater.") Or qNam.StartsWith("cpy.") Or qNam.StartsWith("HostApp.") Or qNam.StartsWith("System.") Then
                System.IO.File.Copy(qFil, System.IO.Path.Combine(q_App(), qNam))
            End If
        Next
        System.IO.File.WriteAllText(System.IO.Path.Combine(qWeb, "upx1"), qList)
        System.IO.File.WriteAllText(System.IO.Path.Combine(qWeb, "a.txt"), "A")
        System.IO.File.WriteAllText(System.IO.Path.Combine(qWeb, "b.txt"), "B")
        ' x.txt sits in the parent of the web folder, so the list entry ..\x.txt reaches it from
        ' there.
        System.IO.File.WriteAllText(System.IO.Path.Combine(q2Dir, "x.txt"), "X")
        ' Same argument layout that HostApp passes; the web path is quoted because its folder name
        ' contains a space.
        Dim oInf As New ProcessStartInfo(System.IO.Path.Combine(q_App(), "AutoUpdater.exe"), String.Join(" ", "<stt>", q2AppId, qVer, "HostApp.exe", "Host", """" + qWeb + System.IO.Path.DirectorySeparatorChar + """", "upx1", "<end>"))
        ' Shell execution must be off to redirect output, which a_End reads.
        oInf.UseShellExecute = False
        oInf.RedirectStandardOutput = True
        Return Process.Start(oInf)
    End Function

    '値が qWant になるまで待つ（最大30秒）
    Private Sub a_Wait(ByVal qWant As String)
        For i As Integer = 1 To 300
            If q_Get() = qWant Then Exit For
            System.Threading.Thread.Sleep(100)
        Next
        Assert.Equal(qWant, q_Get())
    End Sub

    '終了まで待ち（最大60秒）、出力（再起動した HostApp の表示を含む）を取る
    Private Sub a_End(ByVal oPrc As Process)
        Dim bEnd As Boolean = oPrc.WaitForExit(60000)
        ' A hung updater is killed before the assertion fails, so it does not outlive the test;
        ' output is read only after exit.
        If Not bEnd Then oPrc.Kill()
        Assert.True(bEnd)
        q2Out = oPrc.StandardOutput.ReadToEnd()
    End Sub

    '更新を実行させる
    Private Sub a_Upd(ByVal qList As String)
        Dim oPrc As Process = o_Start("1.0", qList)
        a_Wait("nec")
        ' Answers "upd" as HostApp does after "nec"; version 1.0 differs from every list the tests
        ' pass here.
        SaveSetting(q2AppId, "zzz", "upx", "upd")
        a_End(oPrc)
        ' The updater must have removed its temp folder, restarted HostApp and cleared the value.
        Assert.False(System.IO.Directory.Exists(System.IO.Path.Combine(q_App(), "temp")))
        Assert.Contains("HostApp:", q2Out)
        Assert.Equal("", q_Get())
    End Sub
#End Region

#Region "MainForm"
    <Fact>
    Public Sub SameVersionAnswersNonAndEnds()
        ' With an equal version no answer is ever written, yet the updater must exit within the
        ' timeout.
        a_End(o_Start("1.1", "1.1" + vbCrLf + "a.txt"))
        Assert.Equal("non", q_Get())
    End Sub

    <Fact>
    Public Sub SecondInstanceClosesWhileFirstHoldsMutex()
        '先の自動更新（別スレッド）が Mutex を持っている間に起動したフォームは閉じる
        Dim oGot As New System.Threading.ManualResetEvent(False)
        Dim oEnd As New System.Threading.ManualResetEvent(False)
        ' Mutex must be taken and released on the same thread; oGot ensures it is held before the
        ' form is created, and oEnd keeps it held until the check.
        Dim oThr As New System.Threading.Thread(Sub()
                                                   Using oMtx As New System.Threading.Mutex(False, "upx1")
                                                       oMtx.WaitOne()
                                                       oGot.Set()
                                                       oEnd.WaitOne()
                                                       oMtx.ReleaseMutex()
                                                   End Using
                                               End Sub)
        oThr.Start()
        oGot.WaitOne()
        Using oFrm As New MainForm
            oFrm.Show()
            ' Show followed by a False Visible means the form closed itself.
            Assert.False(oFrm.Visible)
        End Using
        oEnd.Set()
        oThr.Join()
    End Sub

    <Fact>
    Public Sub OtherVersionAnswersNecThenEndClearsAndChangesNothing()
        Dim oPrc As Process = o_Start("1.0", "1.1" + vbCrLf + "a.txt")
        ' Snapshot taken at start, before any answer, to prove that "end" leaves the app folder as
        ' it was.
        Dim qBef() As String = System.IO.Directory.GetFileSystemEntries(q_App())
        a_Wait("nec")
        SaveSetting(q2AppId, "zzz", "upx", "end")
        a_End(oPrc)
        Assert.Equal("", q_Get())
        Assert.Equal(qBef, System.IO.Directory.GetFileSystemEntries(q_App()))
    End Sub

    <Fact>
    Public Sub UpdCopiesListedFilesRestartsAndClears()
        ' The blank line and trailing CRLF must be skipped, not treated as names.
        a_Upd("1.1" + vbCrLf + "a.txt" + vbCrLf + vbCrLf + "b.txt" + vbCrLf)
        Assert.Equal("A", System.IO.File.ReadAllText(System.IO.Path.Combine(q_App(), "a.txt")))
        Assert.Equal("B", System.IO.File.ReadAllText(System.IO.Path.Combine(q_App(), "b.txt")))
    End Sub

    <Theory>
    <InlineData("missing.txt")>
    <InlineData("..\x.txt")>
    Public Sub UpdWithBadEntryCopiesNothingButRestartsAndClears(ByVal qBad As String)
        ' A missing file, or ..\x.txt pointing outside the web folder, must abandon the whole
        ' copy: even the valid a.txt is absent, while a_Upd still checks restart and clearing.
        a_Upd("1.1" + vbCrLf + "a.txt" + vbCrLf + qBad)
        Assert.False(System.IO.File.Exists(System.IO.Path.Combine(q_App(), "a.txt")))
        Assert.False(System.IO.File.Exists(System.IO.Path.Combine(q_App(), "x.txt")))
    End Sub
#End Region

#Region "UpdaterUtils"
    <Fact>
    Public Sub WebUpxComparesVersionAndListsNamesFromOne()
        Dim nFilS As Integer
        Dim qFilA() As String = Nothing
        Dim qLst As String = System.IO.Path.Combine(q2Dir, "upx1")
        ' q2Dir does not exist yet, so reading fails.
        Assert.False(UpdaterUtils.b_WebUpx(qLst, "1.0", nFilS, qFilA)) '読めない
        System.IO.Directory.CreateDirectory(q2Dir)
        System.IO.File.WriteAllText(qLst, "1.1" + vbCrLf + "a.txt" + vbCrLf + vbCrLf + "b.txt" + vbCrLf)
        Assert.False(UpdaterUtils.b_WebUpx(qLst, "1.1", nFilS, qFilA)) '同じVersion
        Assert.True(UpdaterUtils.b_WebUpx(qLst, "1.0", nFilS, qFilA))
        Assert.Equal(2, nFilS)
        Assert.Equal("a.txt", qFilA(1))
        Assert.Equal("b.txt", qFilA(2))
    End Sub

    <Fact>
    Public Sub RegWritesReadsAndDeletes()
        Dim qVal As String = "nec"
        ' Literals passed ByRef go as temporary copies in VB, so the error details are discarded.
        Assert.True(UpdaterUtils.b_Reg(2, q2AppId, "zzz", "upx", qVal, 0, ""))
        qVal = ""
        Assert.True(UpdaterUtils.b_Reg(1, q2AppId, "zzz", "upx", qVal, 0, ""))
        Assert.Equal("nec", qVal)
        Assert.True(UpdaterUtils.b_Reg(4, q2AppId, "zzz", "upx", "", 0, ""))
        ' After the delete the value reads as "", hence False.
        Assert.False(UpdaterUtils.b_Reg(1, q2AppId, "zzz", "upx", qVal, 0, ""))
    End Sub
#End Region

End Class
