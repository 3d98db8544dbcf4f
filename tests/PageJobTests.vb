''' <summary>
''' Runs the page jobs of the window's left panel against local pages and checks both the dialogs
''' they raise and what each page recorded. A Dialogs instance answers every modal box with one
''' button text and keeps "caption: text" in the order the boxes appeared, so whole messages can be
''' compared by index. Script then reads the page's clicks or posted arrays back as JSON text. The
''' bill tests write bills.json before the window starts and reset it to an empty list in Finally.
''' Most tests wait for the job's button to be enabled again before asserting.
''' </summary>
Public Class PageJobTests

    <Fact>
    Public Sub SaveBOArticlesSavesThePopupThenPrints()
        Using app = StartApp(), dialogs As New Dialogs("Yes")
            Open(app, PageUrl("delivery/dashboard.html"), "Delivery Dashboard")
            Dim save = Find(Of Button)(app, "Save-BOArticles")
            save.PerformClick()
            ' Answering "Yes" to the verification box lets the job go on, which gives two dialogs:
            ' the verification, then the notice.
            WaitUntil(Function() save.Enabled AndAlso dialogs.Seen.Count = 2)
            Assert.StartsWith("BO Verification: Selected Branch Office: BO North", dialogs.Seen(0))
            Assert.Contains("Count of Article : 7", dialogs.Seen(0))
            Assert.Equal("APT Notice: Articles saved and Print initiated successfully!", dialogs.Seen(1))
            ' The page's clicks in order: save on the page, save in the popup, then print, joined
            ' and quoted as a JSON string.
            Assert.Equal("""save,popup save,print""", Script(app, "clicks.join()"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveBOArticlesWarnsOffAnotherPageOrNoBranchOffice()
        ' Same content and title as the dashboard but at another address, so the warning must come
        ' from the address. True overwrites a copy left by an earlier run.
        IO.File.Copy(Path.Combine(Folder, "pages", "delivery", "dashboard.html"), Path.Combine(Folder, "pages", "other.html"), True)
        Using app = StartApp(), dialogs As New Dialogs("OK")
            Open(app, PageUrl("other.html"), "Delivery Dashboard")
            Dim save = Find(Of Button)(app, "Save-BOArticles")
            save.PerformClick()
            WaitUntil(Function() dialogs.Seen.Count = 1)
            Assert.StartsWith("APT Warning: Delivery Dashboard page is not active.", dialogs.Seen(0))

            Open(app, PageUrl("delivery/dashboard.html"), "Delivery Dashboard")
            ' With the first option selected, the job is expected to treat no Branch Office as
            ' chosen.
            Script(app, "document.querySelector('select').selectedIndex = 0")
            save.PerformClick()
            WaitUntil(Function() dialogs.Seen.Count = 2 AndAlso save.Enabled)
            Assert.Equal("APT Warning: Please select a Branch Office before proceeding.", dialogs.Seen(1))
            ' An empty join comes back as the JSON string "", so neither warning clicked anything
            ' on the page.
            Assert.Equal("""""", Script(app, "clicks.join()"))
        End Using
    End Sub

    <Fact>
    Public Sub BillsPostPostsTheBillsOfTheDate()
        Dim today = DateTime.Today.ToString("dd-MM-yyyy")
        ' Three bills are dated today and one is not. Of today's three, 9999 is not posted, so 3 -
        ' 1 = 2 are expected, and the quotes in "Tea 'n' snacks" must reach the page unchanged.
        WriteBills("{""Date"":""" & today & """,""Remarks"":""Stationery"",""GLCode"":""4101"",""Amount"":""250""}," &
                   "{""Date"":""01-01-2020"",""Remarks"":""Old"",""GLCode"":""4999"",""Amount"":""1""}," &
                   "{""Date"":""" & today & """,""Remarks"":""Tea 'n' snacks"",""GLCode"":""4102"",""Amount"":""80""}," &
                   "{""Date"":""" & today & """,""Remarks"":""No such code"",""GLCode"":""9999"",""Amount"":""5""}")
        Try
            Using app = StartApp(), dialogs As New Dialogs("OK")
                Open(app, PageUrl("bills.html"), "Bill Entry")
                Dim post = Find(Of Button)(app, "Bills Post")
                post.PerformClick()
                ' Posting works through the page one bill at a time, so the wait allows 120
                ' seconds instead of the default 60.
                WaitUntil(Function() post.Enabled AndAlso dialogs.Seen.Count = 1, 120)
                Assert.Equal("APT Notice: 2 bill(s) posted.", dialogs.Seen(0))
                ' Each posted bill reads "GLCode|Remarks|Amount", joined with ';'.
                Assert.Equal("""4101|Stationery|250;4102|Tea 'n' snacks|80""", Script(app, "posted.join(';')"))
            End Using
        Finally
            WriteBills("")
        End Try
    End Sub

    <Fact>
    Public Sub BillsPostWarnsWithNoBillOfTheDateOrAPageNotReady()
        WriteBills("{""Date"":""01-01-2020"",""Remarks"":""Old"",""GLCode"":""4999"",""Amount"":""1""}")
        Try
            Using app = StartApp(), dialogs As New Dialogs("OK")
                Open(app, PageUrl("bills.html"), "Bill Entry")
                Dim post = Find(Of Button)(app, "Bills Post")
                post.PerformClick()
                WaitUntil(Function() post.Enabled AndAlso dialogs.Seen.Count = 1)
                Assert.StartsWith("APT Warning: No bills found", dialogs.Seen(0))

                ' A page whose first select stays disabled never becomes ready.
                Find(Of TextBox)(app, DateTime.Today.ToString("dd-MM-yyyy")).Text = "01-01-2020"
                Script(app, "document.querySelector('select').disabled = true")
                ' With the date box at 01-01-2020 the old bill now matches, so the job gets past
                ' the no-bills check and stops at the readiness wait.
                post.PerformClick()
                WaitUntil(Function() post.Enabled AndAlso dialogs.Seen.Count = 2)
                Assert.StartsWith("APT Warning: The bill page did not become ready. 0 bill(s) posted.", dialogs.Seen(1))
            End Using
        Finally
            WriteBills("")
        End Try
    End Sub

    <Fact>
    Public Sub InspectCloseBagListsTheButtonsAndPopup()
        Using app = StartApp(), dialogs As New Dialogs("OK")
            Open(app, PageUrl("delivery/dashboard.html"), "Delivery Dashboard")
            ' Clicking the page's first button beforehand opens the popup, whose text ("Invoice to
            ' BO") must then appear in the report.
            Script(app, "document.querySelector('button').click()")
            Click(app, "Inspect Close Bag")
            WaitUntil(Function() dialogs.Seen.Count = 1)
            Assert.StartsWith("Close Bag Inspection: {", dialogs.Seen(0))
            Assert.Contains("""text"": ""Print""", dialogs.Seen(0))
            Assert.Contains("""innerSnippet"": ""Invoice to BO", dialogs.Seen(0))
        End Using
    End Sub

    ''' <summary>
    ''' Wraps the given objects in brackets, so "" writes the empty list "[]".
    ''' </summary>
    Private Sub WriteBills(bills As String)
        File.WriteAllText(Path.Combine(Folder, "bills.json"), "[" & bills & "]")
    End Sub
End Class
