Imports System.Text

''' <summary>Conversion between the program's formats: the tab-delimited TXT TM and glossary, TMX,
''' TBX and the document XLIFF (.ptxlf) with its tags.</summary>
Partial Public Module AppState

#Region "Entry fields: positions of the last split"

    ' Start (0-based, in the entry) and length of each field found by the last split of an XML
    ' entry; -1 when the field is not in the entry. insertFieldIntoTU uses them to put an edited
    ' field back in place.
    Private fmtFieldStart(20) As Integer
    Private fmtFieldLen(20) As Integer

    Private Sub resetFieldPositions()
        For k As Integer = 0 To 20
            fmtFieldStart(k) = -1 : fmtFieldLen(k) = 0
        Next
    End Sub

    ' Escapes text for an XML element.
    Private Function xmlEscapeText(ByVal theText As String) As String
        If theText Is Nothing Then Return ""
        If theText.IndexOfAny(New Char() {"&"c, "<"c, ">"c}) = -1 Then Return theText
        Return theText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ' Escapes text for an attribute value between double quotes.
    Private Function xmlEscapeAttr(ByVal theText As String) As String
        Return xmlEscapeText(theText).Replace(ChrW(34), "&quot;")
    End Function

    ' Turns the five XML entities and the character references (&#233; &#x2019;) back into
    ' characters, in one pass so that "&amp;lt;" gives "&lt;".
    Private ReadOnly rxXmlEntity As New System.Text.RegularExpressions.Regex("&(lt|gt|quot|apos|amp|#[0-9]{1,7}|#x[0-9a-fA-F]{1,6});")

    Private Function xmlUnescapeText(ByVal theText As String) As String
        If theText Is Nothing Then Return ""
        If theText.IndexOf("&") = -1 Then Return theText
        Return rxXmlEntity.Replace(theText, Function(m As System.Text.RegularExpressions.Match) As String
                                                Select Case m.Groups(1).Value
                                                    Case "lt" : Return "<"
                                                    Case "gt" : Return ">"
                                                    Case "quot" : Return ChrW(34)
                                                    Case "apos" : Return "'"
                                                    Case "amp" : Return "&"
                                                End Select
                                                Dim code As Integer
                                                If m.Groups(1).Value.StartsWith("#x") Then
                                                    code = Convert.ToInt32(m.Groups(1).Value.Substring(2), 16)
                                                Else
                                                    code = CInt(m.Groups(1).Value.Substring(1))
                                                End If
                                                If code < 1 Or code > &H10FFFF Or (code >= &HD800 And code <= &HDFFF) Then Return m.Value
                                                Return Char.ConvertFromUtf32(code)
                                            End Function)
    End Function

    ' Strips line ends and the filter marker (w03 and after) from the end of an entry.
    Private Function entryWithoutTail(ByVal theEntry As String) As String
        If theEntry Is Nothing Then Return ""
        Dim i As Integer = theEntry.IndexOf(ChrW(3))
        If i > -1 Then theEntry = theEntry.Substring(0, i)
        Return theEntry.TrimEnd(ChrW(13), ChrW(10))
    End Function

    ' Value of attribute attName in the opening tag theTag ("" when missing).
    Private Function fmtAttribute(ByVal theTag As String, ByVal attName As String, Optional ByRef valueStart As Integer = -1) As String
        valueStart = -1
        Dim p As Integer = 0
        Do
            p = theTag.IndexOf(attName & "=", p, StringComparison.OrdinalIgnoreCase)
            If p = -1 Then Return ""
            ' The name must follow a space, or the ":" of a prefix (so "lang" also finds
            ' "xml:lang"), not another letter ("id" is not found in "creationid").

            If p = 0 OrElse (" " & ChrW(9) & ChrW(13) & ChrW(10) & ":").IndexOf(theTag.Chars(p - 1)) > -1 Then Exit Do
            p += 1
        Loop
        Dim q As Integer = p + attName.Length + 1
        If q >= theTag.Length Then Return ""
        Dim quote As Char = theTag.Chars(q)
        If quote <> ChrW(34) And quote <> "'"c Then Return ""
        Dim e As Integer = theTag.IndexOf(quote, q + 1)
        If e = -1 Then Return ""
        valueStart = q + 1
        Return theTag.Substring(q + 1, e - q - 1)
    End Function

    ' Finds the element tagName (e.g. "seg") at or after fromPos in theText. Returns the 0-based
    ' start of "<tagName", sets the opening tag, the inner text's start and length, and the
    ' position just after the closing tag. Returns -1 when not found.
    Private Function fmtFindElement(ByVal theText As String, ByVal tagName As String, ByVal fromPos As Integer, ByRef openTag As String, ByRef innerStart As Integer, ByRef innerLen As Integer, ByRef afterEnd As Integer) As Integer
        Dim p As Integer = fromPos
        Do
            p = theText.IndexOf("<" & tagName, p, StringComparison.Ordinal)
            If p = -1 Then Return -1
            Dim c As Integer = p + tagName.Length + 1
            If c < theText.Length AndAlso (" >/" & ChrW(9) & ChrW(13) & ChrW(10)).IndexOf(theText.Chars(c)) > -1 Then Exit Do
            p = c
        Loop
        Dim gt As Integer = theText.IndexOf(">", p)
        If gt = -1 Then Return -1
        openTag = theText.Substring(p, gt - p + 1)
        innerStart = gt + 1
        If openTag.EndsWith("/>") Then
            innerLen = 0 : afterEnd = gt + 1
            Return p
        End If
        Dim closeTag As String = "</" & tagName & ">"
        Dim e As Integer = theText.IndexOf(closeTag, gt + 1, StringComparison.Ordinal)
        If e = -1 Then
            innerLen = theText.Length - innerStart : afterEnd = theText.Length
        Else
            innerLen = e - innerStart : afterEnd = e + closeTag.Length
        End If
        Return p
    End Function

    ' Sets xCol(10, k) to the start of field k in the entry (0-based), for the searches that
    ' start inside a cell. Fields that are not in the entry get the entry length.
    Private Sub setColumnOffsets(ByVal entryLength As Integer, ByVal fieldCount As Integer)
        For k As Integer = 0 To 20
            If k < fieldCount AndAlso fmtFieldStart(k) > -1 Then
                xCol(10, k) = fmtFieldStart(k)
            Else
                xCol(10, k) = entryLength
            End If
        Next
    End Sub

    ' Splits a tab-delimited line into fields (at least minFields), recording field positions.
    Private Function splitTabLine(ByVal theLine As String, ByVal minFields As Integer) As String()
        Dim parts() As String = theLine.Split(ChrW(9))
        resetFieldPositions()
        Dim pos As Integer = 0
        For k As Integer = 0 To parts.Length - 1
            If k <= 20 Then fmtFieldStart(k) = pos : fmtFieldLen(k) = parts(k).Length
            pos += parts(k).Length + 1
        Next
        If parts.Length < minFields Then
            Dim n As Integer = parts.Length
            ReDim Preserve parts(minFields - 1)
            For k As Integer = n To minFields - 1
                parts(k) = ""
            Next
        End If
        Return parts
    End Function

    ' True when the language code of a tuv/langSec starts like theLang (languageTolerance
    ' characters, at least 2).
    Private Function sameLanguage(ByVal codeInFile As String, ByVal theLang As String) As Boolean
        If theLang Is Nothing OrElse codeInFile Is Nothing Then Return False
        If theLang.Length < 2 Or codeInFile.Length < 2 Then Return False
        Dim n As Integer = languageTolerance
        If n < 2 Then n = 2
        If n > theLang.Length Then n = theLang.Length
        If n > codeInFile.Length Then n = codeInFile.Length
        Return String.Compare(codeInFile.Substring(0, n).Replace("_", "-"), theLang.Substring(0, n).Replace("_", "-"), StringComparison.OrdinalIgnoreCase) = 0
    End Function

#End Region

