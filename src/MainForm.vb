' Hosts a web app inside a WinForms window with a WebView2 control and a small toolbar. The
' constructor lays out the window, and the Shown handler creates the WebView2 environment, applies
' settings, wires the navigation events and loads the home address. Each navigation passes through
' OnNavigationStarting, which keeps https pages on the site's own hosts and hands the rest to the
' default browser. Failed loads swap in an in-memory offline page, and the OfflinePageShown flag,
' shared by both navigation handlers and the reload button, tracks whether that page is up.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Hosts the site in WebView2. Navigation stays on jaltaria.com and its subdomains over https, and
''' other http or https links go to the system browser.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Loaded at startup, by the home button, and by the reload button while the offline page is
    ''' shown.
    ''' </summary>
    Private Const HomeUrl As String = "https://jaltaria.com/?source=windows-app"
    Private ReadOnly Browser As New WebView2()
    Private ReadOnly StatusText As New Label()
    Private ReadOnly FontCollection As New Drawing.Text.PrivateFontCollection()
    ''' <summary>
    ''' Set by LoadAppFont before anything reads it; the toolbar builders take its FontFamily, so it
    ''' must not be Nothing when BuildToolbar runs.
    ''' </summary>
    Private AppFont As Drawing.Font
    ''' <summary>
    ''' True from the start of a data: navigation until the next non-data navigation starts; while
    ''' set, completion events are ignored and reload goes home instead.
    ''' </summary>
    Private OfflinePageShown As Boolean

    Public Sub New()
        ' Must run first, because Font and BuildToolbar both read AppFont.
        LoadAppFont()
        Text = "JaltaRia — โปรแกรมจัดการธุรกิจ"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Drawing.Size(1024, 680)
        Size = New Drawing.Size(1440, 900)
        BackColor = Drawing.Color.FromArgb(245, 247, 251)
        Font = AppFont

        Dim toolbar = BuildToolbar()
        Browser.Dock = DockStyle.Fill
        ' Adding the Fill-docked browser before the Top-docked toolbar lets the toolbar take its
        ' strip first and the browser fill the rest; in the other order the browser would sit
        ' under the toolbar.
        Controls.Add(Browser)
        Controls.Add(toolbar)

        ' WebView2 setup waits for Shown so the window is on screen while the async runtime start
        ' runs.
        AddHandler Shown, AddressOf HandleFormShown
        AddHandler FormClosed, AddressOf HandleFormClosed
    End Sub

    Private Sub LoadAppFont()
        Dim fontPath = IO.Path.Combine(AppContext.BaseDirectory, "fonts", "thai-sarabun-400.ttf")
        If IO.File.Exists(fontPath) Then
            FontCollection.AddFontFile(fontPath)
            ' The collection holds only this file, so Families(0) is its family; a missing file
            ' falls back to a system font at a smaller size.
            AppFont = New Drawing.Font(FontCollection.Families(0), 13, Drawing.FontStyle.Regular, GraphicsUnit.Point)
        Else
            AppFont = New Drawing.Font("Leelawadee UI", 10, Drawing.FontStyle.Regular, GraphicsUnit.Point)
        End If
    End Sub

    Private Function BuildToolbar() As Panel
        Dim panel As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 62,
            .Padding = New Padding(18, 10, 18, 10),
            .BackColor = Drawing.Color.White
        }

        Dim brand As New Label With {
            .AutoSize = True,
            .Text = "▦  JaltaRia",
            .ForeColor = Drawing.Color.FromArgb(45, 51, 84),
            .Font = New Drawing.Font(AppFont.FontFamily, 18, Drawing.FontStyle.Bold),
            .Location = New Drawing.Point(18, 13)
        }

        Dim homeButton = CreateToolbarButton("หน้าแรก", 180)
        ' CoreWebView2 is Nothing until HandleFormShown finishes setup, so an early click does
        ' nothing.
        AddHandler homeButton.Click, Sub() Browser.CoreWebView2?.Navigate(HomeUrl)

        Dim reloadButton = CreateToolbarButton("โหลดใหม่", 276)
        ' The offline page is held in memory, so reloading it would not try the site again.
        AddHandler reloadButton.Click, Sub() If OfflinePageShown Then Browser.CoreWebView2.Navigate(HomeUrl) Else Browser.CoreWebView2?.Reload()

        StatusText.AutoSize = False
        StatusText.TextAlign = ContentAlignment.MiddleRight
        StatusText.ForeColor = Drawing.Color.FromArgb(100, 113, 138)
        StatusText.Font = New Drawing.Font(AppFont.FontFamily, 11.5F, Drawing.FontStyle.Regular)
        StatusText.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        StatusText.Size = New Drawing.Size(310, 40)
        ' A first position from the form's client width; the Resize handler below repositions the
        ' label whenever the panel's size changes.
        StatusText.Location = New Drawing.Point(ClientSize.Width - 330, 10)

        AddHandler panel.Resize, Sub()
                                     ' Keeps an 18-pixel right margin but never moves left of 470,
                                     ' clear of the reload button that ends at 364. Example: width
                                     ' 1424 gives 1424 - 310 - 18 = 1096; width 700 gives 372,
                                     ' clamped to 470.
                                     StatusText.Left = Math.Max(470, panel.ClientSize.Width - StatusText.Width - 18)
                                 End Sub

        panel.Controls.Add(brand)
        panel.Controls.Add(homeButton)
        panel.Controls.Add(reloadButton)
        panel.Controls.Add(StatusText)
        Return panel
    End Function

    Private Function CreateToolbarButton(caption As String, left As Integer) As Button
        Return New Button With {
            .Text = caption,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Drawing.Color.FromArgb(241, 243, 253),
            .ForeColor = Drawing.Color.FromArgb(78, 70, 183),
            .Font = New Drawing.Font(AppFont.FontFamily, 11.5F, Drawing.FontStyle.Bold),
            .Size = New Drawing.Size(88, 38),
            .Location = New Drawing.Point(left, 12),
            .Cursor = Cursors.Hand,
            .TabStop = True
        }
    End Function

    Private Sub OnNavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        ' NavigateToString loads the offline page as a data: address; it is not cancelled and keeps
        ' the offline status.
        OfflinePageShown = e.Uri.StartsWith("data:")
        If OfflinePageShown Then Return
        Dim address As Uri = Nothing
        ' An address that fails to parse is neither cancelled nor sent out, so it continues in
        ' this view.
        If Uri.TryCreate(e.Uri, UriKind.Absolute, address) Then
            ' Non-https targets and other sites go to the system browser; OpenExternal drops non-web
            ' schemes.
            If address.Scheme <> Uri.UriSchemeHttps OrElse Not IsJaltaRiaHost(address.Host) Then
                ' Cancelling keeps the view on its current page while the link opens outside.
                e.Cancel = True
                OpenExternal(e.Uri)
            End If
        End If
        ' A cancelled navigation leaves the current page and its status in place.
        If Not e.Cancel Then StatusText.Text = "กำลังโหลด..."
    End Sub

    Private Sub OnNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' The offline page's own completion lands here and returns, leaving the failure status in
        ' place.
        If OfflinePageShown Then Return
        If e.IsSuccess Then
            StatusText.Text = "เชื่อมต่อแล้ว"
        ElseIf e.WebErrorStatus <> CoreWebView2WebErrorStatus.OperationCanceled Then
            StatusText.Text = "ไม่สามารถเชื่อมต่ออินเทอร์เน็ต"
            ShowOfflineMessage()
        End If
    End Sub

    Private Sub OnDocumentTitleChanged(sender As Object, e As Object)
        Dim pageTitle = Browser.CoreWebView2.DocumentTitle
        ' Empty or whitespace titles fall back to the bare name; otherwise the page title comes
        ' first.
        Text = If(String.IsNullOrWhiteSpace(pageTitle), "JaltaRia", $"{pageTitle} — JaltaRia")
    End Sub

    Private Sub OnNewWindowRequested(sender As Object, e As CoreWebView2NewWindowRequestedEventArgs)
        ' Marking it handled stops WebView2 from opening its own popup window. Same-host targets
        ' load in this view, where Navigate raises NavigationStarting again, so an http link on
        ' the site is still sent outside there.
        e.Handled = True
        Dim address As Uri = Nothing
        If Uri.TryCreate(e.Uri, UriKind.Absolute, address) AndAlso IsJaltaRiaHost(address.Host) Then
            Browser.CoreWebView2.Navigate(e.Uri)
        Else
            OpenExternal(e.Uri)
        End If
    End Sub

    Private Shared Function IsJaltaRiaHost(host As String) As Boolean
        ' Matches the exact host or a subdomain. "app.jaltaria.com" passes, and "notjaltaria.com"
        ' fails because the suffix needs the dot.
        Return host.Equals("jaltaria.com", StringComparison.OrdinalIgnoreCase) _
            OrElse host.EndsWith(".jaltaria.com", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub OpenExternal(url As String)
        Dim address As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, address) Then Return
        If address.Scheme <> Uri.UriSchemeHttps AndAlso address.Scheme <> Uri.UriSchemeHttp Then Return
        Try
            ' UseShellExecute hands the address to the shell's default handler; any launch failure
            ' is swallowed so a bad link never raises.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Sub ShowOfflineMessage()
        ' Before setup there is no view to draw into, so nothing is shown.
        If Browser.CoreWebView2 Is Nothing Then Return
        ' NavigateToString raises NavigationStarting with a data: address, which sets
        ' OfflinePageShown.
        Browser.NavigateToString(
            "<!doctype html><html lang='th'><meta charset='utf-8'><style>" &
            "body{margin:0;display:grid;place-items:center;min-height:100vh;background:#f5f7fb;color:#293149;font:24px 'Segoe UI',sans-serif;text-align:center}" &
            ".card{max-width:620px;padding:50px;border:1px solid #dce2ef;border-radius:24px;background:#fff;box-shadow:0 20px 50px #28346618}" &
            "h1{font-size:42px;margin:0 0 8px;color:#5d54d9}p{line-height:1.5;color:#6f7a8e}</style>" &
            "<div class='card'><h1>JaltaRia</h1><p>ยังเชื่อมต่อเว็บไซต์ไม่ได้ กรุณาตรวจสอบอินเทอร์เน็ต แล้วกดปุ่มโหลดใหม่ด้านบน</p></div></html>")
    End Sub

    Private Sub ShowWebViewRuntimeHelp()
        MessageBox.Show(
            "โปรแกรมต้องใช้ Microsoft Edge WebView2 Runtime กรุณาติดตั้งจากชุดติดตั้ง JaltaRia แล้วเปิดโปรแกรมใหม่",
            "JaltaRia",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    Private Sub HandleFormClosed(sender As Object, e As FormClosedEventArgs)
        Browser.Dispose()
        ' AppFont is disposed before its collection, since it may be built on a family from that
        ' collection.
        AppFont?.Dispose()
        FontCollection.Dispose()
    End Sub

    Private Async Sub HandleFormShown(sender As Object, e As EventArgs)
        StatusText.Text = "กำลังเชื่อมต่อ..."
        Try
            ' Keeps the browser profile, such as cookies and cache, in a per-user folder created
            ' ahead of time.
            Dim userDataDirectory = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JaltaRia", "WebView2")
            IO.Directory.CreateDirectory(userDataDirectory)

            ' Passing Nothing as the browser folder uses the installed runtime; if none is found
            ' this throws and the Catch shows the install help.
            Dim webViewEnvironment = Await CoreWebView2Environment.CreateAsync(Nothing, userDataDirectory)
            Await Browser.EnsureCoreWebView2Async(webViewEnvironment)

            ' Script dialogs stay on, while host messaging, developer tools and the status bar are
            ' off.
            With Browser.CoreWebView2.Settings
                .IsScriptEnabled = True
                .IsWebMessageEnabled = False
                .AreDevToolsEnabled = False
                .AreDefaultScriptDialogsEnabled = True
                .IsStatusBarEnabled = False
            End With
            ' Appends a marker to the default user agent rather than replacing it.
            Browser.CoreWebView2.Settings.UserAgent &= " JaltaRiaWindows/1.0"
            Browser.CoreWebView2.Profile.PreferredColorScheme = CoreWebView2PreferredColorScheme.Light

            ' Handlers are attached before the first Navigate so the home load is also filtered
            ' and reported in the status label.
            AddHandler Browser.CoreWebView2.NavigationStarting, AddressOf OnNavigationStarting
            AddHandler Browser.CoreWebView2.NavigationCompleted, AddressOf OnNavigationCompleted
            AddHandler Browser.CoreWebView2.DocumentTitleChanged, AddressOf OnDocumentTitleChanged
            AddHandler Browser.CoreWebView2.NewWindowRequested, AddressOf OnNewWindowRequested

            Browser.CoreWebView2.Navigate(HomeUrl)
        Catch ex As Exception
            ' Any failure in setup, not only a missing runtime, ends in the same status and help
            ' message.
            StatusText.Text = "เปิดโปรแกรมไม่สำเร็จ"
            ShowWebViewRuntimeHelp()
        End Try
    End Sub
End Class
