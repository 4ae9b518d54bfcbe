' Hosts a web browser whose content depends on the shared busFormDialogName: a list of translation
' memory matches ("tmCompanion"), an editable paragraph for changing segmentation ("reSegment"),
' an MT connection test ("HTTP_Error") or an MT result ("mtThisSegment"). tmCompanionShown applies
' the bounds saved in companionsPos, sizes the browser and calls tmFormRefresh, which builds the
' HTML for the current view and writes it into the browser. recordPos copies the form's bounds
' back into companionsPos after drags, moves and resizes. The blockEvents and
' companionIsRefreshing flags are raised during these steps so that refreshes don't nest and
' programmatic bounds changes aren't recorded. The OK and Cancel buttons hand their result back
' through docSourceRawNoTags.
Partial Public Class tmCompanion

    ''' <summary>
    ''' The browser always spans the client width. In reSegment mode, or whenever Button1 is shown,
    ''' 60 px stay free below it for the button row; otherwise 8 px stay free, and the bounds are
    ''' saved only when recordIt is True, as ResizeEnd passes.
    ''' </summary>
    Public Sub resizetmCompanionBrowser(recordIt As Boolean)
        If WebBrowserTM.Width <> Me.ClientSize.Width Then WebBrowserTM.Width = Me.ClientSize.Width
        If busFormDialogName = "reSegment" Or Button1.Visible Then
            WebBrowserTM.Height = Me.ClientSize.Height - 60
        Else
            WebBrowserTM.Height = Me.ClientSize.Height - 8
            If recordIt Then recordPos()
        End If
    End Sub
    ''' <summary>
    ''' Distance from the form's top-left corner to the pointer at mouse down, so that while
    ''' dragging the form keeps the same grab point under the pointer.
    ''' </summary>
    Private mouseOffset As Point
    ''' <summary>
    ''' Screen position of the pointer at mouse down; MouseUp sets its X to -9999 as a marker once a
    ''' drag has been saved.
    ''' </summary>
    Private originalMouseOffset As Point
    ''' <summary>
    ''' Example: form at (100,50) and pointer at (130,60) give an offset of (30,10); moving the
    ''' pointer to (200,80) then places the form at (170,70).
    ''' </summary>
    Private Sub Me_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        mouseOffset = New Point(MousePosition.X - Me.Location.X, MousePosition.Y - Me.Location.Y)
        originalMouseOffset = MousePosition
        isFormMouseDown = True
    End Sub
    Private Sub Me_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown Then
            Me.Left = MousePosition.X - mouseOffset.X
            Me.Top = MousePosition.Y - mouseOffset.Y
            ' Only horizontal movement counts, and mouseMoved keeps the largest distance seen, so
            ' a drag that comes back to its start still counts as moved.
            If Math.Abs(MousePosition.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(MousePosition.X - originalMouseOffset.X)
        End If
    End Sub
    ''' <summary>
    ''' A drag is saved only if it went more than 5 px horizontally from the press point. Setting X
    ''' to -9999 and mouseMoved to 0 means no second save happens until MouseDown sets a new press
    ''' point.
    ''' </summary>
    Private Sub Me_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                If mouseMoved > 5 Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    recordPos()
                End If
            End If
            isFormMouseDown = False
        End If
    End Sub
    Private isFormMouseDown As Boolean
    Private mouseMoved As Integer
    Public Sub New()
        ' Set as the designer sets it: changed in Load, once the window exists, Mono would create
        ' the window again and leave the first one getting messages after the form is disposed.
        ShowInTaskbar = False
    End Sub

    ''' <summary>
    ''' Does nothing while a refresh runs or while the application closes. When the saved width and
    ''' height are both 0, the defaults are Solnorix's left and width, top 0 and height 600; the
    ''' four values then go through sanitizeSizes before they are applied.
    ''' </summary>
    Public Sub tmCompanionShown()
        If companionIsRefreshing Or applicationIsClosing Then Exit Sub
        ' Keeps LocationChanged from recording the intermediate bounds while Left, Top, Width and
        ' Height are set one after another.
        blockEvents = True
        If busFormDialogName = "tmCompanion" Then
            If companionsPos(2) = 0 And companionsPos(3) = 0 Then
                companionsPos(0) = Solnorix.Left
                companionsPos(1) = 0
                companionsPos(2) = Solnorix.Width
                companionsPos(3) = 600
            End If
            sanitizeSizes(companionsPos(0), companionsPos(1), companionsPos(2), companionsPos(3), "tmCompanion")
            Me.Left = companionsPos(0)
            Me.Top = companionsPos(1)
            Me.Width = companionsPos(2)
            Me.Height = companionsPos(3)
            recordPos()
        End If
        resizetmCompanionBrowser(False)
        ' A name of two or more characters means a view is selected. The IndexOf test matches
        ' whenever the name occurs anywhere in the list string.
        If busFormDialogName.Length > 1 Then
            tmFormRefresh()
            If "reSegment,mtThisSegment,".IndexOf(busFormDialogName) > -1 Then Me.BringToFront()
        End If
        blockEvents = False
    End Sub

    Private Sub tmCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        tmCompanionShown()
        ' Closing stays cancelled until the form has been shown once.
        doNotCloseForm = False
    End Sub
    ''' <summary>
    ''' Layout of companionsPos: 0 is left, 1 top, 2 width, 3 height. Skipped in reSegment mode so
    ''' that dialog's fixed 750x550 bounds never replace the saved ones, and skipped while
    ''' blockEvents is set.
    ''' </summary>
    Public Sub recordPos()
        If busFormDialogName = "reSegment" Or blockEvents Then Exit Sub
        companionsPos(0) = Me.Left
        companionsPos(1) = Me.Top
        companionsPos(2) = Me.Width
        companionsPos(3) = Me.Height
    End Sub

    ''' <summary>
    ''' Each view block below tests busFormDialogName on its own, and the HTML it leaves behind is
    ''' written into the browser at the end. companionIsRefreshing keeps a nested call from starting
    ''' a second build.
    ''' </summary>
    Public Sub tmFormRefresh()
        Dim HTML As String = ""
        Dim sfNoHTML As String = ""
        Dim ThisAlt As String = ""
        Dim uNoHTML As String
        If companionIsRefreshing Then Exit Sub
        companionIsRefreshing = True
        blockEvents = True

        With WebBrowserTM
            If .Left <> 0 Then .Left = 0
            If busFormDialogName = "HTTP_Error" Then
                .Top = 0
                ' "~" in the message becomes a line break. The window title shows the MT channel's
                ' id, read from its definition between "[id=" and "]".
                thisEntry = wReplace(thisEntry, "~", "<br>", 0, 0, 0)
                HTML = MachineTranslation.findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                Me.Text = "Testing a connection with MT: " & HTML
                HTML = htmlDocTable & thisEntry & "</div></body></html>"
                Me.Height = 600
                .Height = Me.ClientSize.Height
            End If
            If busFormDialogName = "reSegment" Then
                If .Top <> 0 Then
                    .Top = 0
                    .Height = Me.ClientSize.Height - 4
                End If
                Me.Cursor = Cursors.Default
                Me.Text = "Change segmentation in this paragraph (add or remove line breaks)"
                ' Fixed dialog 50 px right of and 100 px below the main window. The buttons sit 10
                ' px under the browser, Help, OK and Cancel at 240, 160 and 80 zoomed pixels from
                ' the right edge, and the label runs from x=10 to just left of Help.
                Me.Left = Solnorix.Left + 50
                Me.Top = Solnorix.Top + 100
                Me.Width = 750
                Me.Height = 550
                .ScrollBarsEnabled = True
                .Height = Me.ClientSize.Height - 60
                .Width = Me.ClientSize.Width
                setCtrl(Button1, .Height + 10, Me.ClientSize.Width - reZoom(160), -70, 32, "OK", "", -1)
                setCtrl(Button2, .Height + 10, Me.ClientSize.Width - reZoom(80), -70, 32, "Cancel", "", -1)
                setCtrl(Button3, .Height + 10, Me.ClientSize.Width - reZoom(240), -70, 32, "Help", "", -1)
                setCtrl(Label1, .Height + 10, 10, Button3.Left - 12, 50, "Add or remove line breaks (Add=Enter, Remove=Delete).", "", -1)
                HTML = docSourceRawNoTags
                ' Pairs separated by commas, with a colon between search and replacement: the
                ' paragraph becomes editable, {pAr} marks become paragraph breaks, <br> and the
                ' key handler are removed, and a width of 49% becomes 100%.
                MachineTranslation.ListReplace(HTML, "contenteditable=""false"":contenteditable=""true"",{pAr}:</p><p>,<br>:,49%;:100%;,onkeydown=""processKey(event)"":,", 1)
                ' The browser is reset to an empty document, with a wait after each step, before
                ' writeIntoWebBrowser receives the HTML at the end.
                .Navigate("about:blank")
                waitUntilWebbrowserLoaded(WebBrowserTM)
                .Document.OpenNew(False)
                .Document.Write("<html><body></body></html>")
                waitUntilWebbrowserLoaded(WebBrowserTM)
            End If

            If busFormDialogName = "tmCompanion" Then
                ' The window chrome is changed only on the first refresh in this view, when the
                ' browser is not yet at Top 8.
                If .Top <> 8 Then
                    .Top = 8
                    Me.BackColor = selectedTabBackColor
                    Me.ControlBox = False
                    Me.Text = ""
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
                    .Height = Me.ClientSize.Height - 4
                    WebBrowserTM.WebBrowserShortcutsEnabled = True
                    Button1.Visible = False
                End If
                catClipText = ""
                ' uNoHTML keeps the escaped segment with its tags still attached for
                ' restoreTagsAfterHighlight. ThisAlt keeps the space-padded copy, because
                ' htmlFuzzyMark changes its arguments and every TU must be compared against a
                ' fresh one.
                sfNoHTML = MachineTranslation.escapeXML_HTML(sourceAsSeenInBrowser)
                uNoHTML = sfNoHTML
                MachineTranslation.separatePtxTags(sfNoHTML)
                sfNoHTML = Space(1) & sfNoHTML.Trim & Space(1)
                ThisAlt = sfNoHTML
                Dim pStart As Integer, pEnd As Integer, xTempS As String
                HTML = ""

                ' In a TU entry, w03 found after index 3 gives pStart above 5. The payload runs
                ' from there to the next w02, or to the end of the entry when none follows.
                For txt = 0 To tmTUs.Length - 1
                    If tmTUs(txt).Length > 4 Then
                        pStart = tmTUs(txt).IndexOf(w03, 3) + 1
                    Else
                        pStart = 0
                    End If
                    If pStart > 5 Then
                        pEnd = tmTUs(txt).IndexOf(w02, pStart - 1) + 1
                        If pEnd <= pStart Then pEnd = tmTUs(txt).Length + 1
                        ' w09 padded with tabs to a width of 12 is appended, so short payloads
                        ' still split into fields 4 (TM source) and 6 (TM target).
                        sfNoHTML = wMid(tmTUs(txt), pStart + 1, pEnd - pStart - 1) & w09.PadRight(12, cTab)
                        zg = sfNoHTML.Split(New Char() {cTab})
                        ' Tags in both fields are converted when either field contains "&t", so
                        ' source and target keep the same tag form.
                        If zg(4).IndexOf("&t") > -1 Or zg(6).IndexOf("&t") > -1 Then
                            zg(4) = convertWFCtagsToXLIFF(zg(4))
                            zg(6) = convertWFCtagsToXLIFF(zg(6))
                        End If
                        zg(4) = MachineTranslation.escapeXML_HTML(zg(4))
                        zg(6) = MachineTranslation.escapeXML_HTML(zg(6))
                        xTempS = zg(4)
                        MachineTranslation.separatePtxTags(zg(4))
                        zg(4) = Space(1) & zg(4).Trim & Space(1)
                        sfNoHTML = ThisAlt
                        ' Each text is marked against the other, once in each direction. The tag
                        ' spacing is then restored, and the w06/w07 marks become yellow spans.
                        MachineTranslation.htmlFuzzyMark(sfNoHTML, zg(4))
                        MachineTranslation.htmlFuzzyMark(zg(4), sfNoHTML)
                        restoreTagsAfterHighlight(uNoHTML, sfNoHTML)
                        restoreTagsAfterHighlight(xTempS, zg(4))
                        If sfNoHTML.IndexOf(w06) > -1 Then
                            sfNoHTML = wReplace(sfNoHTML, w06, "<span style=""color:#010101; background-color: yellow;"">", 0, 0, 0)
                            sfNoHTML = wReplace(sfNoHTML, w07, "</span>", 0, 0, 0)
                        End If
                        sfNoHTML = sfNoHTML.Trim
                        If zg(4).IndexOf(w06) > -1 Then
                            zg(4) = wReplace(zg(4), w06, "<span style=""color:#010101; background-color: yellow;"">", 0, 0, 0)
                            zg(4) = wReplace(zg(4), w07, "</span>", 0, 0, 0)
                        End If
                        zg(4) = zg(4).Trim
                        ' For entries containing "TM 100" the document row is left out.
                        If tmTUs(txt).IndexOf("TM 100") = -1 Then
                            HTML = HTML & "<tr style=""color: black; background-color: #EBEBEB;"">"
                            HTML = HTML & "<td valign=""top"">Document:</td><td>" &
                              sfNoHTML & "</td></tr>"
                        End If
                        If zg(4).IndexOf(lessThan) > -1 Then
                            zg(4) = MachineTranslation.convertXLIFFtagsToInputs(zg(4))
                            zg(6) = MachineTranslation.convertXLIFFtagsToInputs(zg(6))
                        End If
                        ' Four characters from position 3 of the entry are shown as the match
                        ' percentage, followed by the TU's parameters.
                        HTML = HTML & "<tr style=""background-color:white; color:#61696E;""><td>TM Data:</td><td valign=top>" & wMid(tmTUs(txt), 3, 4) &
                          "% • " & MachineTranslation.escapeXML_HTML(getTUparams(wMid(tmTUs(txt), pStart + 1, pEnd -
                                                                                   pStart - 1), False)) &
                          "</td></tr>"
                        HTML = HTML & "<tr style=""color: black; background-color:" & htmlColor(editorSourceColorBack) & ";""><td valign=""top"" width=""8%"">TM&nbsp;source:</td><td width=""92%"">" & zg(4) & "</td></tr>"
                        HTML = HTML & "<tr style=""color: black; background-color:" & htmlColor(editorTarget100ColorBack) & ";""><td valign=""top"" width=""8%"">TM&nbsp;target:</td><td width=""92%"">" & zg(6) & "</td></tr>"
                    ElseIf txt > 2 Then
                        Exit For
                    End If
                    ' A thin spacer row is added only when the next entry is also a TU.
                    If txt < tmTUs.Length - 1 AndAlso tmTUs(txt + 1).Length > 5 Then
                        If tmTUs(txt + 1).IndexOf(w03, 3) + 1 > 5 Then _
                            HTML = HTML & "<tr style=""height:6px;""><td colspan=""2"" style=""size:xx-small;"">&nbsp;</td></tr>"
                    End If
                Next
                If HTML.Length > 1 Then
                    HTML = htmlDocTable & HTML
                Else
                    HTML = htmlDocTable & "<tr style="" color:" & htmlColor(concordanceGrayColor) & ";""><td width=100%>"
                    If Not Solnorix.WebBrowserTarget.Visible Then
                        HTML = HTML & "Start a translation session to see matching TM units displayed here, if applicable."
                    Else
                        ' companionRec counts how often the full no-match message has been shown;
                        ' after 8 times only the shrug is shown.
                        If companionRec < 8 Then
                            HTML = HTML & "Sorry, no Translation Memory unit matches your segment.<br><br>¯\_(ツ)_/¯"
                            companionRec = companionRec + 1
                        Else
                            HTML = HTML & "¯\_(ツ)_/¯"
                        End If
                    End If
                    HTML = HTML & "</td></tr>"
                End If
                HTML = HTML & "</table>"
                If WebBrowserTM.Document Is Nothing Then _
                  HTML = HTML & "</body></html>"
                Button1.Visible = False
                Button2.Visible = False
                Button3.Visible = False
                Label1.Visible = False
            End If

            ' Wraps the MT text in a complete page, with the browser at the top and the close box
            ' back.
            If busFormDialogName = "mtThisSegment" Then
                HTML = htmlHeader & "</head>" & bodyHTML & thisEntry & "</body></html>"
                Me.ControlBox = True
                WebBrowserTM.Top = 0
            End If
            writeIntoWebBrowser(HTML, WebBrowserTM)
            WebBrowserTM.Visible = True
        End With
        resizetmCompanionBrowser(False)
        blockEvents = False
        companionIsRefreshing = False
    End Sub
    ''' <summary>
    ''' For tags written as lessThan + n + moreThan with n from 1 to 254, a space next to the tag in
    ''' separatedSegment is turned into the w05 placeholder when the original had no space there,
    ''' stepping past a w06 or w07 mark if one was inserted in between. Placeholders keep every
    ''' position valid during the loop, and all of them are removed at the end. Example: original
    ''' "word&lt;3&gt;" and separated "word &lt;3&gt;" become "word&lt;3&gt;".
    ''' </summary>
    Public Sub restoreTagsAfterHighlight(originalSegment As String, ByRef separatedSegment As String)
        Dim ot As Integer, st As Integer
        For t = 1 To 254 'restore the tags
            ot = (originalSegment.IndexOf(lessThan & (t) & moreThan) + 1) : st =
                (separatedSegment.IndexOf(lessThan & (t) & moreThan) + 1)
            ' A tag within the first two characters has no preceding character to check, so it is
            ' left as it is.
            If ot > 2 And st > 2 Then
                If (Not wMid(originalSegment, ot - 1, 1) = Space(1)) Then
                    If wMid(separatedSegment, st - 1, 1) = w06 Then st = st - 1 'the tag was preceded by the inserted span start mark
                    If wMid(separatedSegment, st - 1, 1) = Space(1) Then _
                      writeToString(separatedSegment, st - 1, 1, w05) 'and the span start mark was inserted after the preceding space
                End If
                ' The position moves to the tag's last character. Tags with two-digit numbers take
                ' one more character, and three-digit numbers one more again.
                ot = (ot + 2) : st = (st + 2)
                If t > 9 Then ot = (ot + 1) : st = (st + 1)
                If t > 99 Then ot = (ot + 1) : st = (st + 1)
                ' Runs only when a character follows the tag's closing mark.
                If (Not wMid(originalSegment, ot + 1, 1) = Space(1)) And st < (separatedSegment.Length - 1) Then
                    If wMid(separatedSegment, st + 1, 1) = w07 Then st = st + 1 'the tag was followed by the inserted span end mark
                    If wMid(separatedSegment, st + 1, 1) = Space(1) Then _
                      writeToString(separatedSegment, st + 1, 1, w05) 'and the span end mark was inserted before the following space
                End If
            End If
        Next
        If separatedSegment.IndexOf(w05) > -1 Then separatedSegment = wReplace(separatedSegment, w05, "", 0, 0, 0)
    End Sub
    Private Sub tmCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        currentFormFocus = ""
    End Sub
    Private Sub tmCompanion_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The controls are built only if they don't exist yet. The icon is taken from
        ' gloCompanion's icon handle.
        If Label1 Is Nothing Then InitializeComponent()
        Application.EnableVisualStyles()
        Dim o As IntPtr : o = gloCompanion.Icon.Handle : Me.Icon = Icon.FromHandle(o)
        resetControls(Me, True)
    End Sub
    Private Sub tmCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        resizetmCompanionBrowser(True)
    End Sub
    Private Sub tmCompanion_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' While doNotCloseForm is set, closing is refused; Shown, OK and Cancel clear it.
        If doNotCloseForm Then
            e.Cancel = True
        Else
            currentFormFocus = ""
        End If
    End Sub
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        blockEvents = True
        doNotCloseForm = False
        ' In reSegment mode the edited paragraph is read back from the element with id "segment"
        ' and left in docSourceRawNoTags for the caller.
        If busFormDialogName = "reSegment" Then docSourceRawNoTags = WebBrowserTM.Document.GetElementById("segment").InnerHtml
        blockEvents = False
        Me.Close()
    End Sub
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' The string "canCelled" in docSourceRawNoTags tells the caller the dialog was dismissed.
        docSourceRawNoTags = "canCelled"
        doNotCloseForm = False
        Me.Close()
    End Sub
    Private Sub tmCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        ' Focus on the form or its browser also empties catClipText; the text box and Button1 only
        ' set the focus name.
        currentFormFocus = "tmCompanion"
        catClipText = ""
    End Sub
    Private Sub WebBrowserTM_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserTM.GotFocus
        currentFormFocus = "tmCompanion"
        catClipText = ""
    End Sub
    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        currentFormFocus = "tmCompanion"
    End Sub
    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        currentFormFocus = "tmCompanion"
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If busFormDialogName = "reSegment" Then _
            WfMessageBox("What you see is a whole paragraph in the original document.~~That paragraph may have multiple segments.~Segments in this display are rendered as lines.~~You can join lines (delete line breaks bewteen lines with Delete or Backspace), or split lines (introduce a line break with Enter). That will change segmentation.", 0, "+Tools")
    End Sub
    Private Sub tmCompanion_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' Saves the position only in the companion view and only for moves not made by the code
        ' itself.
        If blockEvents Or busFormDialogName <> "tmCompanion" Then Exit Sub
        recordPos()
    End Sub
    Private Sub tmCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        ' A change of BackgroundImageLayout re-applies the saved bounds and the browser size
        ' through tmCompanionShown, which also refreshes the content when a view is selected.
        tmCompanionShown()
        companionIsRefreshing = True
        tmFormRefresh()
        companionIsRefreshing = False
    End Sub
End Class
