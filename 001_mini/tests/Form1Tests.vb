<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Clicks Form1's own buttons in a working folder of each test's own. Every dialog that a click
''' opens is answered with _answer, and its caption is kept in _captions.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Kept so Dispose can put the process back in the folder it started in, since the constructor
    ''' moves it into _dir.
    ''' </summary>
    Private ReadOnly _home As String = Environment.CurrentDirectory
    ''' <summary>
    ''' A fresh, randomly named folder under the temp path for each test instance; Dispose deletes
    ''' it with everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Dialog captions in the order AnswerDialog met them, so a test can check both which dialogs
    ''' opened and how many.
    ''' </summary>
    Private ReadOnly _captions As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer raises Tick through the message loop, which a modal dialog keeps
    ''' pumping, so ticks keep arriving while a click is blocked on a dialog.
    ''' </summary>
    Private ReadOnly _timer As New Windows.Forms.Timer With {.Interval = 50}
    ''' <summary>
    ''' Field initializers run before the constructor body, so the form is built before the working
    ''' folder changes; tests write their files before Open shows it.
    ''' </summary>
    Private ReadOnly _form As New Form1()
    ''' <summary>
    ''' OK until a test sets No or Yes before a click whose dialog asks a question.
    ''' </summary>
    Private _answer As DialogResult = DialogResult.OK

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
        ' Both variables point at files inside this test's folder, so netsh-state.json and
        ' devices.txt reflect only this test's clicks.
        Environment.SetEnvironmentVariable("NETSH_STATE", Path.Combine(_dir, "netsh-state.json"))
        Environment.SetEnvironmentVariable("SETUPAPI_DEVICES", Path.Combine(_dir, "devices.txt"))
        AddHandler _timer.Tick, AddressOf AnswerDialog
        _timer.Start()
    End Sub

    ''' <summary>
    ''' Answers at most one dialog per tick: the first open form that is not Form1. Setting
    ''' DialogResult on a modal form closes it and returns that value to the code that showed it.
    ''' With no dialog open, a tick does nothing.
    ''' </summary>
    Private Sub AnswerDialog(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms
            If Not TypeOf f Is Form1 Then
                _captions.Add(f.Text)
                f.DialogResult = _answer
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Shows the form in the working folder, with Refresh.dll beside it when asked.</summary>
    Private Sub Open(Optional withRefresh As Boolean = True)
        ' The working folder is already _dir here, so the copy lands beside the form's working
        ' files. File.Copy fails if Refresh.dll already exists, so Open is called once per test.
        If withRefresh Then File.Copy(GetType(Refresh.modRefresh).Assembly.Location, "Refresh.dll")
        _form.Show()
    End Sub

    ''' <summary>Writes NAME.nsh, a netsh script that sets the one interface to a static address.</summary>
    Private Shared Sub WriteProfile(name As String, addr As String, Optional extra As String = "")
        File.WriteAllText(name & ".nsh", "pushd interface ip" & vbCrLf & extra &
                          "set address name=""Local Area Connection"" source=static addr=" & addr & " mask=255.255.255.0" & vbCrLf &
                          "popd" & vbCrLf)
    End Sub

    ''' <summary>Types NAME into the list and clicks the button.</summary>
    Private Sub Click(button As Button, name As String)
        ' Setting Text rather than SelectedItem lets a test type names that are not in the list,
        ' such as "ghost" or "copy".
        _form.ComboBox1.Text = name
        button.PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first so no tick runs against a disposed form.
        _timer.Dispose()
        _form.Dispose()
        ' The process must leave _dir before the recursive delete removes it.
        Environment.CurrentDirectory = _home
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SecondStartWarnsAndEnds()
        ' The program's ProductName: that of mini, its entry assembly.
        Dim product As String = GetType(Form1).Assembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
        ' held tells the test thread the mutex is owned; release tells the holder to give it up.
        Dim held As New ManualResetEvent(False), release As New ManualResetEvent(False)
        ' A mutex belongs to the thread that took it, and the same thread could take it again.
        ' Holding it on another thread makes Main see it as taken, and lets the same thread
        ' release it.
        Dim holder As New Thread(Sub()
                                     Using m As New Mutex(True, product)
                                         held.Set()
                                         release.WaitOne()
                                         m.ReleaseMutex()
                                     End Using
                                 End Sub)
        holder.Start()
        held.WaitOne()
        Try
            ' Main is found by reflection as a non-public static method and run on the test
            ' thread, with the mutex already held.
            GetType(Form1).GetMethod("Main", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        Finally
            ' In Finally so the holder thread always ends, even if Main throws.
            release.Set()
            holder.Join()
        End Try
        Assert.Equal({"IPChanger-mini --Caution!"}, _captions)
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub ListsTheProfilesOfTheWorkingFolder()
        File.WriteAllText("home.nsh", "")
        File.WriteAllText("office.nsh", "")
        File.WriteAllText("notes.txt", "")
        Open()
        ' Only .nsh files are listed, shown without their extension; sorting makes the check
        ' independent of listing order.
        Assert.Equal({"home", "office"}, _form.ComboBox1.Items.Cast(Of String).OrderBy(Function(s) s))
        Assert.Equal("  --選択して下さい--", _form.ComboBox1.Text)
        Assert.Empty(_captions)
        Assert.True(_form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub WithoutRefreshDllWarnsAndDisablesRefresh()
        ' Without Refresh.dll one dialog appears and the refresh button stays disabled.
        Open(withRefresh:=False)
        Assert.Equal({"IPChanger-mini"}, _captions)
        Assert.False(_form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub ManageSwapsTheButtonsAndBack()
        Open()
        ' Button5 toggles between two button sets; a second click restores the first.
        _form.Button5.PerformClick()
        Assert.True(_form.Button4.Visible And _form.Button7.Visible)
        Assert.False(_form.Button1.Visible Or _form.Button6.Visible)
        _form.Button5.PerformClick()
        Assert.True(_form.Button1.Visible And _form.Button6.Visible)
        Assert.False(_form.Button4.Visible Or _form.Button7.Visible)
    End Sub

    <Fact>
    Public Sub QuitClosesTheWindow()
        Open()
        ' Closing a form shown with Show also disposes it.
        _form.Button3.PerformClick()
        Assert.True(_form.IsDisposed)
    End Sub
    <Fact>
    Public Sub SwitchAppliesTheProfile()
        WriteProfile("office", "10.1.2.3")
        WriteProfile("home", "10.1.2.4")
        Open()
        Click(_form.Button2, "office")
        Assert.Equal("[office] を設定しました。", _form.TextBox7.Text)
        Assert.Contains("10.1.2.3", File.ReadAllText("netsh-state.json"))
        Assert.True(_form.Button1.Enabled And _form.Button2.Enabled And _form.Button6.Enabled)
        ' Choosing another profile clears the message of the last switch.
        _form.ComboBox1.SelectedItem = "home"
        Assert.Equal("", _form.TextBox7.Text)
    End Sub

    <Fact>
    Public Sub SwitchRefusesNothingChosenAndAMissingProfile()
        Open()
        Click(_form.Button2, "  --選択して下さい--")
        Assert.Equal("選択されていません。", _form.TextBox7.Text)
        Click(_form.Button2, "ghost")
        Assert.Equal("[ghost] は存在しません。", _form.TextBox7.Text)
        ' Each of the two refusals raises one dialog, and neither reaches netsh, so no state file
        ' is written.
        Assert.Equal(2, _captions.Count)
        Assert.False(File.Exists("netsh-state.json"))
    End Sub

    <Fact>
    Public Sub SwitchShowsNetshErrorsButNotDhcpNotices()
        ' The extra line makes netsh fail on an unknown command; the dhcp profile has no pushd or
        ' popd and its output is not reported.
        WriteProfile("broken", "10.1.2.3", "set bogus value" & vbCrLf)
        File.WriteAllText("dhcp.nsh", "set address name=""Local Area Connection"" source=dhcp" & vbCrLf)
        Open()
        Click(_form.Button2, "broken")
        Assert.StartsWith("*** Caution!! ***" & vbCrLf & "The following command was not found: set bogus value.", _form.TextBox7.Text)
        Click(_form.Button2, "dhcp")
        Assert.Equal("[dhcp] を設定しました。", _form.TextBox7.Text)
    End Sub

    <Fact>
    Public Sub CheckWritesTheIpConfiguration()
        WriteProfile("office", "10.1.2.3")
        Open()
        Click(_form.Button2, "office")
        Try
            ' Only the Win32Exception from opening the result file is ignored; ipconf.txt must
            ' still be written.
            _form.Button6.PerformClick()
        Catch ex As ComponentModel.Win32Exception
            ' Mono 6.8 opens no document through the shell: the viewer is not asserted.
        End Try
        Assert.Contains("10.1.2.3", File.ReadAllText("ipconf.txt"))
    End Sub

    <Fact>
    Public Sub RefreshDisablesThenEnablesTheAdapter()
        File.WriteAllText("devices.txt", "{4d36e972-e325-11ce-bfc1-08002be10318} disabled Ethernet" & vbLf)
        Open()
        _form.Button1.PerformClick()
        Assert.Equal("接続有効化まで数秒かかることがあります。", _form.TextBox7.Text)
        ' The adapter line goes from disabled to enabled, and its other fields are kept.
        Assert.Equal("{4d36e972-e325-11ce-bfc1-08002be10318} enabled Ethernet" & vbLf, File.ReadAllText("devices.txt"))
        Assert.True(_form.Button1.Enabled And _form.Button2.Enabled And _form.Button6.Enabled)
    End Sub

    <Fact>
    Public Sub RefreshWithoutAnAdapterFailsAndEnablesTheButtonsAgain()
        ' The only device has a class different from the adapter in the test above, so disabling
        ' fails and the buttons must be enabled again.
        File.WriteAllText("devices.txt", "{4d36e96b-e325-11ce-bfc1-08002be10318} enabled Keyboard" & vbLf)
        Open()
        _form.Button1.PerformClick()
        Assert.Equal("*** Error!! ***" & vbCrLf & "ネットワーク接続の無効化に失敗しました", _form.TextBox7.Text)
        Assert.Equal({"IPChanger -Refresh"}, _captions)
        Assert.True(_form.Button1.Enabled And _form.Button2.Enabled And _form.Button3.Enabled And _form.Button6.Enabled)
    End Sub

    <Fact>
    Public Sub SaveKeepsTheCurrentSettingsAsAProfile()
        WriteProfile("office", "10.1.2.3")
        Open()
        Click(_form.Button2, "office")
        _form.Button5.PerformClick()
        ' Button4 in manage mode saves the settings now in force, here the address that the switch
        ' to office applied.
        Click(_form.Button4, "copy")
        Assert.Equal("現在の設定を [copy] として保存しました。", _form.TextBox7.Text)
        Assert.Contains("addr=10.1.2.3", File.ReadAllText("copy.nsh"))
        Assert.Contains("copy", _form.ComboBox1.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub SaveRefusesAnEmptyNameAndForbiddenCharacters()
        Open()
        _form.Button5.PerformClick()
        Click(_form.Button4, "")
        Assert.Equal("名前を入力してください。", _form.TextBox7.Text)
        Click(_form.Button4, "a;b")
        Assert.Equal("\ / : , ; * ? "" < > |  は、使用出来ません。", _form.TextBox7.Text)
        ' Neither refusal writes a file.
        Assert.Empty(Directory.GetFiles(".", "*.nsh"))
    End Sub

    <Fact>
    Public Sub SaveAsksBeforeOverwriting()
        WriteProfile("office", "10.1.2.3")
        Open()
        _form.Button5.PerformClick()
        ' No keeps the old file and its address.
        _answer = DialogResult.No
        Click(_form.Button4, "office")
        Assert.Equal("現在の設定を保存しませんでした。", _form.TextBox7.Text)
        Assert.Contains("addr=10.1.2.3", File.ReadAllText("office.nsh"))
        _answer = DialogResult.Yes
        Click(_form.Button4, "office")
        Assert.Equal("現在の設定を [office] として保存しました。", _form.TextBox7.Text)
        ' No profile was applied in this test, so the overwritten file holds source=dhcp instead
        ' of the old address.
        Assert.Contains("source=dhcp", File.ReadAllText("office.nsh"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAProfileOnlyAfterYes()
        WriteProfile("office", "10.1.2.3")
        Open()
        _form.Button5.PerformClick()
        _answer = DialogResult.No
        Click(_form.Button7, "office")
        Assert.Equal("[office]の削除はしませんでした。", _form.TextBox7.Text)
        Assert.True(File.Exists("office.nsh"))
        _answer = DialogResult.Yes
        Click(_form.Button7, "office")
        Assert.Equal("[office] を削除しました。", _form.TextBox7.Text)
        Assert.False(File.Exists("office.nsh"))
        ' Deleting the only profile also empties the list.
        Assert.Empty(_form.ComboBox1.Items)
        Click(_form.Button7, "office")
        ' A third delete finds no file; this message starts with a space.
        Assert.Equal(" [office] は存在しません。", _form.TextBox7.Text)
    End Sub

    <Fact>
    Public Sub DeleteWithNoNameRemovesEveryProfile()
        WriteProfile("home", "10.1.2.3")
        WriteProfile("office", "10.1.2.4")
        Open()
        _form.Button5.PerformClick()
        _answer = DialogResult.Yes
        ' An empty name with Yes removes every .nsh file and clears the list.
        Click(_form.Button7, "")
        Assert.Equal("設定ファイルを全て削除しました。", _form.TextBox7.Text)
        Assert.Empty(Directory.GetFiles(".", "*.nsh"))
        Assert.Empty(_form.ComboBox1.Items)
    End Sub
End Class
