Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Drives MainForm on the WebView2 stand-in as a user and a page would. https GETs for jaltaria.com
''' read a local file, so no test reaches the internet.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Private Const HomeUrl As String = "https://jaltaria.com/?source=windows-app"
    Private Shared ReadOnly Scratch As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Private Shared ReadOnly PageFile As String = IO.Path.Combine(Scratch, "page.html")
    Private Shared LastRequest As String

    Private ReadOnly Window As New MainForm()
    Private ReadOnly Toolbar As Panel = Window.Controls.OfType(Of Panel)().Single()
    Private ReadOnly Browser As WebView2 = Window.Controls.OfType(Of WebView2)().Single()
    Private ReadOnly Status As Label = Toolbar.Controls.OfType(Of Label)().Last()

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Scratch)
        Environment.SetEnvironmentVariable("PATH", Scratch & ":" & Environment.GetEnvironmentVariable("PATH"))
        Net.WebRequest.RegisterPrefix("https://jaltaria.com/", New LocalSite())
        Net.WebRequest.RegisterPrefix("https://app.jaltaria.com/", New LocalSite())
    End Sub

    Public Sub New()
        IO.File.WriteAllText(PageFile, "<title>หน้าร้าน</title><p>สินค้า</p>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
    End Sub

    <Fact>
    Public Sub StartShowsWindowAndToolbar()
        Assert.Equal("JaltaRia — โปรแกรมจัดการธุรกิจ", Window.Text)
        Assert.Equal(New Size(1440, 900), Window.Size)
        Assert.Equal(New Size(1024, 680), Window.MinimumSize)
        Assert.Equal({"▦  JaltaRia", "หน้าแรก", "โหลดใหม่", ""}, Toolbar.Controls.Cast(Of Control)().Select(Function(c) c.Text))
        Window.Width = 1200
        Assert.Equal(Toolbar.ClientSize.Width - 18, Status.Right)
    End Sub

    <Fact>
    Public Sub FirstShowSetsUpBrowserAndRequestsHomePage()
        Dim statuses As New List(Of String)
        AddHandler Status.TextChanged, Sub() statuses.Add(Status.Text)
        ShowAndLoad()
        Assert.Equal("กำลังเชื่อมต่อ...", statuses.First())
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Scratch, "JaltaRia", "WebView2")))
        With Browser.CoreWebView2.Settings
            Assert.Equal({True, False, False, True, False}, {.IsScriptEnabled, .IsWebMessageEnabled, .AreDevToolsEnabled, .AreDefaultScriptDialogsEnabled, .IsStatusBarEnabled})
            Assert.Matches("^Mozilla/.+ JaltaRiaWindows/1\.0$", .UserAgent)
        End With
        Assert.Equal(CoreWebView2PreferredColorScheme.Light, Browser.CoreWebView2.Profile.PreferredColorScheme)
        Assert.Equal(HomeUrl, LastRequest)
    End Sub

    <Fact>
    Public Sub MissingRuntimeShowsFailureAndHelp()
        Dim helpTitle As String = Nothing
        Using closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Window).ToList()
                                            helpTitle = box.Text
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            Environment.SetEnvironmentVariable("WEBVIEW2_BROWSER_EXECUTABLE_FOLDER", IO.Path.Combine(Scratch, "no-runtime"))
            Try
                Window.Show()
                WaitFor(Function() helpTitle IsNot Nothing)
            Finally
                Environment.SetEnvironmentVariable("WEBVIEW2_BROWSER_EXECUTABLE_FOLDER", Nothing)
            End Try
        End Using
        Assert.Equal("JaltaRia", helpTitle)
        Assert.Equal("เปิดโปรแกรมไม่สำเร็จ", Status.Text)
        ClickToolbarButton("โหลดใหม่")
    End Sub

    <Theory>
    <InlineData("https://jaltaria.com/shop", False, False)>
    <InlineData("https://app.jaltaria.com/orders", False, False)>
    <InlineData("https://notjaltaria.com/page", True, True)>
    <InlineData("http://example.com/page", True, True)>
    <InlineData("mailto:sales@jaltaria.com", True, False)>
    Public Sub NavigationStaysOnJaltaRiaOverHttps(url As String, cancelled As Boolean, toSystemBrowser As Boolean)
        ShowAndLoad()
        Dim opened = SystemBrowserFor(url)
        Dim starting As CoreWebView2NavigationStartingEventArgs = Nothing
        Dim completed = False
        AddHandler Browser.CoreWebView2.NavigationStarting, Sub(sender, e) starting = e
        AddHandler Browser.CoreWebView2.NavigationCompleted, Sub() completed = True
        Browser.CoreWebView2.Navigate(url)
        Assert.Equal(cancelled, starting.Cancel)
        WaitFor(Function() completed)
        Assert.Equal("เชื่อมต่อแล้ว", Status.Text)
        If Not cancelled Then WaitFor(Function() LastRequest = url)
        If toSystemBrowser Then WaitFor(Function() IO.File.Exists(opened))
    End Sub

    <Fact>
    Public Sub FailedLoadShowsOfflinePage()
        ShowAndLoad()
        IO.File.Delete(PageFile)
        Browser.CoreWebView2.Navigate("https://jaltaria.com/shop")
        WaitFor(Function() Browser.Text.Contains("ยังเชื่อมต่อเว็บไซต์ไม่ได้"))
        Assert.Equal("ไม่สามารถเชื่อมต่ออินเทอร์เน็ต", Status.Text)
        IO.File.WriteAllText(PageFile, "")
        ClickToolbarButton("โหลดใหม่")
        WaitFor(Function() LastRequest = HomeUrl AndAlso Status.Text = "เชื่อมต่อแล้ว")
    End Sub

    <Fact>
    Public Sub WindowTitleFollowsPageTitle()
        ShowAndLoad()
        Assert.Equal("หน้าร้าน — JaltaRia", Window.Text)
        IO.File.WriteAllText(PageFile, "<title> </title>")
        Browser.CoreWebView2.Navigate("https://jaltaria.com/shop")
        WaitFor(Function() Window.Text = "JaltaRia")
    End Sub

    <Fact>
    Public Sub NewWindowsAreHandledAndOpenInPlaceOrInSystemBrowser()
        ShowAndLoad()
        Assert.True(Browser.CoreWebView2.RequestNewWindow("https://app.jaltaria.com/report"))
        WaitFor(Function() LastRequest = "https://app.jaltaria.com/report")
        Dim opened = SystemBrowserFor("https://example.com/help")
        Assert.True(Browser.CoreWebView2.RequestNewWindow("https://example.com/help"))
        WaitFor(Function() IO.File.Exists(opened))
    End Sub

    <Fact>
    Public Sub ToolbarReloadsAndGoesHome()
        ShowAndLoad()
        Browser.CoreWebView2.Navigate("https://app.jaltaria.com/orders")
        WaitFor(Function() LastRequest = "https://app.jaltaria.com/orders")
        LastRequest = Nothing
        ClickToolbarButton("โหลดใหม่")
        WaitFor(Function() LastRequest = "https://app.jaltaria.com/orders")
        ClickToolbarButton("หน้าแรก")
        WaitFor(Function() LastRequest = HomeUrl)
    End Sub

    <Fact>
    Public Sub ClosingDisposesBrowser()
        ShowAndLoad()
        Dim disposedOnClose = False
        AddHandler Window.FormClosed, Sub() disposedOnClose = Browser.IsDisposed
        Window.Close()
        Assert.True(disposedOnClose)
    End Sub

    Private Sub ShowAndLoad()
        Window.Show()
        WaitFor(Function() Status.Text = "เชื่อมต่อแล้ว")
    End Sub

    Private Sub ClickToolbarButton(caption As String)
        Toolbar.Controls.OfType(Of Button)().Single(Function(b) b.Text = caption).PerformClick()
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = DateTime.Now.AddSeconds(10)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Mono's shell execute runs a program found on PATH under the URL's own name, so a script there
    ''' plays the system browser. Returns the file that the script makes when it is opened.
    ''' </summary>
    Private Shared Function SystemBrowserFor(url As String) As String
        Dim script = IO.Path.Combine(Scratch, url)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(script))
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch ""$0.opened""" & vbLf)
        Process.Start("chmod", $"+x ""{script}""").WaitForExit()
        Return script & ".opened"
    End Function

    ''' <summary>Serves PageFile for every GET, noting the address asked for.</summary>
    Private Class LocalSite
        Implements Net.IWebRequestCreate

        Public Function Create(uri As Uri) As Net.WebRequest Implements Net.IWebRequestCreate.Create
            LastRequest = uri.AbsoluteUri
            Return Net.WebRequest.Create(New Uri(PageFile))
        End Function
    End Class
End Class
