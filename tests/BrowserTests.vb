Imports System.Drawing

''' <summary>
''' Each test builds its own window with StartApp and disposes it at the end of Using, which also
''' disposes the tab views inside it. Results of navigation arrive as posts to the UI thread, so
''' checks go through WaitUntil, which pumps messages, instead of asserting at once.
''' </summary>
Public Class BrowserTests

    <Fact>
    Public Sub StartLaysOutTheWindowAndOpensOneTab()
        Using app = StartApp()
            ' Single() fails on zero or on more than one SplitContainer inside the form's panels,
            ' so the layout must hold exactly one.
            Dim split = app.Controls.OfType(Of Panel)().SelectMany(Function(p) p.Controls.OfType(Of SplitContainer)()).Single()
            Dim left = split.Panel1.Controls.Cast(Of Control)().Select(Function(c) c.Text).ToList()
            ' The last entry is the date box with today's date as dd-MM-yyyy, the same format the
            ' bill tests write into bills.json.
            Assert.Equal({"Inspect Close Bag", "Inspect Page Elements", "Save-BOArticles", "Bills Post", DateTime.Today.ToString("dd-MM-yyyy")}, left)
            Assert.Same(Tabs(app), split.Panel2.Controls.OfType(Of TabControl)().Single())
            Assert.Equal("+", split.Panel2.Controls.OfType(Of Button)().Single().Text)
            Assert.Equal(1, Tabs(app).TabCount)
            Assert.Equal("about:blank", AddressBox(app).Text)
        End Using
    End Sub

    <Fact>
    Public Sub AddressRowOpensTheAddressInTheCurrentTab()
        Using app = StartApp()
            Open(app, PageUrl("bills.html"), "Bill Entry")
            Assert.Equal(PageUrl("bills.html"), AddressBox(app).Text)

            ' Whitespace only: after one message pass there is still one tab and its title is
            ' unchanged, so nothing was opened.
            TypeAddress(app, "  ")
            Application.DoEvents()
            Assert.Equal(1, Tabs(app).TabCount)
            Assert.Equal("Bill Entry", Tabs(app).SelectedTab.Text)

            TypeAddress(app, "example.invalid")
            WaitUntil(Function() AddressBox(app).Text.StartsWith("https://example.invalid"))
            Assert.Equal(1, Tabs(app).TabCount)
        End Using
    End Sub

    <Fact>
    Public Sub BackForwardAndRefreshActOnTheCurrentTab()
        Using app = StartApp()
            Open(app, PageUrl("bills.html"), "Bill Entry")
            Open(app, PageUrl("delivery/dashboard.html"), "Delivery Dashboard")
            ' Back and Forward run off the UI thread, and the tab text follows only after
            ' NavigationCompleted is posted, so the check waits.
            Click(app, "<")
            WaitUntil(Function() Tabs(app).SelectedTab.Text = "Bill Entry")
            Assert.Equal(PageUrl("bills.html"), AddressBox(app).Text)
            Click(app, ">")
            WaitUntil(Function() Tabs(app).SelectedTab.Text = "Delivery Dashboard")

            ' record('print') adds one entry to the page's clicks array, and a reload starts the
            ' array empty. Script returns JSON text, so an empty array reads as the string "0".
            Script(app, "record('print')")
            Click(app, "↻")
            WaitUntil(Function() Script(app, "clicks.length") = "0")
        End Using
    End Sub

    <Fact>
    Public Sub TabsOpenDuplicateAndClose()
        Using app = StartApp()
            Open(app, PageUrl("bills.html"), "Bill Entry")
            ' Both buttons open a tab. The wait lasts until all three tabs carry their page
            ' titles, and the newest one, at index 2, is expected to be selected.
            Click(app, "+ New Tab")
            Click(app, "+")
            WaitUntil(Function() Tabs(app).TabCount = 3 AndAlso Tabs(app).TabPages.Cast(Of TabPage)().All(Function(p) p.Text <> "New Tab"))
            Assert.Equal(2, Tabs(app).SelectedIndex)

            ' A right click on the first tab selects it and shows the tab menu there.
            Dim first = Tabs(app).GetTabRect(0)
            ' Invokes the protected OnMouseDown through reflection, at a point 5 px inside the
            ' first tab's rectangle.
            Raise(Tabs(app), "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, first.X + 5, first.Y + 5, 0))
            Assert.Equal(0, Tabs(app).SelectedIndex)
            ' The menu is read from the private field tabContextMenu, since the form exposes it no
            ' other way.
            Dim menu = CType(GetType(APT_Browser.APT).GetField("tabContextMenu", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(app), ContextMenuStrip)
            Assert.True(menu.Visible)

            menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Duplicate Tab").PerformClick()
            ' Duplicating adds a fourth tab at the same address as the tab the menu was opened on,
            ' and selects it.
            WaitUntil(Function() Tabs(app).TabCount = 4 AndAlso Tabs(app).SelectedTab.Text = "Bill Entry")
            Assert.Equal(PageUrl("bills.html"), CurrentView(app).CoreWebView2.Source)

            Dim closing = CurrentView(app)
            menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Close Tab").PerformClick()
            ' Closing takes effect at once: the count drops and the view is disposed with no wait.
            Assert.Equal(3, Tabs(app).TabCount)
            Assert.True(closing.IsDisposed)

            menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Close Other Tabs").PerformClick()
            Assert.Equal(1, Tabs(app).TabCount)
            menu.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "New Tab").PerformClick()
            ' A menu-made tab starts at about:blank; with no page title, its tab shows the
            ' address.
            WaitUntil(Function() Tabs(app).TabCount = 2 AndAlso Tabs(app).SelectedTab.Text = "about:blank")
        End Using
    End Sub

    <Fact>
    Public Sub BookmarkBarOpensTheLinksOfBookmarksJson()
        ' The file sits in the test folder and holds one folder whose single link is "Title|URL".
        Dim file = Path.Combine(Folder, "bookmarks.json")
        IO.File.WriteAllText(file, "[{""Name"":""Work"",""Color"":""#E0A030"",""Links"":[""Dashboard|" & PageUrl("delivery/dashboard.html") & """]}]")
        Try
            Using app = StartApp()
                Dim bar = Find(Of ToolStrip)(app)
                Dim folder = bar.Items.OfType(Of ToolStripDropDownButton)().Single()
                Assert.Equal("Work", folder.Text)
                ' #E0A030 must appear at pixel (8, 9) of the folder's icon. Comparing with ToArgb
                ' compares only the colour values.
                Assert.Equal(Color.FromArgb(&HE0, &HA0, &H30).ToArgb(), CType(folder.Image, Bitmap).GetPixel(8, 9).ToArgb())
                folder.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Dashboard").PerformClick()
                WaitUntil(Function() Tabs(app).SelectedTab.Text = "Delivery Dashboard")
                ' A bookmark opens in the current tab, so the count stays at 1.
                Assert.Equal(1, Tabs(app).TabCount)
            End Using
        Finally
            ' Resets the file to an empty list so that windows started by later tests show no
            ' folders.
            IO.File.WriteAllText(file, "[]")
        End Try
    End Sub

    <Fact>
    Public Sub InspectPageElementsShowsThePageReport()
        Using app = StartApp(), dialogs As New Dialogs("OK")
            Open(app, PageUrl("delivery/dashboard.html"), "Delivery Dashboard")
            Dim inspect = Find(Of Button)(app, "Inspect Page Elements")
            inspect.PerformClick()
            ' Also waiting for the button to be enabled lets the job end before Using disposes the
            ' window.
            WaitUntil(Function() dialogs.Seen.Count = 1 AndAlso inspect.Enabled)
            Assert.StartsWith("Webpage Element Details & Properties: {", dialogs.Seen(0))
            Assert.Contains("""pageTitle"": ""Delivery Dashboard""", dialogs.Seen(0))
            Assert.Contains("""text"": ""Print""", dialogs.Seen(0))
        End Using
    End Sub
End Class
