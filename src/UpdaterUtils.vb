''' <summary>
''' Shared helpers for an auto-updater. They hide or centre a form, wait while still pumping window
''' messages, and build paths from the exe folder. They also create or delete folders, download
''' files and a version list with WebClient, and read, write or delete values in VB's
''' GetSetting/SaveSetting registry store. The Boolean helpers catch exceptions and return False
''' instead of throwing. b_Directory, b_WebDwl and b_Reg also fill the ByRef nErr/qErr pair, while
''' b_WebUpx gives no error details. b_WebUpx returns file names in a 1-based array counted by
''' nFilS.
''' </summary>
Public Module UpdaterUtils

#Region "Public_CODE"
    '公開メンバ==========================================================
    Public b0Dmy As Boolean '使わない戻り値の受け皿
#End Region

#Region "Form"
    'フォームを画面外に置いて見えなくする
    Public Sub a_FrmHid(ByVal oFrm As Form)
        ' StartPosition must be Manual or Windows Forms replaces this Location when the form is
        ' first shown; -32000 keeps the shown form far off any screen.
        oFrm.StartPosition = FormStartPosition.Manual
        oFrm.Location = New Point(-32000, -32000)
    End Sub

    'フォームを画面中央に表示する
    Public Sub a_FrmCtr(ByVal oFrm As Form)
        Dim oScr As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Integer division centres within the primary working area: a 1920x1040 area at 0,0 and a
        ' 400x300 form give (760, 370); a larger form gets a negative offset.
        oFrm.Location = New Point(oScr.Left + (oScr.Width - oFrm.Width) \ 2, oScr.Top + (oScr.Height - oFrm.Height) \ 2)
        Call oFrm.Refresh()
    End Sub

    '指定秒数待つ（その間も画面を描画する）
    Public Sub a_Sleep(ByVal nSec As Integer)
        Dim dEnd As DateTime = DateTime.Now.AddSeconds(nSec)
        Do While DateTime.Now < dEnd
            ' DoEvents keeps the form repainting during the wait; with nSec of 0 or less the loop
            ' body never runs.
            Application.DoEvents()
            System.Threading.Thread.Sleep(50)
        Loop
    End Sub
#End Region

#Region "File"
    'このexeのフォルダー（bSep=Trueなら末尾に区切り文字）
    Public Function q_AppPth(ByVal bSep As Boolean) As String
        Dim qPth As String = Application.StartupPath
        If bSep Then qPth = qPth + System.IO.Path.DirectorySeparatorChar
        Return qPth
    End Function

    'フォルダー処理 1=作成 4=中身ごと削除
    Public Function b_Directory(ByVal nKnd As Integer, ByVal qPth As String, ByRef nErr As Integer, ByRef qErr As String) As Boolean
        Try
            Select Case nKnd
                Case 1 : System.IO.Directory.CreateDirectory(qPth)
                Case 4 : System.IO.Directory.Delete(qPth, True)
            End Select
            Return True
        Catch ex As Exception
            nErr = Err.Number : qErr = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Web"
    'Webフォルダー（URLまたはフォルダー）のファイルをダウンロード
    Public Function b_WebDwl(ByVal qUrl As String, ByVal qPth As String, ByRef nErr As Integer, ByRef qErr As String) As Boolean
        Try
            Using oWeb As New System.Net.WebClient
                oWeb.DownloadFile(qUrl, qPth)
            End Using
            Return True
        Catch ex As Exception
            nErr = Err.Number : qErr = ex.Message
            Return False
        End Try
    End Function

    '更新リスト（1行目=サーバーのVersion、2行目以降=ファイル名）を読み、Versionが違えばTrue
    Public Function b_WebUpx(ByVal qUrl As String, ByVal qVer As String, ByRef nFilS As Integer, ByRef qFilA() As String) As Boolean
        Dim qLin() As String
        Try
            Using oWeb As New System.Net.WebClient
                ' Dropping CR lets CRLF and LF lists split alike; a trailing newline leaves an
                ' empty last element.
                qLin = oWeb.DownloadString(qUrl).Replace(vbCr, "").Split(CChar(vbLf))
            End Using
        Catch ex As Exception
            Return False
        End Try
        ' Plain string comparison, so any difference, even an older version, counts as an update.
        If qLin(0).Trim() = qVer Then Return False
        nFilS = 0
        ' Index 0 stays unused and blank lines are skipped: "1.1, a.txt, blank, b.txt" plus a
        ' trailing newline splits into five elements, giving six slots with qFilA(1)=a.txt,
        ' qFilA(2)=b.txt, nFilS=2.
        ReDim qFilA(qLin.Length)
        For i As Integer = 1 To qLin.Length - 1
            If qLin(i).Trim() <> "" Then
                nFilS = nFilS + 1
                qFilA(nFilS) = qLin(i).Trim()
            End If
        Next
        Return True
    End Function
#End Region

#Region "Registry"
    'アプリとの受け渡し値 1=読む（無ければFalse） 2=書く 4=消す
    Public Function b_Reg(ByVal nKnd As Integer, ByVal qApp As String, ByVal qSec As String, ByVal qKey As String, ByRef qVal As String, ByRef nErr As Integer, ByRef qErr As String) As Boolean
        Try
            Select Case nKnd
                Case 1
                    qVal = GetSetting(qApp, qSec, qKey, "")
                    ' A missing value and a stored empty string both read as "" and return False.
                    Return qVal <> ""
                Case 2 : SaveSetting(qApp, qSec, qKey, qVal)
                Case 4 : DeleteSetting(qApp, qSec, qKey)
            End Select
            Return True
        Catch ex As Exception
            nErr = Err.Number : qErr = ex.Message
            Return False
        End Try
    End Function
#End Region

End Module
