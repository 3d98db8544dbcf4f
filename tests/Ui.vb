Imports System.Reflection
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

' Drives the program as its user does: starts the window, pumps its messages while waiting,
' finds controls by type and text, types and clicks, and reads the page of the current tab.
Public Module Ui
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function PageUrl(name As String) As String
        Return New Uri(Path.Combine(Folder, "pages", name)).AbsoluteUri
    End Function

    Public Function StartApp() As Form
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim app As New APT_Browser.APT()
        app.Show()
        WaitUntil(Function() CurrentView(app)?.CoreWebView2 IsNot Nothing AndAlso Tabs(app).SelectedTab.Text = "about:blank")
        Return app
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 60, <Runtime.CompilerServices.CallerLineNumber> Optional line As Integer = 0)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > limit Then Throw New TimeoutException("line " & line)
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Public Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        Return All(root).OfType(Of T)().First(Function(c) text Is Nothing OrElse c.Text = text)
    End Function

    Private Function All(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    Public Function Tabs(app As Form) As TabControl
        Return Find(Of TabControl)(app)
    End Function

    Public Function CurrentView(app As Form) As WebView2
        Return Tabs(app).SelectedTab?.Controls.OfType(Of WebView2)().FirstOrDefault()
    End Function

    ' The address box is the text box in the row of the Back button.
    Public Function AddressBox(app As Form) As TextBox
        Return Find(Of Button)(app, "<").Parent.Controls.OfType(Of TextBox)().First()
    End Function

    Public Sub Click(app As Form, text As String)
        Find(Of Button)(app, text).PerformClick()
    End Sub

    ' Raises a control's input event, as a key press or mouse click on it does.
    Public Sub Raise(target As Control, handler As String, args As EventArgs)
        GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {args})
    End Sub

    ' Types the text into the address box and presses Enter.
    Public Sub TypeAddress(app As Form, text As String)
        AddressBox(app).Text = text
        Raise(AddressBox(app), "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    ' Opens the address and waits for the tab to show the page's title.
    Public Sub Open(app As Form, url As String, title As String)
        TypeAddress(app, url)
        WaitUntil(Function() Tabs(app).SelectedTab.Text = title)
    End Sub

    Public Function Script(app As Form, js As String) As String
        Dim task = CurrentView(app).CoreWebView2.ExecuteScriptAsync(js)
        WaitUntil(Function() task.IsCompleted)
        Return task.Result
    End Function
End Module

' Answers each dialog that opens with the button of the given text, or closes it, and keeps what
' it said as "caption: text".
Public Class Dialogs
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly timer As New System.Windows.Forms.Timer With {.Interval = 200}

    Public Sub New(buttonText As String)
        AddHandler timer.Tick, Sub(s, e) Answer(buttonText)
        timer.Start()
    End Sub

    Private Sub Answer(buttonText As String)
        For Each dialog In Application.OpenForms.Cast(Of Form)().ToList().Where(Function(f) f.Modal)
            Dim message = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Seen.Add(dialog.Text & ": " & If(message IsNot Nothing, CStr(message.GetValue(dialog)), dialog.Controls.OfType(Of TextBox)().First().Text))
            Dim button = dialog.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = buttonText)
            If button IsNot Nothing Then button.PerformClick() Else dialog.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
