' Stand-in for Microsoft.Web.WebView2 (the WebView2 control and its Core API), which needs Windows
' and the Edge runtime. It hands the work on to Debian's headless Chromium through chromedriver and
' Selenium WebDriver: one browser per environment, one browser tab per WebView2 control. Only the
' members that the program calls are here, under their real names and signatures.
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        Private ReadOnly gate As New Object()
        Private driver As ChromeDriver
        Private views As Integer

        Public Shared Function CreateAsync() As Task(Of CoreWebView2Environment)
            Return Task.Run(Function()
                                Dim env As New CoreWebView2Environment()
                                env.Start()
                                Return env
                            End Function)
        End Function

        ' chromedriver gives each browser it starts a fresh profile folder of its own.
        Private Sub Start()
            Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
            options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--no-first-run",
                                 "--disable-background-networking", "--disable-component-update", "--disable-sync")
            Dim service = ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver")
            service.SuppressInitialDiagnosticInformation = True
            service.HideCommandPromptWindow = True
            driver = New ChromeDriver(service, options)
        End Sub

        Public Function CreatePrintSettings() As CoreWebView2PrintSettings
            Return New CoreWebView2PrintSettings()
        End Function

        ' The first view takes the browser's first tab, each later one a new tab. A browser that
        ' quit with its last view is started again.
        Friend Function OpenTab() As String
            SyncLock gate
                If driver Is Nothing Then Start()
                views += 1
                If views > 1 Then driver.SwitchTo().NewWindow(WindowType.Tab)
                Return driver.CurrentWindowHandle
            End SyncLock
        End Function

        Friend Sub CloseTab(window As String)
            SyncLock gate
                views -= 1
                If views = 0 Then
                    driver.Quit()
                    driver = Nothing
                Else
                    driver.SwitchTo().Window(window).Close()
                    driver.SwitchTo().Window(driver.WindowHandles(0))
                End If
            End SyncLock
        End Sub

        ' Runs one WebDriver call in the given tab, one call at a time.
        Friend Function Run(Of T)(window As String, work As Func(Of ChromeDriver, T)) As T
            SyncLock gate
                driver.SwitchTo().Window(window)
                Return work(driver)
            End SyncLock
        End Function
    End Class

    Public Class CoreWebView2
        Friend ReadOnly Window As String
        Private ReadOnly ui As SynchronizationContext = SynchronizationContext.Current
        Private url As String = "about:blank"
        Private title As String = ""
        Friend Closed As Boolean

        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Friend Sub New(environment As CoreWebView2Environment, window As String)
            Me.Environment = environment
            Me.Window = window
        End Sub

        Public ReadOnly Property Environment As CoreWebView2Environment

        Public ReadOnly Property Source As String
            Get
                Return url
            End Get
        End Property

        ' Like a browser's tab, a page without a title shows its address.
        Public ReadOnly Property DocumentTitle As String
            Get
                Return If(title = "", url, title)
            End Get
        End Property

        Public Sub Navigate(uri As String)
            Go(Sub(d) d.Navigate().GoToUrl(uri), uri)
        End Sub

        Public Sub GoBack()
            Go(Sub(d) d.Navigate().Back(), Nothing)
        End Sub

        Public Sub GoForward()
            Go(Sub(d) d.Navigate().Forward(), Nothing)
        End Sub

        Public Sub Reload()
            Go(Sub(d) d.Navigate().Refresh(), Nothing)
        End Sub

        ' Returns the script's value as JSON text, "null" for undefined, as WebView2 does.
        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return Task.Run(Function() If(CStr(InTab(Function(d) d.ExecuteScript("return JSON.stringify(eval(arguments[0]))", javaScript))), "null"))
        End Function

        ' The PDF goes to the printer folder beside the program, which stands in for the printer.
        Public Function PrintAsync(printSettings As CoreWebView2PrintSettings) As Task(Of CoreWebView2PrintStatus)
            Return Task.Run(Function()
                                Dim options As New PrintOptions()
                                For Each range In (If(printSettings.PageRanges, "")).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                    options.AddPageRangeToPrint(range.Trim())
                                Next
                                Dim document = InTab(Function(d) d.Print(options))
                                Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "printer")
                                Directory.CreateDirectory(folder)
                                document.SaveAsFile(Path.Combine(folder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & ".pdf"))
                                Return CoreWebView2PrintStatus.Succeeded
                            End Function)
        End Function

        ' Keeps the tab's address and title as of its last call.
        Private Function InTab(Of T)(work As Func(Of ChromeDriver, T)) As T
            Return Environment.Run(Window, Function(d)
                                               Try
                                                   Return work(d)
                                               Finally
                                                   url = d.Url
                                                   title = d.Title
                                               End Try
                                           End Function)
        End Function

        ' Navigates off the UI thread, then raises NavigationCompleted on it unless the control has
        ' closed meanwhile. A failed load keeps the address it was sent to.
        Private Sub Go(navigation As Action(Of ChromeDriver), target As String)
            Task.Run(Sub()
                         Try
                             InTab(Function(d)
                                        navigation(d)
                                        Return True
                                    End Function)
                         Catch ex As WebDriverException
                             If target IsNot Nothing Then url = target
                         End Try
                         ui.Post(Sub(state) If Not Closed Then RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs()), Nothing)
                     End Sub)
        End Sub
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
    End Class

    Public Class CoreWebView2PrintSettings
        Public Property PageRanges As String
        Public Property ShouldPrintHeaderAndFooter As Boolean
    End Class

    Public Enum CoreWebView2PrintStatus
        Succeeded
    End Enum

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits System.Windows.Forms.Control

        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Async Function EnsureCoreWebView2Async(environment As Core.CoreWebView2Environment) As Task
            If _CoreWebView2 IsNot Nothing Then Return
            Dim window = Await Task.Run(AddressOf environment.OpenTab)
            _CoreWebView2 = New Core.CoreWebView2(environment, window)
        End Function

        ' Closes the control's tab; the browser quits with the environment's last one.
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _CoreWebView2 IsNot Nothing Then
                _CoreWebView2.Closed = True
                _CoreWebView2.Environment.CloseTab(_CoreWebView2.Window)
                _CoreWebView2 = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