#Region "Splitting entries into tuFields"

    ' TMX <tu>: 0 date, 1 user, 2 usage count, 3 source language, 4 source, 5 target language,
    ' 6 target, 7..10 the <prop> types chosen in propSel. Segments keep their XML (entities and
    ' inline tags). Returns the number of <tuv> read.
    Private Function splitTMXfields(ByVal theEntry As String, ByRef fields() As String) As Integer
        ReDim fields(11)
        For k As Integer = 0 To 11 : fields(k) = "" : Next
        resetFieldPositions()
        Dim openTag As String = "", inS As Integer, inL As Integer, aft As Integer, vs As Integer
        Dim tuPos As Integer = fmtFindElement(theEntry, "tu", 0, openTag, inS, inL, aft)
        If tuPos = -1 Then Return 0
        ' The date is creationdate, or changedate when there is none.
        Dim attNames() As String = {"creationdate", "creationid", "usagecount"}
        For k As Integer = 0 To 2
            fields(k) = fmtAttribute(openTag, attNames(k), vs)
            If k = 0 And fields(0).Length = 0 Then fields(0) = fmtAttribute(openTag, "changedate", vs)
            If vs > -1 Then fmtFieldStart(k) = tuPos + vs : fmtFieldLen(k) = fields(k).Length
        Next
        If fields(2).Length = 0 Then fields(2) = "0"

        ' Properties chosen for the grid columns 7..10.
        Dim p As Integer = inS, pTag As String = "", pS As Integer, pL As Integer, pA As Integer
        Do
            Dim found As Integer = fmtFindElement(theEntry, "prop", p, pTag, pS, pL, pA)
            If found = -1 Then Exit Do
            Dim pType As String = fmtAttribute(pTag, "type")
            For k As Integer = 0 To 3
                If propSel(k).Length > 0 AndAlso String.Compare(propSel(k), pType, StringComparison.OrdinalIgnoreCase) = 0 AndAlso fields(7 + k).Length = 0 Then
                    fields(7 + k) = theEntry.Substring(pS, pL)
                    fmtFieldStart(7 + k) = pS : fmtFieldLen(7 + k) = pL
                End If
            Next
            p = pA
        Loop

        ' The <tuv> elements: the one in the file's source language is the source, the one in its
        ' target language the target; otherwise the first two in order.
        Dim tuvCount As Integer = 0
        Dim langs As New List(Of String), segStart As New List(Of Integer), segLen As New List(Of Integer)
        p = inS
        Dim tTag As String = "", tS As Integer, tL As Integer, tA As Integer
        Do
            Dim found As Integer = fmtFindElement(theEntry, "tuv", p, tTag, tS, tL, tA)
            If found = -1 Then Exit Do
            Dim lang As String = fmtAttribute(tTag, "xml:lang")
            If lang.Length = 0 Then lang = fmtAttribute(tTag, "lang")
            Dim sTag As String = "", sS As Integer, sL As Integer, sA As Integer
            Dim segPos As Integer = fmtFindElement(theEntry, "seg", tS, sTag, sS, sL, sA)
            If segPos = -1 Or segPos > tS + tL Then
                sS = tS : sL = 0
            End If
            langs.Add(lang) : segStart.Add(sS) : segLen.Add(sL)
            tuvCount += 1
            p = tA
        Loop
        If tuvCount = 0 Then Return 0
        Dim src As Integer = -1, trg As Integer = -1
        For k As Integer = 0 To tuvCount - 1
            If src = -1 AndAlso sameLanguage(langs(k), flObject(fileChannel).bSourceLang) Then
                src = k
            ElseIf trg = -1 AndAlso sameLanguage(langs(k), flObject(fileChannel).bTargetLang) Then
                trg = k
            End If
        Next
        If src = -1 Then src = If(trg = 0 And tuvCount > 1, 1, 0)
        If trg = -1 Then
            For k As Integer = 0 To tuvCount - 1
                If k <> src Then trg = k : Exit For
            Next
        End If
        fields(3) = langs(src) : fields(4) = theEntry.Substring(segStart(src), segLen(src))
        fmtFieldStart(4) = segStart(src) : fmtFieldLen(4) = segLen(src)
        If trg > -1 Then
            fields(5) = langs(trg) : fields(6) = theEntry.Substring(segStart(trg), segLen(trg))
            fmtFieldStart(6) = segStart(trg) : fmtFieldLen(6) = segLen(trg)
        End If
        Return tuvCount
    End Function

    ' TBX entry (conceptEntry/langSec/termSec or termEntry/langSet/tig): 0 source term, 1 target
    ' term, 2..5 the descrip types chosen in descSel. Returns the number of terms read.
    Private Function splitTBXfields(ByVal theEntry As String, ByRef fields() As String) As Integer
        ReDim fields(6)
        For k As Integer = 0 To 6 : fields(k) = "" : Next
        resetFieldPositions()
        Dim langTag As String = "langSec"
        If theEntry.IndexOf("<langSec", StringComparison.Ordinal) = -1 AndAlso theEntry.IndexOf("<langSet", StringComparison.Ordinal) > -1 Then langTag = "langSet"
        Dim langs As New List(Of String), tStart As New List(Of Integer), tLen As New List(Of Integer)
        Dim p As Integer = 0, lTag As String = "", lS As Integer, lL As Integer, lA As Integer
        Do
            Dim found As Integer = fmtFindElement(theEntry, langTag, p, lTag, lS, lL, lA)
            If found = -1 Then Exit Do
            Dim lang As String = fmtAttribute(lTag, "xml:lang")
            If lang.Length = 0 Then lang = fmtAttribute(lTag, "lang")
            ' Each term of the language section (synonyms follow the first one).
            Dim q As Integer = lS, termTag As String = "", trS As Integer, trL As Integer, trA As Integer
            Do
                Dim tf As Integer = fmtFindElement(theEntry, "term", q, termTag, trS, trL, trA)
                If tf = -1 Or tf > lS + lL Then Exit Do
                langs.Add(lang) : tStart.Add(trS) : tLen.Add(trL)
                q = trA
            Loop
            p = lA
        Loop
        If langs.Count = 0 Then
            ' No language sections: the terms in order.
            Dim q As Integer = 0, termTag As String = "", trS As Integer, trL As Integer, trA As Integer
            Do
                Dim tf As Integer = fmtFindElement(theEntry, "term", q, termTag, trS, trL, trA)
                If tf = -1 Then Exit Do
                langs.Add("") : tStart.Add(trS) : tLen.Add(trL)
                q = trA
            Loop
        End If
        Dim n As Integer = langs.Count
        If n > 0 Then
            Dim src As Integer = -1, trg As Integer = -1
            For k As Integer = 0 To n - 1
                If src = -1 AndAlso sameLanguage(langs(k), flObject(fileChannel).bSourceLang) Then src = k
            Next
            For k As Integer = 0 To n - 1
                If trg = -1 AndAlso k <> src AndAlso sameLanguage(langs(k), flObject(fileChannel).bTargetLang) Then trg = k
            Next
            If src = -1 Then src = If(trg = 0, If(n > 1, 1, -1), 0)
            If trg = -1 Then
                ' The first term in another language than the source.
                For k As Integer = 0 To n - 1
                    If k <> src AndAlso (src = -1 OrElse String.Compare(langs(k), langs(src), StringComparison.OrdinalIgnoreCase) <> 0) Then trg = k : Exit For
                Next
                If trg = -1 Then
                    For k As Integer = 0 To n - 1
                        If k <> src Then trg = k : Exit For
                    Next
                End If
            End If
            If src > -1 Then fields(0) = theEntry.Substring(tStart(src), tLen(src)) : fmtFieldStart(0) = tStart(src) : fmtFieldLen(0) = tLen(src)
            If trg > -1 Then fields(1) = theEntry.Substring(tStart(trg), tLen(trg)) : fmtFieldStart(1) = tStart(trg) : fmtFieldLen(1) = tLen(trg)
        End If
        ' The descrip columns.
        p = 0
        Dim dTag As String = "", dS As Integer, dL As Integer, dA As Integer
        Do
            Dim found As Integer = fmtFindElement(theEntry, "descrip", p, dTag, dS, dL, dA)
            If found = -1 Then Exit Do
            Dim dType As String = fmtAttribute(dTag, "type")
            For k As Integer = 0 To 3
                If descSel(k).Length > 0 AndAlso String.Compare(descSel(k), dType, StringComparison.OrdinalIgnoreCase) = 0 AndAlso fields(2 + k).Length = 0 Then
                    fields(2 + k) = theEntry.Substring(dS, dL)
                    fmtFieldStart(2 + k) = dS : fmtFieldLen(2 + k) = dL
                End If
            Next
            p = dA
        Loop
        Return n
    End Function

    ' XLIFF trans-unit: 0 id, 1 source, 2 target (inner XML of <source> and <target>); the other
    ' fields of the 31 that tuFields holds stay empty.
    Private Function splitXLFfields(ByVal theEntry As String, ByRef fields() As String) As Integer
        ReDim fields(30)
        For k As Integer = 0 To 30 : fields(k) = "" : Next
        resetFieldPositions()
        Dim openTag As String = "", inS As Integer, inL As Integer, aft As Integer, vs As Integer
        Dim tuPos As Integer = fmtFindElement(theEntry, "trans-unit", 0, openTag, inS, inL, aft)
        If tuPos = -1 Then Return 0
        fields(0) = fmtAttribute(openTag, "id", vs)
        If vs > -1 Then fmtFieldStart(0) = tuPos + vs : fmtFieldLen(0) = fields(0).Length
        Dim n As Integer = 0
        Dim sTag As String = "", sS As Integer, sL As Integer, sA As Integer
        ' Only inside this unit.
        Dim found As Integer = fmtFindElement(theEntry, "source", inS, sTag, sS, sL, sA)
        If found > -1 And found < aft Then
            fields(1) = theEntry.Substring(sS, sL) : fmtFieldStart(1) = sS : fmtFieldLen(1) = sL : n += 1
        End If
        found = fmtFindElement(theEntry, "target", inS, sTag, sS, sL, sA)
        If found > -1 And found < aft Then
            fields(2) = theEntry.Substring(sS, sL) : fmtFieldStart(2) = sS : fmtFieldLen(2) = sL : n += 1
        End If

        Return n
    End Function

    ''' <summary>
    ''' Splits a tab-delimited line (TXT TM or glossary, the type set in fnPtr(fileChannel, 3)) into
    ''' tuFields, without any validity test. TMX/TBX/XLIFF entries are split by their own format.
    ''' </summary>
    Public Sub simpleSplitAnyLineToFields(ByVal theEntry As String)
        Dim fields() As String = Nothing
        Dim theLine As String = entryWithoutTail(theEntry)
        Select Case fnPtr(fileChannel, 3)
            Case 3 : splitTMXfields(theLine, fields)
            Case 4 : splitTBXfields(theLine, fields)
            Case 5 : splitXLFfields(theLine, fields)
            Case 2, 7 : fields = splitTabLine(theLine, 7)
            Case Else : fields = splitTabLine(theLine, 12)
        End Select
        tuFields = fields
        setColumnOffsets(theLine.Length, fields.Length)
    End Sub

    ''' <summary>
    ''' Classifies one entry of the current file and, when splitFields is True, splits it into
    ''' tuFields (and the column offsets xCol(10, k)). Returns 0 for no entry (empty line, the TXT
    ''' header, XML outside the entries), 1 for a valid entry, 2 for an entry that is not well formed
    ''' (too few fields, no source/target; jobs 3 and 4 keep it), 3 for a valid entry that belongs to
    ''' the table filter: one that passes the filter being built (job 6), or whose line pointer is
    ''' in the applied filter's pointer list.
    ''' </summary>
    Public Function lineStatusAndSplit(ByVal theEntry As String, ByVal splitFields As Boolean) As Integer
        If theEntry Is Nothing Then Return 0
        ' The marker w03 w04 + 2 characters of a filtered block follows the entry.
        Dim hasMarker As Boolean = theEntry.IndexOf(ChrW(3)) > -1
        Dim theLine As String = entryWithoutTail(theEntry).TrimStart(ChrW(&HFEFF))
        Dim fields() As String = Nothing
        Dim status As Integer = 1
        If theLine.Trim(ChrW(9), " "c, ChrW(13), ChrW(10)).Length < 1 Then Return 0

        Select Case fnPtr(fileChannel, 3)
            Case 3 ' TMX
                If theLine.IndexOf("<tu", StringComparison.Ordinal) = -1 OrElse theLine.IndexOf("</tu>", StringComparison.Ordinal) = -1 AndAlso theLine.IndexOf("<tuv", StringComparison.Ordinal) = -1 Then Return 0
                Dim n As Integer = splitTMXfields(theLine, fields)
                If n = 0 And fields(0).Length = 0 Then
                    If theLine.IndexOf("<tu ", StringComparison.Ordinal) = -1 And theLine.IndexOf("<tu>", StringComparison.Ordinal) = -1 Then Return 0
                End If
                If n < 2 OrElse (fields(4).Length = 0 And fields(6).Length = 0) Then status = 2
            Case 4 ' TBX
                If theLine.IndexOf("<term", StringComparison.Ordinal) = -1 Then Return 0
                Dim n As Integer = splitTBXfields(theLine, fields)
                If n = 0 Then Return 0
                If fields(0).Length = 0 Then status = 2
            Case 5 ' XLIFF document
                If theLine.IndexOf("<trans-unit", StringComparison.Ordinal) = -1 Then Return 0
                Dim n As Integer = splitXLFfields(theLine, fields)
                If n = 0 Then Return 0
                ' Untranslatable units (numbers, codes) are not shown as segments.
                If theLine.IndexOf(ChrW(34) & "untranslatable" & ChrW(34)) > -1 Then status = 2
            Case 2, 7 ' TXT glossary
                ' The header's fields start with "!".
                If theLine.StartsWith("!") AndAlso theLine.IndexOf(ChrW(9) & "!") > -1 Then Return 0
                fields = splitTabLine(theLine, 7)
                If fields(0).Trim.Length = 0 Then status = 2
            Case 1, 6 ' TXT TM
                ' The header's fields start with "%".
                If theLine.StartsWith("%") Then Return 0
                Dim parts As Integer = theLine.Split(ChrW(9)).Length
                fields = splitTabLine(theLine, 12)
                If parts < 6 OrElse (fields(4).Length = 0 And fields(6).Length = 0) Then status = 2
            Case Else ' Tab-delimited table of unknown kind
                fields = splitTabLine(theLine, 12)
        End Select

        If splitFields Then
            tuFields = fields
            setColumnOffsets(theLine.Length, fields.Length)
        End If
        If status <> 1 Then Return status

        ' Table filter: entries that pass the filter being built (job 6), or, in the raw file,
        ' entries whose pointer is in the applied filter.
        If theJob = 6 And FilterIsApplied(fileChannel) = 2 Then
            If entryPassesTableFilter(theLine, fields) Then Return 3
        ElseIf Not hasMarker AndAlso singleBlockPtr.Length > 3 AndAlso theJob <> 6 Then
            If Solnorix.isSelectedPtr(thisLinePtr) > 0 Then Return 3
        End If
        Return 1
    End Function

    ' The test of the table filter (job 6) on one split entry, by the kind of filter: 1 the
    ' pattern filter(s), 2 concordance (every word of the search in the source, the target or
    ' either, by concordanceIndex), 3 redundant TUs, 7 suspicious TUs.
    Private Function entryPassesTableFilter(ByVal theLine As String, ByVal fields() As String) As Boolean
        Dim keepFields() As String = tuFields
        tuFields = fields
        Dim passes As Boolean = False
        Try
            Select Case typeOfFilter(fileChannel)
                Case 1
                    passes = passesFilters(theLine)
                Case 2
                    Dim srcText As String = ""
                    ' concordanceIndex: 0 the source, 1 the target, 2 both.
                    If tuSourceIdx < fields.Length And concordanceIndex(fileChannel) <> 1 Then srcText = fields(tuSourceIdx)
                    If tuTargetIdx > -1 And tuTargetIdx < fields.Length And concordanceIndex(fileChannel) > 0 Then srcText &= ChrW(9) & fields(tuTargetIdx)
                    Dim words() As String
                    If findConcExact(fileChannel) Or findConc(fileChannel).StartsWith(ChrW(34)) Then
                        words = New String() {findConc(fileChannel).Trim(ChrW(34))}
                    Else
                        words = findConc(fileChannel).Split(" "c)
                    End If
                    passes = False
                    For Each w As String In words
                        If w.Length = 0 Then Continue For
                        If srcText.IndexOf(w, StringComparison.OrdinalIgnoreCase) = -1 Then passes = False : Exit For
                        passes = True
                    Next
                Case 3
                    ' Redundant TUs: the key of source and target (segmentMD5, left in strBuild3
                    ' for the filter lines) is found at least twice in the index of job 14.
                    segmentMD5()
                    Dim theKey As String = strBuild3.ToString
                    If theKey.Length > 0 Then
                        Dim first As Integer = redundantIndex.IndexOf(theKey, StringComparison.Ordinal)
                        passes = first > -1 AndAlso redundantIndex.IndexOf(theKey, first + theKey.Length, StringComparison.Ordinal) > -1
                    End If
                Case 7
                    Dim cell1 As String = " ", cell2 As String = " "
                    passes = isSuspiciousTU(cell1, cell2)
            End Select
        Finally
            tuFields = keepFields
        End Try
        Return passes
    End Function

    ''' <summary>
    ''' Puts tuFields(fieldIdx), as edited, back into thisEntry and returns the new entry. TXT lines
    ''' are joined again with tabs; XML entries get the field replaced where it stands.
    ''' </summary>
    Public Function insertFieldIntoTU(ByVal fieldIdx As Integer) As String
        Dim theEntry As String = thisEntry
        If theEntry Is Nothing Then theEntry = ""
        Dim cutAt As Integer = theEntry.Length
        Dim markerPos As Integer = theEntry.IndexOf(ChrW(3))
        If markerPos > -1 Then cutAt = markerPos
        Dim body As String = theEntry.Substring(0, cutAt).TrimEnd(ChrW(13), ChrW(10))
        Dim tail As String = theEntry.Substring(body.Length)
        Dim newValue As String = tuFields(fieldIdx)
        If newValue Is Nothing Then newValue = ""
        Dim fields() As String = Nothing

        If fnPtr(fileChannel, 5) = 0 And fnPtr(fileChannel, 3) <> 5 Then
            fields = body.Split(ChrW(9))
            If fieldIdx >= fields.Length Then
                Dim n As Integer = fields.Length
                ReDim Preserve fields(fieldIdx)
                For k As Integer = n To fieldIdx : fields(k) = "" : Next
            End If
            fields(fieldIdx) = newValue
            Return String.Join(ChrW(9), fields) & tail
        End If

        Select Case fnPtr(fileChannel, 3)
            Case 3 : splitTMXfields(body, fields)
            Case 4 : splitTBXfields(body, fields)
            Case Else : splitXLFfields(body, fields)
        End Select
        If fieldIdx > 20 OrElse fmtFieldStart(fieldIdx) < 0 Then Return theEntry
        Return body.Substring(0, fmtFieldStart(fieldIdx)) & newValue & body.Substring(fmtFieldStart(fieldIdx) + fmtFieldLen(fieldIdx)) & tail
    End Function

    ''' <summary>
    ''' Reads a TU into tuFields: an XLIFF trans-unit (the first at or after fromPos, 0-based, in
    ''' theText) gives 0 id, 1 source, 2 target; a TM unit (tab-delimited, after the w03 of a match
    ''' record when there is one) gives its source and target (fields 4 and 6) at tuSourceIdx and
    ''' tuTargetIdx. fromPos comes back just after the unit. Returns 1 when a unit was read, else 0.
    ''' </summary>
    Public Function getXlfTU(ByVal theText As String, ByRef fromPos As Integer) As Integer
        If theText Is Nothing OrElse theText.Length = 0 Then Return 0
        If fromPos < 0 Or fromPos >= theText.Length Then fromPos = 0
        Dim fields() As String = Nothing
        Dim p As Integer = theText.IndexOf("<trans-unit", fromPos, StringComparison.Ordinal)
        If p > -1 Then
            Dim e As Integer = theText.IndexOf("</trans-unit>", p, StringComparison.Ordinal)
            If e = -1 Then e = theText.Length Else e += 13
            splitXLFfields(theText.Substring(p, e - p), fields)
            ' The fields keep the indexes of the XLIFF grid: source 1 and target 2.
            tuFields = fields
            fromPos = e
            Return 1
        End If
        ' A TM unit: "header w03 fields w02 ..." or a plain TXT line.
        Dim unitText As String = theText.Substring(fromPos)
        Dim i As Integer = unitText.IndexOf(ChrW(3))
        If i > -1 Then unitText = unitText.Substring(i + 1)
        Dim j As Integer = unitText.IndexOf(ChrW(2))
        If j > -1 Then unitText = unitText.Substring(0, j)
        If unitText.IndexOf(ChrW(9)) = -1 Then Return 0
        Dim tm() As String = splitTabLine(unitText.TrimEnd(ChrW(13), ChrW(10)), 12)
        Dim n As Integer = Math.Max(Math.Max(tuSourceIdx, tuTargetIdx) + 1, 4)
        ReDim fields(n - 1)
        For k As Integer = 0 To n - 1 : fields(k) = "" : Next
        fields(tuSourceIdx) = tm(4)
        fields(tuTargetIdx) = tm(6)
        tuFields = fields
        fromPos = theText.Length
        Return 1
    End Function

