Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>String, array, segment and number helpers shared by every form and module.</summary>
Partial Public Module AppState

    ' ============================================================================================
    ' Substrings (1-based, as the callers count)
    ' ============================================================================================

    ''' <summary>Mid that never throws: 1-based start; a length of -1 (or none) means "to the end".
    ''' A start before 1 counts from 1, a start past the end gives "".</summary>
    Public Function wMid(ByVal theString As String, ByVal startPos As Integer, Optional ByVal theLength As Integer = -1) As String
        If theString Is Nothing Then Return ""
        If startPos < 1 Then startPos = 1
        If startPos > theString.Length Then Return ""
        If theLength = -1 Then Return theString.Substring(startPos - 1)
        If theLength < 1 Then Return ""
        If startPos - 1 + theLength > theString.Length Then theLength = theString.Length - startPos + 1
        Return theString.Substring(startPos - 1, theLength)
    End Function

    ''' <summary>The first theLength characters (all of them when shorter, "" for a length below 1).</summary>
    Public Function wLeft(ByVal theString As String, ByVal theLength As Integer) As String
        If theString Is Nothing OrElse theLength < 1 Then Return ""
        If theLength >= theString.Length Then Return theString
        Return theString.Substring(0, theLength)
    End Function

    ''' <summary>The last theLength characters (all of them when shorter, "" for a length below 1).</summary>
    Public Function wRight(ByVal theString As String, ByVal theLength As Integer) As String
        If theString Is Nothing OrElse theLength < 1 Then Return ""
        If theLength >= theString.Length Then Return theString
        Return theString.Substring(theString.Length - theLength)
    End Function

    ''' <summary>Replace as in VB: startPos (0 or 1 = from the start; the text before a later start is
    ''' kept), maxCount (0 or -1 = every occurrence, else at most that many), compareMode (0 = binary,
    ''' 1 = case-insensitive).</summary>
    Public Function wReplace(ByVal theString As String, ByVal findStr As String, ByVal replaceStr As String,
                             Optional ByVal startPos As Integer = 0, Optional ByVal maxCount As Integer = 0,
                             Optional ByVal compareMode As Integer = 0) As String
        If theString Is Nothing Then Return ""
        If findStr Is Nothing OrElse findStr.Length = 0 Then Return theString
        If replaceStr Is Nothing Then replaceStr = ""
        If startPos < 1 Then startPos = 1
        If startPos > theString.Length Then Return theString
        Dim cmp As StringComparison = If(compareMode = 1, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim sb As New StringBuilder(theString.Length)
        sb.Append(theString, 0, startPos - 1)
        Dim pos As Integer = startPos - 1
        Dim done As Integer = 0
        Do
            If maxCount > 0 AndAlso done >= maxCount Then Exit Do
            Dim hit As Integer = theString.IndexOf(findStr, pos, cmp)
            If hit < 0 Then Exit Do
            sb.Append(theString, pos, hit - pos)
            sb.Append(replaceStr)
            pos = hit + findStr.Length
            done += 1
        Loop While pos < theString.Length
        If pos < theString.Length Then sb.Append(theString, pos, theString.Length - pos)
        Return sb.ToString
    End Function

    ''' <summary>Writes newText over theString in place, like the VB Mid statement: from the 1-based
    ''' position startPos, at most theLength characters (a length of 0: as many as newText has) are
    ''' overwritten, never more than newText has and never past the end. The length of theString does
    ''' not change, so positions computed in it (file pointers in dataBlock) stay valid; e.g. writing
    ''' "     " over an entry blanks its first five characters.</summary>
    Public Sub writeToString(ByRef theString As String, ByVal startPos As Integer, ByVal theLength As Integer, ByVal newText As String)
        If theString Is Nothing OrElse newText Is Nothing OrElse newText.Length = 0 Then Exit Sub
        If startPos < 1 Then startPos = 1
        If startPos > theString.Length Then Exit Sub
        If theLength < 1 OrElse theLength > newText.Length Then theLength = newText.Length
        If startPos - 1 + theLength > theString.Length Then theLength = theString.Length - startPos + 1
        theString = theString.Substring(0, startPos - 1) & newText.Substring(0, theLength) & theString.Substring(startPos - 1 + theLength)
    End Sub

    ' ============================================================================================
    ' Numbers
    ' ============================================================================================

    ''' <summary>Val that never throws: leading number of the text ("12abc" gives 12, "" gives 0). Reads
    ''' "&amp;h..." hexadecimal and "&amp;o..." octal as unsigned values. With decimalComma, a comma in
    ''' the number counts as the decimal point.</summary>
    Public Function wVal(ByVal theString As String, Optional ByVal decimalComma As Boolean = False) As Double
        If theString Is Nothing Then Return 0
        Dim s As String = theString.Trim
        If s.Length = 0 Then Return 0
        If s.Length > 2 AndAlso s(0) = "&"c AndAlso (s(1) = "h"c Or s(1) = "H"c Or s(1) = "o"c Or s(1) = "O"c) Then
            Dim radix As Integer = If(s(1) = "h"c Or s(1) = "H"c, 16, 8)
            Dim digits As String = If(radix = 16, "0123456789abcdef", "01234567")
            Dim v As Double = 0
            For i As Integer = 2 To s.Length - 1
                Dim d As Integer = digits.IndexOf(Char.ToLowerInvariant(s(i)))
                If d < 0 Then Exit For
                v = v * radix + d
            Next
            Return v
        End If
        If decimalComma Then s = s.Replace(","c, "."c)
        Try
            Return Conversion.Val(s)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>The leading whole number of the text as an Integer (fraction cut off, kept within the
    ''' Integer range); 0 when the text holds no number.</summary>
    Public Function wIntVal(ByVal theString As String) As Integer
        Dim d As Double = Math.Truncate(wVal(theString, False))
        If d > Integer.MaxValue Then Return Integer.MaxValue
        If d < Integer.MinValue Then Return Integer.MinValue
        Return CInt(d)
    End Function

    ''' <summary>AscW of the first character; 0 for an empty string.</summary>
    Public Function wAscW(ByVal theString As String) As Integer
        If theString Is Nothing OrElse theString.Length = 0 Then Return 0
        Return AscW(theString(0))
    End Function

    Public Function wAscW(ByVal theChar As Char) As Integer
        Return AscW(theChar)
    End Function

    ' ============================================================================================
    ' Arrays
    ' ============================================================================================

    ''' <summary>Sets every entry of the array to "". upperBound -1 keeps the present size (an array
    ''' never created gets one empty entry); otherwise the array is redimensioned to upperBound, keeping
    ''' its entries when keepContent is True.</summary>
    Public Sub resetStringArray(ByRef theArray() As String, ByVal upperBound As Integer, ByVal keepContent As Boolean)
        If upperBound < 0 Then
            If theArray Is Nothing Then ReDim theArray(0)
        ElseIf keepContent Then
            ReDim Preserve theArray(upperBound)
        Else
            ReDim theArray(upperBound)
        End If
        For i As Integer = 0 To theArray.Length - 1
            If Not keepContent OrElse theArray(i) Is Nothing Then theArray(i) = ""
        Next
    End Sub

    ''' <summary>Sets every entry from row firstRow to the last row of a two-dimensional array to "".
    ''' tagList keeps source tags from row 0 and target tags from row 100, so row 100 clears the target
    ''' part only.</summary>
    Public Sub resetTwoDimStringArray(ByRef theArray(,) As String, ByVal firstRow As Integer)
        If theArray Is Nothing Then Exit Sub
        If firstRow < 0 Then firstRow = 0
        For i As Integer = firstRow To theArray.GetUpperBound(0)
            For j As Integer = 0 To theArray.GetUpperBound(1)
                theArray(i, j) = ""
            Next
        Next
    End Sub

    ''' <summary>String.Join that takes Nothing entries as "".</summary>
    Public Function joinArray(ByVal theArray() As String, ByVal separator As String) As String
        If theArray Is Nothing Then Return ""
        Return String.Join(separator, theArray.Select(Function(x) If(x, "")))
    End Function

    ' ============================================================================================
    ' Comparing and searching
    ' ============================================================================================

    ''' <summary>StrComp: 0 when equal, -1 or 1 otherwise. compareMode 0 = binary, 1 = case-insensitive.
    ''' Nothing counts as "".</summary>
    Public Function areStringsEqual(ByVal string1 As String, ByVal string2 As String, ByVal compareMode As Integer) As Integer
        Dim c As Integer = String.Compare(If(string1, ""), If(string2, ""),
                                          If(compareMode = 1, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        Return Math.Sign(c)
    End Function

    ''' <summary>1-based position of theWord in theText at or after startPos, where the match stands as
    ''' a whole word (no letter or digit right before or after); 0 when there is none.</summary>
    Public Function instrWholeWord(ByVal startPos As Integer, ByVal theText As String, ByVal theWord As String,
                                   Optional ByVal compareMode As StringComparison = StringComparison.Ordinal) As Integer
        If theText Is Nothing OrElse theWord Is Nothing OrElse theWord.Length = 0 Then Return 0
        If startPos < 1 Then startPos = 1
        Dim pos As Integer = startPos - 1
        Do While pos <= theText.Length - theWord.Length
            Dim hit As Integer = theText.IndexOf(theWord, pos, compareMode)
            If hit < 0 Then Return 0
            Dim okBefore As Boolean = hit = 0 OrElse Not Char.IsLetterOrDigit(theText(hit - 1)) OrElse Not Char.IsLetterOrDigit(theWord(0))
            Dim after As Integer = hit + theWord.Length
            Dim okAfter As Boolean = after >= theText.Length OrElse Not Char.IsLetterOrDigit(theText(after)) OrElse Not Char.IsLetterOrDigit(theWord(theWord.Length - 1))
            If okBefore And okAfter Then Return hit + 1
            pos = hit + 1
        Loop
        Return 0
    End Function

    ' ============================================================================================
    ' Files
    ' ============================================================================================

    ''' <summary>Renames (moves) oldPathFile to newPathFile. Returns False, and reports to the debug
    ''' log, when the file system refuses.</summary>
    Public Function wFileRename(ByVal oldPathFile As String, ByVal newPathFile As String) As Boolean
        Try
            If Not System.IO.File.Exists(oldPathFile) Then Return False
            System.IO.File.Move(oldPathFile, newPathFile)
            Return True
        Catch ex As Exception
            MachineTranslation.debugReport("wFileRename " & oldPathFile & " -> " & newPathFile, ex.Message)
            Return False
        End Try
    End Function

    ' ============================================================================================
    ' Segments
    ' ============================================================================================

    ''' <summary>True when theWord is a placeable: something copied as is from source to target.
    ''' Any mode: a +Tools tag, a number or code holding a digit, an e-mail or web address, or a word
    ''' with a capital after its first character (acronyms, product names). Mode 0 (auto-complete) also
    ''' takes a word that starts with a capital or an opening bracket.</summary>
    Public Function isPlaceable(ByVal theWord As String, ByVal theMode As Integer) As Boolean
        If theWord Is Nothing Then Return False
        theWord = theWord.Trim
        If theWord.Length = 0 Then Return False
        If lessThan.Length > 0 AndAlso theWord.IndexOf(lessThan, StringComparison.Ordinal) > -1 AndAlso theWord.IndexOf(moreThan, StringComparison.Ordinal) > -1 Then Return True
        If theWord.Any(Function(c) Char.IsDigit(c)) Then Return True
        If theWord.IndexOf("@", StringComparison.Ordinal) > 0 Then Return True
        If theWord.IndexOf("://", StringComparison.Ordinal) > 0 OrElse theWord.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then Return True
        For i As Integer = 1 To theWord.Length - 1
            If Char.IsUpper(theWord(i)) Then Return True
        Next
        If theMode = 0 Then
            If Char.IsUpper(theWord(0)) Then Return True
            If "({[<".IndexOf(theWord(0)) > -1 Then Return True
        End If
        Return False
    End Function

    ''' <summary>Looks for the glossary candidates (gloCandidates 0 and 1: entries "source w03 target
    ''' w07 ... w05" each closed by w04) whose source or target starts with theRoot, case-insensitively.
    ''' For the match number matchIndex (0-based) it puts "source gloArrow target" in theRoot and returns
    ''' True; False when there are fewer matches.</summary>
    Public Function isGlossaryPlaceable(ByRef theRoot As String, ByVal matchIndex As Integer) As Boolean
        If theRoot Is Nothing OrElse theRoot.Length = 0 Then Return False
        Dim found As Integer = 0
        For g As Integer = 0 To 1
            If gloCandidates Is Nothing OrElse g > gloCandidates.Length - 1 Then Exit For
            If gloCandidates(g) Is Nothing OrElse gloCandidates(g).Length < 5 Then Continue For
            For Each entry As String In gloCandidates(g).Split(CChar(w04))
                Dim p As Integer = entry.IndexOf(w03, StringComparison.Ordinal)
                If p < 1 Then Continue For
                Dim src As String = entry.Substring(0, p)
                Dim trg As String = entry.Substring(p + w03.Length)
                Dim e As Integer = trg.IndexOf(w07, StringComparison.Ordinal)
                If e < 0 Then e = trg.IndexOf(w05, StringComparison.Ordinal)
                If e > -1 Then trg = trg.Substring(0, e)
                If trg.Length = 0 Then Continue For
                If src.StartsWith(theRoot, StringComparison.OrdinalIgnoreCase) OrElse trg.StartsWith(theRoot, StringComparison.OrdinalIgnoreCase) Then
                    If found = matchIndex Then
                        theRoot = src & gloArrow & trg
                        Return True
                    End If
                    found += 1
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>True when the text, once its XML/HTML tags, +Tools tags, WFC tags and entities are
    ''' taken out, still holds a letter: only such text is worth translating.</summary>
    Public Function isTranslatable(ByVal theText As String) As Boolean
        If theText Is Nothing OrElse theText.Length = 0 Then Return False
        Dim s As String = theText
        If s.IndexOf("<", StringComparison.Ordinal) > -1 Then s = Regex.Replace(s, "<[^<>]*>", " ")
        If s.IndexOf("&", StringComparison.Ordinal) > -1 Then
            s = Regex.Replace(s, "&[tfp].;", " ")
            s = Regex.Replace(s, "&#?[A-Za-z0-9]+;", " ")
        End If
        If lessThan.Length > 0 AndAlso s.IndexOf(lessThan, StringComparison.Ordinal) > -1 Then s = removePlusToolsTags(s)
        Return s.Any(Function(c) Char.IsLetter(c))
    End Function

    ''' <summary>True when the segment prepared for machine translation holds something to translate:
    ''' a letter outside the tags. Numbers, tags and punctuation alone are never sent.</summary>
    Public Function isMTable(ByVal theSeg As String) As Boolean
        If theSeg Is Nothing OrElse theSeg.Trim.Length = 0 Then Return False
        Return isTranslatable(theSeg)
    End Function

    ''' <summary>True when the date field holds digits (a "yyyyMMdd~hhmmss" time stamp does; a field
    ''' holding a name instead does not).</summary>
    Public Function dateHasNumbers(ByVal theDate As String) As Boolean
        If theDate Is Nothing Then Return False
        Return theDate.Any(Function(c) Char.IsDigit(c))
    End Function

    ''' <summary>Adapts the numbers of a fuzzy TM target to the document. makeSegRawNoNumbers has
    ''' recorded the numbers of the document source in regularTags(n, 0) with their placeholder
    ''' ("&amp;pA;", ...) in regularTags(n, 1), and those of the TM source in regularTags(n, 2) / (n, 3).
    ''' Each TM number found in theTarget is replaced by the document number with the same placeholder.
    ''' The result goes to theTarget and to catProposedTarget.</summary>
    Public Sub substituteNumbers(ByVal tagPrefix As String, ByRef theTarget As String)
        If theTarget Is Nothing OrElse theTarget.Length = 0 Then Exit Sub
        If regularTags Is Nothing OrElse regularTags.GetUpperBound(1) < 3 Then Exit Sub
        Dim marked As String = theTarget
        Dim used As New List(Of Integer)
        ' First pass: each TM number becomes a private marker, so a number written in the first
        ' pass is never replaced again by the second.
        For n As Integer = 0 To regularTags.GetUpperBound(0)
            Dim tmNumber As String = If(regularTags(n, 2), "")
            Dim tmCode As String = If(regularTags(n, 3), "")
            If tmNumber.Length = 0 OrElse Not tmCode.StartsWith(tagPrefix, StringComparison.Ordinal) Then Exit For
            For k As Integer = 0 To regularTags.GetUpperBound(0)
                If If(regularTags(k, 1), "") = tmCode Then
                    Dim docNumber As String = If(regularTags(k, 0), "")
                    ' Only a whole number is replaced: "1" is not taken out of "10".
                    Dim hit As Match = Regex.Match(marked, "(?<!\d)" & Regex.Escape(tmNumber) & "(?!\d)")
                    If docNumber.Length > 0 AndAlso docNumber <> tmNumber AndAlso hit.Success Then
                        marked = marked.Substring(0, hit.Index) & w05 & ChrW(&HE000 + k) & w05 & marked.Substring(hit.Index + hit.Length)
                        used.Add(k)
                    End If
                    Exit For
                End If
            Next
        Next
        For Each k As Integer In used
            marked = wReplace(marked, w05 & ChrW(&HE000 + k) & w05, regularTags(k, 0), 0, 0, 0)
        Next
        theTarget = marked
        catProposedTarget = marked
    End Sub

    ''' <summary>When the target segment in the browser holds typed +Tools tags ("‹1›") that are not
    ''' tag buttons yet, turns them into the same buttons as in the source and updates
    ''' targetSegmentInnerHTML and the browser.</summary>
    Public Sub checkTags()
        Try
            If targetSegmentInnerHTML Is Nothing OrElse targetSegmentInnerHTML.Length = 0 Then Exit Sub
            If lessThan.Length = 0 OrElse targetSegmentInnerHTML.IndexOf(lessThan, StringComparison.Ordinal) = -1 Then Exit Sub
            Dim newHTML As String = convertXLIFFtagsToInputs(targetSegmentInnerHTML)
            If newHTML = targetSegmentInnerHTML Then Exit Sub
            Dim segElement = Solnorix.WebBrowserTarget.Document.GetElementById("segment")
            If segElement Is Nothing Then Exit Sub
            segElement.InnerHtml = newHTML
            targetSegmentInnerHTML = segElement.InnerHtml
            If targetSegmentInnerHTML Is Nothing Then targetSegmentInnerHTML = newHTML
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    ''' <summary>Drops the empty fields (tabs) and line breaks at the end of a TU line, so its last
    ''' separator does not open an empty column. The first seven fields stay, an empty target too.</summary>
    Public Sub trimTU(ByRef theTU As String)
        If theTU Is Nothing Then theTU = "" : Exit Sub
        Dim fields As Integer = Math.Min(7, theTU.Split(ControlChars.Tab).Length)
        theTU = theTU.TrimEnd(ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
        theTU = theTU.PadRight(theTU.Length + Math.Max(0, fields - theTU.Split(ControlChars.Tab).Length), ControlChars.Tab)
    End Sub

    ''' <summary>Index job (theJob 14): puts in strBuild3 the 9-character record of the current TU, the
    ''' first 9 characters of the Base64 MD5 digest of its source and target (tuFields 4 and 6).
    ''' Identical units give identical records, which compressRedundantIndex then finds.</summary>
    Public Sub segmentMD5()
        If strBuild3 Is Nothing Then strBuild3 = New StringBuilder("")
        strBuild3.Length = 0
        Dim src As String = "", trg As String = ""
        If tuFields IsNot Nothing Then
            If tuFields.Length > 4 AndAlso tuFields(4) IsNot Nothing Then src = tuFields(4)
            If tuFields.Length > 6 AndAlso tuFields(6) IsNot Nothing Then trg = tuFields(6)
        End If
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim digest As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(src & w09 & trg))
            strBuild3.Append(Convert.ToBase64String(digest).Substring(0, 9))
        End Using
    End Sub

End Module
