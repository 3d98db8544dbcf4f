' Automates a save-and-print sequence on a Delivery Dashboard page in the form's active WebView2
' by injecting JavaScript and reading back what it returns. The save handler reads the selected
' branch office and article count, asks the user to confirm, clicks the page's Save button, clicks
' Save inside the resulting popup, polls until the popup text is gone, then clicks Print. Each
' step is its own ExecuteScriptAsync call, and its string result is checked by substring; a failed
' step shows a message and ends the sequence. A second handler dumps the page's buttons and
' matching popup containers as JSON into an inspection dialog, and a helper polls for a button by
' its text until a timeout.
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class APT
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The checks before the Try return without touching the button. Every later Return, including
    ''' those after a No or a failed step, still runs the Finally block, which re-enables the button
    ''' and resets its caption.
    ''' </summary>
    Private Async Sub btnSaveArt_Click(sender As Object, e As EventArgs) Handles btnSaveArt.Click
        Dim web As WebView2 = ActiveWebView

        ' CoreWebView2 is Nothing until the control has finished initializing, so no script can
        ' run before that.
        If web Is Nothing OrElse web.CoreWebView2 Is Nothing Then Return

        Dim currentUrl As String = web.CoreWebView2.Source
        ' The match is a case-insensitive substring test, so any URL containing that path passes,
        ' including ones with query strings or deeper routes.
        If String.IsNullOrEmpty(currentUrl) OrElse Not currentUrl.ToLower().Contains("delivery/dashboard") Then
            MessageBox.Show("Delivery Dashboard page is not active. Please open Delivery Dashboard first.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Disabling the button keeps a second click from starting an overlapping run while the
        ' awaits are pending.
        btnSaveArt.Enabled = False
        btnSaveArt.Text = "Processing..."

        Try
            ' The branch office comes from the Angular Material select's displayed text, or else
            ' from the first native select's chosen option. The count is the full text of the
            ' first leaf element containing 'Count of Article', so it keeps its label, e.g. 'Count
            ' of Article : 12'.
            Dim jsCheckBo As String = "  
        (function() {  
            let bo = '';  
            let matVal = document.querySelector('mat-select .mat-select-value-text, mat-select .mat-select-value');  
            if (matVal && matVal.innerText.trim()) {  
                bo = matVal.innerText.trim();  
            } else {  
                let sel = document.querySelector('select');  
                if (sel && sel.options && sel.selectedIndex >= 0) {  
                    bo = sel.options[sel.selectedIndex].text.trim();  
                }  
            }  

            let count = '0';  
            let allElements = Array.from(document.querySelectorAll('*'));  
            let countEl = allElements.find(el => el.children.length === 0 && el.innerText && el.innerText.includes('Count of Article'));  
              
            if (countEl) {  
                count = countEl.innerText.trim();  
            }  

            return JSON.stringify({ boName: bo, articleCount: count });  
        })();  
        "

            ' The script returns a string built by JSON.stringify, and ExecuteScriptAsync
            ' JSON-encodes that again, so the result arrives as a quoted literal with escaped
            ' inner quotes, like "{\"boName\":\"North\",...}".
            Dim resultJson As String = Await web.CoreWebView2.ExecuteScriptAsync(jsCheckBo)

            ' Trimming the outer quote and whitespace and replacing \" with a plain quote turns
            ' the example into {"boName":"North",...}. Other escapes such as \n or \\ stay as
            ' literal text.
            Dim cleanJson As String = resultJson.Trim(ControlChars.Quote, " "c, ControlChars.Cr, ControlChars.Lf).Replace("\""", """")
            Dim selectedBo As String = ""
            ' This default is shown in the confirmation when the count field is missing or empty.
            Dim countText As String = "Count of Article : 0"

            If cleanJson.Contains("boName") Then
                ' Each capture runs to the next quote, and + needs at least one character, so an
                ' empty boName leaves selectedBo as "". A name that itself contains a quote is cut
                ' short at that quote.
                Dim matchBo As Match = Regex.Match(cleanJson, """boName""\s*:\s*""([^""]+)""")
                Dim matchCount As Match = Regex.Match(cleanJson, """articleCount""\s*:\s*""([^""]+)""")

                If matchBo.Success Then selectedBo = matchBo.Groups(1).Value
                If matchCount.Success Then countText = matchCount.Groups(1).Value
            End If

            ' The select's placeholder text counts as no selection.
            If String.IsNullOrWhiteSpace(selectedBo) OrElse selectedBo.ToLower().Contains("choose an option") Then
                MessageBox.Show("Please select a Branch Office before proceeding.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Button1 makes Yes the default, so pressing Enter proceeds.
            Dim result As DialogResult = MessageBox.Show("Selected Branch Office: " & selectedBo & ControlChars.CrLf & ControlChars.CrLf & countText & ControlChars.CrLf & ControlChars.CrLf & "Do you want to proceed with saving?", "BO Verification", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

            If result = DialogResult.No Then Return

            btnSaveArt.Text = "Opening Modal..."

            ' The synthetic pointer and mouse button events go to the inner wrapper, and the one
            ' click is the native click on the button, so the page's save handler runs once.
            Dim jsClickSave As String = "
        (function() {
            let bodyTxt = (document.body.innerText || '').toLowerCase();
            if (bodyTxt.includes('invoice to bo') && bodyTxt.includes('articles summary')) {
                return 'SUCCESS_ALREADY_OPEN';
            }

            let btns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""], [role=""button""]'));
            let saveBtn = btns.find(b => {
                let txt = (b.innerText || b.value || b.textContent || '').trim().toLowerCase();
                let isSave = txt === 'save';
                let isVisible = b.offsetWidth > 0 && b.offsetHeight > 0;
                let isEnabled = !b.hasAttribute('disabled') && b.getAttribute('aria-disabled') !== 'true';
                return isSave && isVisible && isEnabled;
            });

            if (saveBtn) { 
                saveBtn.scrollIntoView({ block: 'center' });
                saveBtn.focus();
                let clickTarget = saveBtn.querySelector('.mat-button-wrapper, span') || saveBtn;
                ['pointerdown', 'mousedown', 'mouseup'].forEach(evt => {
                    clickTarget.dispatchEvent(new MouseEvent(evt, { bubbles: true, cancelable: true, view: window, buttons: 1 }));
                });
                if (typeof saveBtn.click === 'function') saveBtn.click();
                return 'SUCCESS'; 
            }
            return 'First Save button not found';
        })();
        "

            ' The script returns SUCCESS_ALREADY_OPEN when the popup text is already on the page.
            ' Contains("SUCCESS") accepts that too, so the flow goes on to the popup's Save
            ' without clicking the main button again.
            Dim clickResult As String = Await web.CoreWebView2.ExecuteScriptAsync(jsClickSave)

            If Not clickResult.Contains("SUCCESS") Then
                MessageBox.Show("Failed to click main Save button.", "APT Notice", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            btnSaveArt.Text = "Saving BO Invoice..."
            ' A fixed pause gives the popup time to render. Nothing checks that it opened before
            ' the next script searches for it.
            Await Task.Delay(1500)

            ' querySelectorAll returns elements in document order, ancestors before descendants,
            ' so taking the last container that holds both phrases favours the innermost or latest
            ' one. With no match it searches the whole body. Unlike the first Save search, this
            ' one does not filter out disabled buttons. Events go first to the button and then to
            ' its first descendant, followed by a native click.
            Dim jsClickSaveModal As String = "
        (function() {
            let allDivs = Array.from(document.querySelectorAll('div, section, mat-card, article'));
            let popupContainers = allDivs.filter(d => {
                let txt = (d.innerText || '').toLowerCase();
                let isVisible = d.offsetWidth > 0 && d.offsetHeight > 0;
                return isVisible && txt.includes('invoice to bo') && txt.includes('articles summary');
            });

            let targetScope = popupContainers.length > 0 ? popupContainers[popupContainers.length - 1] : document.body;
            let candidateBtns = Array.from(targetScope.querySelectorAll('button, input[type=""button""], [role=""button""]'));

            let saveBtn = candidateBtns.find(b => {
                let txt = (b.innerText || b.value || b.textContent || '').trim().toLowerCase();
                let isSave = txt === 'save';
                let isVisible = b.offsetWidth > 0 && b.offsetHeight > 0;
                return isSave && isVisible;
            });

            if (saveBtn) {
                saveBtn.focus();
                
                ['pointerdown', 'mousedown', 'mouseup'].forEach(evt => {
                    saveBtn.dispatchEvent(new MouseEvent(evt, { bubbles: true, cancelable: true, view: window, buttons: 1 }));
                });

                let innerTarget = saveBtn.querySelector('*') || saveBtn;
                if (innerTarget !== saveBtn) {
                    ['pointerdown', 'mousedown', 'mouseup'].forEach(evt => {
                        innerTarget.dispatchEvent(new MouseEvent(evt, { bubbles: true, cancelable: true, view: window, buttons: 1 }));
                    });
                }

                if (typeof saveBtn.click === 'function') saveBtn.click();
                return 'SUCCESS';
            }
            return 'SAVE_BTN_NOT_FOUND';
        })();
        "

            ' On failure the raw result, still in its JSON-quoted form, is shown in the message
            ' for diagnosis.
            Dim modalClickResult As String = Await web.CoreWebView2.ExecuteScriptAsync(jsClickSaveModal)

            If Not modalClickResult.Contains("SUCCESS") Then
                MessageBox.Show("Failed to trigger Save inside the popup modal. Result: " & modalClickResult, "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' Polls up to 20 times at one-second intervals, so it waits roughly 20 seconds plus
            ' script time. The popup counts as closed once the page body no longer contains both
            ' phrases.
            Dim modalClosed As Boolean = False
            For i As Integer = 1 To 20
                Await Task.Delay(1000)

                Dim jsCheckModalState As String = "
            (function() {
                let bodyTxt = (document.body.innerText || '').toLowerCase();
                let isOpen = bodyTxt.includes('invoice to bo') && bodyTxt.includes('articles summary');
                return isOpen ? 'OPEN' : 'CLOSED';
            })();
            "
                ' The result is a quoted JSON string such as "CLOSED", so the substring test works
                ' without unquoting it.
                Dim stateResult As String = Await web.CoreWebView2.ExecuteScriptAsync(jsCheckModalState)

                If stateResult.Contains("CLOSED") Then
                    modalClosed = True
                    Exit For
                End If
            Next

            ' The save inside the popup may still have gone through, so the sequence only warns
            ' and stops before Print.
            If Not modalClosed Then
                MessageBox.Show("Save button was clicked, but the modal popup remained open.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            btnSaveArt.Text = "Triggering Print..."
            ' A short pause lets the page settle after the popup closes before Print is looked
            ' for.
            Await Task.Delay(1000)

            ' The script matches a visible, enabled button whose text is exactly 'print', ignoring
            ' case. It dispatches pointer and mouse events to the button, then to its inner
            ' wrapper or span if there is one, and finally calls the native click.
            Dim jsClickPrint As String = "
        (function() {
            let btns = Array.from(document.querySelectorAll('button, input[type=""button""], [role=""button""]'));
            let printBtn = btns.find(b => {
                let txt = (b.innerText || b.value || b.textContent || '').trim().toLowerCase();
                let isPrint = txt === 'print';
                let isVisible = b.offsetWidth > 0 && b.offsetHeight > 0;
                let isEnabled = !b.hasAttribute('disabled') && b.getAttribute('aria-disabled') !== 'true';
                return isPrint && isVisible && isEnabled;
            });

            if (printBtn) {
                printBtn.scrollIntoView({ block: 'center' });
                printBtn.focus();

                ['pointerdown', 'mousedown', 'mouseup'].forEach(evt => {
                    printBtn.dispatchEvent(new MouseEvent(evt, { bubbles: true, cancelable: true, view: window, buttons: 1 }));
                });

                let innerTarget = printBtn.querySelector('.mat-button-wrapper, span') || printBtn;
                if (innerTarget !== printBtn) {
                    ['pointerdown', 'mousedown', 'mouseup'].forEach(evt => {
                        innerTarget.dispatchEvent(new MouseEvent(evt, { bubbles: true, cancelable: true, view: window, buttons: 1 }));
                    });
                }

                if (typeof printBtn.click === 'function') printBtn.click();
                return 'SUCCESS';
            }
            return 'PRINT_BTN_NOT_FOUND';
        })();
        "
            Dim printResult As String = Await web.CoreWebView2.ExecuteScriptAsync(jsClickPrint)

            ' Reaching this point means the popup closed, so even a Print failure is reported with
            ' the articles already saved.
            If printResult.Contains("SUCCESS") Then
                MessageBox.Show("Articles saved and Print initiated successfully!", "APT Notice", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Articles saved successfully, but failed to click the Print button.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            ' Catches exceptions from any step, such as a failed script call. The Finally block
            ' still restores the button afterwards.
            MessageBox.Show("Error processing Save-BOArticles: " & ex.Message, "APT Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnSaveArt.Enabled = True
            btnSaveArt.Text = "Save-BOArticles"
        End Try
    End Sub

    ''' <summary>
    ''' buttonText is lowercased and placed straight into a single-quoted JavaScript literal, so it
    ''' must not contain a single quote or a backslash. The button's text must match exactly after
    ''' trimming, and the button must be enabled with a non-zero width.
    ''' </summary>
    Private Async Function WaitForAndClickButton(web As WebView2, buttonText As String, timeoutSeconds As Integer) As Task(Of Boolean)
        Dim js As String = "
        (function() {
            let btns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""]'));
            let targetBtn = btns.find(b => (b.innerText || b.value || '').trim().toLowerCase() === '" & buttonText.ToLower() & "');
            if (targetBtn && !targetBtn.disabled && targetBtn.offsetWidth > 0) {
                targetBtn.click();
                return true;
            }
            return false;
        })();
    "
        Dim startTime As DateTime = DateTime.Now
        ' Retries every 500 ms until timeoutSeconds of wall-clock time have passed and returns
        ' True on the first successful click. A timeout of zero or less skips the loop and returns
        ' False.
        While (DateTime.Now - startTime).TotalSeconds < timeoutSeconds
            Dim result As String = Await web.CoreWebView2.ExecuteScriptAsync(js)
            ' The script returns a JSON boolean, so the result text is "true" or "false".
            If result.ToLower().Contains("true") Then Return True
            Await Task.Delay(500)
        End While
        Return False
    End Function

    ''' <summary>
    ''' For each button-like element, records its text, visibility, disabled flag, size, position,
    ''' classes, id, and up to three nearest ancestors that have a class or id or a dialog or modal
    ''' tag. It also lists every div, dialog container or overlay pane whose text holds either popup
    ''' phrase. That phrase test is case-sensitive, unlike the save flow, and the JSON is indented
    ''' by two spaces for reading.
    ''' </summary>
    Private Async Function InspectPageButtons(web As WebView2) As Task
        If web Is Nothing OrElse web.CoreWebView2 Is Nothing Then Return

        Dim script As String = "
    (function() {
        let results = [];
        let allBtns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""], a.btn, [role=""button""]'));
        
        allBtns.forEach((b, index) => {
            let rect = b.getBoundingClientRect();
            let text = (b.innerText || b.value || b.textContent || '').trim();
            
            let parentChain = [];
            let curr = b.parentElement;
            while (curr && curr !== document.body) {
                let tag = curr.tagName.toLowerCase();
                let cls = curr.className || '';
                let id = curr.id || '';
                if (cls || id || tag.includes('dialog') || tag.includes('modal')) {
                    parentChain.push(tag + (id ? '#' + id : '') + (cls ? '.' + String(cls).replace(/\s+/g, '.') : ''));
                }
                curr = curr.parentElement;
            }

            results.push({
                index: index + 1,
                tagName: b.tagName,
                text: text,
                isVisible: (b.offsetWidth > 0 && b.offsetHeight > 0),
                disabled: b.disabled || false,
                dimensions: Math.round(rect.width) + 'x' + Math.round(rect.height),
                position: 'top:' + Math.round(rect.top) + ', left:' + Math.round(rect.left),
                classes: b.className || 'none',
                id: b.id || 'none',
                parents: parentChain.slice(0, 3).join(' > ')
            });
        });

        let popups = Array.from(document.querySelectorAll('div, mat-dialog-container, cdk-overlay-pane'))
            .filter(d => {
                let txt = d.innerText || '';
                return txt.includes('Invoice to BO') || txt.includes('Articles Summary');
            })
            .map(d => ({
                tag: d.tagName,
                id: d.id || 'none',
                class: d.className || 'none',
                innerSnippet: (d.innerText || '').substring(0, 100).replace(/\n/g, ' ')
            }));

        return JSON.stringify({ buttons: results, activePopups: popups }, null, 2);
    })();
    "
        Dim inspection As String = Await web.CoreWebView2.ExecuteScriptAsync(script)
        ' The result is a quoted JSON literal. Trimming the quotes and unescaping \n and \" gives
        ' the dialog readable, indented JSON instead of one escaped line.
        ShowInspectionDialog("Close Bag Inspection", Regex.Unescape(inspection.Trim(""""c)))
    End Function

    Private Async Sub btnInspectCloseBag_Click(sender As Object, e As EventArgs) Handles btnInspectCloseBag.Click
        ' ActiveWebView may be Nothing or not yet initialized, and InspectPageButtons then returns
        ' without showing anything.
        Await InspectPageButtons(ActiveWebView)
    End Sub

End Class
