Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports VisualStudio.StandIn
Imports Visual.Micro.Visual.Studio.Arduino

''' <summary>
''' The add-in's windows as the user opens them from the host: the platform explorer with its
''' board manager and library manager, the options page and the licence dialog.
''' The options hold Debian's IDE folder, and a sketchbook and contributions folder of the test's own; the
''' indexes name archives on disk. Message boxes are answered as the user answers them.
''' </summary>
Public Class AddinWindowsHost
    Implements IDisposable

    Private Const OptionsKey As String = "Software\Visual Micro\Options"
    Friend ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "vm-win-" & Guid.NewGuid().ToString("N"))
    Friend ReadOnly _contributions As String
    Friend ReadOnly _sketchbook As String
    Friend ReadOnly _host As Host
    Private _dialogs As Timer
    ''' <summary>The captions of the message boxes shown, in order.</summary>
    Friend ReadOnly _messages As New List(Of String)
    ''' <summary>The user's answer to a message box, by its caption (OK when not named).</summary>
    Friend ReadOnly _answers As New Dictionary(Of String, DialogResult)
    ''' <summary>What the user does in a dialog window (not a message box) that opens.</summary>
    Friend _onDialog As Action(Of Form)

    Public Sub New()
        _contributions = Directory.CreateDirectory(Path.Combine(_root, "Arduino15")).FullName
        _sketchbook = Directory.CreateDirectory(Path.Combine(_root, "Arduino", "libraries")).Parent.FullName
        ' What the options page keeps once the user has set the IDE, sketchbook and contributions folders.
        Using key = Registry.CurrentUser.CreateSubKey(OptionsKey & "\Locations")
            key.SetValue("Arduino Application", "/usr/share/arduino")
            key.SetValue("Arduino Sketchbook", _sketchbook)
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(OptionsKey & "\Contributions")
            key.SetValue("Contributions Path", _contributions)
        End Using
        ' The first start's set-up dialog has been through.
        Using key = Registry.CurrentUser.CreateSubKey(OptionsKey & "\User Interface")
            key.SetValue("Has Run Once 3", "True")
        End Using
        Using key = Registry.CurrentUser.CreateSubKey(OptionsKey & "\General")
            key.SetValue("Application Name", "arduino16x")
        End Using
        ' The board index the user's contributions folder holds (as after a download), its archives on disk.
        File.WriteAllText(Path.Combine(_contributions, "package_index.json"),
            "{""packages"":[{""name"":""acme"",""maintainer"":""Acme"",""websiteURL"":""http://127.0.0.1/"",""platforms"":[" &
            PlatformEntry("Acme Boards", "acmeavr") & "],""tools"":[]}]}")
        ' No request leaves this machine: what the code fetches from the web meets a closed local port.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:9", True)
        NewProcessStatics()
        _host = New Host(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VisualMicroStudio.vsct"))
        _host.Load(GetType(Global.Visual.Micro.Studio.Visual_Micro_StudioPackage))
        _host.Shell.Invoke(Sub()
                               _dialogs = New Timer With {.Interval = 100}
                               AddHandler _dialogs.Tick, AddressOf AnswerDialogs
                               _dialogs.Start()
                           End Sub)
        ' The shell's status queries while idle (the toolbar drawing) start the engine.
        _host.Idle()
    End Sub

    ''' <summary>
    ''' A new engine for the next host, as in a new Visual Studio process: the package keeps its helper in a
    ''' static, and a host of another class's test leaves the core's shutdown flag set, or a toolchain reload pending,
    ''' or its port discovery shut down.
    ''' </summary>
    Friend Shared Sub NewProcessStatics()
        Helper.AddInApp = Nothing
        Helper.McuApiLoaded = False
        Global.Visual.Micro.TorneZaAPI.SketchBase.IsShuttingDown = False
        Global.Visual.Micro.TorneZaAPI.SketchBase.ToolChainReloadRequired = False
        Global.Visual.Micro.TorneZaAPI.SketchBase.MCUAppsSilentRescanRequired = False
        GetType(Global.Visual.Micro.TorneZaAPI.SketchBase).GetField("_discoveryManager", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        GetType(Global.Visual.Micro.Studio.Visual_Micro_StudioPackage).GetField("hp", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _host.Shell.Invoke(Sub() _dialogs.Dispose())
            _host.Close()
        Catch
        End Try
        Helper.AddInApp = Nothing
        Registry.CurrentUser.DeleteSubKeyTree(OptionsKey, False)
        Directory.Delete(_root, True)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal).ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                _messages.Add(f.Text)
                f.DialogResult = If(_answers.ContainsKey(f.Text), _answers(f.Text), DialogResult.OK)
            ElseIf _onDialog IsNot Nothing Then
                ' Run from the dialog's message loop, not inside this tick: Mono holds a timer's
                ' ticks while its handler runs, and the dialog's own message boxes need them.
                Dim act = _onDialog
                _onDialog = Nothing
                f.BeginInvoke(New Action(Sub()
                                             Try
                                                 act(f)
                                             Catch ex As Exception
                                                 _messages.Add(ex.ToString())
                                                 f.Close()
                                             End Try
                                         End Sub))
            End If
        Next
    End Sub

    Friend Shared Function FileSha256(file As String) As String
        Using sha = SHA256.Create(), s = IO.File.OpenRead(file)
            Return BitConverter.ToString(sha.ComputeHash(s)).Replace("-", "")
        End Using
    End Function

    ''' <summary>A zip with one folder holding the given files, as the index archives are made.</summary>
    Friend Function Archive(name As String, folder As String, ParamArray files As String()) As String
        Dim src = Directory.CreateDirectory(Path.Combine(_root, "src-" & name, folder)).FullName
        For i = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(src, files(i)), files(i + 1))
        Next
        Dim zip = Path.Combine(_root, name & ".zip")
        ZipFile.CreateFromDirectory(Path.GetDirectoryName(src), zip)
        Return zip
    End Function

    ''' <summary>A platform entry of the board index whose archive lies on disk.</summary>
    Private Function PlatformEntry(name As String, arch As String) As String
        Dim zip = Archive(arch, arch & "-1.0.2", "boards.txt", "rocket.name=" & name & " Rocket" & vbLf & "rocket.build.mcu=atmega328p" & vbLf, "platform.txt", "name=" & name & vbLf & "version=1.0.2" & vbLf)
        Return "{""name"":""" & name & """,""architecture"":""" & arch & """,""version"":""1.0.2"",""category"":""Contributed"",""url"":""" & New Uri(zip).AbsoluteUri &
            """,""archiveFileName"":""" & arch & ".zip"",""checksum"":""SHA-256:" & FileSha256(zip) & """,""size"":""" & New FileInfo(zip).Length &
            """,""boards"":[{""name"":""" & name & " Rocket""}],""toolsDependencies"":[]}"
    End Function

End Class

''' <summary>The windows' tests share one started host: the core keeps its first engine's folders in statics.</summary>
Public Class AddinWindowsTests
    Implements IClassFixture(Of AddinWindowsHost)

    Private ReadOnly _f As AddinWindowsHost
    Private ReadOnly _host As Host
    Private ReadOnly _contributions, _sketchbook As String
    Private ReadOnly _messages As List(Of String)
    Private ReadOnly _answers As Dictionary(Of String, DialogResult)

    Public Sub New(started As AddinWindowsHost)
        _f = started
        _host = started._host
        _contributions = started._contributions
        _sketchbook = started._sketchbook
        _messages = started._messages
        _answers = started._answers
        _messages.Clear()
        _answers.Clear()
    End Sub

    Private Function Archive(name As String, folder As String, ParamArray files As String()) As String
        Return _f.Archive(name, folder, files)
    End Function

    ''' <summary>Lets the windows work on the main thread (messages, queued work) until the condition holds.</summary>
    Private Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim ends = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            _host.Shell.Pump()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While Date.Now < ends
        Return False
    End Function

    Private Shared Function Find(Of T As Control)(c As Control) As IEnumerable(Of T)
        Dim found As New List(Of T)
        If TypeOf c Is T Then found.Add(CType(c, T))
        For Each child As Control In c.Controls
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    Private Shared Function Nodes(list As TreeNodeCollection) As IEnumerable(Of TreeNode)
        Return list.Cast(Of TreeNode)().SelectMany(Function(n) {n}.Concat(Nodes(n.Nodes)))
    End Function

    Private Shared Function Node(tree As TreeView, text As String) As TreeNode
        Return Nodes(tree.Nodes).FirstOrDefault(Function(n) n.Text.StartsWith(text))
    End Function

    ''' <summary>A click on the node's label, as the user gives it.</summary>
    Private Shared Sub Click(n As TreeNode)
        Dim p = n.Parent
        While p IsNot Nothing
            p.Expand()
            p = p.Parent
        End While
        n.EnsureVisible()
        Dim b = n.Bounds
        Dim args As New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, b.X + 2, b.Y + b.Height \ 2)
        GetType(TreeView).GetMethod("OnNodeMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(n.TreeView, {args})
    End Sub

    ''' <summary>Opens the explorer by its command and shows the named tab; returns the tab's list.</summary>
    Private Function ExplorerTab(tab As String, Optional ready As String = Nothing, Optional ByRef tabs As String() = Nothing) As TreeView
        Assert.Equal(0, _host.Exec("ToolsPlatformExplorer"))
        Dim tabNames As String() = Nothing
        Dim list = _host.Shell.Invoke(
            Function()
                Dim frame = _host.UiShell.Frames.Single(Function(f) TypeOf f.Tool Is MicroPlatformExplorer)
                Dim tabControl = Find(Of TabControl)(frame.Form).Single()
                tabNames = tabControl.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray()
                Dim index = Array.IndexOf(tabNames, tab)
                ' As on Windows, the page's panel has its window before the tab's Selected event builds it (Mono raises
                ' the event first): else a panel's background work can show its message box on a worker thread, where
                ' Mono's X11 driver deadlocks the main thread when the box closes.
                Dim panel = tabControl.TabPages(index).Controls(0).Handle
                tabControl.SelectedIndex = index
                Dim tree = Find(Of TreeView)(tabControl.SelectedTab).First()
                PumpUntil(Function() ready IsNot Nothing AndAlso Node(tree, ready) IsNot Nothing, If(ready Is Nothing, 2, 15))
                Return tree
            End Function)
        tabs = tabNames
        Return list
    End Function

    <Fact>
    Public Sub The_Explorer_Shows_The_Boards_Reference_And_Examples_Of_Debians_IDE()
        Dim tabs As String() = Nothing
        Dim installed = ExplorerTab("Installed", "Arduino UNO", tabs)

        Assert.Equal({"Installed", "Reference", "Examples", "Board Manager", "Library Manager"}, tabs)
        _host.Shell.Invoke(
            Sub()
                Assert.Equal("All Boards (38)", Node(installed, "All Boards").Text)
                Dim platform = Node(installed, "Arduino AVR Boards (Debian packaged)")
                Assert.Contains(Nodes(platform.Nodes), Function(n) n.Text = "Arduino UNO" AndAlso n.Tag.GetType().Name = "Board")
            End Sub)

        Dim reference = ExplorerTab("Reference", "Reference")
        _host.Shell.Invoke(Sub() Assert.Equal("/usr/share/arduino/reference", Node(reference, "Reference").ToolTipText))

        ' The IDE's own examples come from the web, which is out of reach: the user is told, that list stays empty.
        Dim examples = ExplorerTab("Examples")
        Assert.True(_host.Shell.Invoke(Function() PumpUntil(Function() _messages.Contains("Arduino Examples Update Failed"))))
        _host.Shell.Invoke(Sub() Assert.Equal(0, Node(examples, "IDE Examples").Nodes.Count))
    End Sub

    <Fact>
    Public Sub The_Board_Manager_Installs_A_Platform_Of_Its_Index_And_Removes_It()
        Dim hardware = Path.Combine(_contributions, "packages", "acme", "hardware")
        Dim boards = ExplorerTab("Board Manager", "Acme Boards")

        _answers("Remove platform. Are you sure?") = DialogResult.Yes
        _host.Shell.Invoke(Sub() Click(Node(boards, "Acme Boards")))
        Assert.True(File.Exists(Path.Combine(hardware, "acmeavr", "1.0.2", "boards.txt")))
        _host.Shell.Invoke(Sub() Assert.NotNull(Node(boards, "Installed Platforms (1)")))

        _host.Shell.Invoke(Sub() Click(Node(boards, "Installed Platforms").Nodes(0)))
        Assert.Equal({"Install Contoso boards", "Remove platform. Are you sure?"}, _messages)
        Assert.False(Directory.Exists(Path.Combine(hardware, "acmeavr", "1.0.2")), String.Join(",", _messages))
    End Sub

    <Fact>
    Public Sub The_Library_Manager_Installs_A_Library_Of_Its_Index_Into_The_Sketchbook_And_Removes_It()
        Dim zip = Archive("blinker", "Blinker-1.0.0", "library.properties", "name=Blinker" & vbLf & "version=1.0.0" & vbLf & "architectures=*" & vbLf, "Blinker.h", "void blinker();" & vbLf)
        File.WriteAllText(Path.Combine(_contributions, "library_index.json"),
            "{""libraries"":[{""name"":""Blinker"",""version"":""1.0.0"",""author"":""A"",""maintainer"":""M"",""sentence"":""s"",""paragraph"":""p"",""category"":""Other"",""architectures"":[""*""],""types"":[""Contributed""],""url"":""" &
            New Uri(zip).AbsoluteUri & """,""archiveFileName"":""blinker.zip"",""size"":" & New FileInfo(zip).Length & ",""checksum"":""SHA-256:" & AddinWindowsHost.FileSha256(zip) & """}]}")
        Dim libraries = ExplorerTab("Library Manager", "Blinker by A")
        Dim header = Path.Combine(_sketchbook, "libraries", "Blinker", "Blinker.h")
        _answers("Remove library. Are you sure?") = DialogResult.Yes

        _host.Shell.Invoke(Sub() Click(Node(libraries, "Blinker by A")))
        Assert.True(File.Exists(header))

        _host.Shell.Invoke(Sub() Click(Node(libraries, "Blinker by A")))
        Assert.False(File.Exists(header))
    End Sub

    <Fact>
    Public Sub An_Option_Changed_On_The_Options_Page_Is_Saved_On_OK_And_Not_On_Cancel()
        ' Tools > Options (the host's menu) shows the package's page in a grid; the user edits a value.
        Dim edit = Sub(button As String)
                       _f._onDialog = Sub(dialog)
                                          Dim grid = Find(Of PropertyGrid)(dialog).Single()
                                          CType(grid.SelectedObject, AddInToolsOptions).DebuggerAutoCreateTracePointMessage = "hit {i}"
                                          Find(Of Button)(dialog).Single(Function(b) b.Text = button).PerformClick()
                                      End Sub
                   End Sub

        edit("Cancel")
        _host.ShowOptions()
        Assert.Equal("", New AddInToolsOptions().DebuggerAutoCreateTracePointMessage)

        edit("OK")
        _host.ShowOptions()
        Assert.Equal("hit {i}", New AddInToolsOptions().DebuggerAutoCreateTracePointMessage)
    End Sub

    <Fact>
    Public Sub The_Licence_Dialog_Opens_And_Trial_And_Activation_Are_Refused_So_Gated_Commands_Stay_Off()
        Dim steps As New List(Of String)
        _f._onDialog = Sub(dialog)
                        Dim terms = Find(Of Global.Visual.Micro.Utils.LicenseUI.SoftwareTermsConditions)(dialog).Single()
                        Dim button = Function(text As String) Find(Of Button)(dialog).Single(Function(b) b.Text = text)
                        steps.Add(dialog.Text)
                        button("Start full trial").PerformClick() ' the conditions are not accepted yet
                        Find(Of CheckBox)(terms).Single().Checked = True
                        button("Start full trial").PerformClick()
                        terms.txtLicKey = "ABCD-1234"
                        button("Activate purchased Key").PerformClick()
                        steps.Add(If(dialog.Visible, "still open", "closed"))
                        button("Cancel").PerformClick()
                    End Sub

        Assert.True(_host.Available("ToolsBUYUpgrade"))
        Assert.Equal(0, _host.Exec("ToolsBUYUpgrade"))

        Assert.Equal({"Buy BoardWorks", "still open"}, steps)
        Assert.Equal({"BoardWorks"}, _messages)
        Assert.False(Helper.AddInApp.DebugToolEnabled)
        Assert.False(_host.Available("SketchCompile"))
        Assert.False(_host.Available("SketchCompileUpload"))
    End Sub

End Class