#End Region

#Region "TXT TM and glossary header"

    ''' <summary>
    ''' The first line of a new TXT file of the current channel, without line end: for a TM
    ''' (fnPtr(fileChannel, 6) = 0) "%date~time, %user, %S=size, %source language, %L=lines,
    ''' %target language, %M=marked, %Solnorix Classic TM"; for a glossary the same with "!" and the
    ''' name "!Solnorix Glossary" first. Counters have 10 digits, as updateTxtHeader rewrites them.
    ''' </summary>
    Public Function makeTXTheader() As String
        Dim cS As String, user As String = fileName(fileChannel, 5)
        If user Is Nothing OrElse user.Trim.Length < 1 Then user = fileUserInitials
        If user Is Nothing OrElse user.Trim.Length < 1 Then user = "X"
        Dim srcLang As String = flObject(fileChannel).bSourceLang
        Dim trgLang As String = flObject(fileChannel).bTargetLang
        If srcLang Is Nothing OrElse srcLang.Length < 1 Then srcLang = "xx"
        If trgLang Is Nothing OrElse trgLang.Length < 1 Then trgLang = "xx"
        Dim fileSize As Long = flObject(fileChannel).bFileLenChars
        If fileSize < 0 Then fileSize = 0
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then fileSize *= 2
        Dim f(7) As String
        If fnPtr(fileChannel, 6) = 0 Then
            cS = "%"
            f(0) = cS & Date.Now.ToString("yyyyMMdd~hhmmss")
            f(7) = cS & "Solnorix Classic TM"
        Else
            cS = "!"
            f(0) = cS & "Solnorix Glossary"
            ReDim Preserve f(6)
        End If
        f(1) = cS & user.Trim
        f(2) = cS & "S=" & CStr(fileSize).PadLeft(10, "0"c)
        f(3) = cS & srcLang
        f(4) = cS & "L=" & CStr(fnPtr(fileChannel, 7)).PadLeft(10, "0"c)
        f(5) = cS & trgLang
        f(6) = cS & "M=" & CStr(fnPtr(fileChannel, 8)).PadLeft(10, "0"c)
        Return String.Join(ChrW(9), f)
    End Function

    ''' <summary>
    ''' Reads the header line of the TXT file in dataBlock (as makeTXTheader writes it, or a header of that
    ''' form): languages into flObject(fileChannel) (unless "xx" or empty), the user into
    ''' fileName(fileChannel, 5), the date into fileDetails(2) (none for a glossary), the L= and M=
    ''' counters into fnPtr(fileChannel, 7) and (8).
    ''' </summary>
    Public Sub getTXTheaderDetails()
        Dim theBlock As String = dataBlock
        fileDetails(2) = ""
        If theBlock Is Nothing Then theBlock = ""
        Dim i As Integer = 0
        ' Skip a BOM or white space before the header.
        While i < theBlock.Length AndAlso (theBlock.Chars(i) = ChrW(&HFEFF) Or theBlock.Chars(i) = " "c Or theBlock.Chars(i) = ChrW(13) Or theBlock.Chars(i) = ChrW(10))
            i += 1
        End While
        Dim e As Integer = theBlock.IndexOfAny(New Char() {ChrW(13), ChrW(10)}, i)
        If e = -1 Then e = theBlock.Length
        Dim headLine As String = theBlock.Substring(i, e - i)
        If Not (headLine.StartsWith("%") Or headLine.StartsWith("!")) Then Exit Sub
        Dim cS As String = headLine.Substring(0, 1)
        Dim f() As String = headLine.Split(ChrW(9))
        For k As Integer = 0 To f.Length - 1
            f(k) = f(k).Trim()
            If f(k).StartsWith(cS) Then f(k) = f(k).Substring(1)
        Next
        If f.Length > 3 Then
            ' Fields 3 and 5 hold the languages; a counter (X=...) is never a language.
            If f(3).Length > 1 AndAlso f(3).IndexOf("=") = -1 AndAlso Not f(3).StartsWith("xx", StringComparison.OrdinalIgnoreCase) Then flObject(fileChannel).bSourceLang = f(3)
        End If
        If f.Length > 5 Then
            If f(5).Length > 1 AndAlso f(5).IndexOf("=") = -1 AndAlso Not f(5).StartsWith("xx", StringComparison.OrdinalIgnoreCase) Then flObject(fileChannel).bTargetLang = f(5)
        End If
        If cS = "%" Then
            If f(0).Length > 0 Then fileDetails(2) = f(0)
        End If
        If f.Length > 1 AndAlso f(1).Length > 0 AndAlso f(1).IndexOf("=") = -1 Then
            ' A user field of the form "User ID,AB,Name" gives the initials.
            Dim user As String = f(1)
            If user.StartsWith("User ID,", StringComparison.OrdinalIgnoreCase) Then
                user = user.Substring(8)
                If user.IndexOf(",") > -1 Then user = user.Substring(0, user.IndexOf(","))
            End If
            fileName(fileChannel, 5) = user
        Else
            fileName(fileChannel, 5) = fileUserInitials
        End If
        For k As Integer = 0 To f.Length - 1
            If f(k).StartsWith("L=") Then
                fnPtr(fileChannel, 7) = CInt(Val(f(k).Substring(2)))
            ElseIf f(k).StartsWith("M=") Then
                fnPtr(fileChannel, 8) = CInt(Val(f(k).Substring(2)))
            End If
        Next
    End Sub

#End Region

#Region "TMX and TBX: header, entries, footer"

    ' The XML declaration with the channel's encoding (an even bUnicode is UTF-16).
    Private Function xmlDeclaration() As String
        Dim enc As String = "UTF-8"
        If flObject(fileChannel).bUnicode Mod 2 = 0 And flObject(fileChannel).bUnicode > 0 Then enc = "UTF-16"
        Return "<?xml version=" & ChrW(34) & "1.0" & ChrW(34) & " encoding=" & ChrW(34) & enc & ChrW(34) & "?>"
    End Function

    ' "yyyyMMdd~hhmmss" (any separators) to the TMX form yyyyMMddThhmmssZ; now when unreadable.
    Private Function tmxDate(ByVal wfcDate As String) As String
        Dim digits As New StringBuilder
        For Each c As Char In If(wfcDate, "")
            If Char.IsDigit(c) Then digits.Append(c)
        Next
        Dim d As String = digits.ToString
        If d.Length < 14 Then Return Date.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'")
        Return d.Substring(0, 8) & "T" & d.Substring(8, 6) & "Z"
    End Function

    ' The TMX form yyyyMMddThhmmssZ (or ISO with dashes and colons) to "yyyyMMdd~hhmmss".
    Private Function wfcDate(ByVal theDate As String) As String
        Dim digits As New StringBuilder
        For Each c As Char In If(theDate, "")
            If Char.IsDigit(c) Then digits.Append(c)
        Next
        Dim d As String = digits.ToString
        If d.Length < 14 Then Return Date.Now.ToString("yyyyMMdd~hhmmss")
        Return d.Substring(0, 8) & "~" & d.Substring(8, 6)
    End Function

    ''' <summary>The TMX 1.4 header of the current channel, up to and with "&lt;body&gt;" (no line end
    ''' after it). Source language from flObject(fileChannel).</summary>
    Public Function makeTMXheader() As String
        Dim eol As String = fileEOL(fileChannel)
        Dim srcLang As String = flObject(fileChannel).bSourceLang
        If srcLang Is Nothing OrElse srcLang.Length < 1 Then srcLang = "*all*"
        Dim user As String = fileName(fileChannel, 5)
        If user Is Nothing OrElse user.Trim.Length < 1 Then user = fileUserInitials
        If user Is Nothing Then user = ""
        Dim q As String = ChrW(34)
        Return xmlDeclaration() & eol &
            "<tmx version=" & q & "1.4" & q & ">" & eol &
            "<header creationtool=" & q & "Solnorix +Tools" & q & " creationtoolversion=" & q & "0.9.7.5" & q &
            " datatype=" & q & "plaintext" & q & " segtype=" & q & "sentence" & q & " adminlang=" & q & "en-US" & q &
            " srclang=" & q & xmlEscapeAttr(srcLang) & q & " o-tmf=" & q & "Solnorix" & q &
            " creationdate=" & q & Date.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'") & q &
            " creationid=" & q & xmlEscapeAttr(user.Trim) & q & ">" & eol &
            "</header>" & eol &
            "<body>"
    End Function

    ''' <summary>The TBX header (TBX v3, root &lt;tbx&gt;) of the current channel, up to and with
    ''' "&lt;body&gt;" (no line end after it).</summary>
    Public Function makeTBXheader() As String
        Dim eol As String = fileEOL(fileChannel)
        Dim srcLang As String = flObject(fileChannel).bSourceLang
        If srcLang Is Nothing OrElse srcLang.Length < 1 Then srcLang = "en"
        Dim q As String = ChrW(34)
        Return xmlDeclaration() & eol &
            "<tbx type=" & q & "TBX-Basic" & q & " style=" & q & "dca" & q & " xml:lang=" & q & xmlEscapeAttr(srcLang) & q &
            " xmlns=" & q & "urn:iso:std:iso:30042:ed-2" & q & ">" & eol &
            "<tbxHeader>" & eol &
            "<fileDesc>" & eol &
            "<sourceDesc>" & eol &
            "<p>Solnorix +Tools glossary, " & Date.Now.ToString("yyyy-MM-dd") & "</p>" & eol &
            "</sourceDesc>" & eol &
            "</fileDesc>" & eol &
            "</tbxHeader>" & eol &
            "<text>" & eol &
            "<body>"
    End Function

    ' True when the TBX of the current channel is the older martif form (termEntry/langSet/tig).
    Private Function tbxIsMartif() As Boolean
        If startEntryTag = "<termEntry" Then Return True
        If dataBlock Is Nothing Then Return False
        Return dataBlock.IndexOf("</termEntry>", StringComparison.Ordinal) > -1 AndAlso dataBlock.IndexOf("</conceptEntry>", StringComparison.Ordinal) = -1
    End Function

    ''' <summary>The end of a TMX or TBX file of the current channel (after the last entry); "" for
    ''' TXT files.</summary>
    Public Function addFooter() As String
        Dim eol As String = fileEOL(fileChannel)
        If fnPtr(fileChannel, 5) = 0 And fnPtr(fileChannel, 3) <> 3 And fnPtr(fileChannel, 3) <> 4 Then Return ""
        If fnPtr(fileChannel, 6) = 0 And fnPtr(fileChannel, 3) <> 4 Then
            Return "</body>" & eol & "</tmx>" & eol
        End If
        If tbxIsMartif() Then
            Return "</body>" & eol & "</text>" & eol & "</martif>" & eol
        End If
        Return "</body>" & eol & "</text>" & eol & "</tbx>" & eol
    End Function

    ''' <summary>
    ''' Makes a TMX &lt;tu&gt; from a TXT TM line (date, user, count, source language, source,
    ''' target language, target, attributes 7..10). tuFields gets the line's fields. fromFile is
    ''' True when the line comes from a file being converted or added. okCount is set to 1 when a
    ''' unit was made, 0 (and "" returned) when the line has no source; an empty target is kept.
    ''' </summary>
    Public Function makeTMXtuFromWFC(ByVal theEntry As String, ByVal fromFile As Boolean, ByRef okCount As Integer) As String
        Dim theLine As String = entryWithoutTail(theEntry)
        Dim f() As String = splitTabLine(theLine, 12)
        tuFields = f
        okCount = 0
        If f(4).Trim.Length = 0 Or theLine.StartsWith("%") Then
            If fromFile And Not theLine.StartsWith("%") Then tuMalFormed += 1
            Return ""
        End If
        Dim srcLang As String = f(3), trgLang As String = f(5)
        If srcLang.Length < 2 Then srcLang = flObject(fileChannel).bSourceLang
        If trgLang.Length < 2 Then trgLang = flObject(fileChannel).bTargetLang
        Dim eol As String = fileEOL(fileChannel)
        Dim q As String = ChrW(34)
        Dim count As Integer = CInt(Val(f(2)))
        Dim sb As New StringBuilder
        sb.Append("<tu creationdate=" & q & tmxDate(f(0)) & q)
        If f(1).Length > 0 Then sb.Append(" creationid=" & q & xmlEscapeAttr(f(1)) & q)
        sb.Append(" usagecount=" & q & count & q & ">" & eol)
        ' Attribute columns 7..10 become properties, named as chosen for the grid or x-A2..x-A5.
        For k As Integer = 7 To 10
            If f(k).Trim.Length > 0 Then
                Dim pType As String = propSel(k - 7)
                If pType Is Nothing OrElse pType.Length = 0 Then pType = "x-A" & (k - 5)
                sb.Append("<prop type=" & q & xmlEscapeAttr(pType) & q & ">" & xmlEscapeText(f(k)) & "</prop>" & eol)
            End If
        Next
        sb.Append("<tuv xml:lang=" & q & xmlEscapeAttr(srcLang) & q & "><seg>" & xmlEscapeText(f(4)) & "</seg></tuv>" & eol)
        sb.Append("<tuv xml:lang=" & q & xmlEscapeAttr(trgLang) & q & "><seg>" & xmlEscapeText(f(6)) & "</seg></tuv>" & eol)
        sb.Append("</tu>" & eol)
        okCount = 1
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Makes a TBX entry from a TXT glossary line (source term, target term, note, F1..F3); the
    ''' note and fields become &lt;descrip&gt; of the types chosen in descSel (default "definition",
    ''' x-F1..x-F3). tuFields gets the line's fields. okCount is set to 1 when an entry was made, 0
    ''' when the line has no source term.
    ''' </summary>
    Public Function makeTBXentry(ByVal theEntry As String, ByVal fromFile As Boolean, ByRef okCount As Integer) As String
        Dim theLine As String = entryWithoutTail(theEntry)
        Dim f() As String = splitTabLine(theLine, 7)
        tuFields = f
        okCount = 0
        If f(0).Trim.Length = 0 Or (theLine.StartsWith("!") And theLine.IndexOf(ChrW(9) & "!") > -1) Then
            If fromFile And Not theLine.StartsWith("!") Then tuMalFormed += 1
            Return ""
        End If
        Dim srcLang As String = flObject(fileChannel).bSourceLang
        Dim trgLang As String = flObject(fileChannel).bTargetLang
        If srcLang Is Nothing OrElse srcLang.Length < 1 Then srcLang = "xx"
        If trgLang Is Nothing OrElse trgLang.Length < 1 Then trgLang = "xx"
        Dim eol As String = fileEOL(fileChannel)
        Dim q As String = ChrW(34)
        Dim entryId As String
        If fromFile Then
            tbxEntryNbr += 1
            entryId = "c" & tbxEntryNbr
        Else
            entryId = "c" & Date.Now.ToString("yyyyMMddHHmmssfff")
        End If
        Dim martif As Boolean = tbxIsMartif()
        Dim sb As New StringBuilder
        If martif Then sb.Append("<termEntry id=" & q & entryId & q & ">" & eol) Else sb.Append("<conceptEntry id=" & q & entryId & q & ">" & eol)
        For k As Integer = 2 To 5
            If f(k).Trim.Length > 0 Then
                Dim dType As String = descSel(k - 2)
                If dType Is Nothing OrElse dType.Length = 0 Then dType = If(k = 2, "definition", "x-F" & (k - 2))
                sb.Append("<descrip type=" & q & xmlEscapeAttr(dType) & q & ">" & xmlEscapeText(f(k)) & "</descrip>" & eol)
            End If
        Next
        Dim terms() As String = {f(0), f(1)}
        Dim langs() As String = {srcLang, trgLang}
        For k As Integer = 0 To 1
            If k = 1 And terms(1).Trim.Length = 0 Then Exit For
            If martif Then
                sb.Append("<langSet xml:lang=" & q & xmlEscapeAttr(langs(k)) & q & "><tig><term>" & xmlEscapeText(terms(k)) & "</term></tig></langSet>" & eol)
            Else
                sb.Append("<langSec xml:lang=" & q & xmlEscapeAttr(langs(k)) & q & "><termSec><term>" & xmlEscapeText(terms(k)) & "</term></termSec></langSec>" & eol)
            End If
        Next
        If martif Then sb.Append("</termEntry>" & eol) Else sb.Append("</conceptEntry>" & eol)
        okCount = 1
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Splits a TMX &lt;tu&gt; into tuFields (0 date, 1 user, 2 count, 3/4 source language and
    ''' text, 5/6 target language and text, 7..10 chosen properties; the column offsets go to
    ''' xCol(10, k)) and returns it as a TXT TM line (text unescaped, with line end). A TXT line
    ''' is split by its tabs and returned as it is. okCount is set to 1 for a line made, 0 (and ""
    ''' returned, tuLngError counted) when the unit lacks source or target.
    ''' </summary>
    Public Function splitTMXGetColsAndWfcTxt(ByVal theEntry As String, ByRef okCount As Integer) As String
        Dim theLine As String = entryWithoutTail(theEntry)
        Dim fields() As String = Nothing
        okCount = 0
        If theLine.IndexOf("<tuv", StringComparison.Ordinal) = -1 Or fnPtr(fileChannel, 5) = 0 Then
            ' Not a TMX unit: the entry of the current format.
            Select Case fnPtr(fileChannel, 3)
                Case 4 : splitTBXfields(theLine, fields)
                Case 5 : splitXLFfields(theLine, fields)
                Case 2, 7 : fields = splitTabLine(theLine, 7)
                Case Else : fields = splitTabLine(theLine, 12)
            End Select
            tuFields = fields
            setColumnOffsets(theLine.Length, fields.Length)
            If fnPtr(fileChannel, 5) <> 0 Then Return ""
            okCount = 1
            Return theLine & fileEOL(fileChannel)
        End If
        splitTMXfields(theLine, fields)
        tuFields = fields
        setColumnOffsets(theLine.Length, fields.Length)
        ' The conversion keeps the text and loses the tags (as the program tells the user): the
        ' TMX inline codes go with their native code, <hi> keeps its text.
        Dim src As String = xmlUnescapeText(dropTmxInlineCodes(fields(4))), trg As String = xmlUnescapeText(dropTmxInlineCodes(fields(6)))
        If src.Trim.Length = 0 Or trg.Trim.Length = 0 Then
            tuLngError += 1
            Return ""
        End If
        Dim srcLang As String = fields(3), trgLang As String = fields(5)
        If srcLang.Length < 2 Then srcLang = flObject(fileChannel).bSourceLang
        If trgLang.Length < 2 Then trgLang = flObject(fileChannel).bTargetLang
        ' Line ends and tabs inside a segment would break the line.
        Dim t As Char = ChrW(9)
        Dim clean = Function(s As String) s.Replace(ChrW(13) & ChrW(10), " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(t, " ")
        Dim parts(10) As String
        parts(0) = wfcDate(fields(0))
        parts(1) = clean(xmlUnescapeText(fields(1)))
        parts(2) = CStr(CInt(Val(fields(2))))
        parts(3) = srcLang
        parts(4) = clean(src)
        parts(5) = trgLang
        parts(6) = clean(trg)
        For k As Integer = 7 To 10
            parts(k) = clean(xmlUnescapeText(fields(k)))
        Next
        okCount = 1
        Return String.Join(t, parts) & fileEOL(fileChannel)
    End Function

    Private ReadOnly rxTmxInline As New System.Text.RegularExpressions.Regex("<(bpt|ept|ph|it|ut)\b[^>]*?(/>|>.*?</\1\s*>)|</?hi\b[^>]*>", System.Text.RegularExpressions.RegexOptions.Singleline)

    ' A TMX segment without its inline codes (bpt, ept, ph, it, ut: the native code and any <sub>
    ' inside go with them) and without the <hi> marks around text.
    Private Function dropTmxInlineCodes(ByVal theSeg As String) As String
        If theSeg.IndexOf("<") = -1 Then Return theSeg
        Return rxTmxInline.Replace(theSeg, "")
    End Function

    ''' <summary>
    ''' Splits a TBX entry into tuFields (0 source term, 1 target term, 2..5 the chosen descrip
    ''' types) and returns it as a TXT glossary line (text unescaped, with line end). okCount is
    ''' set to 1 for a line made, 0 (and "" returned) when the entry has no source term.
    ''' </summary>
    Public Function splitTBXGetColsAndWfcTxt(ByVal theEntry As String, ByRef okCount As Integer) As String
        Dim theLine As String = entryWithoutTail(theEntry)
        Dim fields() As String = Nothing
        okCount = 0
        splitTBXfields(theLine, fields)
        tuFields = fields
        setColumnOffsets(theLine.Length, fields.Length)
        Dim t As Char = ChrW(9)
        Dim clean = Function(s As String) xmlUnescapeText(s).Replace(ChrW(13) & ChrW(10), " ").Replace(ChrW(13), " ").Replace(ChrW(10), " ").Replace(t, " ")
        If clean(fields(0)).Trim.Length = 0 Then
            tuMalFormed += 1
            Return ""
        End If
        Dim parts(5) As String
        For k As Integer = 0 To 5
            parts(k) = clean(fields(k))
        Next
        okCount = 1
        Return String.Join(t, parts) & fileEOL(fileChannel)
    End Function

