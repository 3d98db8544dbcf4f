' A Windows Forms tabbed browser window that builds its whole layout in code when it loads. A top
' panel holds the navigation buttons, an address box and a bookmark bar filled from a JSON file.
' Below it, a split view holds a side column of buttons and a tab control in which each page
' carries one WebView2. The Load handler creates one CoreWebView2Environment, and AddNewTab passes
' it to every tab it makes. Address-box entries and bookmark clicks both go through
' NavigateCurrentOrNew, which finds the selected tab's view by scanning its controls instead of
' keeping a reference.
Imports System.Web.Script.Serialization
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class APT

    Private WithEvents webView As WebView2
    ''' <summary>
    ''' Created once in APT_Load, before the first tab exists, and handed to every view's
    ''' EnsureCoreWebView2Async so all tabs share one browser environment.
    ''' </summary>
    Private sharedEnv As CoreWebView2Environment


    Private WithEvents tabControlMain As TabControl
    Private tabContextMenu As ContextMenuStrip


    Private WithEvents btnNewTabOnStrip As Button
    Private WithEvents txtAddress As TextBox
    Private WithEvents btnBack As Button
    Private WithEvents btnForward As Button
    Private WithEvents btnRefresh As Button
    Private WithEvents btnNewTabTop As Button


    Private bookmarkBar As ToolStrip


    Private mainSplitContainer As SplitContainer
    Private WithEvents tvMenu As TreeView
    ''' <summary>
    ''' Folders read from bookmarks.json, each with a Name, an HTML colour string for its icon, and
    ''' Links entries written as "title|url".
    ''' </summary>
    Private ActiveBookmarks As List(Of BookmarkFolder)
    Private WithEvents btnInspectCloseBag As Button
    Private WithEvents btnSaveArt As Button
    Private WithEvents TBdate As TextBox
    Private WithEvents btnBillsPost As Button
    Private WithEvents btnInspectPage As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Worked out again on every read and Nothing when no tab is selected, so the button handlers
    ''' reach it through ?. chains.
    ''' </summary>
    Private ReadOnly Property ActiveWebView As WebView2
        Get
            Return GetCurrentWebView()

        End Get
    End Property

    ' Find the current active WebView2 control
    Private Function GetCurrentWebView() As WebView2
        ' Only direct children of the selected page are checked, and the first WebView2 found
        ' wins. Before APT_Load builds the tab control, or after every tab is closed, the result
        ' is Nothing.
        If tabControlMain IsNot Nothing AndAlso tabControlMain.SelectedTab IsNot Nothing Then
            For Each ctrl As Control In tabControlMain.SelectedTab.Controls

                If TypeOf ctrl Is WebView2 Then
                    Return CType(ctrl, WebView2)
                End If
            Next
        End If
        Return Nothing

    End Function


    ' --- SETUP METHODS ---


    Private Sub SetupTabContextMenu()

        tabContextMenu = New ContextMenuStrip()
        ' The Async lambdas let the menu items await tab creation even though click handlers are
        ' Subs.
        Dim miNew As New ToolStripMenuItem("New Tab", Nothing, Async Sub(s, e) Await AddNewTab())
        Dim miDuplicate As New ToolStripMenuItem("Duplicate Tab", Nothing, Async Sub(s, e) Await DuplicateTab())
        Dim miClose As New ToolStripMenuItem("Close Tab", Nothing, Sub(s, e) CloseCurrentTab())
        Dim miCloseOthers As New ToolStripMenuItem("Close Other Tabs", Nothing, Sub(s, e) CloseOtherTabs())

        tabContextMenu.Items.AddRange({miNew, miDuplicate, New ToolStripSeparator(), miClose, miCloseOthers})
    End Sub

    Private Sub SetupTopPanelControls()

        ' 1. Initialize Panel if Designer failed
        If Me.Panel2 Is Nothing Then Me.Panel2 = New Panel()
        ' Clearing first means repeated setup does not stack duplicates. The height of 70 fits the
        ' 35-pixel row p1 docked at the top plus the bookmark bar docked at the bottom.
        Panel2.Controls.Clear()
        Panel2.Dock = DockStyle.Top
        Panel2.Height = 70

        ' 2. Container for Row 1
        Dim p1 As New Panel With {.Dock = DockStyle.Top, .Height = 35, .Width = Panel2.Width}
        btnBack = New Button With {.Text = "<", .Width = 30, .Left = 5, .Top = 5}
        btnForward = New Button With {.Text = ">", .Width = 30, .Left = 40, .Top = 5}
        btnRefresh = New Button With {.Text = "↻", .Width = 30, .Left = 75, .Top = 5}
        ' Anchoring left and right makes the address box stretch with the window, while the
        ' new-tab button stays pinned to the right edge.
        txtAddress = New TextBox With {.Left = 110, .Top = 7, .Width = 650, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnNewTabTop = New Button With {.Text = "+ New Tab", .Width = 85, .Left = 765, .Top = 5, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        p1.Controls.AddRange({btnBack, btnForward, btnRefresh, txtAddress, btnNewTabTop})

        ' 3. Row 2
        bookmarkBar = New ToolStrip With {
            .Dock = DockStyle.Bottom,
            .GripStyle = ToolStripGripStyle.Hidden,
            .RenderMode = ToolStripRenderMode.System,
            .Font = New Font("Segoe UI", 11.5F, FontStyle.Bold)
            }

        ' 4. Populate Data
        PopulateBookmarks()

        ' 5. Final Add
        Panel2.Controls.Add(p1)
        Panel2.Controls.Add(bookmarkBar)
        Me.Controls.Add(Panel2)

    End Sub


    Private Async Sub APT_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The top panel and context menu are built before the split view. The awaited environment
        ' creation and the first tab come only after the layout is complete.
        SetupTopPanelControls()
        SetupTabContextMenu()

        mainSplitContainer = New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1}
        ' The date is written as two-digit day, two-digit month and four-digit year, separated by
        ' dashes.
        TBdate = New TextBox With {.Dock = DockStyle.Top, .Text = DateTime.Today.ToString("dd-MM-yyyy")}
        btnBillsPost = New Button With {.Dock = DockStyle.Top, .Height = 35, .Text = "Bills Post"}
        btnSaveArt = New Button With {.Dock = DockStyle.Top, .Height = 35, .Text = "Save-BOArticles"}
        btnInspectPage = New Button With {.Dock = DockStyle.Top, .Height = 35, .Text = "Inspect Page Elements"}
        btnInspectCloseBag = New Button With {.Dock = DockStyle.Top, .Height = 35, .Text = "Inspect Close Bag"}
        ' Top-docked controls stack in reverse order of adding.
        mainSplitContainer.Panel1.Controls.AddRange({btnInspectCloseBag, btnInspectPage, btnSaveArt, btnBillsPost, TBdate})

        tabControlMain = New TabControl With {.Dock = DockStyle.Fill}
        btnNewTabOnStrip = New Button With {.Text = "+", .Width = 25, .Height = 22, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' This places the button at Panel2's right edge as it is now, and the anchor keeps it
        ' there on resize. It is added before the tab control, so it sits above it, over the tab
        ' strip.
        btnNewTabOnStrip.Left = mainSplitContainer.Panel2.Width - btnNewTabOnStrip.Width
        mainSplitContainer.Panel2.Controls.AddRange({btnNewTabOnStrip, tabControlMain})
        Panel1.Controls.Add(mainSplitContainer)
        ' Because FixedPanel is Panel1, this 200-pixel width of the side column holds when the
        ' window is resized.
        mainSplitContainer.SplitterDistance = 200

        sharedEnv = Await CoreWebView2Environment.CreateAsync()
        Await AddNewTab()
    End Sub

    ''' <summary>
    ''' The page is added and selected before the await, so GetCurrentWebView can already return
    ''' this view while its CoreWebView2 is still Nothing. That is why callers also check
    ''' CoreWebView2.
    ''' </summary>
    Private Async Function AddNewTab(Optional url As String = "about:blank") As Task
        Dim page As New TabPage("New Tab")
        Dim view As New WebView2 With {.Dock = DockStyle.Fill}
        page.Controls.Add(view)
        tabControlMain.TabPages.Add(page)
        tabControlMain.SelectedTab = page

        Await view.EnsureCoreWebView2Async(sharedEnv)
        ' Every navigation in this tab renames its page. The address box is only updated when this
        ' view belongs to the selected tab, so background tabs do not overwrite it.
        AddHandler view.CoreWebView2.NavigationCompleted,
            Sub(s, e)
                page.Text = view.CoreWebView2.DocumentTitle
                If view Is GetCurrentWebView() Then txtAddress.Text = view.CoreWebView2.Source
            End Sub
        view.CoreWebView2.Navigate(url)
    End Function

    Private Async Function DuplicateTab() As Task
        Dim curr = GetCurrentWebView()
        If curr Is Nothing OrElse curr.CoreWebView2 Is Nothing Then Return
        ' Only the current URL is carried over, not the back/forward history.
        Await AddNewTab(curr.CoreWebView2.Source)
    End Function

    Private Sub CloseCurrentTab()
        If tabControlMain.SelectedTab IsNot Nothing Then CloseTab(tabControlMain.SelectedTab)
    End Sub

    Private Sub CloseOtherTabs()
        ' ToList takes a snapshot, so removing pages inside the loop does not disturb the
        ' enumeration.
        For Each page In tabControlMain.TabPages.Cast(Of TabPage)().Where(Function(p) p IsNot tabControlMain.SelectedTab).ToList()
            CloseTab(page)
        Next
    End Sub

    ' Disposing the page disposes its WebView2 too.
    Private Sub CloseTab(page As TabPage)
        tabControlMain.TabPages.Remove(page)
        page.Dispose()
    End Sub

    Private Sub tabControlMain_MouseDown(sender As Object, e As MouseEventArgs) Handles tabControlMain.MouseDown
        If e.Button <> MouseButtons.Right Then Return
        For i As Integer = 0 To tabControlMain.TabCount - 1
            ' The tab under the click is selected first because every menu action works on the
            ' selected tab. A right-click outside all tab rectangles shows nothing.
            If tabControlMain.GetTabRect(i).Contains(e.Location) Then
                tabControlMain.SelectedIndex = i
                tabContextMenu.Show(tabControlMain, e.Location)
                Return
            End If
        Next
    End Sub

    Private Async Sub btnNewTab_Click(sender As Object, e As EventArgs) Handles btnNewTabTop.Click, btnNewTabOnStrip.Click
        Await AddNewTab()
    End Sub

    Private Sub txtAddress_KeyDown(sender As Object, e As KeyEventArgs) Handles txtAddress.KeyDown
        If e.KeyCode <> Keys.Enter Then Return
        ' Suppressing the key press keeps Enter from reaching the text box.
        e.SuppressKeyPress = True
        Dim url As String = txtAddress.Text.Trim()
        If url = "" Then Return
        If Not url.Contains("://") Then url = "https://" & url
        NavigateCurrentOrNew(url)
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ActiveWebView?.CoreWebView2?.GoBack()
    End Sub

    Private Sub btnForward_Click(sender As Object, e As EventArgs) Handles btnForward.Click
        ActiveWebView?.CoreWebView2?.GoForward()
    End Sub

    Private Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ActiveWebView?.CoreWebView2?.Reload()
    End Sub

    ' Reads bookmarks.json from the program's folder; each folder becomes a drop-down button.
    Private Sub PopulateBookmarks()
        ' No error handling here: a missing file or malformed JSON raises from this call, inside
        ' the Load handler's setup.
        Dim json As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bookmarks.json"))
        ActiveBookmarks = New JavaScriptSerializer().Deserialize(Of List(Of BookmarkFolder))(json)
        For Each folder In ActiveBookmarks
            Dim folderButton As New ToolStripDropDownButton(folder.Name, CreateFolderIcon(ColorTranslator.FromHtml(folder.Color)))
            For Each link In folder.Links
                ' The menu text is what comes before the first "|", but the whole "title|url"
                ' string is passed on. For a link without "|", the whole string serves as both
                ' title and URL.
                AddBookmarkItem(folderButton, link.Split("|"c)(0), link)
            Next
            bookmarkBar.Items.Add(folderButton)
        Next
    End Sub


    ' --- HELPERS ---
    Private Sub NavigateCurrentOrNew(url As String)
        If (url.Contains("|")) Then
            url = url.Substring(url.IndexOf("|") + 1)
        End If

        Dim curr = GetCurrentWebView()

        If (curr IsNot Nothing AndAlso curr.CoreWebView2 IsNot Nothing) Then
            curr.CoreWebView2.Navigate(url)
        Else
            ' This call is not awaited, so the method returns before the new tab has navigated.
            AddNewTab(url)
        End If

    End Sub

    Private Function CreateFolderIcon(folderColor As Color) As Bitmap
        ' On the 16x16 canvas, the tab fills x 1–6, y 3–5 and the body fills x 1–14, y 5–13. The
        ' outline traces the body's edge in black at alpha 120.
        Dim bmp As New Bitmap(16, 16)

        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)

            ' Folder Body (Simple Rectangle)
            Using b As New SolidBrush(folderColor)
                g.FillRectangle(b, 1, 3, 6, 3)  ' The "tab" at the top
                g.FillRectangle(b, 1, 5, 14, 9) ' The main body
            End Using

            ' Outline in Black for contrast
            Using p As New Pen(Color.FromArgb(120, Color.Black))
                g.DrawRectangle(p, 1, 5, 13, 8)
            End Using
        End Using

        Return bmp
    End Function

    Private Sub AddBookmarkItem(parent As ToolStripDropDownButton, title As String, url As String)
        ' The Tag keeps the full "title|url" string, and NavigateCurrentOrNew strips the title
        ' when the item is clicked.
        Dim item As New ToolStripMenuItem(title) With {.Tag = url}
        AddHandler item.Click, Sub(s As Object, e As EventArgs)
                                   Dim link As String = CStr(CType(s, ToolStripMenuItem).Tag)
                                   NavigateCurrentOrNew(link)

                               End Sub

        parent.DropDownItems.Add(item)
    End Sub

End Class
