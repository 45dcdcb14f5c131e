' Manages netsh configuration snapshots stored as ".nsh" files in the current directory from a
' small Windows Forms window. Main allows only one running instance, and the form lists the
' snapshot files in ComboBox1. From there a user can apply a snapshot through netsh, save the
' current interface configuration, or delete snapshots. The form can also show ipconfig output or
' cycle the network adapter through the Refresh library. Init_Comb rebuilds the list from disk,
' and _Flg, set once at load, decides whether the refresh button may be enabled again.
Imports System.Threading
Imports Refresh
Imports System.IO

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナーで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を行って下さい。

    End Sub

    ''' <summary>
    ''' A named Mutex is visible to every process, so a second launch finds it already owned.
    ''' WaitOne(0, False) returns at once instead of waiting, and the second instance only shows a
    ''' warning and returns.
    ''' </summary>
    <STAThread()> Protected Shared Sub Main()
        'アプリケーション名をMutex名とする
        Dim mutex As New System.Threading.Mutex(False, System.Windows.Forms.Application.ProductName)

        If mutex.WaitOne(0, False) Then
            'Mutexのクローズを避ける
            GC.KeepAlive(mutex)
            'アプリケーションの実行
            System.Windows.Forms.Application.Run(New Form1())
        Else
            MsgBox("［二重起動］" & vbCrLf & "IPChanger-mini は、既に起動しています。", MsgBoxStyle.Exclamation, "IPChanger-mini --Caution!")
            Return
        End If

        'Mutex解放
        mutex.ReleaseMutex()
        mutex.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim fname As String = ComboBox1.Text
        Dim ret As Integer = 0    'NW_Change 戻り値
        Dim Err_Flg As Integer     'Error flg
        Err_Flg = 0
        TextBox7.Text = ""
        TextBox7.Visible = False
        Update()
        Cursor.Current = Cursors.WaitCursor
        Button2.Enabled = False
        Button3.Enabled = False
        Button5.Enabled = False
        Button1.Enabled = False
        ' If Button6 was already disabled on entry, Err_Flg remembers that, so the end of this
        ' handler does not re-enable it.
        If Button6.Enabled = False Then
            Err_Flg = 1
        Else
            Button6.Enabled = False
        End If
        ' Dir$ returns "" when no matching file exists, so this branch covers both no selection
        ' and a typed name with no file behind it.
        If Dir$(fname & ".nsh", 39) = "" Then
            ' Init_Comb sets this placeholder text, so it counts as no selection, the same as
            ' empty text.
            If fname = "" Or fname = "  --選択して下さい--" Then
                MsgBox("選択してください。", MsgBoxStyle.Critical, "IPChanger--Caution!")
                TextBox7.Visible = True
                TextBox7.Text = "選択されていません。"
            Else
                MsgBox("[" & fname & "]は存在しません。", MsgBoxStyle.Critical, "IPChanger--Caution!")
                ComboBox1.Text = ""
                TextBox7.Visible = True
                TextBox7.Text = "[" & fname & "] は存在しません。"
            End If
        Else
            ' A nonzero return means log_msg has already shown the netsh error, so only success
            ' updates the status box.
            ret = NW_Change(fname)             'Change NW 関数
            If ret = 0 Then
                ComboBox1.Text = ""
                TextBox7.Visible = True
                TextBox7.Text = "[" & fname & "] を設定しました。"
            End If
        End If
        Button2.Enabled = True
        Button3.Enabled = True
        Button5.Enabled = True
        ' _Flg is 1 when Refresh.dll was missing at load, which keeps the refresh button disabled
        ' for the whole session.
        If _Flg = 0 Then Button1.Enabled = True
        If Button6.Enabled = False And Err_Flg = 0 Then Button6.Enabled = True
    End Sub

    ''' <summary>
    ''' Set only in Form1_Load: 0 means Refresh.dll was found in the current directory, 1 means it
    ''' was not.
    ''' </summary>
    Private _Flg As Integer     ' REFRESH.dll 存在フラグ
    ''' <summary>
    ''' Holds the viewer process opened by Button6_Click, so the next click can kill it before
    ''' opening a fresh one.
    ''' </summary>
    Private _hProcess As Process

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _Flg = 0
        _hProcess = Nothing
        Call Init_Comb() 'コンボの初期化

        ' REFRESH.dll 存在チェック
        If File.Exists("Refresh.dll") = False Then
            MsgBox("Refresh.dllがないため、更新機能は使えません。", MsgBoxStyle.Exclamation, "IPChanger-mini")
            Button1.Enabled = False
            _Flg = 1
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        TextBox7.Visible = True
        TextBox7.Text = "終了します。"
        Close()
    End Sub

#Region "関数設定"
    ''' <summary>
    ''' Runs the command interpreter named by ComSpec with "netsh -f" on the file, then reads
    ''' netsh's standard output. Empty output counts as success (0); otherwise log_msg decides
    ''' whether the output is an error.
    ''' </summary>
    Private Function NW_Change(ByVal fname As String) As Integer  '引数接続先設定名（fname.nsh）
        Dim psi As New ProcessStartInfo()
        Dim p As Process
        psi.FileName = Environment.GetEnvironmentVariable("ComSpec")
        psi.RedirectStandardInput = False
        psi.RedirectStandardOutput = True
        psi.UseShellExecute = False
        psi.CreateNoWindow = True
        psi.Arguments = "/c netsh -f """ & fname & ".nsh"""
        p = Process.Start(psi)
        ' All output is read before WaitForExit, so the child cannot block on a full output pipe
        ' while this thread waits for it to exit.
        Dim s As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        p.Close()
        If s = "" Then
            Return 0
        Else
            Return log_msg(s)
        End If
    End Function
    ''' <summary>
    ''' Strips line breaks that start the remaining text and collects the rest into strPart. For
    ''' "\r\nOk" (length 4), the leading CRLF is removed and nStart reaches 2, then the final piece
    ''' is Substring(0, 4 - 2) = "Ok".
    ''' </summary>
    Private Function log_msg(ByVal strMsg As String) As Integer
        Dim nRtn As Integer = 0
        Dim strPart As String = ""
        Dim nStart As Integer = 0
        Dim nAdd As Integer = 0
        nAdd = strMsg.Length
        Do Until strMsg = ""
            nRtn = strMsg.IndexOf(vbCrLf)
            If nRtn = -1 Then
                strPart &= strMsg.Substring(0, nAdd - nStart)
                Exit Do
            ElseIf nRtn = 0 Then
                strMsg = strMsg.Remove(0, 2)
                nStart += nRtn + 1
            ElseIf nRtn <> 0 Then
                strPart &= strMsg.Substring(0, nRtn + 1)
                strMsg = strMsg.Remove(0, (nRtn + 1))
            End If
            ' This runs after every branch, so a leading CRLF advances nStart by 2 in total,
            ' matching the two characters removed.
            nStart += nRtn + 1
        Loop
        ' Reads as (strPart = "") = False, meaning strPart is not empty. Output that mentions DHCP
        ' is treated as success and returns 0.
        If strPart = "" = False And strPart.IndexOf("DHCP") = -1 Then
            MsgBox(strPart, MsgBoxStyle.Critical, "IPChanger--Caution!")
            TextBox7.Visible = True
            TextBox7.Text = "*** Caution!! ***" & vbCrLf & strPart
            Return 1
        Else
            Return 0
        End If
    End Function
#End Region

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Button6 visibility marks which mode is showing: apply/refresh (Button1, Button6) or
        ' save/delete (Button4, Button7). Each click swaps the pair.
        If Button6.Visible = False Then
            Button4.Visible = False                       '保存　非表示
            Button7.Visible = False                       '削除　非表示
            Button1.Visible = True                        '更新　表示
            Button6.Visible = True                        '確認　表示
        Else
            Button1.Visible = False                       '更新　非表示
            Button6.Visible = False                       '確認　非表示
            Button4.Visible = True                        '保存　表示
            Button7.Visible = True                        '削除　表示
        End If
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        TextBox7.Text = ""
        TextBox7.Visible = False
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Cursor.Current = Cursors.WaitCursor
        ' Wait is True with timeout -1, so Shell blocks until ipconfig has finished writing
        ' ipconf.txt, and the file is complete before it is opened.
        Shell("cmd.exe /c ipconfig > ipconf.txt", AppWinStyle.MinimizedNoFocus, True, -1)
        If _hProcess Is Nothing = False Then
            Try
                ' Kill can throw, for example if the viewer was already closed, so the exception
                ' is ignored and the handle is still closed and disposed.
                _hProcess.Kill()
            Catch ex As Exception
            End Try
            _hProcess.Close()
            _hProcess.Dispose()
        End If
        ' Opens the text file with its associated program and keeps the returned process for the
        ' next click.
        _hProcess = Process.Start("ipconf.txt")
    End Sub

    Private Sub Init_Comb()   ' 選択リストの初期化

        Dim SelText As String
        ComboBox1.Items.Clear()
        ' Dir$ with a pattern starts the search, and Dir$() with no argument returns the next
        ' match, or "" when no matches are left.
        SelText = Dir$("*.nsh")
        Do Until SelText = ""
            ComboBox1.Items.Add(System.IO.Path.GetFileNameWithoutExtension(SelText))
            SelText = Dir$()
        Loop
        ' The placeholder is text only, not an item, and Button2_Click treats it as no selection.
        ComboBox1.Text = "  --選択して下さい--"

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Dim res As Boolean                          'Function Disable/Enable Result
        Dim refresh_ref As New modRefresh()
        Dim Err_Flg As Integer = 0   'Error Flg

        TextBox7.Text = ""
        TextBox7.Visible = False
        Update()
        Cursor.Current = Cursors.WaitCursor

        Button2.Enabled = False
        Button3.Enabled = False
        Button5.Enabled = False
        Button1.Enabled = False
        If Button6.Enabled = False Then
            Err_Flg = 1
        Else
            Button6.Enabled = False
        End If

        ' The device class GUID must be set on modRefresh before DisableNetAdapter and
        ' EnableNetAdapter are called.
        refresh_ref.GUID_DEVCLASS_NET = New Guid("4d36e972-e325-11ce-bfc1-08002be10318")
        ' Disable runs before enable. If either step fails, the buttons are enabled again and the
        ' error text stays.
        res = refresh_ref.DisableNetAdapter()
        If res = False Then
            MessageBox.Show("ネットワーク接続の無効化に失敗しました", "IPChanger -Refresh", MessageBoxButtons.OK)
            TextBox7.Visible = True
            TextBox7.Text = "*** Error!! ***" & vbCrLf & "ネットワーク接続の無効化に失敗しました"
            GoTo Button_Enable
        End If

        res = refresh_ref.EnableNetAdapter()
        If res = False Then
            MessageBox.Show("ネットワーク接続の有効化に失敗しました", "IPChanger -Refresh", MessageBoxButtons.OK)
            TextBox7.Visible = True
            TextBox7.Text = "*** Error!! ***" & vbCrLf & "ネットワーク接続の有効化に失敗しました" & vbCrLf & "手動にて有効化してください"
            GoTo Button_Enable
        End If
Button_Enable:
        Button2.Enabled = True
        Button3.Enabled = True
        Button5.Enabled = True
        Button1.Enabled = True
        If Button6.Enabled = False And Err_Flg = 0 Then Button6.Enabled = True
        ' res is False only on a failed step, so the "may take a few seconds" note appears only
        ' after both steps succeed.
        If res = False Then Exit Sub
        TextBox7.Visible = True
        TextBox7.Text = "接続有効化まで数秒かかることがあります。"

    End Sub

#Region "保存機能"
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Cursor.Current = Cursors.WaitCursor
        Dim SelText As String = ComboBox1.Text
        Dim ret As Integer = 0

        TextBox7.Visible = False
        TextBox7.Text = ""
        Update()
        ' Any nonzero code from Check_string_Comb counts as True here, and the handler returns
        ' before Init_Comb is reached.
        If Check_string_Comb(SelText) Then Exit Sub
        If Dir$(SelText & ".nsh", 39) = "" Then
            ' With Wait True, Shell returns 0 when the command finishes within the timeout (15000
            ' ms here). A nonzero return means it was still running, so the save is reported as
            ' failed.
            ret = Shell("cmd.exe /c netsh -c interface dump > """ & SelText & ".nsh""", AppWinStyle.MinimizedFocus, True, 15000)
            If ret Then
                ComboBox1.Text = ""
                TextBox7.Visible = True
                TextBox7.Text = "現在の設定を保存出来ませんでした。"
            Else
                ComboBox1.Items.Add(SelText)
                ComboBox1.Text = ""
                TextBox7.Visible = True
                TextBox7.Text = "現在の設定を [" & SelText & "] として保存しました。"
            End If
        Else
            If MessageBox.Show("[" & SelText & "] を上書きしますか？", "確認", MessageBoxButtons.YesNo, _
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                ' Same dump as a new save, but after the user confirms overwriting, with a 10000
                ' ms timeout.
                ret = Shell("cmd.exe /c netsh -c interface dump > """ & SelText & ".nsh""", AppWinStyle.MinimizedFocus, True, 10000)
                If ret Then
                    ComboBox1.Text = ""
                    TextBox7.Visible = True
                    TextBox7.Text = "現在の設定を保存出来ませんでした。"
                Else
                    ComboBox1.Text = ""
                    TextBox7.Visible = True
                    TextBox7.Text = "現在の設定を [" & SelText & "] として保存しました。"
                End If
            Else
                TextBox7.Visible = True
                TextBox7.Text = "現在の設定を保存しませんでした。"
            End If
        End If
        ' Rebuilds the list from the files on disk and resets the text to the placeholder,
        ' replacing the "" set by the branches above.
        Call Init_Comb() 'コンボの初期化
    End Sub
#End Region
#Region "入力チェック"
    ''' <summary>
    ''' Returns 0 for a usable name, 1 for empty text, and 2 when the name contains a character from
    ''' the list or a space. Callers treat any nonzero value as a rejection.
    ''' </summary>
    Private Function Check_string_Comb(ByVal nSelText As String) As Integer
        If nSelText = "" Then
            TextBox7.Visible = True
            TextBox7.Text = "名前を入力してください。"
            MsgBox("名前の入力をしてください。", MsgBoxStyle.Critical, "IPChanger--Error!")
            Return 1
        ElseIf nSelText.IndexOf("\") <> -1 Or nSelText.IndexOf("/") <> -1 Or nSelText.IndexOf(":") <> -1 Or nSelText.IndexOf(",") <> -1 _
               Or nSelText.IndexOf(";") <> -1 Or nSelText.IndexOf("*") <> -1 Or nSelText.IndexOf("?") <> -1 Or nSelText.IndexOf("|") <> -1 Or nSelText.IndexOf("<") <> -1 _
               Or nSelText.IndexOf(">") <> -1 Or nSelText.IndexOf(ControlChars.Quote) <> -1 Or nSelText.IndexOf(" ") <> -1 Then
            ComboBox1.Text = ""
            TextBox7.Visible = True
            TextBox7.Text = "\ / : , ; * ? "" < > |  は、使用出来ません。"
            MsgBox("次の文字は使用できません。" & vbCr & "\ / : , ; * ? "" < > |", MsgBoxStyle.Critical, "IPChanger--Error!")
            Return 2
        End If
        Return 0
    End Function
#End Region

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Dim SelText As String
        Dim tmpDelText As String
        SelText = ComboBox1.Text
        TextBox7.Visible = False
        TextBox7.Text = ""
        Update()
        ' An empty name never matches a file, so this branch also handles empty text, which means
        ' "delete every .nsh file".
        If Dir$(SelText & ".nsh", 39) = "" Then
            If SelText = "" Then
                If MessageBox.Show("全て削除しますか？", "確認", MessageBoxButtons.YesNo, _
                                   MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    ' Walks the same Dir$ enumeration as Init_Comb, deleting each match before
                    ' fetching the next name.
                    tmpDelText = Dir$("*.nsh")
                    Do Until tmpDelText = ""
                        System.IO.File.Delete(tmpDelText)
                        tmpDelText = Dir$()
                    Loop
                    ComboBox1.Items.Clear()
                    TextBox7.Visible = True
                    TextBox7.Text = "設定ファイルを全て削除しました。"
                Else
                    TextBox7.Visible = True
                    TextBox7.Text = "設定ファイルの削除はしませんでした。"
                End If
            Else
                TextBox7.Visible = True
                TextBox7.Text = " [" & SelText & "] は存在しません。"
            End If
        Else
            If MessageBox.Show("[" & SelText & "] を削除しますか？", "確認", MessageBoxButtons.YesNo, _
                               MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                ' The list entry is removed by its text, which matches the name added by Init_Comb
                ' (file name without ".nsh").
                System.IO.File.Delete(SelText & ".nsh")
                ComboBox1.Items.Remove(SelText)
                ComboBox1.Text = ""
                TextBox7.Visible = True
                TextBox7.Text = "[" & SelText & "] を削除しました。"
            Else
                TextBox7.Visible = True
                TextBox7.Text = "[" & SelText & "]の削除はしませんでした。"
            End If
        End If
    End Sub
End Class
