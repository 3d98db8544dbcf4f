' Inspects the page in the active WebView2 and shows what it finds in a text dialog. The click
' handler runs a JavaScript snippet in the page, which returns the report as indented JSON text.
' WebView2 sends that result back as a JSON-encoded string literal. The handler strips the outer
' quotes and unescapes it, then passes the text to ShowInspectionDialog.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class APT
    Inherits Form

    Private Async Sub btnInspectPage_Click(sender As Object, e As EventArgs) Handles btnInspectPage.Click
        ' The web view is read once here, so the rest of the handler works on the same instance
        ' even if the active view changes during the await.
        Dim targetWebView As WebView2 = Me.ActiveWebView
        ' CoreWebView2 stays Nothing until the control's initialization has finished, and
        ' ExecuteScriptAsync cannot run before then.
        If targetWebView Is Nothing OrElse targetWebView.CoreWebView2 Is Nothing Then
            MessageBox.Show("No active web view available to inspect.", "APT Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Safely update the UI button state to prevent multiple clicks
        btnInspectPage.Enabled = False
        ' The button stays disabled while the script is awaited, so a second click cannot start an
        ' overlapping inspection.
        btnInspectPage.Text = "Inspecting..."

        Try
            ' The script builds four lists: buttons, non-button inputs, selects and links. Only
            ' the first 20 links are kept. An element can appear in two lists; for example, an
            ' a.btn with an href counts as both a button and a link. Index is 1-based within each
            ' list. Text is cut to 50 characters after trimming. The parent walk climbs up to the
            ' body but records only ancestors that have an id or class, or whose tag contains
            ' dialog or modal. It then keeps the nearest three, so a chain of five matching
            ' ancestors shows just the innermost three.
            Dim inspectorScript As String = "
            (function() {
                let report = {
                    pageTitle: document.title,
                    url: window.location.href,
                    totalElementsCount: document.querySelectorAll('*').length,
                    buttons: [],
                    inputs: [],
                    selects: [],
                    links: []
                };

                // Helper to extract common DOM properties
                function getElementInfo(el, index, type) {
                    let rect = el.getBoundingClientRect();
                    
                    let parentChain = [];
                    let curr = el.parentElement;
                    while (curr && curr !== document.body) {
                        let tag = curr.tagName.toLowerCase();
                        let cls = curr.className ? '.' + String(curr.className).trim().replace(/\s+/g, '.') : '';
                        let id = curr.id ? '#' + curr.id : '';
                        if (cls || id || tag.includes('dialog') || tag.includes('modal')) {
                            parentChain.push(tag + id + cls);
                        }
                        curr = curr.parentElement;
                    }

                    return {
                        index: index + 1,
                        elementType: type,
                        tagName: el.tagName,
                        id: el.id || 'N/A',
                        name: el.getAttribute('name') || 'N/A',
                        type: el.getAttribute('type') || 'N/A',
                        text: (el.innerText || el.value || el.textContent || '').trim().substring(0, 50),
                        classes: el.className || 'none',
                        isVisible: (el.offsetWidth > 0 && el.offsetHeight > 0),
                        isDisabled: el.disabled || false,
                        dimensions: Math.round(rect.width) + 'x' + Math.round(rect.height),
                        position: 'top:' + Math.round(rect.top) + ', left:' + Math.round(rect.left),
                        parents: parentChain.slice(0, 3).join(' > ') || 'root'
                    };
                }

                // 1. Inspect all Buttons & Action Items
                let btns = Array.from(document.querySelectorAll('button, input[type=""button""], input[type=""submit""], a.btn, [role=""button""]'));
                btns.forEach((b, idx) => report.buttons.push(getElementInfo(b, idx, 'Button')));

                // 2. Inspect Inputs
                let inputs = Array.from(document.querySelectorAll('input:not([type=""button""]):not([type=""submit""])'));
                inputs.forEach((inp, idx) => report.inputs.push(getElementInfo(inp, idx, 'Input')));

                // 3. Inspect Select Dropdowns
                let selects = Array.from(document.querySelectorAll('select, mat-select'));
                selects.forEach((sel, idx) => report.selects.push(getElementInfo(sel, idx, 'Select')));

                // 4. Inspect Links
                let links = Array.from(document.querySelectorAll('a[href]'));
                links.slice(0, 20).forEach((a, idx) => report.links.push(getElementInfo(a, idx, 'Link')));

                return JSON.stringify(report, null, 2);
            })();
        "

            ' Execute the script asynchronously and wait for the string payload
            Dim resultJson As String = Await targetWebView.CoreWebView2.ExecuteScriptAsync(inspectorScript)

            ' Clean up the returned string (WebView adds escaping quotes and slash layers)
            Dim cleanPayload As String = Regex.Unescape(resultJson.Trim(""""c))

            ' Hand off processing to the dialog method
            ShowInspectionDialog("Webpage Element Details & Properties", cleanPayload)
        Catch ex As Exception
            ' This catches failures from the script call and from unescaping alike, so the user
            ' sees a message and the handler does not stop with an unhandled error.
            MessageBox.Show("Inspection Error: " & ex.Message, "APT Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Always restore the UI state back to normal regardless of errors
            btnInspectPage.Enabled = True
            ' This runs after the awaited call resumes on the UI thread, so the button is
            ' re-enabled on both success and failure.
            btnInspectPage.Text = "Inspect Page Elements"
        End Try
    End Sub

    ' Shows a report in a modal dialog, in a read-only, scrollable, monospaced box.
    Private Sub ShowInspectionDialog(title As String, text As String)
        Using dialog As New Form With {.Text = title, .Width = 800, .Height = 600, .StartPosition = FormStartPosition.CenterParent}
            ' JSON.stringify breaks lines with a bare LF, which a multiline TextBox does not
            ' render as a new line. Splitting on LF and assigning Lines gives one row per JSON
            ' line.
            dialog.Controls.Add(New TextBox With {
                .Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .WordWrap = False,
                .ScrollBars = ScrollBars.Both, .Font = New Font(FontFamily.GenericMonospace, 9.0F),
                .Lines = text.Split(ControlChars.Lf)})
            ' ShowDialog blocks until the user closes the window. Using then disposes the form and
            ' the TextBox it contains.
            dialog.ShowDialog(Me)
        End Using
    End Sub
End Class
