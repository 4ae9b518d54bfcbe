Imports System.IO
Imports System.Net
Imports System.IO.Compression
Imports System.Text

Partial Public Module MachineTranslation

    Public sVar As String = ""                       ' Global Generic String Variable for a quick debugging check


    ' +++++++++++++++++++++++++++++++ File handling subs and subfunctions

    ' Download latest supporting files to the support file folder (dB folder)
    Public Sub downloadFile(ByVal theUri As String, ByVal theFile As String)
        Using oClient As New WebClient
            oClient.DownloadFile(theUri, theFile)
        End Using
    End Sub

    ' Copying files to the application's folders when they don't exist can be done in one line
    Public Sub copyFileOnDisk(ByVal fileToCopy As String, ByVal fileDestination As String)
        fileExists(fileDestination, True)
        Try
            File.Copy(fileToCopy, fileDestination)
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    ' Update (save) a DOCX zipped archive
    Public Sub updateZipped()
        Dim xB As Integer                               ' Start byte of header tag
        Dim oName, pName, pString, tBlock As String
        Dim header, zippedFile As String
        Dim fileToZipp As String
        Dim xI, yC As Integer
        oName = ""
        tBlock = ""
        header = ""
        pName = ""
        yC = 0
        zippedFile = ""
        ' Get rid of \r\n
        tBlock = dataBlock.Replace(w1310, "")
        ' Get rid of unicode \r\n placeholders
        listReplaceChars(tBlock, w1310, "")
        ' Get the original doc file name
        xB = tBlock.IndexOf("<!--WFP") + 1                ' VBuni
        If (xB > 0) Then
            xI = tBlock.IndexOf("PFW-->", xB - 1) + 1     ' VBuni
        End If
        If (xI > xB And xB > 0) Then
            oName = wMid(tBlock, (xB + 7), (xI - xB - 7))
            ' Get rid of the DOCX name from the translated string
            tBlock = wMid(tBlock, 1, xB - 1) + wMid(tBlock, (xB + 6), -1)
        End If
        If Not fileExists(oName, False) Then
            If (oName.Length > 1) Then
                header = "The original file was Not found! Maybe it was moved, renamed, or deleted.Try again."
                header += "~~" & oName
            Else
                header = "The original file name was not found in~~" & fileName(fileChannel, 0)
            End If
            WfMessageBox(header, 0, "+Tools")
        Else
            xI = oName.LastIndexOf(".docx", StringComparison.OrdinalIgnoreCase) + 1
            ' Assemble tranlated piece file file name
            If xI > 0 Then
                pName = wMid(oName, 1, xI - 1) + "_" + flObject(fileChannel).b2TrgLng + wMid(oName, xI, -1)
                copyFileOnDisk(oName, pName)
                If Not fileExists(pName, False) Then
                    WfMessageBox("There was an error creating the translated file!~~" & pName, 0, "+Tools")
                    Return
                End If
                oName = pName
            Else
                WfMessageBox("There was an error creating the translated file name!", 0, "+Tools")
                Return
            End If
            Dim savedChannel As Integer = fileChannel
            Try
                Using archive = System.IO.Compression.ZipFile.Open(oName, System.IO.Compression.ZipArchiveMode.Update)
                    For x = 0 To 9
                        pString = "<!--WFD" + xmlChunks(x, 1) + "DFW-->"
                        xB = tBlock.IndexOf(pString, 0, StringComparison.OrdinalIgnoreCase) + 1
                        xI = 0
                        If (xB > 0) Then
                            xI = tBlock.IndexOf("<!--WFEEFW-->", xB - 1) + 1                            ' VBuni
                        End If
                        If ((xB > 0 And xI > xB)) Then
                            If (Not justPreview) Then
                                progressBarCaption = "Updating " + xmlChunks(x, 1) + " - "
                                refreshProgressBar(yC, progressBarCaption)
                            End If
                            If (processFailedOrCancelled) Then
                                Exit For
                            End If
                            pString = wMid(tBlock, (xB + pString.Length), (xI - xB - pString.Length))
                            xB = pString.IndexOf(xmlChunks(x, 0) + " ", 0, StringComparison.OrdinalIgnoreCase) + 1  ' VBuni
                            If (xB > 1) Then
                                pString = wMid(pString, xB, -1)
                            End If
                            ' Translate the XML block, including inportant control characters
                            XLIFF_to_XML(pString)
                            header = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" + w1310

                            ' Add the custom XML header and a newline be compatible with Ms-Word
                            zippedFile = header + pString
                            ' Zipped archive name of the document part
                            pName = "word/" + xmlChunks(x, 1) + ".xml"
                            ' Look whether the entry already exists in the archive. It should.
                            Dim dstEntry As ZipArchiveEntry = archive.GetEntry(pName)
                            ' Tricky to locate it, tricky to open, tricky to position. Instead, delete it
                            If dstEntry IsNot Nothing Then dstEntry.Delete()
                            ' Final doc-part file
                            fileToZipp = oName + ".tmp"
                            ' And create the document content file (temporary file name here)
                            xI = fileChannel
                            fileChannel = 9
                            fileName(fileChannel, 0) = fileToZipp
                            flObject(fileChannel).bUnicode = 3
                            flObject(fileChannel).bBomSize = 3
                            fileExists(fileName(fileChannel, 0), True)
                            openBinaryFile(True)
                            ' Write text into file
                            flObject(fileChannel).bFileLenChars = (zippedFile.Length * 2)
                            writeBinaryText(0, zippedFile, False)
                            closeBinaryFile()
                            ' Add the file to the existing zip archive, comprssed mode optimal
                            ZipFileExtensions.CreateEntryFromFile(archive, fileName(fileChannel, 0), "word/" + xmlChunks(x, 1) + ".xml")
                            ' Delete the temporary file
                            fileExists(fileName(fileChannel, 0), True)
                            fileName(fileChannel, 0) = ""
                            fileChannel = xI
                        End If
                    Next
                    archive.Dispose()
                End Using
            Catch ex As Exception
                If fileChannel <> savedChannel Then
                    closeBinaryFile()
                    fileChannel = savedChannel
                End If
                processFailedOrCancelled = True
                WfMessageBox("There was an error accessing " + oName, 0, "+Tools")
            End Try

            If busFormShown Then                                                                    ' Had to activate a modal form for the model-less pre-translation form
                busFormClose()
            End If
            If progressBarShown Then
                closeForm(progressBar)
                progressBarShown = False
            End If

            modelessFormRunning = 0
            blockEvents = False
            If (Not processFailedOrCancelled) Then
                Solnorix.ToolStripStatusLabel2.Tag = oName
            End If
            fileName(fileChannel, 6) = oName
            If (Not processFailedOrCancelled And Not justPreview) Then
                tBlock = shortPathFile(oName, 80) + "~~is ready. It has a _" + flObject(fileChannel).b2TrgLng + " suffix."
                tBlock = tBlock + "~~Click ""OK"" to open the translated file, ""Cancel"" to ignore."
                If (WfMessageBox(tBlock, 1, "+Tools") = vbOK) Then openProcess(oName)
            End If
            processFailedOrCancelled = False
            Return
        End If
    End Sub

    ' We need to recognize the document's xml styles to apply them when wrapping the translation into a full html page
    Public Sub extractZipped()
        Dim x, y As Integer
        Dim xlfContent, pName As String
        Dim ptKey, xlfName, allStyles As String
        pName = ""
        xlfContent = ""
        ptKey = ""
        allStyles = ""
        originalDocToMT = ""
        ' Requires the obvious--latest Net FrameWork libraries (v4.5)
        ' Let's get the temporary (original doc) file name and path first into a variable
        docToTranslateBackup = ""
        catSourceChars = 0
        x = 0
        autoMode = -2
        While (catTool.nextUsableMT(x))                                                 ' Triggers the pretranslation process in case end-user had it enabled
            mtChannel = x
            targetDocAfterMT = ""
            getMTparameters()
            If (catPretranslateOnOpen) Then
                mtIsActive = True
                ptKey = catTool.makeAliFileName(fileName(fileChannel, 0))
                fileExists(ptKey, True)           ' Kill potentially existing aliForm file
            End If
            x += 1
        End While
        ptKey = fileName(fileChannel, 0)
        x = ptKey.LastIndexOf(folderSeparator) + 1
        If (x > 0) Then ptKey = applicationDir + wMid(ptKey, (x + 1), -1)
        xlfName = ptKey + ".ptxlf"
        If fileExists(xlfName, False) Then
            yesButton = "Import as new"
            noButton = "Resume translation"
            If WfMessageBox("A .ptxlf (XLIFF) file already exists for a document with this name.~~You can start all over again (""Import as new""), or continue translation~where you left it (""Resume translation"")", 4, "Opening a document for translation") = vbNo Then
                yesButton = ""
                noButton = ""
                fileName(fileChannel, 0) = xlfName
                Exit Sub
            End If
            yesButton = ""
            noButton = ""
        Else
            WfMessageBox("Do not edit/delete/rename/move the original document:~~  " & shortPathFile(fileName(fileChannel, 0), 60) + "~~during the translation process! The imported XLIFF file is:~~  " + xlfName, 0, "Importing a document for translation")
        End If
        fileExists(xlfName, True)           ' Kill potentially existing XLIFF file
        waitMilliSeconds(10, False)
        ' Now that the (temporary) file name is formatted, we can write the document portions into a file
        x = fileChannel
        fileChannel = 9
        fileName(fileChannel, 0) = xlfName                    ' Put a placeholder name in var. It'll be moved into the FT structure
        flObject(fileChannel).bUnicode = 3
        flObject(fileChannel).bBomSize = 3
        flObject(9).bSourceLang = flObject(x).bSourceLang
        flObject(9).bTargetLang = flObject(x).bTargetLang
        openBinaryFile(True)                                       ' Open the binary file
        waitMilliSeconds(10, False)
        closeBinaryFile()
        fileChannel = x
        ' Following lines are only needed for the method that extracts separate files but we'll keep them for now
        docId = 1                                                 ' Start with first doc part, add one for subsequent files
        docParId = 1                                              ' Start with first doc part, add one for each sub-file in same part
        docCSS = ""
        pName = wReplace(xlfName, ".ptxlf", ".tmp", 0, 0, 1)
        Try
            ' Using (File.Exists(fileName(fileChannel, 0))), I didn't need to do the following line but let's keep it anyway
            ' For some reason, another app may lock it...
            Using documet = System.IO.Compression.ZipFile.Open(fileName(fileChannel, 0), ZipArchiveMode.Read)
            End Using
        Catch ex As Exception
            WfMessageBox(xlfName & "~~is perhaps locked by another application, like Ms-Word.~~Close the document to free it before opening it with +Tools.", 0, "+Tools")
            fileName(fileChannel, 0) = ""
            autoMode = 0
            isMathEquation = False
            Return
        End Try
        Using documet = System.IO.Compression.ZipFile.Open(fileName(fileChannel, 0), ZipArchiveMode.Read)
            getZippedArchiveText(xlfContent, "word/theme/theme1.xml", pName, documet)
            If xlfContent.Length > 0 Then
                getOpenXmlStyles(xlfContent)
            End If
            getZippedArchiveText(xlfContent, "word/styles.xml", pName, documet)
            If xlfContent.Length > 0 Then
                ' It's not necessary to save it in XLIFF and then embed it in the archive but let's do it like that
                ' May come handy for aversioning, debugging later...
                catDocumentStyles = xlfContent
                getOpenXmlStyles(xlfContent)
            End If
            Try
                For x = 0 To 9
                    xlfContent = ""
                    getZippedArchiveText(xlfContent, "word/" + xmlChunks(x, 1) + ".xml", pName, documet)
                    ' Chop off the first line (xml version declaration) because it will be added at final output
                    y = xlfContent.IndexOf("<?xml")
                    If y > -1 Then
                        y = xlfContent.IndexOf(">", y)
                        If y > -1 And y < (xlfContent.Length - 1) Then
                            xlfContent = xlfContent.Substring(y + 1)
                        End If
                    End If
                    If x = 0 Then
                        ' Knowing the default font works fine for us at the moment
                        getOpenXmlStyles(xlfContent)
                    End If
                    If xlfContent.Length > 0 Then
                        ' We don't write anything on disk. We just collect the file's style elements
                        allStyles = allStyles + xlfContent
                        ' Convert the XML into XLIFF before adding it to the XLIFF file
                        XML_to_XLIFF(xlfContent, x, fileName(fileChannel, 0))
                    End If
                    If xlfContent.Length > 0 Then
                        If x = 0 Then
                            ' If no font-family/size could be found in styles, set it in the first XLIFF chunk with defaults
                            If docCSS.IndexOf("font-family") = -1 Then
                                docCSS = "font-family: 'Arial','Helvetica','Geneva','Tahoma','sans-serif'; "
                            End If
                            If docCSS.IndexOf("font-size") = -1 Then
                                docCSS = docCSS + " font-size: 19; "
                            End If
                            ptKey = "<!--WFN00000000A-00000000B-00000000C-00000000D-NFW-->"       ' Counters placeholder for character/null counts
                            xlfContent = xlfContent + "<!--WFC" + docCSS + "CFW-->" + w1310
                        Else
                            ptKey = ""
                        End If
                        xlfContent = "<!--WFD" + xmlChunks(x, 1) + "DFW-->" + ptKey + w1310 + xlfContent + w1310
                        xlfContent = xlfContent + "<!--WFEEFW-->" + w1310
                        File.AppendAllText(xlfName, xlfContent)                                  ' Appends a string to a file, creating the file if it does not already exist
                    End If
                Next
            Catch ex As Exception
                WfMessageBox("There was an error reading the DOCX file!~~Maybe it's locked by another application.", 0, "+Tools")
                fileName(fileChannel, 0) = ""
                autoMode = 0
                isMathEquation = False
                Return
            End Try
        End Using
        ' Collection all styles for retrieval and correct repopulation of document parts upon XML saving
        collectAllStyles(allStyles)
        xlfContent = "<!--WFS" + catDocumentStyles + "SFW-->" + w1310
        File.AppendAllText(xlfName, xlfContent)
        ' Make sure doc-part counter is correct after doc import
        If docId < 1 Then docId = 1
        catTranslatedChars = 0
        catEmptyTargets = docId - 1
        fnPtr(fileChannel, 7) = docId - 1
        ' Prepare the original document piece to send it to machine translation
        StripMultipleSpaces(originalDocToMT)                    ' Get rid of excess spaces and tabs, leave max. two consecutive CRLF lines
        ' Make sure there's no XLIFF container in the header
        ' We don't include the XLIFF header and container tags in the portion to be MT'ed
        mtProperties(20).mtDef = ""
        mtProperties(20).mtUrl = ""
        x = 0
        If (catPretranslateOnOpen And (originalDocToMT.Length > 2)) Then
            sourceChunkToMT = originalDocToMT
            If (catTool.nextUsableMT(x)) Then

                ' Don't overwrite user-defined config data (copy it instead)
                mtProperties(20) = mtProperties(x)
                mtChannel = 20
                getMTparameters()                                   ' Collapses repeating code. Concentrates error control
                MTtimer(20) = DateTimeOffset.Now().ToUnixTimeSeconds
                mtProperties(20).intTimeOut = (CInt(wVal(mtProperties(20).mtTimeOut, False)) * 5)
                preTranslationRunning = 1
            End If
        End If
        If (preTranslationRunning = 0) Then                    ' Clear up variables if not needed in next sub
            sourceChunkToMT = ""
            originalDocToMT = ""
        End If
        autoMode = 0
        isMathEquation = False
        fileName(fileChannel, 0) = xlfName
        If busFormShown Then                                                                    ' Had to activate a modal form for the model-less pre-translation form
            busFormClose()
        End If
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        Solnorix.ToolStripStatusLabel1.Text = "Converting from DOCX OpenXML to XLIFF (100%)"
        fileExists(pName, True)       ' Get rid of the temporary file, we have its jammed content in the translation tables
    End Sub

    ' Extract files from zipped file archive to disk
    Public Sub getZippedArchiveText(ByRef fileContent As String, ByVal theArchive As String, ByVal tmpFile As String, ByVal archive As ZipArchive)
        Try
            fileContent = ""
            Dim dstEntry As ZipArchiveEntry = archive.GetEntry(theArchive)
            If (dstEntry IsNot Nothing) Then
                fileExists(tmpFile, True)
                waitMilliSeconds(1, True)
                dstEntry.ExtractToFile(tmpFile)                    ' Has no overwrite option, i.e. throws an error if dstFile is a directory or if the file already exists
                waitMilliSeconds(1, True)
                fileContent = File.ReadAllText(tmpFile)
                ' Don't delete file here
            Else
                fileContent = ""
            End If
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    ' Recognize the OpenXml general parameters
    ' For the time being, all we need to acquire is code page, font-family, and font-size
    Public Sub getOpenXmlStyles(ByVal fileContent As String)
        Dim tmpString, mTag, tmpFontFam As String
        Dim yB As Integer
        tmpString = ""
        mTag = ""
        tmpFontFam = ""
        ' *******************************************************
        ' FONTS. These aren't too consistent in "OpenXml" between MS-Office and LibreOffice(OpenOffice)
        ' Start with the theme font
        ' This gives us the theme's head and body fonts
        ' <a: majorFont>   ->  <a: latin   typeface=  0, 1
        ' <a:minorFont>    ->  <a: latin typeface= "Calibri">
        mTag = "<a:minorFont"
        yB = 0
        ' Pair the larger tag first
        tmpString = grabPairedTag(fileContent, mTag, yB, 1, False)
        If tmpString.Length > 0 Then
            tmpString = grabTagIfHasAttribute(tmpString, "<a:latin", " typeface=""", True, 1)
            ' In LibreOffice 7.5, get the minorFont from  <a: latin typeface="Times New Roman" panose="02020603050405020304" pitchFamily="18" charset="0" />
            ' (ignoring font family for now)
            ' We need to encase the font name in single quotes and add secondary and default generic font families for the target format (HTML/WebPage)
            ' Extract the first font family from list and convert it to a collection of options for browsers
            tmpString = fontFamilyCSS(tmpString)
            If tmpString.Length > 0 Then
                docCSS = "font-family: " + tmpString + "; "                  ' A semicolon and space end a CSS declaration
            End If
        End If
        ' The theme minor font may not be the right one...
        If docCSS.IndexOf("font-size") = -1 Then
            ' Look for az w:docDefaults ->	<w:rPr bFont = font-family: bFont;  bSize = Font-size: bSize;
            mTag = "<w:docDefaults"
            yB = 0
            tmpString = grabPairedTag(fileContent, mTag, yB, 1, False)
            ' Look further then: too early to look into OpenXml styles in the first RunTimeSequence
            If (tmpString.Length < 2) Then
                tmpString = grabInnerPairedTagWithAttribute(fileContent, "<w:style", " w:styleId=""NormalWeb""")
            End If
            If (tmpString.Length < 2) Then
                tmpString = grabInnerPairedTagWithAttribute(fileContent, "<w:style", "w:styleId=""DocumentMap""")
            End If
        End If
        If docCSS.IndexOf("font-family") = -1 Then
            ' Let's try this way
            mTag = " <w:rFonts"                                                   ' Trailing and leading spaces differentiate from \w:rFontsXXX
            yB = 0
            tmpFontFam = grabTag(tmpString, mTag, yB, 0, 0)
            tmpFontFam = fontFamilyCSS(tmpFontFam)
            If tmpFontFam.IndexOf("w:hAnsi") > -1 Then
                docCSS = "font-family: " + tmpFontFam + "; "                  ' A semicolon and space end a CSS declaration
            End If
        End If
        ' Could not get the code page out of OpenXML
    End Sub

    ' Add CSS secondary and generic fonts to the mix
    Public Function fontFamilyCSS(ByVal theFont As String) As String
        Dim cFam As String                          ' Font classification, highly simplistic
        If (theFont.Length < 2) Then Return ""
        ' Take only first declared font
        If (theFont.IndexOf(" ") + 1 > 2) Then
            cFam = "~" + wMid(theFont, 1, 1).ToUpper + wMid(theFont, 2, (theFont.IndexOf(" ") - 1)).ToLower + "~"
        Else
            cFam = "~" + wMid(theFont, 1, 1).ToUpper + wMid(theFont, 2, -1).ToLower + "~"
        End If
        ' Get font in quotes
        theFont = "'" + theFont + "'"
        ' Get a secondary font
        If ((theFont.IndexOf(" sans", 0, StringComparison.OrdinalIgnoreCase) + 1) = 0) Then
            If (("~Times~Garamond~Goudy~Serif~Palatino~Bodoni~Cambria~Aldhabi~" +
                "Californian~Waldbaum~Amasis~Footlight~Playfair~Bembo~Rockwell~Chonburi~" +
                "Roboto~Tienne~Constantia~Cormorant~Libre~Tinos~Prata~Merriweather~Baskerville~" +
                "Lora~Pt~Didot~Noto~Young~Averia~Charis~DM~IBM~Inria~Hedwig~Crimson~Source~Aleo~Ramaraja~").IndexOf(cFam) > -1) Then
                theFont = theFont + ",'Times New Roman','Garamond','Serif'"
            End If
        End If
        ' Get the default font family
        If theFont.IndexOf(",") = -1 Then                       ' Avoid repeating selection of generic family
            If (theFont.IndexOf("Mono", 0, StringComparison.OrdinalIgnoreCase) > -1 Or theFont.IndexOf("Fixed", 0, StringComparison.OrdinalIgnoreCase) > -1 Or "~Consolas~Cousine~Monaco~Hack~Anonymous~Courier~".IndexOf(cFam) > -1) Then
                theFont = theFont + ",'Courier New','Monaco','Consolas'"
            Else
                theFont = theFont + ",'Segoe UI','Tahoma','Arial','Futura','Helvetica','Geneva','sans-serif'"
            End If
        End If
        Return theFont
    End Function

    ' Collapse lengthy code
    Public Sub busFormClose()
        If busForm.IsHandleCreated Then
            Try
                busForm.Hide()                                          ' Won't show varDebug or inactive form's function key suggestions
                busForm.Close()                                         ' Keeps the Windows Manager from showing the form minimized when running "File>Close"
                busForm.Dispose()                                       ' Release form resources into the Windows Manager
            Catch ex As Exception

            End Try
        End If
        busFormShown = False
        modelessFormRunning = 0
    End Sub

    ' Adjust counters in block descriptor
    Public Sub updateXlfCounters(ByRef theBlock As String)
        Dim xB As Integer
        xB = theBlock.IndexOf("<!--WFN") + 1                                                            ' VBuni
        If (xB = 0 Or catSourceChars = 0) Then Return
        ' Get counter values from header
        ' "<!--WFNuuuuuuuuA-vvvvvvvvB-wwwwwwwwC-zzzzzzzzD-NFW-->"
        Dim counterValues As String = wMid(theBlock, xB, 100)
        ' Translated piece characters
        If counterValues.IndexOf(CStr(catTranslatedChars).PadLeft(8, "0"c) + "A") = -1 Then
            writeToString(theBlock, (xB + 7), 8, CStr(catTranslatedChars).PadLeft(8, "0"c))
            catBlockIsDirty = 1
        End If
        ' Total characters for current file (assembly of translated file parts)
        If counterValues.IndexOf(CStr(catSourceChars).PadLeft(8, "0"c) + "B") = -1 Then
            writeToString(theBlock, (xB + 17), 8, CStr(catSourceChars).PadLeft(8, "0"c))
            catBlockIsDirty = 1
        End If
        ' Empty targets 
        If counterValues.IndexOf(CStr(catEmptyTargets).PadLeft(8, "0"c) + "C") = -1 Then
            writeToString(theBlock, (xB + 27), 8, CStr(catEmptyTargets).PadLeft(8, "0"c))
            catBlockIsDirty = 1
        End If
        ' Docparts
        If counterValues.IndexOf(CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c) + "D") = -1 Then
            writeToString(theBlock, (xB + 37), 8, CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c))
            catBlockIsDirty = 1
        End If
    End Sub

    ' Post processing +methods. Clean-up of HTTP client objects
    Public Sub httpClientDispose(ByVal thisChannel As Int32)
        flObject(thisChannel).bPreviousHeader = ""
        MTtimer(thisChannel) = 0                                          ' Clear timer
        flObject(thisChannel).bDataReturn = Nothing
        MTstatus(thisChannel) = 92                                        ' Clear invocation signal
        If flObject(thisChannel).bHttpClient IsNot Nothing Then
            Try
                flObject(thisChannel).bHttpClient.CancelPendingRequests()
                If flObject(thisChannel).bHttpClient IsNot Nothing Then flObject(thisChannel).bHttpClient.Dispose()
            Catch ex As Exception
                debugReport("Error disposing HTTP client", "")
            End Try
            flObject(thisChannel).bHttpClient = Nothing
        End If
    End Sub

    ' Check if files exist before posting to API server
    Public Function fileExists(ByVal pathFile As String, ByVal killFile As Boolean) As Boolean
        Dim retCode As Boolean
        Dim x, y As Integer                                     ' y = MessageBox response
        retCode = False
        If (pathFile Is Nothing) Then pathFile = ""
        If pathFile.IndexOf("://") > -1 And pathFile.IndexOf("@") > -1 Then Return True
        If pathFile.IndexOf("\\\") > -1 Or (pathFile.Length < 2) Then Return False
        ' Check for forbidden characters. Implementing this after API Servers complaint...
        For x = 1 To 7
            If pathFile.IndexOf(wMid("<>[];," + w34, x, 1), StringComparison.OrdinalIgnoreCase) > -1 Then Return False
        Next
        Try
            retCode = File.Exists(pathFile)
        Catch ex As Exception
            debugSub(ex)
        End Try
        Do
            x = 0 : y = vbIgnore
            If retCode Then
                If killFile Then
                    Try
                        File.Delete(pathFile)
                    Catch ex As Exception
                        debugReport("FileExists() could not delete", pathFile)
                        x = -2
                    End Try
                End If
                If x = -2 Then
                    y = WfMessageBox(pathFile & "~~could not be deleted. Please check if it's locked by another application.~~Try again?", 4, "+Tools")
                    If y = vbYes Then
                        Continue Do
                    End If
                End If
                If y = vbNo Then
                    retCode = False
                Else
                    retCode = True
                End If
            Else
                retCode = False
            End If
            Exit Do
        Loop
        Return retCode
    End Function

    ' Put content of file in a global variable, for inline viewing. The file is not processed, just read as is
    ' When file is absent and a URI is passed, try to copy it from the server (only [sources]/ and [messages]/ folders from origin currently work)
    ' Usage example: readFileIntoString("C:\myFile.txt", tmpString, "https://..../siteFolder/filename")
    Public Sub readFileIntoString(ByVal theFileName As String, ByRef theString As String, Optional ByVal theURI As String = "")      ' Will update passed string reference with file content
        Dim x, y, z As Integer
        Dim pFileName As String = ""
        x = 0
        While (x <= 1)
            If theString = Nothing Then theString = ""
            If Not fileExists(theFileName, False) Then
                debugReport("FILE NOT FOUND!", theFileName)
                theString = ""
                If theURI.Length = 0 Then Exit While
                ' Try to download the file
                Try
                    pFileName = theFileName                                                  ' Get the name after the last slash
                    y = theFileName.LastIndexOf(folderSeparator) + 1                         ' VBuni
                    If y > 0 Then pFileName = wMid(pFileName, y + 1, -1)                     ' VBuni
                    downloadFile(theURI + pFileName, theFileName)
                    x += 1
                Catch ex As Exception
                    WfMessageBox(theURI + pFileName + w1310 + "~~could not be downloaded.~~This download only happens once, and is part of the installation. Once that is done, +Tools operates online.", 0, "+Tools")
                    x += 1
                End Try
            Else
                Try
                    Using f As New System.IO.StreamReader(theFileName, System.Text.Encoding.Default)
                        theString = f.ReadToEnd
                        f.Close()
                        f.Dispose()
                    End Using
                Catch ex As Exception
                    debugReport("readFileIntoString could not read", theFileName)
                    theString = ""
                End Try
                y = If(theString.Length >= 3, theString.IndexOf(w10, 3) + 1, 0)                 ' VBuni  Give it a cushion so that it's not an MSDOS formatted file
                z = 0
                While (y > 0 And z < 4)                                                         ' Give the load operation a little chance just in case
                    If Not wMid(theString, y - 1, 1) = w13 Then                                 ' Non MS-DOS format (has some isolated LF characters but no CR)
                        theString = wReplace(theString, w10, w1310, 0, 0, 0)                    ' Convert standalone line feeds (Should be needed only for Unix -> Microsoft)
                        theString = wReplace(theString, w13 + w13, w13, 0, 0, 0)                ' Get rid of weird hanging {CR}{CR} line feeds from bad conversions
                        Exit While
                    End If
                    z += 1
                End While
                Exit While
            End If
        End While
    End Sub

    ' Align placeholders with no formatting data in HTML segments
    Public Sub htmlFuzzyMark(ByRef srcSeg As String, ByVal trgSeg As String)
        Dim wX, wY, wZ, wBasetrg, wBasesrc, aSrc, aTrg As Integer
        Dim oTxt As String = ""
        Dim tTxt, rTxt As String
        Dim intLen As Integer
        Dim stuff As String = ""
        ' Do not use w06-w07, they break SDL Studio when exporting/importing to/from an SDLXLIFF file
        If trgSeg.IndexOf(w06) > -1 Then                        ' VBuni
            trgSeg = wReplace(trgSeg, w06, "", 0, 0, 0)
            trgSeg = wReplace(trgSeg, w07, "", 0, 0, 0)
        End If
        ' First, test for exact match words (no punctuation)
        Dim wArray() As String = srcSeg.Split(New Char() {" "c})
        ' Repare alignment to samellest base if either start or end differ between segments
        wBasetrg = trgSeg.IndexOf("") + 1                                                       ' VBuni
        If wBasetrg = 0 Then wBasetrg = 1
        wBasesrc = srcSeg.IndexOf("") + 1                                                       ' VBuni
        If wBasesrc = 0 Then wBasesrc = 1
        aTrg = wBasetrg
        aSrc = wBasesrc
        For wX = 1 To (wArray.Length - 1)                                                       ' Will continue part-translated segments & return translated portions
            intLen = wArray(wX).Length
            If intLen < 1 Then Exit For
            wY = trgSeg.IndexOf(" " + wArray(wX) + " ", wBasetrg - 1) + 1                       ' VBuni
            ' Avoid punctuation at the word end. Key in last character as placeholder
            stuff = ""
            oTxt = ""
            If wY = 0 Then                                                                      ' Avoid it if it's part of a word like "you," or "it." Otherwise it offsets placeholders
                ' If it has punctuation at the end (beware of speciall quotes, etc.)
                If (listOfNonLetters.IndexOf((wMid(wArray(wX), intLen, 1))) > -1) Then
                    wY = trgSeg.IndexOf(" " + wMid(wArray(wX), 1, intLen - 1) + " ", wBasetrg - 1) + 1            ' VBuni
                    ' Isolate and set punctuation as a placeholder
                    If wY > 0 Then
                        oTxt = wMid(wArray(wX), 1, intLen - 1)
                        stuff = wRight(wArray(wX), 1)
                    End If
                End If
                wY = srcSeg.IndexOf(" " + wArray(wX) + " ", wBasesrc - 1) + 1                  ' VBuni: Start from last point. If word exists in source
                If (wY = 0) Then wY = wBasesrc + 8                                              ' Set it, in case no translation found, to avoid an endless loop
                wY += (wArray(wX).Length + 16 + (wY - wBasesrc))
                wZ = 0
                tTxt = wMid(srcSeg, wBasesrc, (wY - wBasesrc))
                If (oTxt.Length < 1) Then
                    wZ = trgSeg.IndexOf(" " + wArray(wX)) + 1                                   ' VBuni
                    If (wZ > 0) Then                                                            ' Word is last in group, followed or not by punctuation
                        wZ += wArray(wX).Length
                        If ((listOfNonLetters.IndexOf((wMid(trgSeg, (wZ + 1), 1))) > -1) And (wMid(trgSeg, (wZ + 2), 1) = " ")) Then wZ = -16
                    End If
                    rTxt = wReplace(tTxt, " " + wArray(wX) + " ", " " + w06 + wArray(wX) + w07 + " ", 1, 1, 0)     ' Word not found. We keep the search anyway
                Else
                    rTxt = wReplace(tTxt, " " + wArray(wX) + " ", " " + oTxt + w06 + stuff + w07 + " ", 1, 1, 0)  ' Save word from punctuation
                End If
                If Not wZ = -16 Then
                    srcSeg = wReplace(srcSeg, tTxt, rTxt, 0, 0, 0)
                    wBasesrc += 2                                                               ' Add placeholder bytes to next search
                    aSrc += 2
                    If (oTxt.Length < 1) Then
                        ' If current text not a placeholder, or word exists in translation, run interandently for uninterrupted chunks
                        If (wX > 2) Then wBasetrg -= wArray(wX - 2).Length + 1
                        aTrg -= wArray(wX).Length + 1
                    Else
                        If wX > 2 Then wBasetrg -= 1           ' Exclude the space separator before each word to the right
                        aTrg -= 1
                    End If
                End If
            End If
            If wX > 2 Then
                wBasetrg += wArray(wX - 2).Length + 1
                wBasesrc += wArray(wX - 2).Length + 1
            End If
            aTrg += wArray(wX).Length + 1                                                       ' Keep base count (do not use placeholders here)
            aSrc += wArray(wX).Length + 1
        Next
    End Sub

    ' Write content from global variable onto a UTF-8 encoded file, without Byte Order Mask (BOM)
    ' Ready to be used by scripting engines with require(file).toString('utf-8'), etc.
    Public Sub writeStringIntoFile(ByVal theFileName As String, ByRef theString As String)
        Dim prevChannel As Integer = fileChannel
        pushFileVariables(6, False)
        fileChannel = 10
        fnPtr(fileChannel, 3) = 0
        closeBinaryFile()
        fileExists(theFileName, True)
        fileName(fileChannel, 0) = theFileName
        ' We'll encode output text to UTF-8 even though the input source can be of a different code page
        flObject(fileChannel).bUnicode = 2
        flObject(fileChannel).bStatus = 0                                                          ' WRITE status
        openBinaryFile(True)
        flObject(fileChannel).bUnicode = 2
        writeBinaryText(0, theString, False)
        closeBinaryFile()
        fileName(fileChannel, 0) = ""
        fileChannel = prevChannel
        popFileVariables(6, False)
    End Sub

    ' When creating recursive subs with potentially nested files, this function should be called to reopen files.
    ' The last channel is assigned a special task, and should not be reused
    Public Function getFileNumberToDisk() As Int32
        If (fileChannel > 22) Then fileChannel = 0
        If (fnPtr(fileChannel, 3) = 5) Then Return 21
        Return fileChannel
    End Function

End Module
