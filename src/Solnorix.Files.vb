Partial Public Class Solnorix

    ''' <summary>
    ''' Reorganizes a web TM ("://"), which cannot be rewritten as a local file is by job 3: every
    ''' unit is read from the server block by block and cleaned as job 3 cleans it (multiple spaces,
    ''' tags when reorganizeRemoveTags, trimmed fields, anonymized when anonymizeFile); each unit
    ''' that changes is replaced on the server (updateInWFS), the new units being posted in batches.
    ''' The order of the units and the languages are not changed.
    ''' </summary>
    Public Sub WFSreorganize()
        Dim pieces() As String
        Dim oldEntry As String
        Dim blockPtr As Long
        Dim nextPtr As Long
        Dim lastCR As Integer
        Dim nth As Integer
        Dim lastPiece As Integer
        Dim examined As Integer = 0
        Dim changed As Integer = 0
        Dim percent As Integer
        Dim isLast As Boolean
        Dim msg As String

        If flObject(fileChannel).bFileLenChars < 1 Then Exit Sub
        msg = "Reorganize the web TM~~" & fileName(fileChannel, 0) & "?~~" &
              "Every unit is cleaned up (spaces"
        If reorganizeRemoveTags Then msg &= ", tags"
        If anonymizeFile Then msg &= ", anonymization"
        msg &= "), and the units that change are replaced on the server."
        If WfMessageBox(msg, 1, "Reorganizing a web TM") <> 1 Then Exit Sub

        pushFileVariables(5, False)
        vbBusy = True
        processFailedOrCancelled = False
        entriesToAdd = ""
        blockPtr = 0
        Do
            readBinaryText(blockPtr, True)
            If dataBlock.Length < 8 Then Exit Do
            If dataBlock.Length < 20 AndAlso dataBlock.IndexOf("not connected", StringComparison.OrdinalIgnoreCase) > -1 Then Exit Do
            isLast = blockPtr + dataBlock.Length >= flObject(fileChannel).bFileLenChars - 4
            ' Only whole lines are handled: the next block starts after the last line break, so a
            ' line cut at the end of this block is read whole with the next one.
            lastCR = dataBlock.LastIndexOf(w13)
            If isLast Or lastCR < 1 Then
                lastPiece = -1
                nextPtr = flObject(fileChannel).bFileLenChars
            Else
                lastPiece = 0
                nextPtr = blockPtr + lastCR + 1 + diffUTF16toUTF8(wMid(dataBlock, 1, lastCR + 1))
            End If
            pieces = dataBlock.Split(w13)
            For nth = 0 To pieces.Length - 1 + lastPiece
                oldEntry = pieces(nth)
                If oldEntry.IndexOf(w10) > -1 Then oldEntry = wReplace(oldEntry, w10, "", 0, 0, 0)
                oldEntry = oldEntry.Trim(allWhite)
                If oldEntry.Length < 4 Then Continue For
                thisEntry = oldEntry
                If lineStatusAndSplit(thisEntry, True) <> 1 Then Continue For
                examined += 1
                StripMultipleSpaces(thisEntry)
                If reorganizeRemoveTags AndAlso tuFields.Length > 6 Then
                    DeleteTagsFromString(tuFields(4), "tf")
                    DeleteTagsFromString(tuFields(6), "tf")
                    thisEntry = joinArray(tuFields, w09)
                End If
                trimTU(thisEntry)
                If anonymizeFile AndAlso tuFields.Length > 6 Then
                    msg = tuFields(4)
                    anonymize(msg)
                    If areStringsEqual(tuFields(4), msg, 0) <> 0 Then thisEntry = wReplace(thisEntry, tuFields(4), msg, 0, 0, 0)
                    msg = tuFields(6)
                    anonymize(msg)
                    If areStringsEqual(tuFields(6), msg, 0) <> 0 Then thisEntry = wReplace(thisEntry, tuFields(6), msg, 0, 0, 0)
                End If
                thisEntry = thisEntry.Trim(allWhite)
                If areStringsEqual(oldEntry, thisEntry, 0) <> 0 Then
                    updateInWFS(oldEntry, thisEntry, False)
                    changed += 1
                End If
            Next
            ' The new units are posted in batches, as the replace does.
            If entriesToAdd.Length > 24000 Then
                updateInWFS("", "", True)
                waitMilliSeconds(1000, False)
            End If
            If progressBarShown Then
                percent = CInt(nextPtr / Math.Max(flObject(fileChannel).bFileLenChars, 1) * 100)
                If percent > 100 Then percent = 100
                refreshProgressBar(percent, "Pointer: " & String.Format("{0:###,##0}", nextPtr) & "       " & percent & "%")
                If busformReturn = 2 Then processFailedOrCancelled = True
            End If
            If isLast Or processFailedOrCancelled Or isQuit Or nextPtr <= blockPtr Then Exit Do
            blockPtr = nextPtr
        Loop
        If entriesToAdd.Length > 0 Then updateInWFS("", "", True)

        For nth = 0 To 5
            dataBlockCache(nth) = ""
        Next
        popFileVariables(5, False)
        vbBusy = False
        msg = String.Format("{0:###,##0}", examined) & " units were examined.~~" &
              String.Format("{0:###,##0}", changed) & " units were reorganized."
        If processFailedOrCancelled Then msg &= "~~The process was interrupted."
        WfMessageBox(msg, 0, "Reorganizing a web TM: done")
        dataBlock = ""
        displayEditorPage(False, False)
    End Sub

End Class
