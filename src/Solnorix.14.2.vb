' Handles shutdown, the application folder and config lookup, form load and resize, grid clicks,
' and deleting a line from an open file. closeAll closes the companion forms and flushes pending
' block and header data. It then walks channels 0 to 19, disconnecting or closing each one, before
' saving the config. getAppDirs picks the folder separator and application folder, then reads
' settings and the ini path from the .cfg file there. deleteLine blanks a line in place with
' spaces so later offsets in the file stay valid, and removes it from the filter block when a
' filter is applied. The methods share the fileChannel, flObject, fnPtr and blockEvents state.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub closeAll()
        ' blockEvents is raised while the companion forms close so that handlers which check it,
        ' such as ResizeEnd, do nothing meanwhile.
        blockEvents = True
        closeForm(tmCompanion)
        closeForm(gloCompanion)
        closeForm(previewCompanion)
        blockEvents = False
        isEscape = True
        isQuit = True
        ' A repeat call returns here, after the companions are closed and the quit flags set, so
        ' files and config are flushed only on the first call.
        If applicationIsClosing = True Then
            Exit Sub
        End If
        If catBlockIsDirty > 0 Then
            saveBlockIfneeded(True)
        End If
        ' Only the current channel's header is updated: a nonzero fnPtr(fileChannel, 5) selects
        ' the XML header, otherwise the text header.
        If fnPtr(fileChannel, 5) <> 0 Then
            updateXMLheader()
        Else
            updateTxtHeader()
        End If
        Timer1.Stop()
        timerIsStarted = False
        ' The shared fileChannel itself is the loop counter, so the parameterless calls inside run
        ' with each channel in turn; the caller's channel is restored from saveChannel afterwards.
        Dim saveChannel As Integer = fileChannel
        For fileChannel = 0 To 19
            ' A status of -1 is disconnected and a positive status is closed as a binary file; the
            ' two tests never both match, and every channel ends at 0.
            If flObject(fileChannel).bStatus = -1 Then
                DisconnectWFR()
            End If
            If flObject(fileChannel).bStatus > 0 Then
                closeBinaryFile()
            End If
            flObject(fileChannel).bStatus = 0
        Next fileChannel
        fileChannel = saveChannel
        isEscape = True
        isQuit = True
        saveConfig()
        applicationIsClosing = True
    End Sub

    Public Sub getAppDirs()
        Dim theText As String = ""
        Dim n1 As Integer
        Dim userIni As String = ""
        ptCopyright = "Copyright © Dralenex Elvoria, 1998-" & Date.Today.Year
        folderSeparator = "\"
        ' This is only a starting guess; the slashes found in the real paths below can override
        ' it.
        If osType = 1 Or osType = 2 Then
            folderSeparator = "/"
        End If
        userIni = AppDomain.CurrentDomain.BaseDirectory

        ' IndexOf + 1 equals 1 only when the base directory starts with "/home/". For example,
        ' "/home/u/app/" goes to the Else branch and is used as it stands. Any other path, even
        ' one containing "/home/" further in, takes the Documents route.
        If userIni.IndexOf("/home/", 0, System.StringComparison.OrdinalIgnoreCase) + 1 <> 1 Then
            If applicationDir.Length < 1 Then
                Try
                    userIni = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                    If userIni.Length > 1 Then
                        ' The separator follows the slash the Documents path uses; a path with
                        ' both kinds or neither leaves it unchanged.
                        If userIni.IndexOf("\") = -1 And userIni.IndexOf("/") > -1 Then
                            folderSeparator = "/"
                        End If
                        If userIni.IndexOf("/") = -1 And userIni.IndexOf("\") > -1 Then
                            folderSeparator = "\"
                        End If
                        applicationDir = userIni & folderSeparator & "PlusTools"
                        ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, 0)

                        If System.IO.Directory.Exists(applicationDir) = False Then
                            System.IO.Directory.CreateDirectory(applicationDir)
                            ' After a 10 ms wait the folder is checked again; if it still does not
                            ' exist, applicationDir is cleared so the base-directory fallback
                            ' below applies.
                            Call waitMilliSeconds(10, False)
                            If System.IO.Directory.Exists(applicationDir) = False Then
                                applicationDir = ""
                            End If
                        End If
                    End If
                Catch ex As Exception
                    applicationDir = ""
                End Try
            End If

            If applicationDir.Length < 2 Then
                Try
                    applicationDir = AppDomain.CurrentDomain.BaseDirectory & folderSeparator
                Catch ex As Exception
                    applicationDir = ""
                End Try
            End If
        Else
            applicationDir = userIni
        End If

        If applicationDir.IndexOf("\") = -1 And applicationDir.IndexOf("/") > -1 Then
            folderSeparator = "/"
        End If
        If applicationDir.IndexOf("/") = -1 And applicationDir.IndexOf("\") > -1 Then
            folderSeparator = "\"
        End If

        ' This appends a trailing separator and collapses any doubled one. For example, "C:\app"
        ' becomes "C:\app\", and "C:\app\" becomes "C:\app\\" and then "C:\app\".
        applicationDir += folderSeparator
        ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, 0)

        If applicationDir.Length < 2 Then
            applicationDir = AppDomain.CurrentDomain.BaseDirectory
        End If
        readFileIntoString(applicationDir & "PlusTools.cfg", theText, "")
        iniPathFile = findIniParam(theText, "CurrentSetup=", "")

        ' A config text of 10 characters or fewer counts as no config, so the flags and languages
        ' keep their previous values.
        If theText.Length > 10 Then
            If iniPathFile.Length > 0 Then
                ' A missing setup file falls back to the default ini in applicationDir; the
                ' warning is skipped when the missing name already contains that default name
                ' (case-insensitive).
                If Not fileExists(iniPathFile, False) Then
                    If iniPathFile.IndexOf("plustools.ini", 0, System.StringComparison.OrdinalIgnoreCase) + 1 = 0 Then
                        WfMessageBox(iniPathFile & "~~was not found! Defaulting to PlusTools.ini", 0, "+Tools")
                    End If
                    iniPathFile = applicationDir & "PlusTools.ini"
                End If
            End If

            ' Appending 51 zeros gives each of flags 0 to 50 a character even when the setting is
            ' short or absent. For example, "101" gives flags 0 to 2 the values of "1", "0" and
            ' "1", and flags 3 to 50 get padding zeros.
            userIni = findIniParam(theText, "CancellableMessages=", "") & "0".PadRight(51, "0"c)

            For n1 = 0 To 50
                userEducation(n1) = wIntVal(wMid(userIni, n1 + 1, 1))
            Next n1

            userIni = findIniParam(theText, "Languages=", "")
            ' Languages is used only when it contains a comma; the first two parts become source
            ' and target, and any further parts are ignored.
            If userIni.IndexOf(",") > -1 Then
                zh = userIni.Split(","c)
                userSourceLang = zh(0)
                userTargetLang = zh(1)
            End If
        End If

        ' iniPathFile comes from findIniParam even when the config was too short, so it is checked
        ' here and cleared if missing, which lets the default path below apply.
        If iniPathFile.Length > 0 Then
            If Not fileExists(iniPathFile, False) Then
                iniPathFile = ""
            End If
        End If
        If iniPathFile.Length < 1 Then
            If applicationDir.Length > 1 Then
                iniPathFile = applicationDir & "PlusTools.ini"
            Else
                iniPathFile = "PlusTools.ini"
            End If
        End If
        If isDebugger Then
            WfMessageBox(AppDomain.CurrentDomain.BaseDirectory & w1310 & w1310 & applicationDir & w1310 & w1310 & iniPathFile, 0, "+Tools")
        End If

        Call fileExists(applicationDir & "events.log", True)
    End Sub

    Private Sub Solnorix_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        InitializeComponent()
        Dim theText As String = ""
        muteDebug = True
        ' The maximum size is limited to the working area of the screen that holds the form's
        ' current bounds.
        Me.MaximumSize = Screen.FromRectangle(Me.Bounds).WorkingArea.Size
        ' DoubleBuffered is not public on these controls, so it is set through reflection with
        ' NonPublic, Instance and SetProperty, here and for the three controls below.
        Me.ResultsGrid.GetType().InvokeMember("DoubleBuffered",
                                       System.Reflection.BindingFlags.NonPublic Or
                                       System.Reflection.BindingFlags.Instance Or
                                       System.Reflection.BindingFlags.SetProperty,
                                       Nothing, Me.ResultsGrid, New Object() {True})
        Me.DataGridView2.GetType().InvokeMember("DoubleBuffered",
                                       System.Reflection.BindingFlags.NonPublic Or
                                       System.Reflection.BindingFlags.Instance Or
                                       System.Reflection.BindingFlags.SetProperty,
                                       Nothing, Me.DataGridView2, New Object() {True})
        Me.WebBrowserSource.GetType().InvokeMember("DoubleBuffered",
                                       System.Reflection.BindingFlags.NonPublic Or
                                       System.Reflection.BindingFlags.Instance Or
                                       System.Reflection.BindingFlags.SetProperty,
                                       Nothing, Me.WebBrowserSource, New Object() {True})
        Me.WebBrowserTarget.GetType().InvokeMember("DoubleBuffered",
                               System.Reflection.BindingFlags.NonPublic Or
                               System.Reflection.BindingFlags.Instance Or
                               System.Reflection.BindingFlags.SetProperty,
                               Nothing, Me.WebBrowserTarget, New Object() {True})
        Application.EnableVisualStyles()
        lastStop = timeNow.ElapsedMilliseconds
        busFormShown = False
        buttonDefaultBackColor = Button1.BackColor
        buttonDefaultForeColor = Button1.ForeColor

        ' loadConfig runs before resetsingleBlock, which reads flObject(fileChannel).bStatus and
        ' fileName for the current channel.
        loadConfig()
        resetsingleBlock()
    End Sub

    Private Sub Solnorix_ResizeEnd(sender As Object, e As System.EventArgs) Handles Me.ResizeEnd
        Dim flag As Boolean
        ' This is a re-entry guard: writing Width and Height below can raise resize events again.
        If blockEvents Then Exit Sub
        blockEvents = True
        If Me.WindowState <> FormWindowState.Maximized Then
            formWidth = Me.Width
            formHeight = Me.Height
            ' formWidth and formHeight pass through sanityMainWidthHeight and are then written
            ' back to the form; a maximized window keeps its size and is not redrawn.
            sanityMainWidthHeight()
            Me.Width = formWidth
            Me.Height = formHeight
            flag = True
            windowIsMaximized = False
        Else
            windowIsMaximized = True
        End If
        blockEvents = False
        If flag Then
            drawTabs()
            redrawEditor()
        End If
        blockEvents = False
    End Sub

    Private Sub DGV_Click(sender As Object, e As System.EventArgs) Handles ResultsGrid.Click
        If Not dgvVerifySelectedLineColumn(True) Then
            Exit Sub
        End If
        ' While the target browser or the grid edit box is shown, the stored row (fnPtr index 0)
        ' and column (index 1) are selected again and edit mode is entered after a 10 ms wait.
        If WebBrowserTarget.Visible = True Or gridEditBox.Visible = True Then
            ResultsGrid.Rows(fnPtr(fileChannel, 0)).Cells(fnPtr(fileChannel, 1)).Selected = True
            Call MachineTranslation.waitMilliSeconds(10, False)
            ResultsGrid.BeginEdit(False)
        Else
            Call selectCell(False)
        End If
    End Sub

    Public Sub deleteLine()
        Dim lineLen As Integer = 0
        Dim n As Integer = 0
        Dim lPos As Long = 0
        Dim fromSource As String = ""
        Dim fromTarget As String = ""
        ' Nothing happens when fnPtr(fileChannel, 3) is 5, when another operation is busy, when no
        ' cell is current, or when the channel has no open file.
        If fnPtr(fileChannel, 3) = 5 Or vbBusy = True Or ResultsGrid.CurrentCell Is Nothing Or flObject(fileChannel).bStatus = 0 Then
            Exit Sub
        End If
        If Not dgvVerifySelectedLineColumn(True) Then
            Exit Sub
        End If
        ' Fewer than two rows refuses the delete, so the last remaining line is never removed.
        If dgvRowCount < 2 Then
            WfMessageBox("Sorry, this is not possible.", 0, "Deleting a line")
            Exit Sub
        End If
        If Not goGetOneTU() Then
            Exit Sub
        End If
        If thisEntry.Length < 3 Then
            Exit Sub
        End If
        ' While the tail that wMid returns is found in w1310, the last character is dropped,
        ' stopping once fewer than 2 characters remain.
        Do While w1310.IndexOf(wMid(thisEntry, thisEntry.Length, -1)) > -1
            thisEntry = wMid(thisEntry, 1, thisEntry.Length - 1)
            If thisEntry.Length < 2 Then
                Exit Do
            End If
        Loop

        Call pushFileVariables(5, False)
        fromSource = tuFields(tuSourceIdx)
        ' Each field is cut to 60 characters plus "..." to keep the confirmation prompt short.
        If fromSource.Length > 60 Then
            fromSource = wMid(fromSource, 1, 60) & "..."
        End If
        fromTarget = tuFields(tuTargetIdx)
        If fromTarget.Length > 60 Then
            fromTarget = wMid(fromTarget, 1, 60) & "..."
        End If
        fromSource = "Source:~  " & fromSource & "~~Target:~  " & fromTarget
        If fromSource.Length < 40 And fromTarget.Length < 40 Then
            fromSource = fromSource.Replace(":~", ":")
        End If
        ListReplace(fromSource, w13 & ":," & w10 & ":,°°°:" & w13 & w13, 0)

        ' Any result other than 6 cancels the delete before anything is written.
        If WfMessageBox(fromSource, 4, "Delete the current line?") <> 6 Then
            blockEvents = False
            Exit Sub
        End If
        vbBusy = True

        If fileName(fileChannel, 0).IndexOf("://") > -1 Then
            deleteWFSEntry(thisEntry)
        End If

        ' lineLen adds diffUTF16toUTF8's value to the character count, and the blank written later
        ' has that many spaces. For example, 4 characters and a value of 1 give 5 spaces.
        lineLen = thisEntry.Length + diffUTF16toUTF8(thisEntry)

        ' With a filter applied, the entry is also cut from dataBlock, and the filter file is
        ' rewritten from it.
        If FilterIsApplied(fileChannel) > 0 Then
            ReplaceIfFound(dataBlock, thisEntry, "", 0)
            singleBlock = dataBlock
            writeStringIntoFile(makeFltFileName(fileName(fileChannel, 0)), dataBlock)
        End If

        ' Only local paths (without "://") are blanked in the file; remote entries were already
        ' handled by deleteWFSEntry.
        If fileName(fileChannel, 0).IndexOf("://") = -1 Then
            lPos = linePtr(fnPtr(fileChannel, 0), 0)
            ' A row of a filter holds the filter's copy of the line: the file's own line, at the
            ' place the filter's marker gives, is blanked.
            If FilterIsApplied(fileChannel) = 1 And thisEntry.IndexOf(w03) > 2 Then thisEntry = lineAtFilterMarker(thisEntry, lPos) : lineLen = thisEntry.Length + diffUTF16toUTF8(thisEntry)
            ' Overwriting with spaces of equal length, instead of removing bytes, keeps every
            ' later line position in the file unchanged.
            thisEntry = " ".PadRight(lineLen, " "c)
            writeBinaryText(lPos, thisEntry, False)
        End If
        Call popFileVariables(5, False)
        ' All six cache slots are emptied so the next page display reads fresh data.
        For n = 0 To 5
            dataBlockCache(n) = ""
        Next n
        If FilterIsApplied(fileChannel) < 1 Then
            dataBlock = ""
        Else
            flObject(fileChannel).bFileLenChars = dataBlock.Length ' the filter's length, not the file's
        End If
        vbBusy = False
        blockEvents = False
        ' fnPtr(fileChannel, 7) drops by one for each deleted line.
        fnPtr(fileChannel, 7) -= 1
        Call updateXlfCounters(dataBlock)
        Call displayEditorPage(True, False)
        blockEvents = False
    End Sub

    Public Sub resetsingleBlock()
        ' The filter flag is always cleared, even when no file is open.
        FilterIsApplied(fileChannel) = 0
        lastPageDisplayed = False
        ' A status of 0 or below -1 means no usable file, so both block strings are emptied.
        If flObject(fileChannel).bStatus = 0 Or flObject(fileChannel).bStatus < -1 Then
            singleBlock = ""
            singleBlockPtr = ""
            Exit Sub
        End If
        If fileName(fileChannel, 0).IndexOf("://") = -1 Then
            Try
                ' If reading the stream length throws, the previous bFileLenChars is kept.
                flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
            Catch ex As Exception

            End Try
            ' An even bUnicode value halves the byte length into characters. For example, 1000
            ' bytes become 500.
            If flObject(fileChannel).bUnicode Mod 2 = 0 Then
                flObject(fileChannel).bFileLenChars = CLng(flObject(fileChannel).bFileLenChars / 2)
            End If
            savedEOF = flObject(fileChannel).bFileLenChars
        Else
            ' For "://" paths there is no stream, so the length and line count saved earlier are
            ' restored, but only when singleBlock holds more than 10 characters.
            If singleBlock.Length > 10 And savedEOF > 0 Then
                flObject(fileChannel).bFileLenChars = savedEOF
                fnPtr(fileChannel, 7) = savedGridCntLines
            End If
        End If
    End Sub

    Public Sub quitApplication()
        If catBlockIsDirty > 0 Then
            saveBlockIfneeded(True)
        End If
        Call HideModeless()
        ' While the target browser is visible, the method returns after saving and hiding the
        ' modeless windows, without asking to quit.
        If WebBrowserTarget.Visible = True Then Exit Sub
        ' Only a result of 1 closes the form; cancelQuit records the outcome for code that reads
        ' it later.
        If showHelp(30, "", "Quit +Tools?", 1, "") = 1 Then
            cancelQuit = False
            Me.Close()
        Else
            cancelQuit = True
        End If
    End Sub


    Public Sub flashMessage(theText As String)
        ToolStripStatusLabel1.Font = New Font(gridFontName, gridFontSize, FontStyle.Bold)
        ToolStripStatusLabel1.BackColor = Color.Red
        ToolStripStatusLabel1.Text = theText
        ToolStripStatusLabel1.Refresh()
        ' The red background shows for 250 ms; afterwards only the background is restored, and the
        ' text stays red with wasFlashed set.
        Call waitMilliSeconds(250, False)
        ToolStripStatusLabel1.BackColor = selectedTabBackColor
        ToolStripStatusLabel1.ForeColor = Color.Red
        wasFlashed = True
    End Sub

End Class