#End Region

#Region "Document XLIFF: inline tags"

    ' Inline tags of the document XLIFF. A run of OpenXML tags between two pieces of text becomes
    ' one <ph id="n">, its XML escaped inside: <ph id="1">&lt;/w:t&gt;&lt;/w:r&gt;...</ph>. A ph
    ' that only splits runs of the same format (or holds only proofing marks and bookmarks) starts
    ' with "&lt;noBreak&gt;": the translator may leave it out of the target without a tag error.
    Private Const noBreakMark As String = "<noBreak>"

    ' Elements whose content is not text to translate: they go whole into the tag.
    Private ReadOnly wholeElements() As String = {"w:instrText", "w:delText", "w:delInstrText", "w:fldData", "w:drawing", "w:pict", "w:object", "mc:AlternateContent", "w:footnoteReference", "w:endnoteReference"}

    ' Tags that can be dropped with no effect on the text or its format.
    Private Function isDroppableTag(ByVal theTag As String) As Boolean
        Return theTag.StartsWith("<w:proofErr", StringComparison.Ordinal) OrElse theTag.StartsWith("<w:bookmarkStart", StringComparison.Ordinal) _
            OrElse theTag.StartsWith("<w:bookmarkEnd", StringComparison.Ordinal) OrElse theTag.StartsWith("<w:lastRenderedPageBreak", StringComparison.Ordinal)
    End Function

    ' The name of the tag "<w:r ...>" or "</w:r>" (without "<", "/" and attributes).
    Private Function xmlTagName(ByVal theTag As String) As String
        Dim i As Integer = 1
        If theTag.Length > 1 AndAlso theTag.Chars(1) = "/"c Then i = 2
        Dim j As Integer = i
        While j < theTag.Length AndAlso (" />" & ChrW(9) & ChrW(13) & ChrW(10)).IndexOf(theTag.Chars(j)) = -1
            j += 1
        End While
        Return theTag.Substring(i, j - i)
    End Function

    ' The "<w:rPr>...</w:rPr>" of the last run opened in a group of tags (previous when the group
    ' opens no run, "" for a run without properties).
    Private Function lastRunProperties(ByVal theGroup As String, ByVal previous As String) As String
        Dim r As Integer = theGroup.LastIndexOf("<w:r>", StringComparison.Ordinal)
        Dim r2 As Integer = theGroup.LastIndexOf("<w:r ", StringComparison.Ordinal)
        If r2 > r Then r = r2
        If r = -1 Then Return previous
        Dim a As Integer = theGroup.IndexOf("<w:rPr>", r, StringComparison.Ordinal)
        If a = -1 Then Return ""
        Dim b As Integer = theGroup.IndexOf("</w:rPr>", a, StringComparison.Ordinal)
        If b = -1 Then Return ""
        Return theGroup.Substring(a, b + 8 - a)
    End Function

    ' True when a group of tags only ends a run and opens one with the same format (tags that can
    ' be dropped aside), so that leaving it out keeps the XML valid and the format unchanged.
    Private Function isRunSplitOnly(ByVal theGroup As String, ByVal formatBefore As String) As Boolean
        Dim rest As New StringBuilder
        Dim p As Integer = 0
        While p < theGroup.Length
            Dim lt As Integer = theGroup.IndexOf("<", p)
            If lt = -1 Then rest.Append(theGroup.Substring(p)) : Exit While
            rest.Append(theGroup.Substring(p, lt - p))
            Dim gt As Integer = theGroup.IndexOf(">", lt)
            If gt = -1 Then rest.Append(theGroup.Substring(lt)) : Exit While
            Dim theTag As String = theGroup.Substring(lt, gt - lt + 1)
            If Not isDroppableTag(theTag) Then rest.Append(theTag)
            p = gt + 1
        End While
        Dim r As String = rest.ToString.Trim
        If r.Length = 0 Then Return True
        If Not r.StartsWith("</w:t></w:r><w:r>", StringComparison.Ordinal) Then Return False
        r = r.Substring(17)
        Dim props As String = ""
        If r.StartsWith("<w:rPr>", StringComparison.Ordinal) Then
            Dim b As Integer = r.IndexOf("</w:rPr>", StringComparison.Ordinal)
            If b = -1 Then Return False
            props = r.Substring(0, b + 8)
            r = r.Substring(b + 8)
        End If
        If props <> formatBefore Then Return False
        Return r = "<w:t>" OrElse (r.StartsWith("<w:t ", StringComparison.Ordinal) AndAlso r.EndsWith(">") AndAlso r.IndexOf("<", 1) = -1)
    End Function

    ''' <summary>
    ''' The OpenXML of one segment (runs, text, inline markup) as XLIFF source text: the text stays
    ''' (with its XML entities), each run of consecutive tags becomes &lt;ph id="n"&gt; with the
    ''' tags escaped inside, numbered from 1. Field codes, deleted text and drawings go into the tag.
    ''' </summary>
    Public Function tagOpenXMLSegment_To_XLIFF(ByVal theSeg As String) As String
        If theSeg Is Nothing Then Return ""
        If theSeg.IndexOf("<") = -1 Then Return theSeg
        Dim result As New StringBuilder
        Dim group As New StringBuilder
        Dim tagNbr As Integer = 0
        Dim insideText As Boolean = False
        Dim runFormat As String = ""
        Dim groupFormatBefore As String = ""
        Dim p As Integer = 0
        While p < theSeg.Length
            Dim lt As Integer = theSeg.IndexOf("<", p)
            Dim textPart As String = If(lt = -1, theSeg.Substring(p), theSeg.Substring(p, lt - p))
            If textPart.Length > 0 Then
                ' White space between tags outside a text element is not text.
                If Not insideText AndAlso textPart.Trim(" "c, ChrW(9), ChrW(13), ChrW(10)).Length = 0 AndAlso group.Length > 0 AndAlso lt > -1 Then
                    group.Append(textPart)
                Else
                    flushTagGroup(group, result, tagNbr, runFormat, groupFormatBefore)
                    result.Append(textPart)
                End If
            End If
            If lt = -1 Then Exit While
            Dim gt As Integer = theSeg.IndexOf(">", lt)
            If gt = -1 Then
                ' An unfinished tag: kept as text, escaped.
                flushTagGroup(group, result, tagNbr, runFormat, groupFormatBefore)
                result.Append(xmlEscapeText(theSeg.Substring(lt)))
                Exit While
            End If
            Dim theTag As String = theSeg.Substring(lt, gt - lt + 1)
            If group.Length = 0 Then groupFormatBefore = runFormat
            Dim tagName As String = xmlTagName(theTag)
            Dim isClosing As Boolean = theTag.StartsWith("</")
            Dim isEmpty As Boolean = theTag.EndsWith("/>")
            If Not isClosing AndAlso Not isEmpty AndAlso Array.IndexOf(wholeElements, tagName) > -1 Then
                ' The whole element, nested ones of the same name included.
                Dim depth As Integer = 1, q As Integer = gt + 1
                While depth > 0 And q < theSeg.Length
                    Dim nextOpen As Integer = theSeg.IndexOf("<" & tagName, q, StringComparison.Ordinal)
                    Dim nextClose As Integer = theSeg.IndexOf("</" & tagName & ">", q, StringComparison.Ordinal)
                    If nextClose = -1 Then q = theSeg.Length : Exit While
                    If nextOpen > -1 And nextOpen < nextClose Then
                        Dim og As Integer = theSeg.IndexOf(">", nextOpen)
                        If og > -1 AndAlso theSeg.Chars(og - 1) <> "/"c Then depth += 1
                        q = If(og = -1, theSeg.Length, og + 1)
                    Else
                        depth -= 1
                        q = nextClose + tagName.Length + 3
                    End If
                End While
                group.Append(theSeg.Substring(lt, q - lt))
                p = q
                Continue While
            End If
            If tagName = "w:t" Then insideText = Not isClosing And Not isEmpty
            group.Append(theTag)
            p = gt + 1
        End While
        flushTagGroup(group, result, tagNbr, runFormat, groupFormatBefore)
        Return result.ToString
    End Function

    ' Writes the collected group of tags as the next <ph> of the segment.
    Private Sub flushTagGroup(ByVal group As StringBuilder, ByVal result As StringBuilder, ByRef tagNbr As Integer, ByRef runFormat As String, ByVal formatBefore As String)
        If group.Length = 0 Then Exit Sub
        Dim g As String = group.ToString
        tagNbr += 1
        Dim inner As String = xmlEscapeText(g)
        If isRunSplitOnly(g, formatBefore) Then inner = xmlEscapeText(noBreakMark) & inner
        result.Append("<ph id=" & ChrW(34) & tagNbr & ChrW(34) & ">" & inner & "</ph>")
        runFormat = lastRunProperties(g, runFormat)
        group.Clear()
    End Sub

    ' The inline elements of the document XLIFF (paired ph, bpt, ept, it; empty x, bx, ex, ph).
    Private ReadOnly rxInlineTag As New System.Text.RegularExpressions.Regex("<(ph|bpt|ept|it|x|bx|ex)\b([^>]*?)(/>|>(.*?)</\1\s*>)", System.Text.RegularExpressions.RegexOptions.Singleline)

    ' The number in the id attribute of an inline element (0 when not a number).
    Private Function inlineTagNumber(ByVal m As System.Text.RegularExpressions.Match) As Integer
        Dim idText As String = fmtAttribute("<" & m.Groups(1).Value & m.Groups(2).Value & ">", "id")
        If idText.Length = 0 Or idText.Length > 5 Then Return 0
        For Each c As Char In idText
            If Not Char.IsDigit(c) Then Return 0
        Next
        Return CInt(idText)
    End Function

    ''' <summary>
    ''' XLIFF text back to OpenXML: each inline tag gives back its escaped XML (the noBreak mark
    ''' taken out; "&lt;br&gt;" gives softBreak). With dropTags the inline tags are removed instead.
    ''' The rest of the text (structure, comments) is left as it is.
    ''' </summary>
    Public Function untagXLIFF_to_XML(ByVal theText As String, ByVal dropTags As Boolean) As String
        If theText Is Nothing Then Return ""
        If theText.IndexOf("<") = -1 Then Return theText
        Return rxInlineTag.Replace(theText, Function(m As System.Text.RegularExpressions.Match) As String
                                                If dropTags Then Return ""
                                                Dim xml As String = xmlUnescapeText(m.Groups(4).Value)
                                                If xml.IndexOf(noBreakMark, StringComparison.Ordinal) > -1 Then xml = xml.Replace(noBreakMark, "")
                                                If xml.IndexOf("<br>", StringComparison.Ordinal) > -1 Then xml = xml.Replace("<br>", softBreak)
                                                Return xml
                                            End Function)
    End Function

    ' HTML element names that the editor adds and that are not part of the XLIFF.
    Private ReadOnly editorHtmlTags() As String = {"span", "font", "b", "i", "u", "em", "strong", "div", "p", "a", "sup", "sub", "mark", "wbr", "hr", "button", "input", "img", "small", "big", "s", "strike", "nobr"}

    ' The XLIFF tag kept for tag number n (tagList(tagOffset + n, 0)); "" when unknown.
    Private Function keptXliffTag(ByVal tagOffset As Integer, ByVal n As Integer) As String
        If n < 1 OrElse tagOffset + n > tagList.GetUpperBound(0) Then Return ""
        Dim t As String = tagList(tagOffset + n, 0)
        If t Is Nothing Then Return ""
        Return t
    End Function

    ''' <summary>
    ''' Text from the editor (HTML of the segment) back to XLIFF: each tag button or +Tools tag ‹n›
    ''' becomes the XLIFF inline tag kept in tagList(tagOffset + n, 0), "&lt;br&gt;" becomes softBreak,
    ''' the editor's own markup (spans, fonts...) goes, and HTML entities become characters (XML
    ''' escaped where needed). XLIFF inline tags, XLIFF structure and comments already in the text
    ''' stay as they are.
    ''' </summary>
    Public Function untagHTMLtoXLIFF(ByVal theHTML As String, ByVal tagOffset As Integer) As String
        If theHTML Is Nothing Then Return ""
        Dim s As String = theHTML
        Dim rxOpt As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline
        Dim ltEsc As String = System.Text.RegularExpressions.Regex.Escape(lessThan)
        Dim gtEsc As String = System.Text.RegularExpressions.Regex.Escape(moreThan)
        ' Tag buttons: the number from the id "tN", or from the ‹N› they show.
        If s.IndexOf("<button", StringComparison.OrdinalIgnoreCase) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<button\b([^>]*)>(.*?)</button\s*>",
                Function(m As System.Text.RegularExpressions.Match) As String
                    Dim n As Integer = 0
                    Dim idm As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(m.Groups(1).Value, "id\s*=\s*[""']?t(\d{1,3})\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If idm.Success Then n = CInt(idm.Groups(1).Value)
                    If n = 0 Then
                        Dim nm As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(m.Groups(2).Value, ltEsc & "(\d{1,3})" & gtEsc)
                        If nm.Success Then n = CInt(nm.Groups(1).Value)
                    End If
                    Return keptXliffTag(tagOffset, n)
                End Function, rxOpt)
        End If
        ' Inputs standing for tags (id "tN").
        If s.IndexOf("<input", StringComparison.OrdinalIgnoreCase) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<input\b[^>]*?\bid\s*=\s*[""']?t(\d{1,3})\b[^>]*>",
                Function(m As System.Text.RegularExpressions.Match) keptXliffTag(tagOffset, CInt(m.Groups(1).Value)), rxOpt)
        End If
        ' Bare +Tools tags.
        If lessThan.Length > 0 AndAlso s.IndexOf(lessThan) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, ltEsc & "(\d{1,3})" & gtEsc,
                Function(m As System.Text.RegularExpressions.Match) keptXliffTag(tagOffset, CInt(m.Groups(1).Value)))
        End If

        ' The rest, outside the XLIFF inline elements and comments (kept whole).
        Dim outSb As New StringBuilder
        Dim rxKeep As New System.Text.RegularExpressions.Regex("<(ph|bpt|ept|it)\b[^>]*?(/>|>.*?</\1\s*>)|<(x|bx|ex)\b[^>]*?/>|<!--.*?-->", System.Text.RegularExpressions.RegexOptions.Singleline)
        Dim last As Integer = 0
        For Each m As System.Text.RegularExpressions.Match In rxKeep.Matches(s)
            outSb.Append(htmlPieceToXliff(s.Substring(last, m.Index - last)))
            outSb.Append(m.Value)
            last = m.Index + m.Length
        Next
        outSb.Append(htmlPieceToXliff(s.Substring(last)))
        Return outSb.ToString
    End Function

    ' XLIFF structure and inline elements, and prefixed XML (w:..., m:...), which stay in the text.
    Private ReadOnly xliffTagNames() As String = {"trans-unit", "source", "target", "seg-source", "note", "alt-trans", "group", "body", "file", "xliff", "header", "mrk", "g", "x", "bx", "ex", "ph", "bpt", "ept", "it", "usersegmentbreak", "nobreak"}

    Private Function isXliffOrXmlTagName(ByVal tagName As String) As Boolean
        Return tagName.IndexOf(":") > 0 OrElse Array.IndexOf(xliffTagNames, tagName.ToLowerInvariant) > -1
    End Function

    ' One piece of editor HTML without inline XLIFF tags, to XLIFF text.
    Private Function htmlPieceToXliff(ByVal thePiece As String) As String
        If thePiece.Length = 0 Then Return ""
        Dim sb As New StringBuilder
        Dim p As Integer = 0
        While p < thePiece.Length
            Dim c As Char = thePiece.Chars(p)
            If c = "<"c Then
                Dim gt As Integer = thePiece.IndexOf(">", p)
                Dim nextLt As Integer = thePiece.IndexOf("<", p + 1)
                Dim nextChar As Char = If(p + 1 < thePiece.Length, thePiece.Chars(p + 1), " "c)
                If gt > -1 AndAlso (nextLt = -1 Or nextLt > gt) AndAlso (Char.IsLetter(nextChar) Or nextChar = "/"c) Then
                    Dim theTag As String = thePiece.Substring(p, gt - p + 1)
                    Dim tagName As String = xmlTagName(theTag).ToLowerInvariant
                    If tagName = "br" Then
                        sb.Append(softBreak)
                        p = gt + 1
                        Continue While
                    ElseIf Array.IndexOf(editorHtmlTags, tagName) > -1 Then
                        p = gt + 1
                        Continue While
                    ElseIf isXliffOrXmlTagName(tagName) Then
                        sb.Append(theTag)
                        p = gt + 1
                        Continue While
                    End If
                End If
                sb.Append("&lt;")
            ElseIf c = ">"c Then
                sb.Append("&gt;")
            ElseIf c = "&"c Then
                Dim semi As Integer = thePiece.IndexOf(";", p)
                If semi > p + 1 And semi < p + 12 Then
                    Dim ent As String = thePiece.Substring(p, semi - p + 1)
                    Select Case ent
                        Case "&amp;", "&lt;", "&gt;", "&quot;", "&apos;"
                            sb.Append(ent)
                        Case Else
                            Dim decoded As String = System.Net.WebUtility.HtmlDecode(ent)
                            If decoded = ent Then sb.Append("&amp;" & ent.Substring(1)) Else sb.Append(xmlEscapeText(decoded))
                    End Select
                    p = semi + 1
                    Continue While
                End If
                sb.Append("&amp;")
            Else
                sb.Append(c)
            End If
            p += 1
        End While
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The segment as the translator sees it: each XLIFF inline tag (or tag button of the editor)
    ''' becomes the +Tools tag ‹n› (n its id), the rest stays. tagMode -1 removes the tags; 1 also
    ''' records each tag in tagList(tagOffset + n): 0 the XLIFF tag, 1 the ‹n› shown (tagOffset 0
    ''' for the source, 100 for the target). With isDocParagraph (a paragraph queued for machine
    ''' translation) the tags are numbered in order from ‹0› and tagList is left alone.

    ''' </summary>
    Public Function tagXLIFFSegment_To_Display(ByVal theSeg As String, ByVal tagOffset As Integer, ByVal tagMode As Integer, ByVal isDocParagraph As Boolean) As String
        If theSeg Is Nothing Then Return ""
        If theSeg.IndexOf("<") = -1 Then
            If tagMode = -1 Then Return removePlusToolsTags(theSeg)
            Return theSeg
        End If
        Dim s As String = theSeg
        Dim rxOpt As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline
        ' Editor HTML: tag buttons show their ‹n›, inputs give ‹n› from their id "tN".
        If s.IndexOf("<button", StringComparison.OrdinalIgnoreCase) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<button\b[^>]*>(.*?)</button\s*>",
                Function(m As System.Text.RegularExpressions.Match) As String
                    If tagMode = -1 Then Return ""
                    Return convertHTML2Text(m.Groups(1).Value)
                End Function, rxOpt)
        End If
        If s.IndexOf("<input", StringComparison.OrdinalIgnoreCase) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<input\b([^>]*)>",
                Function(m As System.Text.RegularExpressions.Match) As String
                    If tagMode = -1 Then Return ""
                    Dim idm As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(m.Groups(1).Value, "id\s*=\s*[""']?t(\d{1,3})\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If idm.Success Then Return lessThan & idm.Groups(1).Value & moreThan
                    Return getAttributeByName(m.Value, "value")
                End Function, rxOpt)
        End If
        ' XLIFF inline tags; a tag without a numeric id gets the next free number.
        Dim nextNbr As Integer = 0
        For Each m As System.Text.RegularExpressions.Match In rxInlineTag.Matches(s)
            nextNbr = Math.Max(nextNbr, inlineTagNumber(m))
        Next
        Dim recordTags As Boolean = (tagMode = 1 And Not isDocParagraph)
        ' A paragraph for machine translation numbers its tags in order from 0, so that its caller
        ' can take them out from ‹0› upward.
        Dim docNbr As Integer = -1
        s = rxInlineTag.Replace(s, Function(m As System.Text.RegularExpressions.Match) As String
                                       Dim n As Integer = inlineTagNumber(m)
                                       If isDocParagraph Then
                                           docNbr += 1
                                           n = docNbr
                                       ElseIf n = 0 Then
                                           nextNbr += 1
                                           n = nextNbr
                                       End If
                                       If recordTags AndAlso tagOffset + n <= tagList.GetUpperBound(0) Then
                                           tagList(tagOffset + n, 0) = m.Value
                                           tagList(tagOffset + n, 1) = lessThan & n & moreThan
                                       End If
                                       If tagMode = -1 Then Return ""
                                       Return lessThan & n & moreThan
                                   End Function)
        ' Paired wrappers (<g>, <mrk>) keep their text only.
        If s.IndexOf("<g ", StringComparison.Ordinal) > -1 Or s.IndexOf("<mrk", StringComparison.Ordinal) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "</?(g|mrk)\b[^>]*>", "")
        End If
        Return s
    End Function

