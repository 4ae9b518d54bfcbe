' Runs find-and-replace over the current translation unit, builds the header for a converted
' output file, quotes CSV values and turns a parsed XML unit into a tab-separated line. Every
' routine works on shared form state: fileChannel picks the input slot, thisEntry holds the whole
' current unit and tuFields holds its parsed fields. doReplacement uses replaceInLine for
' plain-text matches or myRegex for regex mode, then writes the result back into thisEntry.
' makeFileHeader copies the source languages into output slot 9 and sets its type and encoding
' flags before choosing a header builder.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

Partial Public Class Solnorix
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the current unit matched. In preview mode the before and after text go
    ''' back through the ByRef arguments and nothing is changed. processedLineCnt and
    ''' replacementsMade are only counted when preview is False.
    ''' </summary>
    Public Function doReplacement(ByVal preview As Boolean, ByRef searchReplacementText As String, ByRef searchReplacedText As String) As Boolean

        Dim iCnt As Integer
        vbBusy = True

        Try

            If Not preview Then processedLineCnt = processedLineCnt + 1
            ' Index 99 means the search covers all of thisEntry. Any other index selects a single
            ' field in tuFields.
            Select Case doReplaceIdx(fileChannel)
                Case 99
                    ' Tags are escaped first unless thisEntry already contains w05. They are
                    ' restored only after a committed replacement.
                    If thisEntry.IndexOf(w05) + 1 = 0 Then escapeTagsInString(thisEntry)
                    If replaceRegex(fileChannel) And (myRegex IsNot Nothing) Then
                        searchReplacedText = myRegex.Replace(thisEntry, FR_ReplaceText(fileChannel))
                        ' The regex branch reports a hit only when areStringsEqual returns true
                        ' for the original and the replaced text.
                        If areStringsEqual(thisEntry, searchReplacedText, 0) Then
                            If preview Then
                                searchReplacementText = thisEntry
                            Else
                                replacementsMade = replacementsMade + 1
                                thisEntry = searchReplacedText
                                restoreTagsInString(thisEntry)
                            End If
                            Return True
                        End If
                    ElseIf FoundText(thisEntry, 1, False) > 0 Then
                        If preview Then
                            searchReplacementText = thisEntry
                            searchReplacedText = replaceInLine(thisEntry, iCnt)
                        Else
                            replacementsMade = replacementsMade + 1
                            thisEntry = replaceInLine(thisEntry, iCnt)
                            restoreTagsInString(thisEntry)
                        End If
                        Return True
                    End If
                Case Else
                    ' In the field case, the edited field is written back to tuFields and then
                    ' thisEntry is rebuilt with insertFieldIntoTU, so both stay in step.
                    If tuFields(doReplaceIdx(fileChannel)).IndexOf(w05) = -1 Then escapeTagsInString(tuFields(doReplaceIdx(fileChannel)))
                    If replaceRegex(fileChannel) And (myRegex IsNot Nothing) Then
                        searchReplacedText = myRegex.Replace(tuFields(doReplaceIdx(fileChannel)), FR_ReplaceText(fileChannel))
                        If areStringsEqual(tuFields(doReplaceIdx(fileChannel)), searchReplacedText, 0) Then
                            If preview Then
                                searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                            Else
                                replacementsMade = replacementsMade + 1
                                restoreTagsInString(searchReplacedText)
                                tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                                thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                            End If
                            Return True
                        End If
                    ElseIf FoundText(tuFields(doReplaceIdx(fileChannel)), 1, False) > 0 Then
                        searchReplacedText = replaceInLine(tuFields(doReplaceIdx(fileChannel)), iCnt)
                        If preview Then
                            searchReplacementText = tuFields(doReplaceIdx(fileChannel))
                        Else
                            tuFields(doReplaceIdx(fileChannel)) = searchReplacedText
                            restoreTagsInString(tuFields(doReplaceIdx(fileChannel)))
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fileChannel))
                            replacementsMade = replacementsMade + 1
                        End If
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' Any exception, including one from a bad regex replacement, shows this message and
            ' drops through to Return False.
            WfMessageBox("There was an error in the operation." & "~~" & "Possibly, a regex replacement error.", 0, "+Tools")
            vbBusy = False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns "" when getLanguages fails or the input type in fnPtr(fileChannel, 3) is not one of
    ''' 1 to 4.
    ''' </summary>
    Public Function makeFileHeader() As String

        Dim myBuff As String = ""
        ' Each input type maps to a different output type in fnPtr(9, 3): 1 gives 3, 2 gives 4, 3
        ' gives 1 and 4 gives 2. fnPtr(9, 5) is the encoding flag.
        Select Case fnPtr(fileChannel, 3)
            Case 1 '  TMX
                ' Only the TMX case fills fileAllLanguages, as "source|target", before it calls
                ' getLanguages.
                fileAllLanguages = flObject(fileChannel).bSourceLang & "|" & flObject(fileChannel).bTargetLang
                If Not getLanguages() Then Return ""
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 3
                fnPtr(9, 5) = 1  ' assume file is UTF-16 (unicode)
                fnPtr(9, 6) = 0

                myBuff = makeTMXheader()

            Case 2 '  XLS
                If Not getLanguages() Then Return ""
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 4
                fnPtr(9, 5) = 1  ' assume file is UTF-16 (unicode)
                fnPtr(9, 6) = 1


                myBuff = makeTBXheader()
                flObject(fileChannel).bBlockPointer = gridHeaderSize

            Case 3 '   WFC
                If Not getLanguages() Then Return ""
                fnPtr(9, 3) = 1
                fnPtr(9, 5) = 0  ' assume file is UTF-8
                fnPtr(9, 6) = 0
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                ' fileChannel is switched to 9 so that makeTXTheader runs against the output slot.
                ' It is then restored, and the lines after it act on the input slot again.
                Dim saveFile As Integer = fileChannel
                fileChannel = 9
                myBuff = makeTXTheader()
                fileChannel = saveFile
                flObject(fileChannel).bBlockPointer = gridHeaderSize

            Case 4  '  typeCSV
                If Not getLanguages() Then Return ""
                flObject(9).bSourceLang = flObject(fileChannel).bSourceLang
                flObject(9).bTargetLang = flObject(fileChannel).bTargetLang
                fnPtr(9, 3) = 2
                fnPtr(9, 5) = 0  ' assume file is UTF-8
                fnPtr(9, 6) = 1
                Dim saveFile As Integer = fileChannel
                fileChannel = 9
                myBuff = makeTXTheader()
                fileChannel = saveFile

        End Select
        Return myBuff

    End Function

    ''' <summary>
    ''' FoundText gives 1-based positions, and 0 means no match. For example, "cat hat" with find
    ''' "at" and replace "og" becomes "cog hog", and iCnt ends at 2.
    ''' </summary>
    Public Function replaceInLine(ByVal theText As String, ByRef iCnt As Integer) As String

        If findText(fileChannel).Length < 1 Then Return theText

        Dim foundPosition As Integer = FoundText(theText, 1, False)
        iCnt = 0
        While foundPosition > 0 And iCnt < 256
            theText = String.Concat(wMid(theText, 1, foundPosition - 1), FR_ReplaceText(fileChannel), wMid(theText, foundPosition + findText(fileChannel).Length, -1))
            ' Scanning goes on after the inserted text, so a replacement that contains the search
            ' text is not matched again. The loop also stops after 256 replacements.
            foundPosition = foundPosition + FR_ReplaceText(fileChannel).Length
            iCnt = iCnt + 1
            foundPosition = FoundText(theText, foundPosition, False)
        End While

        Return theText

    End Function

    ''' <summary>
    ''' When theText contains w34, each w34 is doubled and the whole value is wrapped in w34. A
    ''' value that only contains a comma is just wrapped.
    ''' </summary>
    Public Sub csvConvert(ByRef theText As String)
        If theText.IndexOf(w34) > -1 Then
            theText = w34 & theText.Replace(w34, w34 & w34) & w34
        ElseIf theText.IndexOf(",") > -1 Then
            theText = w34 & theText & w34
        End If
    End Sub

    Public Function convertXML_TU_2_WFC_TU() As String

        ' When fnPtr(fileChannel, 6) is nonzero, only source and target are written, followed by
        ' empty tab fields. There is no line terminator and no check for empty fields.
        If fnPtr(fileChannel, 6) <> 0 Then
            convertXML_TU_2_WFC_TU = tuFields(tuSourceIdx) & w09 & tuFields(tuTargetIdx) & w09 & w09 & w09
        Else
            ' A unit with an empty source or target is counted in tuLngError and skipped by
            ' returning "".
            If tuFields(tuSourceIdx).Length < 1 Or tuFields(tuTargetIdx).Length < 1 Then
                tuLngError = tuLngError + 1
                Return ""
            End If

            ' Each "T" in the first field becomes "-", and the field is cut to 15 characters for
            ' use as the leading column.
            tuFields(0) = wMid(tuFields(0).Replace("T", "-"), 1, 15)
            convertXML_TU_2_WFC_TU = tuFields(0) & w09 & fileName(fileChannel, 0) & w09 & "0" & w09 & flObject(fileChannel).bSourceLang & w09 & tuFields(tuSourceIdx)
            convertXML_TU_2_WFC_TU = convertXML_TU_2_WFC_TU & w09 & flObject(fileChannel).bTargetLang & w09 & tuFields(tuTargetIdx) & w09 & w09 & w09 & w1310
        End If

        Return convertXML_TU_2_WFC_TU

    End Function

End Class
