' Drives the editor's periodic work from one WinForms timer and cleans the markup of the segment
' being edited. Timer1_Tick runs every 149 ms and polls shared flags. Deferred actions go through
' timerFunctionNumber to processTimerFunctionNumber, and pending keystrokes go through
' timedKeyCode to processTimedKeyCode. Roughly once a second it also runs live QA and
' repairHTMLsegment on the target segment, then advances pretranslation and the
' machine-translation channel being watched. repairHTMLsegment writes the cleaned HTML back
' through a browser script and schedules function -23, so the next tick restores the caret and
' resynchronises the cached segment text. Helpers often change mtChannel, so callers keep it in a
' local and restore it afterwards; timerIsStarted is kept in step with each Timer1 Start and Stop.
#Region " Imports "

Imports Microsoft.Win32
Imports System
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Security.Permissions
Imports System.Threading
Imports System.Diagnostics
Imports System.Text.Encoding
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

#End Region ' Imports

Partial Public Class Solnorix
    Inherits Form

    ''' <summary>
    ''' Pass an empty string to repair the live target segment read from WebBrowserTarget. A
    ''' non-empty argument only has its links stripped and is then returned through ByRef. Each
    ''' cleanup step below rewrites thisSegment and sets needToCorrectMarkup when it changes
    ''' something. The final block pushes the result back into the browser only if that flag is set.
    ''' </summary>
    Public Sub repairHTMLsegment(ByRef thisSegment As String)

        Dim repSeg, fixedSeg, tagName, tagAttributes As String
        Dim tagStart, tagEnd, dInt, iCrawl As Integer
        Dim r As Integer
        Dim needToCorrectMarkup As Boolean

        ' isRepairing guards against re-entry while the browser is being rewritten. Every path
        ' that gets past this guard clears it again, either at the early exit below or after the
        ' Try block. If that were skipped, no later repair would ever run.
        If AppState.isWYSIWYG Or AppState.isRepairing Then Exit Sub

        AppState.isRepairing = True
        Try
            If thisSegment.Length < 1 Then
                thisSegment = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
            Else
                ' -16 marks a caller-supplied segment. The check after link stripping uses it to
                ' stop there.
                r = -16
            End If

            fixedSeg = ""
            repSeg = ""

            If thisSegment.IndexOf("<a ", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Unlink segment as extensive preview links cause oddities (can crash TW)
                tagName = AppState.grabPairedTag(thisSegment, "<a", tagStart, 1, False)
                ' Each link element found is replaced by what grabTagIfHasAttribute extracts from
                ' it. The loop stops once the element returned is 10 characters or shorter, or
                ' tagStart is no longer positive. tagStart is bumped by one after each replacement
                ' so that the next lookup moves forward.
                While tagName.Length > 10 And tagStart > 0
                    tagAttributes = AppState.grabTagIfHasAttribute(tagName, "<a", " href=", True, 1)
                    ' tagEnd is a one-based position. For a "mailto:" starting at position 5, wMid
                    ' keeps the text from position 12, which is the first character after the
                    ' seven-letter prefix.
                    tagEnd = tagAttributes.IndexOf("mailto:") + 1
                    If tagEnd > 0 Then tagAttributes = AppState.wMid(tagAttributes, tagEnd + 7, -1)
                    thisSegment = AppState.wReplace(thisSegment, tagName, tagAttributes, 0, 0, 0)
                    needToCorrectMarkup = True
                    tagStart += 1
                    tagName = AppState.grabPairedTag(thisSegment, "<a", tagStart, 1, False)
                End While
            End If

            ' Only the empty-argument path, as called from Timer1_Tick, goes on to the full
            ' repair. Nothing is written back to the browser for a caller-supplied segment.
            If r = -16 Then    ' Temporarily suppress HTML-repair function
                AppState.isRepairing = False
                Exit Sub
            End If


            ' Scans dicCommands rows 15 to 50 and stops at the first row whose column 1 is empty.
            ' The first row whose replacement is one of the punctuation marks and whose spoken
            ' form (column 0) occurs in the segment is replaced. The loop then exits, so at most
            ' one punctuation command is applied per call.
            If AppState.dictationMode Then
                tagStart = 15
                While tagStart <= 50 AndAlso AppState.dicCommands(tagStart, 1).Length > 0
                    If ",;:.!?".IndexOf(AppState.dicCommands(tagStart, 1)) > -1 Then
                        If thisSegment.IndexOf(AppState.dicCommands(tagStart, 0), 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                            thisSegment = AppState.wReplace(thisSegment, AppState.dicCommands(tagStart, 0), AppState.dicCommands(tagStart, 1), 0, 0, 1)
                            needToCorrectMarkup = True
                            Exit While
                        End If
                    End If
                    tagStart += 1
                End While
                ' While AppState.dicCommands(tagStart, 1).Length > 0

                If thisSegment.IndexOf(" ") = 0 Then
                    thisSegment = thisSegment.Substring(1)
                    needToCorrectMarkup = True
                End If
                ' Spaces are not deleted inside this loop. They are overwritten with the w05
                ' marker and all markers are removed after the loop, so the comma positions found
                ' by IndexOf stay valid during the scan. The write offsets are one-based: iCrawl -
                ' 1 addresses the character tested at zero-based iCrawl - 2.
                iCrawl = thisSegment.IndexOf(",")
                While iCrawl > -1
                    If iCrawl > 1 AndAlso thisSegment.Substring(iCrawl - 2, 1) = " " Then
                        AppState.writeToString(thisSegment, iCrawl - 1, 1, AppState.w05)
                    End If
                    ' Requires at least four characters after the comma, so that Substring(iCrawl
                    ' + 1, 4) cannot overrun. It also requires the character two places after the
                    ' comma to be an uppercase letter. For "ok, Then", the T is lowered unless the
                    ' built text appears in docSourceRaw; that lookup is how acronyms present in
                    ' the source are kept.
                    If iCrawl < thisSegment.Length - 3 _
                                        AndAlso AppState.listOfLetters.ToUpper.IndexOf(thisSegment(iCrawl + 2)) > -1 Then ' if sentence commencing with coma
                        tagName = " " & thisSegment.Substring(iCrawl + 1, 4)
                        If AppState.docSourceRaw.IndexOf(tagName) = -1 Then    ' and it's not an acronym
                            AppState.writeToString(thisSegment, iCrawl + 3, 1, thisSegment.Substring(iCrawl + 2, 1).ToLower)
                        End If
                        needToCorrectMarkup = True
                    End If
                    iCrawl = thisSegment.IndexOf(",", iCrawl + 1)
                End While
                ' While iCrawl > -1

                If thisSegment.IndexOf(AppState.w05) > -1 Then
                    thisSegment = thisSegment.Replace(AppState.w05, "")
                    needToCorrectMarkup = True
                End If
            End If
            ' If dictationMode

            If thisSegment.IndexOf(AppState.lessThan) > -1 AndAlso thisSegment Like "*" & AppState.lessThan & "[1-9]*" Then
                ' Add contenteditable = false to spanless addable tags
                tagName = "<button id=""tùù"" contenteditable=""false"">''</button>"
                tagStart = thisSegment.IndexOf(AppState.lessThan)
                dInt = 0
                While tagStart > -1 And dInt < 99
                    repSeg = ""
                    tagEnd = thisSegment.IndexOf(AppState.moreThan, tagStart)
                    If tagEnd > tagStart And tagEnd < tagStart + 4 Then
                        iCrawl = tagEnd - 4
                        If iCrawl < 0 Then iCrawl = 0
                        ' Builds a window of up to eight characters that starts four characters
                        ' before the closer. It is clipped at the end of the string, so Substring
                        ' cannot overrun. If the window already contains ">", the tag is treated
                        ' as existing markup and left alone.
                        If iCrawl + 7 >= thisSegment.Length Then
                            r = thisSegment.Length - iCrawl
                        Else
                            r = 8
                        End If
                        ' reduce risks of code run-aways
                        If thisSegment.Substring(iCrawl, r).IndexOf(">") > -1 Then
                            repSeg = ""
                        Else
                            tagAttributes = thisSegment.Substring(iCrawl, r)
                            ' The "''" placeholder in the template receives the matched text, from
                            ' lessThan through moreThan inclusive.
                            repSeg = tagName.Replace("''", thisSegment.Substring(tagStart, tagEnd - tagStart + 1))
                            repSeg = repSeg.Replace("ùù", CStr(dInt))
                            thisSegment = thisSegment.Substring(0, tagStart) & repSeg & thisSegment.Substring(tagEnd + 1)
                            needToCorrectMarkup = True
                        End If
                        ' Else
                        tagEnd = 0
                    End If
                    ' If tagEnd > tagStart And tagEnd < tagStart + 4

                    dInt += 1
                    ' After a wrap, the search skips past the inserted button so the same tag is
                    ' not wrapped twice. Otherwise it moves two characters ahead and searches
                    ' again from one character back.
                    If repSeg.Length > 2 Then
                        tagStart += repSeg.Length
                    Else
                        tagStart += 2
                    End If
                    If tagStart < thisSegment.Length Then
                        tagStart = thisSegment.IndexOf(AppState.lessThan, tagStart - 1)
                    Else
                        tagStart = -1
                    End If
                End While
                ' While tagStart > -1 And dInt < 99
            End If
            ' If >some< tags but not <start

            If thisSegment.IndexOf("<!--StartFragment-->") > -1 Then
                ' Remove <!--StartFragment--> ... <!--EndFragment-->
                thisSegment = thisSegment.Replace("<!--StartFragment-->", "")
                Call ReplaceIfFound(thisSegment, "<!--EndFragment-->", "", 0)
                needToCorrectMarkup = True
            End If

            ' Each pass takes the first table in the segment and replaces the whole table with the
            ' content of its first cell. For "<table><tr><td>X</td></tr></table>", the "<td" is at
            ' one-based 12, tagStart becomes 15 and tagEnd 17, so wMid(tagName, 16, 1) yields "X".
            ' The loop runs at most 16 times.
            If thisSegment.IndexOf("<table", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Avoid the creation of problematic sub-tables
                dInt = 0
                tagName = AppState.grabPairedTag(thisSegment, "<table", 0, 1, False)
                While tagName.Length > 0 And dInt < 16
                    tagStart = AppState.instrTag(1, tagName, "<td", 1, False)
                    tagEnd = 0
                    If tagStart > 0 Then tagStart = tagName.IndexOf(">", tagStart - 1) + 1
                    If tagStart > 0 Then tagEnd = tagName.IndexOf("</td>", tagStart - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If tagEnd > tagStart + 1 Then
                        thisSegment = AppState.wReplace(thisSegment, tagName, AppState.wMid(tagName, tagStart + 1, tagEnd - tagStart - 1), 0, 0, 1)
                        needToCorrectMarkup = True
                    End If
                    ' If tagEnd > tagStart + 1

                    dInt += 1
                    tagName = AppState.grabPairedTag(thisSegment, "<table", 0, 1, False)
                End While

            End If

            ' Replaces a div with the text between its first ">" and its first "</div>". dInt
            ' starts at 1, rises by 4 per success and is passed to grabPairedTag. With the limit
            ' of 16, at most four divs are unwrapped (dInt 1, 5, 9, 13), and the loop ends at the
            ' first div it cannot unwrap.
            If thisSegment.IndexOf("<div", 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                ' Remove divs
                dInt = 1
                tagName = AppState.grabPairedTag(thisSegment, "<div", 0, dInt, False)
                While tagName.Length > 0 And dInt < 16
                    tagStart = tagName.IndexOf(">") + 1
                    tagEnd = tagName.IndexOf("</div>", tagStart - 1, StringComparison.OrdinalIgnoreCase) + 1
                    If tagStart > 0 AndAlso tagEnd > tagStart + 1 Then
                        thisSegment = AppState.wReplace(thisSegment, tagName, AppState.wMid(tagName, tagStart + 1, tagEnd - tagStart - 1), 0, 0, 0)
                        needToCorrectMarkup = True
                        dInt += 4
                        tagName = AppState.grabPairedTag(thisSegment, "<div", 0, dInt, False)
                    Else
                        Exit While
                    End If
                    ' If tagEnd > tagStart + 1
                End While
                ' While tagName.Length > 0 And dInt < 16
            End If
            ' If thisSegment.IndexOf("<div") > -1

            For Each fixedSeg In "<HTML <STYLE <HEAD <SCRIPT".Split(" "c)
                If thisSegment.IndexOf(fixedSeg, 0, StringComparison.OrdinalIgnoreCase) > -1 Then
                    dInt = 0
                    tagName = AppState.grabPairedTag(thisSegment, fixedSeg, 0, 1, False)
                    While tagName.Length > 0 And dInt < 16
                        thisSegment = AppState.wReplace(thisSegment, tagName, "", 0, 0, 0)
                        needToCorrectMarkup = True
                        dInt += 1
                        tagName = AppState.grabPairedTag(thisSegment, fixedSeg, 0, 1, False)
                    End While
                End If
            Next

            ' Passes the flag along with a comma-delimited list of button, span and input opening
            ' and closing tags, which the helper is given to tell apart from other tags.
            AppState.removeNonPlusToolsTags(thisSegment, needToCorrectMarkup, ",<button,</button,<span,</span,<input,")

            ' Every occurrence of w13, and of w10 in the next block, is removed, so the segment
            ' ends up with no such characters.
            If thisSegment.IndexOf(AppState.w13) > -1 Then
                Call ReplaceIfFound(thisSegment, AppState.w13, "", 0)
                needToCorrectMarkup = True
            End If

            If thisSegment.IndexOf(AppState.w10) > -1 Then
                Call ReplaceIfFound(thisSegment, AppState.w10, "", 0)
                needToCorrectMarkup = True
            End If

            ' Visualize white spaces at end of segments
            If thisSegment.Length > 0 AndAlso thisSegment.LastIndexOf(" ") = thisSegment.Length - 1 Then
                myInvokeScript("endOfSegNbsp", False, "")
            End If
            If thisSegment.Length > 2 And (AppState.osType > 0 Or AppState.isDebugger) Then
                If ">".IndexOf(thisSegment(thisSegment.Length - 1)) > -1 Then
                    myInvokeScript("endOfSegNbsp", False, "")
                End If
            End If
            ' If thisSegment.LastIndexOf(" ") = thisSegment.Length - 1

            If needToCorrectMarkup AndAlso WebBrowserTarget.Document.GetElementById("segment") IsNot Nothing Then
                ' provided there is this fix
                fixedSeg = myInvokeScript("getCaret", True, "")
                sCaret = AppState.wIntVal(fixedSeg) - 1
                If sCaret < 1 Then sCaret = 0
                myInvokeScript("updateSegmentInnerHTML", False, thisSegment)
                timerFunctionNumber = -23
            End If
            ' If needToCorrectMarkup And WebBrowserTarget.Document.GetElementById("segment") IsNot Nothing

        Catch ex As Exception
            ' Exceptions are reported through debugSub rather than propagated, and the re-entry
            ' flag is still cleared on the next line.
            debugSub(ex)
        End Try
        AppState.isRepairing = False
    End Sub
    ' end sub repairHTMLsegment

    Public Sub webDeleteCharacterBeforeCursorIf(theChar As String)
        ' Make sure the character is removed (if still there)
        getTextLeftOfCaret()
        ' Relies on getTextLeftOfCaret having just refreshed textLeftOfCaret. The backspace is
        ' sent only while the given character is still the last one left of the caret, so a
        ' repeated call does not delete extra text.
        If textLeftOfCaret.Length > 0 AndAlso CStr(textLeftOfCaret(textLeftOfCaret.Length - 1)) = theChar Then
            mySendKeys("{BACKSPACE}", False)
            setActiveControl(True)
        End If
    End Sub
    ' end sub webDeleteCharacterBeforeCursorIf

    Public Function amongPlaceables() As Boolean
        ' true if something is wrong with the data
        Dim r As Integer

        ' A null root word is normalised to "" and an empty one returns False, so the indexing
        ' below always has a character. There are two tests for True. The first is a capitalised
        ' root that is absent from sourceAsSeenInBrowser, or whose character at a match position
        ' is in LeftWordBorder. The second is a root shorter than three characters that follows
        ' w04 in either of the first two glossary candidate strings.
        If autoCompleteRootWord Is Nothing Then autoCompleteRootWord = ""
        If autoCompleteRootWord.Length < 1 Then Return False

        ' Char.ToUpper leaves digits and punctuation unchanged, so a root starting with one of
        ' them also takes this branch. A root of "Paris" that is absent from the source text
        ' returns True at once.
        If Char.ToUpper(autoCompleteRootWord(0)) = autoCompleteRootWord(0) Then
            ' The first letter is a capital: possible placeable
            r = sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord)  ' case-sensitive search
            If r = -1 Then Return True
            ' Walks every case-sensitive occurrence but stops before the last character of the
            ' source text. The test reads the character at the match position itself.
            While r > -1 And r < sourceAsSeenInBrowser.Length - 1
                If LeftWordBorder.IndexOf(sourceAsSeenInBrowser(r)) > -1 Then Return True
                r = sourceAsSeenInBrowser.IndexOf(autoCompleteRootWord, r + 1)
            End While
        End If
        ' If CStr(autoCompleteRootWord(0)).ToUpper = CStr(autoCompleteRootWord(0))

        If autoCompleteRootWord.Length < 3 Then
            ' On word list: possible placeable
            If gloCandidates(0) Is Nothing Then gloCandidates(0) = ""
            ' A candidate string of four characters or fewer is ignored. Null candidates are first
            ' replaced by "", so the Length checks cannot fail.
            If gloCandidates(0).Length > 4 Then
                If gloCandidates(0).IndexOf(w04 & autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
            End If
            If gloCandidates(1) Is Nothing Then gloCandidates(1) = ""
            If gloCandidates(1).Length > 4 Then
                If gloCandidates(1).IndexOf(w04 & autoCompleteRootWord, 0, StringComparison.OrdinalIgnoreCase) > -1 Then Return True
            End If
            ' If gloCandidates(1).Length > 4
        End If
        ' If autoCompleteRootWord.Length < 3

        Return False
    End Function
    ' end function amongPlaceables

    Public Sub refreshCompanion(theBrowser As WebBrowser)
        ' Trying to reload the browser re-set the control. HTMLpreview.Live("reverse39")
        ' At least the following seems to assure that only WebBrowserSource is refreshed
        Dim sf = theBrowser.Width
        ' The current width is captured first so that the one-pixel shrink around Refresh is
        ' undone exactly.
        theBrowser.Width = sf - 1
        theBrowser.Refresh()
        theBrowser.Width = sf
    End Sub
    ' end sub refreshCompanion

    Public Sub processTimedKeyCode()

        Dim i, j As Integer

        ' For key codes 38 and 40, the special-key handling runs with the timer stopped and the
        ' busy flags reset. mtChannel is kept in i so the handler cannot change it. The timer is
        ' restarted at 149 ms, and timedKeyCode ends as -2, which makes Timer1_Tick return right
        ' after this call and skips the two branches below.
        If " 38 40 ".IndexOf(" " & CStr(timedKeyCode) & " ") > -1 Then
            ' Block up/down scroll in browser - but not in GridView2
            i = mtChannel
            Timer1.Stop()
            timerIsStarted = False
            timerFunctionNumber = 0
            processSpecialKeys(timedKeyCode, True, False, False)
            vbBusy = False
            blockEvents = False
            isPcom = False
            timedKeyCode = 0
            Timer1.Interval = 149
            Timer1.Start()
            timerIsStarted = True
            mtChannel = i
            timedKeyCode = -2
        End If

        ' Values from 1000 to 9999 carry a key code offset by 1000, so 1039 becomes 39.
        If timedKeyCode > 999 And timedKeyCode < 10000 Then
            ' like keypress in target 
            Timer1.Stop()
            timerIsStarted = False
            timerFunctionNumber = 0
            timedKeyCode -= 1000
            If DataGridView2.Visible And DataGridView2.SelectedCells.Count > 0 Then
                ' Close list so that the chosen word is copied/pasted into preSegment, not overwritten by the target char
                ' Looks fat but not simpler to manage
                j = 0
                If acListType = 2 Then
                    j = 1
                ElseIf timedKeyCode = 39 Then
                    ' right arrow
                    j = 1
                End If
                If timedKeyCode > 30 And timedKeyCode < 41 Then
                    j = 2
                End If
                If autoCompleteRootWord.Length < 1 Or j = 2 Then
                    autoCompleteRootWord = myInvokeScript("getLastTwoChars", True, "").Trim
                End If
                i = autoCompleteRootWord.Length
                ' An empty root is replaced by a one-character placeholder, so the last-character
                ' test never indexes an empty string.
                If i < 1 Then
                    autoCompleteRootWord = "ÿ"
                    i = 1
                End If
                If "</*".IndexOf(autoCompleteRootWord(i - 1)) > -1 Then
                    j = 0
                End If
                If acListType = 1 And " 38 40 ".IndexOf(" " & CStr(timedKeyCode) & " ") > -1 Then j = 0 ' exempt Up/down cursor keys from GV2 closure

                ' If you're navigating a TM list, or a possible placeable is involved
                If " 37 38 39 40 ".IndexOf(" " & CStr(timedKeyCode) & " ") > -1 And j > 0 AndAlso amongPlaceables() = False Then
                    ' The list is closed only for keys 37 to 40, only when j is positive, and only
                    ' when amongPlaceables reports False.
                    makeGridView2Visible(False, False)
                End If

                Me.ActiveControl = WebBrowserTarget
                WebBrowserTarget.Select()

                ' Records the current cell so that its position is known after focus has moved to
                ' the target browser.
                If DataGridView2.CurrentCell IsNot Nothing Then
                    ' safeguard obscene data from distrupting processes
                    ' keep track of cell position, and avoid autoEntry of list words if selected in GV1
                    dgvCell.Y = DataGridView2.CurrentCell.RowIndex
                    dgvCell.X = DataGridView2.CurrentCell.ColumnIndex
                End If
            End If
            ' If DataGridView2.Visible And DataGridView2.SelectedCells.Count > 0

            ' may cleverly handle the last key pressed
            processMutedKeys(timedKeyCode)

            ' Focus returns to the target and the busy flags and timedKeyCode are reset after the
            ' key has been handled. The timer is left stopped.
            setActiveControl(True)
            vbBusy = False
            blockEvents = False
            isPcom = False
            timedKeyCode = 0
        End If

        ' To open else line selection. Do not confuse with Ctrl+ keystrokes
        If timedKeyCode = 27 Then
            ' Escape key
            If DataGridView2.Visible Then
                makeGridView2Visible(False, False)
            Else
                Timer1.Stop()
                timerIsStarted = False
                timerFunctionNumber = 0
                i = AppState.showHelp(26, "Escape key pressed", "The Escape key in an opened segment~closes it without committing/saving it.~~Close this segment?", 4, "")
                If i = 6 Then
                    catTool.endTranslation()
                    fileLastTU = 0
                End If
            End If
            timerFunctionNumber = -37
        End If
        ' If timedKeyCode = 27

    End Sub
    ' end sub processTimedKeyCode

    Public Sub processTimerFunctionNumber()

        ' processTimerFunctionNumber() processes time- and delay-dependent functions

        Dim r As Integer

        ' The pending number is copied and cleared before dispatch, so a case can schedule a
        ' follow-up by setting timerFunctionNumber again. Cases -22 and -121 do this. Timer1_Tick
        ' re-dispatches up to twice, and the third time only for a positive value.
        r = timerFunctionNumber
        timerFunctionNumber = 0

        Select Case r

            ' The timer is running again before the filter dialog opens. fileChannel is captured
            ' in r so that afterAlign receives the value from before the dialog.
            Case -17
                ' AlignSegments
                Timer1.Start() ' do not remove
                timerIsStarted = True
                busformReturn = 1
                r = fileChannel
                Call AppState.showFilterTest("align")
                afterAlign(r)

            Case 88
                ' check focus to target
                webDeleteCharacterBeforeCursorIf(" ")

            ' The caret is placed at the visible length of the target, with a negative result
            ' clamped to 0, and End is sent. An empty text left of the caret defers auto-suggest
            ' to the next tick instead of restarting the timer here.
            Case -20
                ' Cursor down: lastKeyCode = 40. Centralize if possible
                setActiveControl(True)
                waitMilliSeconds(1, True)

                r = jsLength(targetAsSeenInBrowser)
                If r < 0 Then r = 0
                myInvokeScript("setCaret", False, CStr(r))
                mySendKeys("{END}", True)

                waitMilliSeconds(1, True)
                If textLeftOfCaret = "" Then
                    needToTestAutoSuggest = True
                Else
                    Timer1.Start()
                    timerIsStarted = True
                End If
                needsFocusToTarget = True

            Case -22
                ' From Up to Down (Down 100), position the cursor at 90% or segment length
                makeGridView2Visible(False, False)
                setActiveControl(True)
                ' For a 50-character target the caret goes to CInt(45) - 1 = 44. A two-character
                ' target gives 1 and is skipped, so only the key presses move the caret.
                r = CInt(targetAsSeenInBrowser.Length * 0.9) - 1
                If r > 1 Then
                    myInvokeScript("setCaret", False, CStr(r))
                    waitMilliSeconds(10, False)
                End If
                mySendKeys("{DOWN}{DOWN}{DOWN}{END}", True)
                waitMilliSeconds(10, False)
                If textLeftOfCaret = "" Then   ' To bypass calling JS methods, if TrimStart done on caller
                    needToTestAutoSuggest = True
                Else
                    Timer1.Start()
                    timerIsStarted = True
                    timerFunctionNumber = -2
                End If
                needsFocusToTarget = True

            Case -23
                ' OK with JScript, identify the caret after segment updates
                myInvokeScript("setCaret", False, CStr(sCaret))
                targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                targetAsSeenInBrowser = convertHtmlTagsToVisibleTags(targetSegmentInnerHTML)
                oldQAtarget = targetAsSeenInBrowser

            Case -21
                ' ensure focus moves to segment
                setActiveControl(True)

            Case -27
                ' New target file after choosing or not deleting haeders and tags
                createNewFile()
                busformReturn = 1
                If busFormDialogTab > 100 Then
                    busFormDialogTab -= 100
                    AppState.showBusForm("settings")
                    ' A new file asked for there is made at once: this may be the tick's last round.
                    If timerFunctionNumber = -27 Then processTimerFunctionNumber()
                End If

            Case -121
                ' reapply codes from search list
                processDragDrop()
                timerFunctionNumber = -2

            Case -313
                ' Restore DGV track if dragging ended elsewhere, and focux is in DGV
                r = mtChannel
                waitMilliSeconds(2, False)
                processDGVcellMouseUp()
                setActiveControl(False)
                mtChannel = r

            Case -37
                ' Process differed userform close
                timerFunctionNumber = 0
                ' Focus goes to ResultsGrid only while the results are shown and the target
                ' browser is hidden.
                If ResultsGrid.Visible And Not WebBrowserTarget.Visible Then
                    ResultsGrid.Select()
                    Me.ActiveControl = ResultsGrid
                End If

            Case 91
                ' restore the source segment
                restoreSourceSegment()

            Case Else

        End Select
        ' Select Case timerFunctionNumber

    End Sub
    ' end sub processTimerFunctionNumber

    Public Sub restoreSourceSegment()
        If isWYSIWYG Then Exit Sub
        ' sourceSegmentInnerHTML may suffer from asynchronicity, but who cares? The caret may need refocus
        Dim hSource As String
        ' The source browser is rewritten only when areStringsEqual reports a difference and a
        ' saved copy exists. After the write, the saved field holds the HTML that was read before
        ' it. The caret position is then requested from the script.
        hSource = catTool.getBrowserSegmentInnerHTML(WebBrowserSource)
        If areStringsEqual(hSource, sourceSegmentInnerHTML, 0) <> 0 And sourceSegmentInnerHTML.Length > 0 Then
            writeElementInnerHTML(WebBrowserSource, sourceSegmentInnerHTML)
            sourceSegmentInnerHTML = hSource
            myInvokeScript("getCaretXY", False, "")    ' more robust than getcaret
        End If
    End Sub
    ' end sub restoreSourceSegment

    Public Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Dim j, mt As Integer

        ' Timer1.Tick is not reentrant

        If isWYSIWYG Or isDoingEvents Or dgvCellEditing = 1 Then Exit Sub

        ' While a checkbox has focus, the tick does nothing unless a -313 is pending.
        If ActiveControl.Name.IndexOf("CheckBox") > -1 AndAlso timerFunctionNumber <> -313 Then
            Exit Sub
        End If

        ' During SendKeys or command-key processing, the tick only asks for focus on the target,
        ' and that request is honoured at the start of a later tick. A PreviewKeyDown causes
        ' exactly one tick to be skipped, because the flag is consumed.
        If isSendKeys Or isProcessCmdKey Then
            needsFocusToTarget = True
            Exit Sub
        End If

        If isPreviewKeyDown Then
            isPreviewKeyDown = False
            Exit Sub
        End If

        If needsFocusToTarget Then
            setActiveControl(True)
            needsFocusToTarget = False
        End If

        ' mt keeps the channel from the start of the tick, and the later exits restore it. Helpers
        ' called here often change mtChannel, and without the restore the change would leak into
        ' the next tick.
        mt = mtChannel
        If isDragging Then
            ' A drag still in progress more than five seconds after dragTimerInSeconds is treated
            ' as stuck. The source segment is restored, the busy flags are cleared, and the drag
            ' is ended.
            If Date.Now.TimeOfDay.TotalSeconds > dragTimerInSeconds + 5 Then
                ' Security measures in case of keys pressed during DgVDrag
                restoreSourceSegment()
                blockEvents = False
                vbBusy = False
                isDragging = False
                dragTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
            End If
        End If

        ' A non-zero Integer counts as True here. A follow-up set by the first dispatch gets a
        ' second one; for example, -121 queues -2, which falls to Case Else. A third dispatch runs
        ' only for a positive follow-up, and anything left after that is dropped.
        If timerFunctionNumber Then
            processTimerFunctionNumber()
            If timerFunctionNumber Then processTimerFunctionNumber()
            If timerFunctionNumber > 0 Then processTimerFunctionNumber()
            timerFunctionNumber = 0
        End If

        ' With list type 2 showing, a pending key is handled and the rest of the tick is skipped.
        If DataGridView2.Visible AndAlso acListType = 2 Then
            If timedKeyCode Then
                processTimedKeyCode()
                Exit Sub
            End If
        End If

        ' To insert comma on spot, identify last TU punctuation if not there, and unless already marked ????
        If needToTestAutoSuggest Then
            needToTestAutoSuggest = False
            If autoCompleteRootWord.Length < 1 Then
                autoCompleteRootWord = myInvokeScript("getLastTwoChars", True, "")
                If autoCompleteRootWord.Length > 1 And "</*$>".IndexOf(AppState.wMid(autoCompleteRootWord, 2, 1)) > -1 Then
                    autoCompleteRootWord = AppState.wMid(autoCompleteRootWord, 2, -1)
                End If
            End If

            ' A non-blank root runs auto-complete with the timer stopped. Otherwise, when a memory
            ' or MT suggestion is longer than four characters and the list is hidden,
            ' auto-complete still runs. If nothing is left of the caret, the suggestions are then
            ' shown in the popup as list type 1.
            If autoCompleteRootWord.Trim.Length > 0 Then
                blockEvents = False
                vbBusy = False
                isPcom = False
                Timer1.Stop()
                timerIsStarted = False
                processAutoComplete()
            Else
                If (mtTUs(firstMTindex).Length > 4 Or tmTUs(0).Length > 4) _
                                    AndAlso DataGridView2.Visible = False Then
                    ' possible bug in 9.7.5.4, calling GV2 before top TU was set
                    processAutoComplete()
                    If textLeftOfCaret.Length < 1 Then
                        ' instance of insert after space
                        acListType = 1
                        catTool.showTUsinPopup(False)
                    End If
                End If
            End If
            setActiveControl(clickedInTarget)
            clickedInTarget = False
            qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
        End If

        ' In dictation mode, a target HTML that differs from dicTarget triggers dictation
        ' processing. If that processing requests auto-suggest, the form is repainted and given
        ' 100 ms first.
        If dictationMode And dgvCellEditing = 2 Then
            targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
            If dicTarget <> targetSegmentInnerHTML Then
                catTool.dictationProcess()
                If needToTestAutoSuggest Then
                    Me.Refresh()
                    waitMilliSeconds(100, False)
                End If
            End If
        End If

        ' isDoingEvents may have become set by the steps above. The timer is stopped so that
        ' events handled meanwhile are not processed a second time.
        If isDoingEvents Then
            ' Avoid duplication of events
            Timer1.Stop()
            timerIsStarted = False
            mtChannel = mt
            Exit Sub
        End If

        ' rendered necessary by handling keystrokes through previexKeyDown
        If timedKeyCode Then
            ' -2, set by the up/down branch of processTimedKeyCode, ends the tick at once. Any
            ' other key code is consumed on the following line.
            processTimedKeyCode()
            If timedKeyCode = -2 Then
                ' Stop immediately if -2
                mtChannel = mt
                timedKeyCode = 0
                Exit Sub
            End If
        End If
        timedKeyCode = 0

        mtChannel = mt

        If ActiveControl.Name.Length > 0 Then
            ' Do not call setActiveControl if ActiveControl cnnot receive the focus
            If ",gridEditBox,WebBrowserTarget,WebBrowserSource,searchBox,addressBox,".IndexOf(ActiveControl.Name, 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                setActiveControl(False)
            End If
        End If

        ' Runs only when more than one second has passed since qaTimerInSeconds. The preview
        ' companion is rebuilt only when the target HTML differs from its last preview. A change
        ' in the visible target from oldQAtarget can run live QA, if these settings allow it, and
        ' then always runs the full HTML repair.
        If WebBrowserTarget.Visible AndAlso dgvCellEditing = 2 Then
            If Date.Now.TimeOfDay.TotalSeconds > qaTimerInSeconds + 1 Then
                blockEvents = False
                vbBusy = False
                qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
                targetSegmentInnerHTML = catTool.getBrowserSegmentInnerHTML(WebBrowserTarget)
                If catShowPreviewCompanion AndAlso areStringsEqual(targetSegmentInnerHTML, oldPreviewTargetBrowser, 0) <> 0 Then
                    XLIFF2HTML(1, targetSegmentInnerHTML)
                    catTool.openCompanion(My.Forms.previewCompanion, "previewCompanion")
                    oldPreviewTargetBrowser = targetSegmentInnerHTML
                End If
                If areStringsEqual(targetAsSeenInBrowser, oldQAtarget, 0) <> 0 Then
                    If qaFullPopupWarnings = False AndAlso whichBrowser = "Target" _
                            AndAlso ((catMinimalSetup = False And qaFullOnlyReports = False) _
                            Or (catMinimalSetup = True And catMinimalQAinTape = True)) _
                            Then
                        ' full report on active LiveQA
                        Timer1.Stop()
                        timerIsStarted = False
                        runLiveQA()
                        setActiveControl(needsFocusToTarget)
                    End If
                    repairHTMLsegment("")
                    oldQAtarget = targetAsSeenInBrowser
                End If

                ' Live QA may have stopped the timer, so it is restarted here. qaTimerInSeconds is
                ' reset again to measure the next second from the end of this work.
                If timerIsStarted = False Then
                    Timer1.Start()
                    timerIsStarted = True
                End If
                qaTimerInSeconds = Date.Now.TimeOfDay.TotalSeconds
            End If
            ' If Date.Now.TimeOfDay.TotalSeconds > qaTimerInSeconds + 1
            If timerFunctionNumber = -22 Then
                Exit Sub
            Else
                needsFocusToTarget = False
            End If
        End If

        ' enable Ctrl+X if edition in target
        If needToSaveUndos Then
            ' Each edit flagged since the last tick is saved once through the script. The status
            ' bar then shows the undo shortcuts, but only when it is in memory mode.
            needToSaveUndos = False
            myInvokeScript("saveEdit", False, "")
            If statusBarIsTM Then
                ToolStripStatusLabel1.Text = ctrlKey & "+Z:Undo,   " & ctrlKey & "+Y:Redo   " & ctrlKey & "+" & altKey & "+X:Delete target   " & altKey & "+S:Copy source    F3:Toggle case"
            End If
        End If

        ' While vbBusy is set or a single skip was requested through Untick, the tick restarts the
        ' timer and returns. Saving, pretranslation and MT polling are skipped, and the Untick
        ' request is consumed.
        If Untick Or vbBusy Then
            Timer1.Start()
            timerIsStarted = True
            Untick = False
            mtChannel = mt
            Exit Sub
        End If

        If ResultsGrid.Visible = False Then
            mtChannel = mt
            Exit Sub
        End If

        ' The timer stays stopped during the saving and translation work below, so no tick can
        ' overlap it. It is started again at the end.
        If timerIsStarted Then
            Timer1.Stop()
            timerIsStarted = False
        End If

        If catBlockIsDirty Then
            saveBlockIfneeded(False)
        End If

        ' Pretranslation runs on channel 20, with a fresh timestamp and five times the channel's
        ' configured timeout. autoMode is -2 only for the duration of the call. State 1 shows the
        ' notice once and moves to 2. When both pending texts are shorter than three characters,
        ' the state returns to 0.
        If preTranslationRunning > 0 Then
            mtChannel = 20
            MTtimer(mtChannel) = CLng(DateTimeOffset.Now.ToUnixTimeSeconds)
            mtProperties(mtChannel).intTimeOut = CInt(AppState.wIntVal(mtProperties(mtChannel).mtTimeOut) * 5)
            autoMode = -2
            catTool.preMachineTranslate(True)
            autoMode = 0
            mtChannel = mt
            If preTranslationRunning = 1 Then
                Call AppState.showHelp(21, "Pretranslation", "Pretranslation is partially done, and continues in the background for a minute or two." & "~~Meanwhile, you can start translating (Alt+Down).", 0, "")
                preTranslationRunning = 2
            End If
            If originalDocToMT.Length < 3 And sourceChunkToMT.Length < 3 Then
                preTranslationRunning = 0
            End If
        End If
        ' If preTranslationRunning

        If WebBrowserTarget.Visible And catModels = 0 Then
            ' One MT channel is checked per tick. j records whether the status was 3. Prefilling
            ' the target happens only for status 2, and only when catPrefill is set.
            If MTstatus(mtChannelVigil) = 2 Or MTstatus(mtChannelVigil) = 3 Then
                ' 2: unscheduled, 3: scheduled but has timed out
                mtChannel = mtChannelVigil
                If MTstatus(mtChannel) = 3 Then
                    j = 1
                Else
                    j = 0
                End If
                catTool.doMachineTranslate(True)
                dropShadow()
                If MTtimer(mtChannel) < 1 Then MTtimer(mtChannel) = CLng(DateTimeOffset.Now.ToUnixTimeSeconds)

                If j = 0 Then
                    If mtTUs(firstMTindex).Length > 4 And catPrefill Then

                        If Not userInformed Then informUser()
                        preFillTarget("", firstMTindex)
                    End If
                    If mtTUs(mtChannelVigil).Length > 0 And catPrefill Then preFillTarget("", mtChannelVigil)
                End If
                mtChannel = mt
            End If ' needsMT
            ' The watched channel advances by one and wraps after 21. Inactive channels below 19
            ' are skipped, and any value of 19 or more resets to 0. For example, 18 becomes 19 and
            ' then 0, so channel 0 is checked next whether or not it is active.
            mtChannelVigil += 1
            If mtChannelVigil > 21 Then mtChannelVigil = 0
            While Not isMTactive(mtChannelVigil) And mtChannelVigil < 19
                mtChannelVigil += 1
            End While
            If mtChannelVigil >= 19 Then mtChannelVigil = 0
        End If
        ' WebBrowserTarget.Visible And catModels = 0

        mtChannel = mt

        ' Each completed tick resets the interval to 149 ms before restarting.
        Timer1.Interval = 149   ' avoid desynchronization which may cancel tick event at some point
        Timer1.Start()
        timerIsStarted = True

    End Sub
    ' end sub Timer1_Tick

    Public Function jsLength(theSeg As String) As Integer
        ' counts characters, not html elements, simulated in html
        If theSeg Is Nothing Then Return 0   ' MT

        ' Counts the characters the caret script sees. Leading whitespace is dropped, and each
        ' "&nbsp;" is turned into one space, so six characters count as one. A null segment counts
        ' as 0.
        theSeg = theSeg.TrimStart
        Dim i, j, r As Integer

        If theSeg.IndexOf("&nbsp;") > -1 Then
            ' to remove unbreakable spaces
            theSeg = AppState.wReplace(theSeg, "&nbsp;", " ", 0, 0, 0)
        End If
        i = theSeg.IndexOf(lessThan) + 1
        r = theSeg.Length

        ' Only when osType is 0, each tag is reduced to a single character by subtracting j - i,
        ' using one-based positions. A tag spanning positions 3 to 5 lowers the count by 2. The
        ' next search starts just after the tag's first character.
        While i > 0 And osType = 0
            ' may not work for IE 
            j = theSeg.IndexOf(moreThan, i - 1) + 1
            r -= j - i
            i = theSeg.IndexOf(lessThan, i + 2 - 1) + 1
        End While

        Return r

    End Function
    ' end function jsLength

End Class
' end class solnorix
