' Automates posting bills into a web form shown in the form's active WebView2 control. The button
' handler reads bills.json from the application folder and keeps the entries whose Date matches
' TBdate. For each entry it waits until the page is ready, then ProcessSingleBill injects a chain
' of scripts that choose the payment type, GL code, remarks and amount and then click Insert,
' Submit and Confirm. Every page interaction goes through CoreWebView2.ExecuteScriptAsync, with
' fixed delays or polling loops between scripts so the page has time to react. PrintPdfPages
' prints the current page and falls back to the page's own print function.
Imports System.Web.Script.Serialization
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class APT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Produces text that can sit inside a single-quoted JavaScript string literal. Backslashes are
    ''' doubled first so that the backslashes added by the later replacements are not doubled again;
    ''' for example A'B\C becomes A\'B\\C.
    ''' </summary>
    Private Shared Function EscapeJsText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ' Posts each bill of bills.json whose Date is the date in TBdate, one after another.
    Private Async Sub btnBillsPost_Click(sender As Object, e As EventArgs) Handles btnBillsPost.Click
        ' Returns before the button is disabled, so nothing changes when no view is active or its
        ' CoreWebView2 has not finished initializing.
        Dim web As WebView2 = ActiveWebView
        If web Is Nothing OrElse web.CoreWebView2 Is Nothing Then Return

        ' Disabling the button stops a second click from starting an overlapping run while awaits
        ' are pending; the Finally block restores it on every exit, including the early Returns.
        btnBillsPost.Enabled = False
        btnBillsPost.Text = "Processing..."

        Try
            Dim json As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bills.json"))
            ' Each bill is a flat map of string values. Date is compared as exact text with the
            ' trimmed TBdate, so the formats must match character for character. An entry without
            ' a Date key throws when ToList runs, so the Catch reports it and no bill is posted.
            Dim bills = New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, String)))(json).
                Where(Function(b) b("Date") = TBdate.Text.Trim()).ToList()
            If bills.Count = 0 Then
                MessageBox.Show("No bills found for " & TBdate.Text & ".", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Counts only bills for which ProcessSingleBill reports a Submit click; a bill that
            ' times out at Submit is skipped without ending the run.
            Dim posted As Integer = 0
            For Each bill In bills
                ' A readiness timeout ends the whole run and reports how many bills were posted
                ' before it.
                If Not Await WaitForPageReady(web, 30) Then
                    MessageBox.Show("The bill page did not become ready. " & posted & " bill(s) posted.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                If Await ProcessSingleBill(web, bill("Remarks"), bill("GLCode"), bill("Amount")) Then posted += 1
            Next
            MessageBox.Show(posted & " bill(s) posted.", "APT Notice", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Error processing Bills Post: " & ex.Message, "APT Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnBillsPost.Enabled = True
            btnBillsPost.Text = "Bills Post"
        End Try
    End Sub

    ''' <summary>
    ''' Runs the steps as separate scripts. ExecuteScriptAsync does not wait for the promise an
    ''' async function returns, so each Task.Delay must outlast the timers inside the script before
    ''' it. Returns whether Submit was clicked, as a bill is not posted without it.
    ''' </summary>
    Private Async Function ProcessSingleBill(web As WebView2, remarksText As String, glCode As String, amountText As String) As Task(Of Boolean)

        ' Selects the first option containing 'payment' in the first select and 'cash' in the
        ' second, then types the GL code. Calling the prototype's value setter directly bypasses
        ' any setter defined on the element itself, and the events that follow let page listeners
        ' pick up the text. The script's own timers total about 600 ms.
        Dim setPaymentAndGlScript As String = "
        (async function() {
            function triggerEvents(el) {
                if (!el) return;
                el.dispatchEvent(new Event('input', { bubbles: true }));
                el.dispatchEvent(new Event('change', { bubbles: true }));
                el.dispatchEvent(new Event('blur', { bubbles: true }));
            }

            let selects = document.querySelectorAll('select');
            if (selects.length > 0) {
                let opt = Array.from(selects[0].options).find(o => (o.text || o.value).toLowerCase().includes('payment'));
                if (opt) { selects[0].value = opt.value; triggerEvents(selects[0]); }
            }
            await new Promise(r => setTimeout(r, 300));

            if (selects.length > 1) {
                let opt = Array.from(selects[1].options).find(o => (o.text || o.value).toLowerCase().includes('cash'));
                if (opt) { selects[1].value = opt.value; triggerEvents(selects[1]); }
            }
            await new Promise(r => setTimeout(r, 300));

            let glInp = document.getElementById('glcode');
            if (glInp) {
                glInp.focus();
                let nativeInputValueSetter = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value').set;
                nativeInputValueSetter.call(glInp, '" & EscapeJsText(glCode) & "');
                
                glInp.dispatchEvent(new Event('input', { bubbles: true }));
                glInp.dispatchEvent(new Event('change', { bubbles: true }));
                glInp.dispatchEvent(new KeyboardEvent('keyup', { bubbles: true }));
            }
        })();
    "
        Await web.CoreWebView2.ExecuteScriptAsync(setPaymentAndGlScript)
        ' Four seconds covers the 600 ms of timers and leaves time for the GL suggestion list to
        ' appear.
        Await Task.Delay(4000)

        ' Picks a GL suggestion twice: ArrowDown then Enter on the input, then a click on the
        ' innermost element whose text starts with the code. An element is passed over when one of
        ' its children also starts with the code, so for code 5100 a list item that wraps a span
        ' reading '5100 - Rent' is skipped and the span is clicked.
        Dim selectGlScript As String = "
        (async function() {
            let glInp = document.getElementById('glcode');
            if (glInp) {
                glInp.focus();
                glInp.dispatchEvent(new KeyboardEvent('keydown', { key: 'ArrowDown', keyCode: 40, code: 'ArrowDown', bubbles: true }));
                await new Promise(r => setTimeout(r, 200));
                glInp.dispatchEvent(new KeyboardEvent('keydown', { key: 'Enter', keyCode: 13, code: 'Enter', bubbles: true }));
            }

            let dropdownItem = Array.from(document.querySelectorAll('div, li, span, p, a, mat-option, button')).find(el => {
                let txt = (el.innerText || '').trim();
                let childMatches = Array.from(el.children).some(c => (c.innerText || '').trim().startsWith('" & EscapeJsText(glCode) & "'));
                return txt.startsWith('" & EscapeJsText(glCode) & "') && el.id !== 'glcode' && !childMatches;
            });
            if (dropdownItem) {
                dropdownItem.click();
            }
        })();
    "
        Await web.CoreWebView2.ExecuteScriptAsync(selectGlScript)
        ' One second outlasts the script's 200 ms timer.
        Await Task.Delay(1000)

        ' Fills remarks and amount with the same setter technique, then clicks the button whose
        ' trimmed text equals 'insert' in any case. The script's timers total about 800 ms.
        Dim fillAmountScript As String = "
        (async function() {
            function triggerEvents(el) {
                if (!el) return;
                el.dispatchEvent(new Event('input', { bubbles: true }));
                el.dispatchEvent(new Event('change', { bubbles: true }));
                el.dispatchEvent(new Event('blur', { bubbles: true }));
            }

            let nativeSetter = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value').set;

            let remarksInp = document.getElementById('remarks');
            if (remarksInp) {
                remarksInp.focus();
                nativeSetter.call(remarksInp, '" & EscapeJsText(remarksText) & "');
                triggerEvents(remarksInp);
            }
            await new Promise(r => setTimeout(r, 300));

            let amtInp = document.getElementById('amount');
            if (amtInp) {
                amtInp.focus();
                nativeSetter.call(amtInp, '" & EscapeJsText(amountText) & "');
                triggerEvents(amtInp);
            }
            await new Promise(r => setTimeout(r, 500));

            let btns = Array.from(document.querySelectorAll('button'));
            let insertBtn = btns.find(b => (b.innerText || '').trim().toLowerCase() === 'insert');
            if (insertBtn) insertBtn.click();
        })();
    "
        Await web.CoreWebView2.ExecuteScriptAsync(fillAmountScript)

        ' No fixed delay follows the Insert script; polling for a usable Submit button replaces
        ' it.
        Dim submitted As Boolean = Await WaitForSubmitAndClick(web, 30)
        If submitted Then
            Await Task.Delay(1000)
            ' The Confirm click is not checked, so the return value reflects only whether Submit
            ' was clicked.
            Dim claimScript As String = "
            (function() {
                let btns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""]'));
                let confirmBtn = btns.find(b => (b.innerText || b.value || '').trim().toLowerCase() === 'confirm');
                if (confirmBtn) confirmBtn.click();
            })();
        "
            Await web.CoreWebView2.ExecuteScriptAsync(claimScript)
        End If
        Return submitted
    End Function

    Private Async Function WaitForSubmitAndClick(web As WebView2, timeoutSeconds As Integer) As Task(Of Boolean)
        ' Submit counts as clickable only when it is enabled and has a nonzero size, which
        ' excludes elements hidden with display:none.
        Dim clickScript As String = "
        (function() {
            let btns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""]'));
            let submitBtn = btns.find(b => (b.innerText || b.value || '').trim().toLowerCase() === 'submit');
            
            if (submitBtn && !submitBtn.disabled && submitBtn.offsetWidth > 0 && submitBtn.offsetHeight > 0) {
                submitBtn.click();
                return true;
            }
            return false;
        })();
    "
        Dim startTime As DateTime = DateTime.Now

        ' The timeout is measured in wall-clock time. With 500 ms pauses, a 30-second limit allows
        ' at most about 60 attempts, and fewer when scripts run slowly.
        Do While (DateTime.Now - startTime).TotalSeconds < timeoutSeconds
            ' ExecuteScriptAsync returns the script's result as JSON, so a click yields the text
            ' true and any other outcome yields false.
            Dim res As String = Await web.CoreWebView2.ExecuteScriptAsync(clickScript)
            If res.ToLower().Contains("true") Then
                Return True
            End If
            Await Task.Delay(500)
        Loop
        Return False
    End Function

    Private Async Function WaitForPageReady(web As WebView2, timeoutSeconds As Integer) As Task(Of Boolean)
        ' The page is ready when the first select exists and is enabled and no element with a
        ' spinner or loading class is visible. With no select at all, the expression evaluates to
        ' null, which serializes as null and counts as not ready.
        Dim readyScript As String = "
        (function() {
            let selects = document.querySelectorAll('select');
            let firstSelect = selects.length > 0 ? selects[0] : null;
            let isSelectAvailable = firstSelect && !firstSelect.disabled;

            let loaders = Array.from(document.querySelectorAll('.spinner, .loading, [class*=""spinner""], [class*=""loading""]'));
            let isSpinning = loaders.some(l => l.offsetWidth > 0);

            return isSelectAvailable && !isSpinning;
        })();
    "
        Dim startTime As DateTime = DateTime.Now

        Do While (DateTime.Now - startTime).TotalSeconds < timeoutSeconds
            Dim res As String = Await web.CoreWebView2.ExecuteScriptAsync(readyScript)
            If res.ToLower().Contains("true") Then
                ' The extra second lets the page settle before the next bill's scripts run.
                Await Task.Delay(1000)
                Return True
            End If
            Await Task.Delay(1000)
        Loop

        Return False
    End Function

    Private Async Function PrintPdfPages(web As WebView2, pageRange As String) As Task
        ' A True value makes the window.print() fallback below run; it stays False only when
        ' PrintAsync returns Succeeded.
        Dim pdfPrinted As Boolean = False
        Try
            Dim settings As CoreWebView2PrintSettings = web.CoreWebView2.Environment.CreatePrintSettings()
            settings.PageRanges = pageRange
            settings.ShouldPrintHeaderAndFooter = False
            If Await web.CoreWebView2.PrintAsync(settings) <> CoreWebView2PrintStatus.Succeeded Then pdfPrinted = True
        Catch ex As Exception
            ' If PrintAsync throws or does not succeed, the page's own print dialog is used instead.
            pdfPrinted = True
        End Try

        If pdfPrinted Then
            Dim printScript As String = "window.print();"
            Await web.CoreWebView2.ExecuteScriptAsync(printScript)
        End If
    End Function

End Class