#End Region

#Region "Document XLIFF: DOCX parts and the editor page"

    ''' <summary>
    ''' One part of a DOCX (document, notes, headers...; xmlChunks(idx)) converted to the XLIFF of
    ''' the .ptxlf in place: each paragraph &lt;w:p&gt; is segmented into trans-units by
    ''' catTool.segmentOpenXml, the XML between paragraphs is kept in "&lt;!--WFX...XFW--&gt;"
    ''' comments. The first part (idx 0) starts with the XLIFF header (languages of the current
    ''' channel) and the original document's name in "&lt;!--WFP...PFW--&gt;".
    ''' </summary>
    Public Sub XML_to_XLIFF(ByRef fileContent As String, ByVal idx As Integer, ByVal docName As String)
        If fileContent Is Nothing Then fileContent = ""
        Dim q As String = ChrW(34)
        Dim sb As New StringBuilder(fileContent.Length * 2)
        If idx = 0 Then
            Dim srcLang As String = flObject(fileChannel).bSourceLang
            Dim trgLang As String = flObject(fileChannel).bTargetLang
            If srcLang Is Nothing OrElse srcLang.Length < 1 Then srcLang = "xx"
            If trgLang Is Nothing OrElse trgLang.Length < 1 Then trgLang = "xx"
            sb.Append("<?xml version=" & q & "1.0" & q & " encoding=" & q & "UTF-8" & q & "?>" & w1310)
            sb.Append("<xliff version=" & q & "1.2" & q & " xmlns=" & q & "urn:oasis:names:tc:xliff:document:1.2" & q & ">" & w1310)
            sb.Append("<file original=" & q & xmlEscapeAttr(docName) & q & " source-language=" & q & xmlEscapeAttr(srcLang) & q &
                      " target-language=" & q & xmlEscapeAttr(trgLang) & q & " datatype=" & q & "x-docx" & q & ">" & w1310)
            sb.Append("<body>" & w1310)
            sb.Append("<!--WFP" & docName & "PFW-->" & w1310)
        End If
        If fileContent.IndexOf("<m:oMath", StringComparison.Ordinal) > -1 Then isMathEquation = True

        Dim theXml As String = fileContent
        Dim p As Integer = 0
        Do
            Dim parStart As Integer = findParagraphStart(theXml, p)
            If parStart = -1 Then Exit Do
            Dim parEnd As Integer = findParagraphEnd(theXml, parStart)
            If parEnd = -1 Then Exit Do
            If parStart > p Then sb.Append("<!--WFX" & theXml.Substring(p, parStart - p) & "XFW-->" & w1310)
            Dim segmentedPar As String = ""
            catTool.segmentOpenXml(theXml.Substring(parStart, parEnd - parStart), segmentedPar)
            sb.Append(segmentedPar)
            p = parEnd
        Loop
        If p < theXml.Length Then sb.Append("<!--WFX" & theXml.Substring(p) & "XFW-->" & w1310)
        fileContent = sb.ToString
    End Sub

    ' The 0-based start of the next paragraph "<w:p>" or "<w:p ...>" (not "<w:p/>", "<w:pPr"...).
    Private Function findParagraphStart(ByVal theXml As String, ByVal fromPos As Integer) As Integer
        Dim p As Integer = fromPos
        Do
            p = theXml.IndexOf("<w:p", p, StringComparison.Ordinal)
            If p = -1 Then Return -1
            If p + 4 < theXml.Length Then
                Dim c As Char = theXml.Chars(p + 4)
                If c = ">"c Or c = " "c Or c = ChrW(9) Or c = ChrW(13) Or c = ChrW(10) Then
                    Dim gt As Integer = theXml.IndexOf(">", p)
                    If gt > -1 AndAlso theXml.Chars(gt - 1) <> "/"c Then Return p
                End If
            End If
            p += 4
        Loop
    End Function

    ' The 0-based position just after the "</w:p>" that closes the paragraph at parStart (nested
    ' paragraphs, as in text boxes, are counted); -1 when it is not closed.
    Private Function findParagraphEnd(ByVal theXml As String, ByVal parStart As Integer) As Integer
        Dim depth As Integer = 0
        Dim p As Integer = parStart
        Do
            Dim nextOpen As Integer = findParagraphStart(theXml, p)
            Dim nextClose As Integer = theXml.IndexOf("</w:p>", p, StringComparison.Ordinal)
            If nextClose = -1 Then Return -1
            If nextOpen > -1 And nextOpen < nextClose Then
                depth += 1
                p = nextOpen + 4
            Else
                depth -= 1
                p = nextClose + 6
                If depth <= 0 Then Return p
            End If
        Loop
    End Function

    Private ReadOnly rxTransUnit As New System.Text.RegularExpressions.Regex("<trans-unit\b[^>]*>(.*?)</trans-unit\s*>", System.Text.RegularExpressions.RegexOptions.Singleline)
    Private ReadOnly rxKeptXml As New System.Text.RegularExpressions.Regex("<!--WFX.*?XFW-->", System.Text.RegularExpressions.RegexOptions.Singleline)
    Private ReadOnly rxProgramComment As New System.Text.RegularExpressions.Regex("<!--WF([NCPSD])(.*?)\1FW-->|<!--WFEEFW-->", System.Text.RegularExpressions.RegexOptions.Singleline)

    ''' <summary>
    ''' The XLIFF of a document part (or of a paragraph) back to its OpenXML, in place: each
    ''' trans-unit gives its target (its source when the target is empty) with the inline tags
    ''' turned back into XML, the "&lt;!--WFX...XFW--&gt;" comments give back the XML they keep,
    ''' the program's other comments (counters, styles, names) and the XLIFF wrapper go, and every
    ''' text element keeps its spaces (xml:space="preserve").
    ''' </summary>
    Public Sub XLIFF_to_XML(ByRef theText As String)
        If theText Is Nothing Then theText = "" : Exit Sub
        Dim s As String = theText
        If s.IndexOf("<!--WF", StringComparison.Ordinal) > -1 Then s = rxProgramComment.Replace(s, "")
        If s.IndexOf("<trans-unit", StringComparison.Ordinal) > -1 Then
            s = rxTransUnit.Replace(s, Function(m As System.Text.RegularExpressions.Match) As String
                                           Dim fields() As String = Nothing
                                           splitXLFfields(m.Value, fields)
                                           Dim chosen As String = fields(2)
                                           If untagXLIFF_to_XML(chosen, True).Trim.Length = 0 Then chosen = fields(1)
                                           ' XML kept inside the unit (catTool.segmentOpenXml puts the tags
                                           ' that close the segment's run after <target>) stays in place.
                                           Dim before As New StringBuilder, after As New StringBuilder
                                           Dim srcPos As Integer = m.Value.IndexOf("<source", StringComparison.Ordinal)
                                           For Each c As System.Text.RegularExpressions.Match In rxKeptXml.Matches(m.Value)
                                               Dim inField As Boolean = False
                                               For k As Integer = 1 To 2
                                                   If fmtFieldStart(k) > -1 AndAlso c.Index >= fmtFieldStart(k) AndAlso c.Index < fmtFieldStart(k) + fmtFieldLen(k) Then inField = True
                                               Next
                                               If inField Then Continue For
                                               If c.Index < srcPos Then before.Append(c.Value) Else after.Append(c.Value)
                                           Next
                                           Return before.ToString & untagXLIFF_to_XML(chosen, False) & after.ToString
                                       End Function)
        End If
        If s.IndexOf("<!--WFX", StringComparison.Ordinal) > -1 Then s = s.Replace("<!--WFX", "")
        If s.IndexOf("XFW-->", StringComparison.Ordinal) > -1 Then s = s.Replace("XFW-->", "")
        If s.IndexOf("<userSegmentBreak>", StringComparison.Ordinal) > -1 Then s = s.Replace("<userSegmentBreak>", "")
        If s.IndexOf("<xliff", StringComparison.Ordinal) > -1 Or s.IndexOf("</xliff>", StringComparison.Ordinal) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<\?xml[^>]*\?>\s*(?=<xliff)|</?xliff\b[^>]*>|</?file\b[^>]*>|</?body>", "")
        End If
        ' Leading and trailing spaces of a text element are kept by Word only with xml:space.
        If s.IndexOf("<w:t", StringComparison.Ordinal) > -1 Then
            s = System.Text.RegularExpressions.Regex.Replace(s, "<w:t(?=[\s>])(?![^>]*xml:space)", "<w:t xml:space=""preserve""")
        End If
        theText = s
    End Sub

    ' The script of the segment editor page: caret, selection, keys, undo, pasting and case, as
    ' the program calls them through myInvokeScript (positions count characters of the text).
    Private Function editorScript() As String
        Dim js As New StringBuilder
        js.Append("<script type='text/javascript'>")
        js.Append("var acMode=0,undoStack=[],redoStack=[];")
        js.Append("function seg(){return document.getElementById('segment');}")
        js.Append("function sel(){return window.getSelection?window.getSelection():null;}")
        js.Append("function curRange(){var s=sel();if(!s||s.rangeCount<1)return null;return s.getRangeAt(0);}")
        js.Append("function inSeg(n){var d=seg();while(n){if(n==d)return true;n=n.parentNode;}return false;}")
        js.Append("function setRange(r){var s=sel();if(!s)return;s.removeAllRanges();s.addRange(r);}")
        js.Append("function caretEnd(){var d=seg();d.focus();var r=document.createRange();r.selectNodeContents(d);r.collapse(false);setRange(r);}")
        js.Append("function textBefore(r){var p=document.createRange();p.selectNodeContents(seg());p.setEnd(r.startContainer,r.startOffset);return p.toString();}")
        js.Append("function processKey(e){e=e||window.event;var k=e.keyCode||e.which;if(k==13){if(e.preventDefault)e.preventDefault();e.returnValue=false;return false;}return true;}")
        js.Append("function getCaret(){var r=curRange();if(!r||!inSeg(r.startContainer))return '0';return ''+textBefore(r).length;}")
        js.Append("function setCaret(n){n=parseInt(n,10);if(isNaN(n)||n<0)n=0;var d=seg();d.focus();var w=document.createTreeWalker(d,4,null,false),t,c=0,r=document.createRange();")
        js.Append("while((t=w.nextNode())){var l=t.nodeValue.length;if(c+l>=n){r.setStart(t,n-c);r.collapse(true);setRange(r);return;}c+=l;}caretEnd();}")
        js.Append("function updateSegmentInnerHTML(h){if(h=='emptYString')h='';seg().innerHTML=h;}")
        js.Append("function getCaretXY(){var r=curRange(),x=0,y=0;if(r&&inSeg(r.startContainer)){var rs=r.getClientRects();var b=rs.length>0?rs[0]:r.getBoundingClientRect();x=Math.round(b.left);y=Math.round(b.bottom);}")
        js.Append("if(x<=0&&y<=0){var b2=seg().getBoundingClientRect();x=Math.round(b2.left)+1;y=Math.round(b2.bottom);}return x+' '+y;}")
        js.Append("function getSelTrg(){var s=sel();return s?s.toString():'';}")
        js.Append("function getSelSrc(){var s=sel();return s?s.toString():'';}")
        js.Append("function isSelUndefined(){var r=curRange();return(!r||!inSeg(r.startContainer))?'X':'';}")
        js.Append("function delSel(){var r=curRange();if(r&&inSeg(r.startContainer))r.deleteContents();}")
        js.Append("function selAll(){var d=seg();d.focus();var r=document.createRange();r.selectNodeContents(d);setRange(r);}")
        js.Append("function collapseSrc(){var s=sel();if(s&&s.rangeCount>0)s.collapseToEnd();}")
        js.Append("function sFocus2(){var d=seg();d.focus();var r=curRange();if(!r||!inSeg(r.startContainer))caretEnd();}")
        js.Append("function moveSelRight(){var s=sel();if(s&&s.modify){s.modify('move','forward','character');}else{setCaret(parseInt(getCaret(),10)+1);}}")
        js.Append("function textLeftOfCaret(){var r=curRange();if(!r||!inSeg(r.startContainer))return '';return textBefore(r);}")
        js.Append("function getLastTwoChars(){var t=textLeftOfCaret();return t.length>2?t.substr(t.length-2):t;}")
        js.Append("function thisChar(){var r=curRange();if(!r||!inSeg(r.startContainer))return '';var p=document.createRange();p.selectNodeContents(seg());p.setStart(r.endContainer,r.endOffset);return p.toString().substr(0,1);}")
        js.Append("function prevChar(){var t=textLeftOfCaret();return t.length>0?t.substr(t.length-1):'';}")
        js.Append("function getSegmentText(){var d=seg();return d.innerText||d.textContent||'';}")
        js.Append("function prevNode(c,o){var d=seg();if(c.nodeType!=3&&o>0)return c.childNodes[o-1];var n=c;while(n&&n!=d&&!n.previousSibling)n=n.parentNode;return(n&&n!=d)?n.previousSibling:null;}")
        js.Append("function nextNode(c,o){var d=seg();if(c.nodeType!=3&&o<c.childNodes.length)return c.childNodes[o];var n=c;while(n&&n!=d&&!n.nextSibling)n=n.parentNode;return(n&&n!=d)?n.nextSibling:null;}")
        js.Append("function deepLast(n){while(n&&n.nodeType==1&&n.tagName!='BUTTON'&&n.lastChild)n=n.lastChild;return n;}")
        js.Append("function deepFirst(n){while(n&&n.nodeType==1&&n.tagName!='BUTTON'&&n.firstChild)n=n.firstChild;return n;}")
        js.Append("function backspaceKey(){var r=curRange();if(!r||!inSeg(r.startContainer))return '';if(!r.collapsed){r.deleteContents();return '';}var c=r.startContainer,o=r.startOffset;")
        js.Append("if(c.nodeType==3&&o>0){c.deleteData(o-1,1);return '';}var n=deepLast(prevNode(c,o));if(!n)return '';if(n.nodeType==1&&n.tagName=='BUTTON'){n.parentNode.removeChild(n);return 'X';}")
        js.Append("if(n.nodeType==3&&n.length>0){n.deleteData(n.length-1,1);var r2=document.createRange();r2.setStart(n,n.length);r2.collapse(true);setRange(r2);}return '';}")
        js.Append("function deleteKey(){var r=curRange();if(!r||!inSeg(r.startContainer))return '';if(!r.collapsed){r.deleteContents();return '';}var c=r.startContainer,o=r.startOffset;")
        js.Append("if(c.nodeType==3&&o<c.length){c.deleteData(o,1);return '';}var n=deepFirst(nextNode(c,o));if(!n)return '';if(n.nodeType==1&&n.tagName=='BUTTON'){n.parentNode.removeChild(n);return 'X';}")
        js.Append("if(n.nodeType==3&&n.length>0){n.deleteData(0,1);var r2=document.createRange();r2.setStart(n,0);r2.collapse(true);setRange(r2);}return '';}")
        js.Append("function primeUndo(){undoStack=[seg().innerHTML];redoStack=[];}")
        js.Append("function saveEdit(){var h=seg().innerHTML;if(undoStack.length==0||undoStack[undoStack.length-1]!=h){undoStack.push(h);if(undoStack.length>200)undoStack.shift();}redoStack=[];}")
        js.Append("function undoEdit(){var d=seg(),h=d.innerHTML;while(undoStack.length>0&&undoStack[undoStack.length-1]==h)undoStack.pop();if(undoStack.length==0)return;redoStack.push(h);d.innerHTML=undoStack.pop();undoStack.push(d.innerHTML);caretEnd();}")
        js.Append("function redoEdit(){if(redoStack.length==0)return;var d=seg();undoStack.push(d.innerHTML);d.innerHTML=redoStack.pop();caretEnd();}")
        js.Append("function turnOnAC(){acMode=1;}function turnOnACwide(){acMode=2;}function turnOffAC(){acMode=0;}")
        js.Append("function setCase(m){var r=curRange();if(!r||r.collapsed||!inSeg(r.startContainer))return '';var t=r.toString(),u;m=parseInt(m,10)||0;")
        js.Append("if(m==0)u=t.toUpperCase();else if(m==1)u=t.toLowerCase();else u=t.toLowerCase().replace(/(^|\s)(\S)/g,function(a,b,c){return b+c.toUpperCase();});")
        js.Append("r.deleteContents();var n=document.createTextNode(u);r.insertNode(n);var r2=document.createRange();r2.setStartAfter(n);r2.collapse(true);setRange(r2);return u;}")
        js.Append("function pasteHtmlAtCaret(h){if(h.indexOf('§§')==0)h=h.substr(2);var d=seg();var r=curRange();if(!r||!inSeg(r.startContainer)){d.focus();r=document.createRange();r.selectNodeContents(d);r.collapse(false);}")
        js.Append("r.deleteContents();var el=document.createElement('div');el.innerHTML=h;var f=document.createDocumentFragment(),n,last=null;while((n=el.firstChild)){last=f.appendChild(n);}r.insertNode(f);")
        js.Append("if(last){var r2=document.createRange();r2.setStartAfter(last);r2.collapse(true);setRange(r2);}}")
        js.Append("function endOfSegNbsp(){var n=seg().lastChild;while(n&&n.nodeType==1&&n.tagName!='BUTTON'&&n.lastChild)n=n.lastChild;if(n&&n.nodeType==3&&/ $/.test(n.nodeValue))n.nodeValue=n.nodeValue.replace(/ $/,'\u00a0');}")
        js.Append("function getTableHeight(){var r=document.getElementById('docTable').getClientRects();return r.length>0?Math.round(r[0].bottom-r[0].top):0;}")
        js.Append("</script>")
        Return js.ToString
    End Function

    ''' <summary>
    ''' The editor page of a segment in display form (tags as ‹n›): each tag becomes a tag button
    ''' "&lt;button id=""tN"" contenteditable=""false""&gt;‹N›&lt;/button&gt;", softBreak a line break, stray
    ''' "&lt;" and "&amp;" are escaped, other markup (highlights) stays. The page holds the editor
    ''' script, the colours given, and the segment in &lt;div id="segment"&gt; inside the table
    ''' "docTable"; the source (isSource) is read-only, the target editable. tagOffset 0 is the
    ''' source, 100 the target.
    ''' </summary>
    Public Function tagXLIFFSegment_To_HTML(ByVal displaySeg As String, ByVal tagOffset As Integer, ByVal foreColor As String, ByVal backColor As String, ByVal isSource As Boolean) As String
        If displaySeg Is Nothing Then displaySeg = ""
        Dim content As New StringBuilder
        Dim s As String = displaySeg
        Dim p As Integer = 0
        While p < s.Length
            Dim c As Char = s.Chars(p)
            If c = "<"c Then
                Dim gt As Integer = s.IndexOf(">", p)
                Dim nextLt As Integer = s.IndexOf("<", p + 1)
                Dim nextChar As Char = If(p + 1 < s.Length, s.Chars(p + 1), " "c)
                If String.CompareOrdinal(s, p, "<!--", 0, 4) = 0 Then
                    ' A comment (the parts of a paragraph that are not to be edited) is copied whole.
                    Dim e As Integer = s.IndexOf("-->", p + 4, StringComparison.Ordinal)
                    If e = -1 Then e = s.Length - 3
                    content.Append(s.Substring(p, e + 3 - p))
                    p = e + 3
                    Continue While
                End If
                If gt > -1 AndAlso (nextLt = -1 Or nextLt > gt) AndAlso (Char.IsLetter(nextChar) Or nextChar = "/"c) Then
                    Dim tagName As String = xmlTagName(s.Substring(p, gt - p + 1)).ToLowerInvariant
                    If tagName = "br" OrElse Array.IndexOf(editorHtmlTags, tagName) > -1 OrElse isXliffOrXmlTagName(tagName) Then
                        ' A tag button already made is copied whole.
                        If tagName = "button" Then
                            Dim e As Integer = s.IndexOf("</button>", p, StringComparison.OrdinalIgnoreCase)
                            If e > -1 Then gt = e + 8
                        End If
                        content.Append(s.Substring(p, gt - p + 1))
                        p = gt + 1
                        Continue While
                    End If
                End If
                content.Append("&lt;")
            ElseIf c = "&"c Then
                Dim semi As Integer = s.IndexOf(";", p)
                If semi > p + 1 And semi < p + 12 AndAlso System.Text.RegularExpressions.Regex.IsMatch(s.Substring(p, semi - p + 1), "^&(#\d+|#x[0-9a-fA-F]+|[A-Za-z][A-Za-z0-9]*);$") Then
                    content.Append(s.Substring(p, semi - p + 1))
                    p = semi + 1
                    Continue While
                End If
                content.Append("&amp;")
            ElseIf lessThan.Length > 0 AndAlso String.CompareOrdinal(s, p, lessThan, 0, lessThan.Length) = 0 Then
                ' A +Tools tag ‹n› becomes its button.
                Dim e As Integer = s.IndexOf(moreThan, p + lessThan.Length, StringComparison.Ordinal)
                Dim nbr As String = If(e > p, s.Substring(p + lessThan.Length, e - p - lessThan.Length), "")
                If nbr.Length > 0 AndAlso nbr.Length < 4 AndAlso nbr.All(Function(ch) Char.IsDigit(ch)) Then
                    Dim theTag As String = lessThan & nbr & moreThan
                    content.Append("<button id=" & ChrW(34) & "t" & CInt(nbr) & ChrW(34) & " contenteditable=" & ChrW(34) & "false" & ChrW(34) & ">" & theTag & "</button>")
                    p = e + moreThan.Length
                    Continue While
                End If
                content.Append(c)
            ElseIf c = softBreak.Chars(0) Then
                content.Append("<br>")
            ElseIf c = ChrW(160) Then
                content.Append("&nbsp;")
            Else
                content.Append(c)
            End If
            p += 1
        End While

        Dim q As String = ChrW(34)
        Dim fontPx As Integer = CInt(gridFontSize * 1.2 + ptFontSize * 2)
        If fontPx < 8 Then fontPx = 8
        Dim page As New StringBuilder
        page.Append(htmlHeader)
        page.Append(editorScript())
        page.Append("</head>")
        page.Append("<body style=" & q & "margin:0px; padding:4px; background-color:" & backColor & "; color:" & foreColor &
                    "; font-family:'" & gridFontName & "','Segoe UI','Arial','sans-serif'; font-size:" & fontPx & "px;" & q & ">")
        page.Append("<table id=" & q & "docTable" & q & " style=" & q & "width:100%; border-collapse:collapse; border-spacing:0;" & q & "><tr><td style=" & q & "padding:0px;" & q & ">")
        If isSource Then
            page.Append("<div id=" & q & "segment" & q & " contenteditable=" & q & "false" & q & " style=" & q & "outline:none; min-height:1.2em; width:100%;" & q & ">")
        Else
            page.Append("<div id=" & q & "segment" & q & " contenteditable=" & q & "true" & q & " spellcheck=" & q & "true" & q &
                        " onkeydown=" & q & "processKey(event)" & q & " style=" & q & "outline:none; min-height:1.2em; width:100%;" & q & ">")
        End If
        page.Append(content.ToString)
        page.Append("</div></td></tr></table></body></html>")
        Return page.ToString
    End Function

#End Region

End Module
