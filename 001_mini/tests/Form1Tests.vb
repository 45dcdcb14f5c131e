<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Clicks Form1's own buttons in a working folder of each test's own. Every dialog that a click
''' opens is answered with _answer, and its caption is kept in _captions.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly _home As String = Environment.CurrentDirectory
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _captions As New List(Of String)
    Private ReadOnly _timer As New Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly _form As New Form1()
    Private _answer As DialogResult = DialogResult.OK

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Environment.CurrentDirectory = _dir
        AddHandler _timer.Tick, AddressOf AnswerDialog
        _timer.Start()
    End Sub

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
        If withRefresh Then File.Copy(GetType(Refresh.modRefresh).Assembly.Location, "Refresh.dll")
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
        _form.Dispose()
        Environment.CurrentDirectory = _home
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub SecondStartWarnsAndEnds()
        ' The program's ProductName: that of mini, its entry assembly.
        Dim product As String = GetType(Form1).Assembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
        Dim held As New ManualResetEvent(False), release As New ManualResetEvent(False)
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
            GetType(Form1).GetMethod("Main", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing)
        Finally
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
        Assert.Equal({"home", "office"}, _form.ComboBox1.Items.Cast(Of String).OrderBy(Function(s) s))
        Assert.Equal("  --選択して下さい--", _form.ComboBox1.Text)
        Assert.Empty(_captions)
        Assert.True(_form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub WithoutRefreshDllWarnsAndDisablesRefresh()
        Open(withRefresh:=False)
        Assert.Equal({"IPChanger-mini"}, _captions)
        Assert.False(_form.Button1.Enabled)
    End Sub

    <Fact>
    Public Sub ManageSwapsTheButtonsAndBack()
        Open()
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
        _form.Button3.PerformClick()
        Assert.True(_form.IsDisposed)
    End Sub
End Class
