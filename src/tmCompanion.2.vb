''' <summary>
''' A companion window hosting a WebBrowser whose content depends on AppState.busFormDialogName: a
''' table of Translation Memory matches ("tmCompanion"), an editable paragraph with OK, Cancel and
''' Help buttons ("reSegment"), a connection-test message ("HTTP_Error") or a prepared HTML page
''' ("mtThisSegment"). On Shown, tmCompanionShown restores the window geometry saved in
''' AppState.companionsPos and calls tmFormRefresh. tmFormRefresh builds one HTML string for the
''' current mode and writes it into WebBrowserTM. AppState.blockEvents stays True while the code
''' itself moves or resizes the form, so recordPos and the LocationChanged handler do not store
''' those moves; companionIsRefreshing stops nested refreshes. The user's moves, resizes and mouse
''' drags are saved back into companionsPos, and closing is cancelled while AppState.doNotCloseForm
''' is True.
''' </summary>
Public Class tmCompanion

    Public Sub resizetmCompanionBrowser(recordIt As Boolean)
        ' The browser always takes the full client width. Its height leaves 60 px for the button
        ' row in "reSegment" mode or whenever Button1 is showing, and 8 px otherwise.
        With WebBrowserTM
            If .Width <> Me.ClientSize.Width Then .Width = Me.ClientSize.Width
            If AppState.busFormDialogName = "reSegment" Or Button1.Visible = True Then
                .Height = Me.ClientSize.Height - 60
            Else
                .Height = Me.ClientSize.Height - 8
                ' Geometry is recorded only in the branch without buttons, and only when the
                ' caller asks (ResizeEnd passes True).
                If recordIt = True Then
                    recordPos()
                End If
            End If
        End With
    End Sub

    Public Sub tmCompanionShown()

        ' blockEvents is set before any geometry change, so the LocationChanged events raised
        ' below do not overwrite companionsPos partway through.
        If AppState.companionIsRefreshing = True Or AppState.applicationIsClosing Then Return
        AppState.blockEvents = True

        If AppState.busFormDialogName = "tmCompanion" Then
            ' A stored width and height of zero means no geometry has been saved yet. The window
            ' then starts at the main window's left edge, at top 0, with the main window's width
            ' and a height of 600.
            If AppState.companionsPos(2) = 0 And AppState.companionsPos(3) = 0 Then
                AppState.companionsPos(0) = Solnorix.Left
                AppState.companionsPos(1) = 0
                AppState.companionsPos(2) = Solnorix.Width
                AppState.companionsPos(3) = 600
            End If
            AppState.sanitizeSizes(AppState.companionsPos(0), AppState.companionsPos(1), AppState.companionsPos(2), AppState.companionsPos(3), "tmCompanion")
            Me.Left = AppState.companionsPos(0)
            Me.Top = AppState.companionsPos(1)
            Me.Width = AppState.companionsPos(2)
            Me.Height = AppState.companionsPos(3)
            recordPos()
        End If

        resizetmCompanionBrowser(False)

        ' Names of one character or less count as no dialog, so no content is built.
        If AppState.busFormDialogName.Length > 1 Then
            tmFormRefresh()
            ' Membership test against a comma-separated list: these two modes are raised above
            ' other windows after their content is written.
            If "reSegment,mtThisSegment,".IndexOf(AppState.busFormDialogName) > -1 Then
                Me.BringToFront()
            End If
        End If

        AppState.blockEvents = False

    End Sub

    Private Sub tmCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        tmCompanionShown()
        ' Clearing this flag only after showing lets the Closing handler stop cancelling closes
        ' from here on.
        AppState.doNotCloseForm = False

    End Sub

    ''' <summary>
    ''' Stores Left, Top, Width and Height in companionsPos(0) to (3), the same order
    ''' tmCompanionShown reads them back in. It skips "reSegment", whose geometry is fixed in
    ''' tmFormRefresh, and does nothing while blockEvents is True.
    ''' </summary>
    Sub recordPos()

        If AppState.busFormDialogName = "reSegment" Or AppState.blockEvents = True Then Return
        AppState.companionsPos(0) = Me.Left
        AppState.companionsPos(1) = Me.Top
        AppState.companionsPos(2) = Me.Width
        AppState.companionsPos(3) = Me.Height

    End Sub

    ''' <summary>
    ''' Each mode block below fills mySeg, and that text is written into the browser at the end. If
    ''' the dialog name matches no block, mySeg stays empty and is still written. The re-entry guard
    ''' and blockEvents are both cleared only at the very end, so an exception partway through would
    ''' leave them set.
    ''' </summary>
    Public Sub tmFormRefresh()

        Dim w03 As Integer
        Dim w02 As Integer
        Dim x As Integer
        Dim mySeg As String = ""
        Dim txt As String = ""
        Dim noTags As String = ""
        Dim originalTxt As String
        Dim tmSourceTxt As String

        If AppState.companionIsRefreshing = True Then Return
        AppState.companionIsRefreshing = True
        AppState.blockEvents = True

        With WebBrowserTM

            If .Left <> 0 Then .Left = 0

            If AppState.busFormDialogName = "HTTP_Error" Then
                .Top = 0
                ' "~" in the message text becomes an HTML line break.
                AppState.thisEntry = AppState.wReplace(AppState.thisEntry, "~", "<br>", 0, 0, 0)

                mySeg = MachineTranslation.findIniParam(AppState.mtProperties(AppState.mtChannel).mtDef, "[id=", "]")
                Me.Text = "Testing a connection with MT: " & mySeg

                mySeg = AppState.htmlDocTable & AppState.thisEntry & "</div></body></html>"
                Me.Height = 600
                .Height = Me.ClientSize.Height
            End If

            ' Fixed 750 x 550 geometry, offset 50 px right and 100 px down from the main window.
            ' recordPos ignores this mode, so it does not replace the saved companion geometry.
            If AppState.busFormDialogName = "reSegment" Then
                If .Top <> 0 Then
                    .Top = 0
                    .Height = Me.ClientSize.Height - 4
                End If
                Me.Cursor = Cursors.Default
                Me.Text = "Change segmentation in this paragraph (add or remove line breaks)"
                Me.Left = Solnorix.Left + 50
                Me.Top = Solnorix.Top + 100
                Me.Width = 750
                Me.Height = 550
                .ScrollBarsEnabled = True
                .Height = Me.ClientSize.Height - 60
                .Width = Me.ClientSize.Width
                ' Buttons sit 10 px below the browser, at reZoom(80), reZoom(160) and reZoom(240)
                ' from the right edge for Cancel, OK and Help. Label1 runs from x=10 to 12 px
                ' short of the Help button.
                AppState.setCtrl(Button1, .Height + 10, Me.ClientSize.Width - AppState.reZoom(160), -70, 32, "OK", "", -1)
                AppState.setCtrl(Button2, .Height + 10, Me.ClientSize.Width - AppState.reZoom(80), -70, 32, "Cancel", "", -1)
                AppState.setCtrl(Button3, .Height + 10, Me.ClientSize.Width - AppState.reZoom(240), -70, 32, "Help", "", -1)
                AppState.setCtrl(Label1, .Height + 10, 10, Button3.Left - 12, 50, "Add or remove line breaks (Add=Enter, Remove=Delete).", "", -1)
                mySeg = AppState.docSourceRawNoTags
                ' The pairs in this list make the paragraph editable: contenteditable false
                ' becomes true, the {pAr} marker becomes a paragraph break, <br> is removed, 49%
                ' widths become 100%, and the processKey key handler is removed. Button1_Click
                ' later reads the element with id "segment" from this document.
                MachineTranslation.ListReplace(mySeg, _
                        "contenteditable=""false"":contenteditable=""true""," & _
                        "{pAr}:</p><p>," & _
                        "<br>:," & _
                        "49%;:100%;," & _
                        "onkeydown=""processKey(event)"":,", 1)
                ' Loads a blank page and opens an empty document, waiting after each step, so that
                ' a Document exists before the final write.
                .Navigate("about:blank")
                catTool.waitUntilWebbrowserLoaded(WebBrowserTM)
                .Document.OpenNew(False)
                .Document.Write("<html><body></body></html>")
                catTool.waitUntilWebbrowserLoaded(WebBrowserTM)
            End If

            If AppState.busFormDialogName = "tmCompanion" Then
                ' Top = 8 acts as the marker that the tool-window look is already applied. The
                ' block therefore runs once when the form enters this mode, not on every refresh.
                If .Top <> 8 Then
                    .Top = 8
                    Me.BackColor = AppState.selectedTabBackColor
                    Me.ControlBox = False
                    Me.Text = ""
                    Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
                    .Height = Me.ClientSize.Height - 4
                    WebBrowserTM.WebBrowserShortcutsEnabled = True
                    Button1.Visible = False
                End If


                AppState.catClipText = ""
                ' originalTxt keeps the escaped, tag-bearing source for restoreTagsAfterHighlight.
                ' noTags is the separated text padded with one space at each end, the same framing
                ' later given to each TM source.
                txt = MachineTranslation.escapeXML_HTML(AppState.sourceAsSeenInBrowser)
                originalTxt = txt
                MachineTranslation.separatePtxTags(txt)
                txt = " " & txt.Trim & " "
                noTags = txt
                mySeg = ""
                For x = 0 To AppState.tmTUs.Length - 1
                    ' w03 is the 1-based position of the w03 marker, searched from index 3.
                    ' Entries of four characters or fewer get 0.
                    If AppState.tmTUs(x).Length > 4 Then
                        w03 = AppState.tmTUs(x).IndexOf(AppState.w03, 3) + 1
                    Else
                        w03 = 0
                    End If
                    ' Only entries with the marker past position 5 are shown as matches. Any other
                    ' entry ends the loop once x is past 2.
                    If w03 > 5 Then
                        w02 = AppState.tmTUs(x).IndexOf(AppState.w02, w03 - 1) + 1
                        ' With no w02 marker after w03, the payload runs to the end of the entry.
                        ' Example: w03=10 and w02=31 give wMid start 11, length 20.
                        If w02 <= w03 Then w02 = AppState.tmTUs(x).Length + 1
                        txt = AppState.wMid(AppState.tmTUs(x), w03 + 1, w02 - w03 - 1) & AppState.w09.PadRight(12, AppState.cTab)
                        ' w09 padded with tabs to 12 characters is appended before splitting.
                        ' Fields 4 and 6 are used as the TM source and target.
                        AppState.zg = txt.Split(AppState.cTab)
                        If AppState.zg(4).IndexOf("&" & "t") > -1 Or AppState.zg(6).IndexOf("&" & "t") > -1 Then
                            AppState.zg(4) = catTool.convertWFCtagsToXLIFF(AppState.zg(4))
                            AppState.zg(6) = catTool.convertWFCtagsToXLIFF(AppState.zg(6))
                        End If
                        AppState.zg(4) = MachineTranslation.escapeXML_HTML(AppState.zg(4))
                        AppState.zg(6) = MachineTranslation.escapeXML_HTML(AppState.zg(6))
                        ' The escaped TM source is kept with its tags so spacing around them can
                        ' be restored after highlighting.
                        tmSourceTxt = AppState.zg(4)

                        MachineTranslation.separatePtxTags(AppState.zg(4))
                        AppState.zg(4) = " " & AppState.zg(4).Trim & " "

                        ' txt is reset from noTags for each unit because the previous iteration
                        ' overwrote it. htmlFuzzyMark runs in both directions, marking the
                        ' document text against the TM source and the TM source against the
                        ' document text.
                        txt = noTags
                        MachineTranslation.htmlFuzzyMark(txt, AppState.zg(4))
                        MachineTranslation.htmlFuzzyMark(AppState.zg(4), txt)
                        restoreTagsAfterHighlight(originalTxt, txt)
                        restoreTagsAfterHighlight(tmSourceTxt, AppState.zg(4))

                        ' Marker characters w06 and w07 left in the text become opening and
                        ' closing yellow-highlight spans.
                        If txt.IndexOf(AppState.w06) > -1 Then
                            txt = AppState.wReplace(txt, AppState.w06, "<span style=" & """color:#010101; background-color: yellow;""" & ">", 0, 0, 0)
                            txt = AppState.wReplace(txt, AppState.w07, "</span>", 0, 0, 0)
                        End If
                        txt = txt.Trim
                        If AppState.zg(4).IndexOf(AppState.w06) > -1 Then
                            AppState.zg(4) = AppState.wReplace(AppState.zg(4), AppState.w06, "<span style=" & """color:#010101; background-color: yellow;""" & ">", 0, 0, 0)
                            AppState.zg(4) = AppState.wReplace(AppState.zg(4), AppState.w07, "</span>", 0, 0, 0)
                        End If
                        AppState.zg(4) = AppState.zg(4).Trim

                        ' Entries containing "TM 100" get no "Document:" row.
                        If AppState.tmTUs(x).IndexOf("TM 100") = -1 Then
                            mySeg &= "<tr style=""color: black; background-color: #EBEBEB;"">"
                            mySeg &= "<td valign=""top"">Document:</td><td>" & txt & "</td></tr>"
                        End If
                        If AppState.zg(4).IndexOf(AppState.lessThan) > -1 Then
                            AppState.zg(4) = MachineTranslation.convertXLIFFtagsToInputs(AppState.zg(4))
                            AppState.zg(6) = MachineTranslation.convertXLIFFtagsToInputs(AppState.zg(6))
                        End If

                        ' The first data cell shows the four characters from position 3 of the
                        ' entry as a percentage, followed by the unit's parameters taken from the
                        ' same payload.
                        mySeg &= "<tr style=""background-color:white; color:#61696E;"">" & _
                            "<td>TM Data:</td><td valign=top>" & AppState.wMid(AppState.tmTUs(x), 3, 4) & "% • " & _
                            MachineTranslation.escapeXML_HTML(catTool.getTUparams(AppState.wMid(AppState.tmTUs(x), w03 + 1, w02 - w03 - 1), False)) & "</td></tr>"
                        mySeg &= "<tr style=""color: black; background-color:" & _
                            AppState.htmlColor(AppState.editorSourceColorBack) & ";"">" & _
                            "<td valign=""top"" width=""8%"">TM&nbsp;source:</td><td width=""92%"">" & AppState.zg(4) & "</td></tr>"
                        mySeg &= "<tr style=""color: black; background-color:" & _
                            AppState.htmlColor(AppState.editorTarget100ColorBack) & ";"">" & _
                            "<td valign=""top"" width=""8%"">TM&nbsp;target:</td><td width=""92%"">" & AppState.zg(6) & "</td></tr>"
                    Else
                        If x > 2 Then Exit For
                    End If
                    ' A thin spacer row is added only when the next entry passes a test like the
                    ' one in the branch above, so no spacer follows the last shown match.
                    If x < AppState.tmTUs.Length - 1 AndAlso AppState.tmTUs(x + 1).Length > 5 Then
                        If AppState.tmTUs(x + 1).IndexOf(AppState.w03, 3) + 1 > 5 Then
                            mySeg &= "<tr style=" & Chr(34) & "height:6px;" & Chr(34) & "><td colspan=" & Chr(34) & 2 & Chr(34) & " style=" & Chr(34) & "size:xx-small;" & Chr(34) & ">&nbsp;</td></tr>"
                        End If
                    End If
                Next
                If mySeg.Length > 1 Then
                    mySeg = AppState.htmlDocTable & mySeg
                Else
                    mySeg = AppState.htmlDocTable & "<tr style=" & Chr(34) & " color:" & AppState.htmlColor(AppState.concordanceGrayColor) & ";" & Chr(34) & _
                        "><td width=100%>"
                    If Solnorix.WebBrowserTarget.Visible = False Then
                        mySeg &= "Start a translation session to see matching TM units displayed here, if applicable."
                    Else
                        ' The full apology is shown for the first 8 empty results counted in
                        ' companionRec, and only the shrug after that.
                        If AppState.companionRec < 8 Then
                            mySeg &= "Sorry, no Translation Memory unit matches your segment.<br><br>¯\_(ツ)_/¯"
                            AppState.companionRec += 1
                        Else
                            mySeg &= "¯\_(ツ)_/¯"
                        End If
                    End If
                    mySeg &= "</td></tr>"
                End If
                mySeg &= "</table>"
                If WebBrowserTM.Document Is Nothing Then mySeg &= "</body></html>"   ' If the WebBrowserTM document is not established, close the HTML.
                ' Hiding Button1 here also sends later resizes into the 8 px branch of
                ' resizetmCompanionBrowser.
                Button1.Visible = False
                Button2.Visible = False
                Button3.Visible = False
                Label1.Visible = False
            End If

            If AppState.busFormDialogName = "mtThisSegment" Then
                mySeg = AppState.htmlHeader & "</head>" & AppState.bodyHTML & AppState.thisEntry & "</body></html>"
                Me.ControlBox = True
                WebBrowserTM.Top = 0
            End If

            catTool.writeIntoWebBrowser(mySeg, WebBrowserTM)
            WebBrowserTM.Visible = True

        End With

        resizetmCompanionBrowser(False)
        AppState.blockEvents = False
        AppState.companionIsRefreshing = False

    End Sub

    ''' <summary>
    ''' For each tag "&lt;n&gt;" with n from 1 to 254, a space that sits next to the tag in
    ''' separatedSegment, but not in originalSegment, is replaced with the w05 placeholder. A w06 or
    ''' w07 highlight marker beside the tag is stepped over first. Placeholders are removed only
    ''' after the loop, so character positions stay valid for later tags.
    ''' </summary>
    Sub restoreTagsAfterHighlight(originalSegment As String, ByRef separatedSegment As String)

        Dim startTagPosV As Integer
        Dim startTagPosH As Integer
        For x As Integer = 1 To 254
            startTagPosV = originalSegment.IndexOf(AppState.lessThan & x & AppState.moreThan) + 1
            startTagPosH = separatedSegment.IndexOf(AppState.lessThan & x & AppState.moreThan) + 1
            ' Positions are 1-based, so a tag starting at index 0 or 1 is skipped. Example: in
            ' original "ab<3>c", IndexOf gives 2 and the position is 3, and the character before
            ' it is "b". After +2 the position is 5, the ">", so the character after it is "c".
            If startTagPosV > 2 And startTagPosH > 2 Then
                If AppState.wMid(originalSegment, startTagPosV - 1, 1) <> " " Then
                    If AppState.wMid(separatedSegment, startTagPosH - 1, 1) = AppState.w06 Then startTagPosH -= 1
                    If AppState.wMid(separatedSegment, startTagPosH - 1, 1) = " " Then AppState.writeToString(separatedSegment, startTagPosH - 1, 1, AppState.w05)
                End If
                ' Moves to the last character of "<n>": 2 for one digit, 3 for two digits, 4 for three.
                If x < 10 Then
                    startTagPosV += 2
                    startTagPosH += 2
                ElseIf x < 100 Then
                    startTagPosV += 3
                    startTagPosH += 3
                Else
                    startTagPosV += 4
                    startTagPosH += 4
                End If
                ' The length check keeps the look-ahead inside separatedSegment.
                If AppState.wMid(originalSegment, startTagPosV + 1, 1) <> " " And startTagPosH < separatedSegment.Length - 1 Then
                    If AppState.wMid(separatedSegment, startTagPosH + 1, 1) = AppState.w07 Then startTagPosH += 1
                    If AppState.wMid(separatedSegment, startTagPosH + 1, 1) = " " Then AppState.writeToString(separatedSegment, startTagPosH + 1, 1, AppState.w05)
                End If
            End If
        Next
        If separatedSegment.IndexOf(AppState.w05) > -1 Then separatedSegment = AppState.wReplace(separatedSegment, AppState.w05, "", 0, 0, 0)

    End Sub

    Private Sub tmCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        AppState.currentFormFocus = ""
    End Sub

    Private Sub tmCompanion_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Label1 Is Nothing Then
            InitializeComponent()
        End If
        Windows.Forms.Application.EnableVisualStyles()
        ' The icon is built from gloCompanion's icon handle.
        Dim Appricon As IntPtr = gloCompanion.Icon.Handle
        Me.Icon = System.Drawing.Icon.FromHandle(Appricon)

        AppState.resetControls(Me, True)
    End Sub

    Private Sub tmCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd

        resizetmCompanionBrowser(True)

    End Sub

    Private Sub tmCompanion_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        ' While doNotCloseForm is set, every close attempt is cancelled. Button1 and Button2 clear
        ' the flag before they call Close.
        If AppState.doNotCloseForm = True Then
            e.Cancel = True
            Return
        End If

        AppState.currentFormFocus = ""

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        AppState.blockEvents = True
        AppState.doNotCloseForm = False

        If AppState.busFormDialogName = "reSegment" Then
            ' The edited HTML replaces docSourceRawNoTags, the same field the "reSegment" view was
            ' built from.
            AppState.docSourceRawNoTags = WebBrowserTM.Document.GetElementById("segment").InnerHtml
        End If
        AppState.blockEvents = False
        Me.Close()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Cancellation is signalled by putting the literal "canCelled" in place of the edited
        ' text.
        AppState.docSourceRawNoTags = "canCelled"
        AppState.doNotCloseForm = False
        Me.Close()
    End Sub

    Private Sub tmCompanion_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus

        ' currentFormFocus is set by the focus handlers and cleared by HandleDestroyed and
        ' Closing.
        AppState.currentFormFocus = "tmCompanion"
        AppState.catClipText = ""
    End Sub

    Private Sub WebBrowserTM_GotFocus(sender As Object, e As EventArgs) Handles WebBrowserTM.GotFocus
        AppState.currentFormFocus = "tmCompanion"
        AppState.catClipText = ""
    End Sub

    Private Sub TextBox1_GotFocus(sender As Object, e As EventArgs) Handles TextBox1.GotFocus
        AppState.currentFormFocus = "tmCompanion"
    End Sub

    Private Sub Button1_GotFocus(sender As Object, e As EventArgs) Handles Button1.GotFocus
        AppState.currentFormFocus = "tmCompanion"
    End Sub


    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        ' Help text is given only in "reSegment" mode.
        If AppState.busFormDialogName = "reSegment" Then
            Dim msg As String = "What you see is a whole paragraph in the original document." & _
                          "~~That paragraph may have multiple segments." & _
                          "~Segments in this display are rendered as lines." & _
                          "~~You can join lines (delete line breaks bewteen lines with Delete or Backspace), " & _
                          "or split lines (introduce a line break with Enter)." & _
                          " That will change segmentation."
            AppState.WfMessageBox(msg, 0, "+Tools")
        End If

    End Sub

    Private Sub tmCompanion_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' Moves are saved only in TM-match mode and only when the code is not repositioning the
        ' form itself.
        If AppState.blockEvents = False And AppState.busFormDialogName = "tmCompanion" Then recordPos()
    End Sub

    Private Sub tmCompanion_BackgroundImageLayoutChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageLayoutChanged
        ' This layout event is used as a trigger to rerun the Shown logic, which also refreshes
        ' the content when a dialog name is set.
        tmCompanionShown()
        AppState.companionIsRefreshing = True
        tmFormRefresh()
        AppState.companionIsRefreshing = False
    End Sub


    ' Control a dialog by holding down the mouse click anywhere, without losing the buttons.
    Private mouseOffset As Point
    ''' <summary>
    ''' originalMouseOffset is the cursor position at mouse-down. X = -9999 marks a press whose drag
    ''' has already been recorded.
    ''' </summary>
    Private originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    ''' <summary>
    ''' mouseMoved is the largest horizontal distance from the press point during a drag.
    ''' </summary>
    Private mouseMoved As Integer

    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' The offset from the form's corner to the cursor keeps the grab point under the cursor.
        ' Example: cursor (500,300) and form (400,250) give offset (100,50), so moving the cursor
        ' to (520,310) puts the form at (420,260).
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Me.Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Me.Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position
        isFormMouseDown = True
    End Sub

    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If isFormMouseDown Then
            Me.Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Me.Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            ' Only horizontal movement counts toward the drag threshold.
            If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then
                mouseMoved = Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
            End If
        End If
    End Sub

    Private Sub Me_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If isFormMouseDown Then
            If originalMouseOffset.X <> -9999 Then
                ' The position is saved only after more than 5 px of horizontal drag. The counter
                ' is then reset, and the next MouseDown overwrites the -9999 marker.
                If mouseMoved > 5 Then
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    recordPos()
                End If
            End If
            isFormMouseDown = False
        End If
    End Sub

End Class
