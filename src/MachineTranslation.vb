Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO.Path
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Net.Http
Imports System.Net.Http.Headers
Partial Public Module MachineTranslation
    
    Public sVar As String = ""
    
    Sub downloadFile(ByVal theUri As String, ByVal theFile As String)
        Using wClient As New WebClient
            wClient.DownloadFile(theUri, theFile)
        End Using
    End Sub
    
    Sub copyFileOnDisk(ByVal fileToCopy As String, ByVal fileDestination As String)
        fileExists(fileDestination, 1)
        Try
            File.Copy(fileToCopy, fileDestination)
        Catch ex As Exception
            debugSub(ex)
        End Try
    End Sub

    Sub updateZipped()
        Dim iPtrA As Integer, iPtrB As Integer, iPtrC As Integer
        Dim sFolder As String = "", sMsg As String = "", theDocPath As String = "", theDocName As String = "", theOutputFile As String = "", sInstruct As String = "", k As Integer
        Dim x As String = dataBlock.Replace(w1310, "")
        Dim entry As ZipArchiveEntry
        listReplaceChars(x, w1310, "")
        iPtrA = x.IndexOf("<!--WFP") + 1
        If iPtrA > 0 Then iPtrB = x.IndexOf("PFW-->", iPtrA - 1) + 1
        If iPtrB > iPtrA And iPtrA > 0 Then
            theDocName = wMid(x, iPtrA + 7, iPtrB - iPtrA - 7)
            x = wMid(x, 1, iPtrA - 1) & wMid(x, iPtrA + 6)
        End If
        If fileExists(theDocName, 0) = False Then
            If theDocName.Length > 1 Then
                sMsg = "The original file was Not found! Maybe it was moved, renamed, or deleted.Try again."
                sMsg &= "~~" & theDocName
            Else
                sMsg = "The original file name was not found in~~" & fileName(fileChannel, 0)
            End If
            WfMessageBox(sMsg, 0, "+Tools")
            Exit Sub
        End If
        iPtrB = theDocName.LastIndexOf(".docx", StringComparison.OrdinalIgnoreCase) + 1
        If iPtrB > 0 Then
            sFolder = wMid(theDocName, 1, iPtrB - 1) & "_" & flObject(fileChannel).b2TrgLng & wMid(theDocName, iPtrB)
            copyFileOnDisk(theDocName, sFolder)
            If fileExists(sFolder, False) = False Then
                WfMessageBox("There was an error creating the translated file!~~" & sFolder, 0, "+Tools")
                Exit Sub
            End If
            theDocName = sFolder
        Else
            WfMessageBox("There was an error creating the translated file name!", 0, "+Tools")
            Exit Sub
        End If
        Try
            Using zip = ZipFile.Open(theDocName, ZipArchiveMode.Update)
                For k = 0 To 9
                    sMsg = "<!--WFD" & xmlChunks(k, 1) & "DFW-->"
                    iPtrA = x.IndexOf(sMsg, 0, StringComparison.OrdinalIgnoreCase) + 1
                    iPtrB = 0
                    If iPtrA > 0 Then iPtrB = x.IndexOf("<!--WFEEFW-->", iPtrA - 1) + 1
                    If iPtrA > 0 And iPtrB > iPtrA Then
                        If justPreview = False Then
                            progressBarCaption = "Updating " & xmlChunks(k, 1) & " - "
                            refreshProgressBar(iPtrC, progressBarCaption)
                        End If
                        If processFailedOrCancelled = True Then Exit For
                        sMsg = wMid(x, iPtrA + sMsg.Length, iPtrB - iPtrA - sMsg.Length)
                        iPtrA = sMsg.IndexOf(xmlChunks(k, 0) & " ", 0, StringComparison.OrdinalIgnoreCase) + 1
                        If iPtrA > 1 Then sMsg = wMid(sMsg, iPtrA)
                        XLIFF_to_XML(sMsg)
                        sInstruct = "<?xml version=" & w34 & "1.0" & w34 & " encoding=" & w34 & "UTF-8" & w34 & " standalone=" & w34 & "yes" & w34 & "?>" & w1310 & sMsg
                        theDocPath = "word/" & xmlChunks(k, 1) & ".xml"
                        entry = zip.GetEntry(theDocPath)
                        If entry IsNot Nothing Then entry.Delete()
                        theOutputFile = theDocName & ".tmp"
                        iPtrB = fileChannel
                        fileChannel = 9
                        fileName(fileChannel, 0) = theOutputFile
                        flObject(fileChannel).bUnicode = 3
                        flObject(fileChannel).bBomSize = 3
                        fileExists(fileName(fileChannel, 0), True)
                        openBinaryFile(1)
                        flObject(fileChannel).bFileLenChars = sInstruct.Length * 2
                        writeBinaryText(0, sInstruct, False)
                        closeBinaryFile()
                        ZipFileExtensions.CreateEntryFromFile(zip, fileName(fileChannel, 0), "word/" & xmlChunks(k, 1) & ".xml")
                        fileExists(fileName(fileChannel, 0), True)
                        fileName(fileChannel, 0) = ""
                        fileChannel = iPtrB
                    End If
                Next k
                zip.Dispose()
            End Using
        Catch ex As Exception
            If fileChannel = 9 Then closeBinaryFile() : fileChannel = iPtrB
            processFailedOrCancelled = True
            WfMessageBox("There was an error accessing " & theDocName, 0, "+Tools")
        End Try
        If busFormShown = True Then busFormClose()
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        modelessFormRunning = 0
        blockEvents = 0
        If processFailedOrCancelled = False Then Solnorix.ToolStripStatusLabel2.Tag = theDocName
        fileName(fileChannel, 6) = theDocName
        If processFailedOrCancelled = False And justPreview = False Then
            sFolder = shortPathFile(theDocName, 80) & "~~is ready. It has a _" & flObject(fileChannel).b2TrgLng & " suffix."
            sFolder &= "~~Click " & w34 & "OK" & w34 & " to open the translated file, " & w34 & "Cancel" & w34 & " to ignore."
            If WfMessageBox(sFolder, 1, "+Tools") = 1 Then openProcess(theDocName)
        End If
        processFailedOrCancelled = 0
    End Sub

    Sub extractZipped()
        Dim iPtr As Integer
        Dim sFolder As String = "", sMsg As String = "", zidPlaceholder As String = "", theXliffFile As String = ""
        Dim fileContent As String = "", idx As Integer
        Dim wholeXliff As String = ""
        originalDocToMT = ""
        docToTranslateBackup = ""
        catSourceChars = 0
        idx = 0
        autoMode = -2
        Do While nextUsableMT(idx)
            mtChannel = idx
            targetDocAfterMT = ""
            getMTparameters()
            If catPretranslateOnOpen Then
                mtIsActive = 1
                sMsg = makeAliFileName(fileName(fileChannel, 0))
                fileExists(sMsg, 1)
            End If
            idx += 1
        Loop
        'Next with the file to open and determine the XLIFF file name:
        zidPlaceholder = fileName(fileChannel, 0)
        iPtr = zidPlaceholder.LastIndexOf(folderSeparator) + 1
        If iPtr > 0 Then zidPlaceholder = applicationDir & wMid(zidPlaceholder, (iPtr + 1))
        theXliffFile = zidPlaceholder & ".ptxlf"
        If fileExists(theXliffFile, False) Then
            yesButton = "Import as new"
            noButton = "Resume translation"
            If WfMessageBox("A .ptxlf (XLIFF) file already exists for a document with this name.~~You can start all over again (" & w34 & yesButton & w34 & "), or continue translation~where you left it (" & w34 & noButton & w34 & ")", 4, "Opening a document for translation") = 7 Then
                yesButton = ""
                noButton = ""
                fileName(fileChannel, 0) = theXliffFile
                Exit Sub
            End If
            yesButton = ""
            noButton = ""
        Else
            WfMessageBox("Do not edit/delete/rename/move the original document:~~  " & shortPathFile(fileName(fileChannel, 0), 60) & "~~during the translation process! The imported XLIFF file is:~~  " & theXliffFile, 0, "Importing a document for translation")
        End If
        'We create the XLIFF file and close it for now:
        fileExists(theXliffFile, 1)
        waitMilliSeconds(10, False)
        iPtr = fileChannel
        fileChannel = 9
        fileName(fileChannel, 0) = theXliffFile
        flObject(fileChannel).bUnicode = 3
        flObject(fileChannel).bBomSize = 3
        flObject(9).bSourceLang = flObject(iPtr).bSourceLang
        flObject(9).bTargetLang = flObject(iPtr).bTargetLang
        openBinaryFile(1)
        waitMilliSeconds(10, False)
        closeBinaryFile()
        fileChannel = iPtr
        'We open the original document file for reading, if possible:

        docId = 1
        docParId = 1
        docCSS = ""
        sFolder = wReplace(theXliffFile, ".ptxlf", ".tmp", 0, 0, 1)
        'Converting from DOCX to XLIFF:
        'Loop through the most important file types: first the theme (curr fonts), next the styles, last the document.
        'We only need font styles for now. We will need to look at the character- and paragraph- styles later.
        Try
            Using zip1 As ZipArchive = ZipFile.Open(fileName(fileChannel, 0), ZipArchiveMode.Read)
            End Using
        Catch ex As Exception
            WfMessageBox(fileName(fileChannel, 0) & "~~is perhaps locked by another application, like Ms-Word.~~Close the document to free it before opening it with +Tools.", 0, "+Tools")
            fileName(fileChannel, 0) = ""
            autoMode = 0
            isMathEquation = 0
            Exit Sub
        End Try
        Using zip As ZipArchive = ZipFile.Open(fileName(fileChannel, 0), ZipArchiveMode.Read)
            '------------------------------------------------------------------------THEME------------------------------------------------------------
            '-----------------------------------------------------------------------------------------------------------------------------------------
            'The font styles defined here will be forced onto the document as default text.
            'However, they also may influence the font of numbers inside a sentence.
            getZippedArchiveText(fileContent, "word/theme/theme1.xml", sFolder, zip)
            If fileContent.Length > 0 Then getOpenXmlStyles(fileContent)
            '------------------------------------------------------------------------STYLES-----------------------------------------------------------
            '-----------------------------------------------------------------------------------------------------------------------------------------
            getZippedArchiveText(fileContent, "word/styles.xml", sFolder, zip)
            If fileContent.Length > 0 Then
                catDocumentStyles = fileContent
                getOpenXmlStyles(fileContent)
            End If
            '------------------------------------------------------------------------DOCUMENT---------------------------------------------------------
            '-----------------------------------------------------------------------------------------------------------------------------------------
            'The actual translatable text usually resides in the xml zip-file: word/document.xml
            Try
                For idx = 0 To 9
                    fileContent = ""
                    getZippedArchiveText(fileContent, "word/" & xmlChunks(idx, 1) & ".xml", sFolder, zip)
                    iPtr = fileContent.IndexOf("<?xml")
                    If iPtr > -1 Then
                        iPtr = fileContent.IndexOf(">", iPtr)
                        If iPtr > -1 And iPtr < fileContent.Length - 1 Then fileContent = fileContent.Substring(iPtr + 1)
                    End If
                    If idx = 0 Then getOpenXmlStyles(fileContent)
                    If fileContent.Length > 0 Then
                        wholeXliff &= fileContent
                        XML_to_XLIFF(fileContent, idx, fileName(fileChannel, 0))
                    End If
                    If fileContent.Length > 0 Then
                        If idx = 0 Then
                            If docCSS.IndexOf("font-family") = -1 Then docCSS = "font-family: 'Arial','Helvetica','Geneva','Tahoma','sans-serif'; "
                            If docCSS.IndexOf("font-size") = -1 Then docCSS &= " font-size: 19; "
                            zidPlaceholder = "<!--WFN00000000A-00000000B-00000000C-00000000D-NFW-->"
                            fileContent = fileContent & "<!--WFC" & docCSS & "CFW-->" & w1310
                        Else
                            zidPlaceholder = ""
                        End If
                        fileContent = "<!--WFD" & xmlChunks(idx, 1) & "DFW-->" & zidPlaceholder & w1310 & fileContent & w1310
                        fileContent = fileContent & "<!--WFEEFW-->" & w1310
                        File.AppendAllText(theXliffFile, fileContent)
                    End If
                Next idx
            Catch e1 As Exception

                WfMessageBox("There was an error reading the DOCX file!~~Maybe it's locked by another application.", 0, "+Tools")
                fileName(fileChannel, 0) = ""
                autoMode = 0
                isMathEquation = 0
                Exit Sub
            End Try
        End Using
        collectAllStyles(wholeXliff)
        fileContent = "<!--WFS" & catDocumentStyles & "SFW-->" & w1310
        File.AppendAllText(theXliffFile, fileContent)
        If docId < 1 Then docId = 1
        catTranslatedChars = 0
        catEmptyTargets = docId - 1
        fnPtr(fileChannel, 7) = docId - 1
        StripMultipleSpaces(originalDocToMT)
        mtProperties(20).mtDef = ""
        mtProperties(20).mtUrl = ""
        iPtr = 0
        If catPretranslateOnOpen And originalDocToMT.Length > 2 Then
            sourceChunkToMT = originalDocToMT
            If nextUsableMT(iPtr) Then
                mtProperties(20) = mtProperties(iPtr)
                mtChannel = 20
                getMTparameters()
                MTtimer(20) = DateTimeOffset.Now.ToUnixTimeSeconds
                mtProperties(20).intTimeOut = CInt(wVal(mtProperties(20).mtTimeOut, False)) * 5
                preTranslationRunning = 1
            End If
        End If
        If preTranslationRunning = 0 Then
            sourceChunkToMT = ""
            originalDocToMT = ""
        End If
        autoMode = 0
        isMathEquation = 0
        fileName(fileChannel, 0) = theXliffFile
        If busFormShown Then busFormClose()
        If progressBarShown Then
            closeForm(progressBar)
            progressBarShown = False
        End If
        Solnorix.ToolStripStatusLabel1.Text = "Converting from DOCX OpenXML to XLIFF (100%)"
        fileExists(sFolder, 1)
    End Sub

    Sub getZippedArchiveText(ByRef fileContent As String, ByVal theArchive As String, ByVal tmpFile As String, ByVal archive As ZipArchive)
        Try
            Dim entry As ZipArchiveEntry = archive.GetEntry(theArchive)
            If entry IsNot Nothing Then
                fileExists(tmpFile, 1)
                waitMilliSeconds(1, 1)
                entry.ExtractToFile(tmpFile)
                waitMilliSeconds(1, 1)
                fileContent = File.ReadAllText(tmpFile)
            Else
                fileContent = ""
            End If
        Catch ex As Exception
            fileContent = ""
            debugSub(ex)
        End Try
    End Sub

    Sub getOpenXmlStyles(ByVal fileContent As String)
        Dim ztr As String = "", zTag As String, k As Integer = 0
        'Always pick first the theme font. If no specific font is found later take this one:
        'BEWARE: /word/document.xml file also defines default fonts. Since we are reading without specific arguments,
        'the theme font is the one to be defined first. If no font is defined later, take this one!
        zTag = grabPairedTag(fileContent, "<a:minorFont", k, 1, False)
        If zTag.Length > 0 Then
            zTag = grabTagIfHasAttribute(zTag, "<a:latin", " typeface=" & w34, True, 1)
            zTag = fontFamilyCSS(zTag)
            If zTag.Length > 0 Then docCSS = "font-family: " & zTag & "; "
        End If
        If docCSS.IndexOf("font-size") = -1 Then
            'We only care for the document default font size:
            'BEWARE: document.xml does not contain the default font size, whatever it tells you in Style->Default Font.
            k = 0
            zTag = grabPairedTag(fileContent, "<w:docDefaults", k, 1, False)
            If zTag.Length < 2 Then zTag = grabInnerPairedTagWithAttribute(fileContent, "<w:style", " w:styleId=" & w34 & "NormalWeb" & w34)
            If zTag.Length < 2 Then zTag = grabInnerPairedTagWithAttribute(fileContent, "<w:style", "w:styleId=" & w34 & "DocumentMap" & w34)
        End If
        'BEWARE: Documents may be using several different font types, with specific complex numbers depending on style or language.
        If docCSS.IndexOf("font-family") = -1 Then
            ztr = " <w:rFonts"
            k = 0
            zTag = grabTag(zTag, ztr, k, 0, 0)
            zTag = fontFamilyCSS(zTag)
            If zTag.IndexOf("w:hAnsi") > -1 Then docCSS = "font-family: " & zTag & "; "
        End If
        'In theme: <a:minorFont><a:latin typeface="Arial"/><a:ea typeface="MS Mincho"/><a:cs typeface="Times New Roman"/></a:minorFont>
        'In styles:      <w:rFonts w:asciiTheme="minorHAnsi" w:eastAsiaTheme="minorEastAsia" w:hAnsiTheme="minorHAnsi" w:cstheme="minorBidi"/>
        'Styles document font sizes: <w:sz w:val="24"/><w:szCs w:val="24"/> - Both sizes are double (font-size * 2).
    End Sub

    Function fontFamilyCSS(ByVal theFont As String) As String
        Dim cnstFamilyOpenType As String, newFont As String
        'When using CSS font-family style definition, we add a fallback font at the end to make sure we see something.
        If theFont.Length < 2 Then
            fontFamilyCSS = ""
            Exit Function
        End If
        If InStr(theFont, " ") > 2 Then
            cnstFamilyOpenType = "~" & wMid(theFont, 1, 1).ToUpper & wMid(theFont, 2, InStr(theFont, " ") - 2).ToLower & "~"
        Else
            cnstFamilyOpenType = "~" & wMid(theFont, 1, 1).ToUpper & wMid(theFont, 2).ToLower & "~"
        End If
        newFont = "'" & theFont & "'"
        ' Add serif font as last resource:
        If newFont.IndexOf(" sans", 0, StringComparison.OrdinalIgnoreCase) + 1 = 0 AndAlso "~Times~Garamond~Goudy~Serif~Palatino~Bodoni~Cambria~Aldhabi~Californian~Waldbaum~Amasis~Footlight~Playfair~Bembo~Rockwell~Chonburi~Roboto~Tienne~Constantia~Cormorant~Libre~Tinos~Prata~Merriweather~Baskerville~Lora~Pt~Didot~Noto~Young~Averia~Charis~DM~IBM~Inria~Hedwig~Crimson~Source~Aleo~Ramaraja~".IndexOf(cnstFamilyOpenType) > -1 Then
            newFont = newFont & ",'Times New Roman','Garamond','Serif'"
        End If
        ' Add monospace or sans-serif font as last resource:
        If newFont.IndexOf(",") = -1 Then
            If newFont.IndexOf("Mono", 0, StringComparison.OrdinalIgnoreCase) > -1 Or newFont.IndexOf("Fixed", 0, StringComparison.OrdinalIgnoreCase) > -1 Or "~Consolas~Cousine~Monaco~Hack~Anonymous~Courier~".IndexOf(cnstFamilyOpenType) > -1 Then
                newFont = newFont & ",'Courier New','Monaco','Consolas'"
            Else
                newFont = newFont & ",'Segoe UI','Tahoma','Arial','Futura','Helvetica','Geneva','sans-serif'"
            End If
        End If
        fontFamilyCSS = newFont
    End Function

    Sub busFormClose()
        If busForm.IsHandleCreated Then
            Try
                busForm.Hide()
                busForm.Close()
                busForm.Dispose()
            Catch ex As Exception
            End Try
        End If
        busFormShown = False
        modelessFormRunning = 0
    End Sub

    Sub updateXlfCounters(ByRef theBlock As String)
        Dim iPtr As Integer = theBlock.IndexOf("<!--WFN") + 1
        If Not (iPtr = 0 Or catSourceChars = 0) Then
            Dim sCounters As String = wMid(theBlock, iPtr, 100)
            If sCounters.IndexOf(CStr(catTranslatedChars).PadLeft(8, "0"c) & "A") = -1 Then
                writeToString(theBlock, iPtr + 7, 8, CStr(catTranslatedChars).PadLeft(8, "0"c))
                catBlockIsDirty = 1
            End If
            If sCounters.IndexOf(CStr(catSourceChars).PadLeft(8, "0"c) & "B") = -1 Then
                writeToString(theBlock, iPtr + 17, 8, CStr(catSourceChars).PadLeft(8, "0"c))
                catBlockIsDirty = 1
            End If
            If sCounters.IndexOf(CStr(catEmptyTargets).PadLeft(8, "0"c) & "C") = -1 Then
                writeToString(theBlock, iPtr + 27, 8, CStr(catEmptyTargets).PadLeft(8, "0"c))
                catBlockIsDirty = 1
            End If
            If sCounters.IndexOf(CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c) & "D") = -1 Then
                writeToString(theBlock, iPtr + 37, 8, CStr(fnPtr(fileChannel, 7)).PadLeft(8, "0"c))
                catBlockIsDirty = 1
            End If
        End If
    End Sub

    Sub httpClientDispose(ByVal thisChannel As Integer)
        flObject(thisChannel).bPreviousHeader = ""
        MTtimer(thisChannel) = 0
        flObject(thisChannel).bDataReturn = Nothing
        MTstatus(thisChannel) = 92
        If Not flObject(thisChannel).bHttpClient Is Nothing Then
            Try
                flObject(thisChannel).bHttpClient.CancelPendingRequests()
                If Not flObject(thisChannel).bHttpClient Is Nothing Then flObject(thisChannel).bHttpClient.Dispose()
            Catch ex As Exception
                debugReport("Error disposing HTTP client", "")
            End Try
            flObject(thisChannel).bHttpClient = Nothing
        End If
    End Sub

    Function fileExists(ByVal pathFile As String, ByVal killFile As Boolean) As Boolean
        Dim ctr As Integer, jctr As Integer, wso As Boolean = 0
        If pathFile Is Nothing Then pathFile = ""
        If pathFile.IndexOf("://") > -1 And pathFile.IndexOf("@") > -1 Then Return 1
        If pathFile.IndexOf("\\\") > -1 Then Return 0
        If pathFile.Length < 2 Then Return 0
        'There are some forbidden characters in drive or file names:
        For ctr = 1 To 7
            If pathFile.IndexOf(wMid("<" & ">" & "[" & "]" & ";" & "," & w34, ctr, 1), StringComparison.OrdinalIgnoreCase) > -1 Then Return 0
        Next ctr
        Try
            wso = File.Exists(pathFile)
        Catch ex As Exception
            debugSub(ex)
        End Try
RetryDelete:
        ctr = 0
        jctr = 5
        If wso = True Then
            If killFile = True Then
                Try
                    File.Delete(pathFile)
                Catch exIO1 As Exception
                    debugReport("FileExists() could not delete", pathFile)
                    ctr = -2
                End Try
            End If
            If ctr = -2 Then
                jctr = WfMessageBox(pathFile & "~~could not be deleted. Please check if it's locked by another application.~~Try again?", 4, "+Tools")
                If jctr = 6 Then GoTo RetryDelete
                If jctr = 7 Then Return 0
            End If
            Return 1
        End If
        Return 0
    End Function

    Sub readFileIntoString(ByVal theFileName As String, ByRef theString As String, Optional ByVal theURI As String = "")
        Dim sFolder As String = "", iPtr As Integer, ctr As Integer
        Dim k As Integer = 0
Retry:
        If k > 1 Then Exit Sub
        If theString = Nothing Then theString = ""
        If fileExists(theFileName, False) = 0 Then
            debugReport("FILE NOT FOUND!", theFileName)
            theString = ""
            If theURI.Length <= 0 Then Exit Sub
        Else
            Try
                Using reader As New StreamReader(theFileName, System.Text.Encoding.Default)
                    theString = reader.ReadToEnd()
                    reader.Close()
                    reader.Dispose()
                End Using
            Catch ex As Exception
                debugReport("readFileIntoString could not read", theFileName)
                theString = ""
            End Try
            If theString.Length >= 3 Then
                iPtr = theString.IndexOf(w10, 3) + 1
            Else
                iPtr = 0
            End If
            For ctr = 0 To 3
                If iPtr = 0 OrElse wMid(theString, iPtr - 1, 1) = w13 Then Exit For
                theString = wReplace(theString, w10, w1310, 0, 0, 0)
                theString = wReplace(theString, w13 & w13, w13, 0, 0, 0)
                Exit Sub
            Next ctr
            Exit Sub
        End If
        Try
            sFolder = theFileName
            iPtr = theFileName.LastIndexOf(folderSeparator) + 1
            If iPtr > 0 Then sFolder = wMid(sFolder, iPtr + 1)
            downloadFile(theURI & sFolder, theFileName)
            k += 1
        Catch e As Exception
            WfMessageBox(theURI & sFolder & w1310 & "~~could not be downloaded.~~This download only happens once, and is part of the installation. Once that is done, +Tools operates online.", 0, "+Tools")
            Exit Sub
        End Try
        GoTo Retry

    End Sub

    Sub htmlFuzzyMark(ByRef srcSeg As String, ByVal trgSeg As String)
        Dim iPtr As Integer, ctra As Integer, srcPtr As Integer, trgPtr As Integer, ctrc As Integer
        Dim trgMinPos As Integer, origPosition As Integer
        Dim orgTerm As String, trgTerm As String, srcOrig As String
        Dim trgLen As Integer
        Dim transTerm As String = ""

        If trgSeg.IndexOf(w06) > -1 Then
            trgSeg = trgSeg.Replace(w06, "")
            trgSeg = trgSeg.Replace(w07, "")
        End If
        Dim wordArray As String() = srcSeg.Split(" ")
        'Find every word in the source as an isolated string:
        trgPtr = trgSeg.IndexOf(" ") + 1
        If trgPtr = 0 Then trgPtr = 1
        srcPtr = srcSeg.IndexOf(" ") + 1
        If srcPtr = 0 Then srcPtr = 1
        trgMinPos = trgPtr
        origPosition = srcPtr
        For ctrc = 1 To wordArray.Length - 1
            trgLen = wordArray(ctrc).Length
            If trgLen < 1 Then Exit For
            iPtr = trgSeg.IndexOf(" " & wordArray(ctrc) & " ", trgPtr - 1) + 1
            trgTerm = ""
            transTerm = ""
            If iPtr = 0 Then
                If listOfNonLetters.IndexOf(wMid(wordArray(ctrc), trgLen, 1)) > -1 Then
                    iPtr = trgSeg.IndexOf(" " & wMid(wordArray(ctrc), 1, trgLen - 1) & " ", trgPtr - 1) + 1
                    If iPtr > 0 Then
                        transTerm = wMid(wordArray(ctrc), 1, trgLen - 1)
                        trgTerm = wRight(wordArray(ctrc), 1)
                    End If
                End If
                iPtr = srcSeg.IndexOf(" " & wordArray(ctrc) & " ", srcPtr - 1) + 1
                If iPtr = 0 Then iPtr = srcPtr + 8
                iPtr = iPtr + ((wordArray(ctrc).Length + 16) + (iPtr - srcPtr))
                ctra = 0
                srcOrig = wMid(srcSeg, srcPtr, iPtr - srcPtr)
                If transTerm.Length < 1 Then
                    ctra = trgSeg.IndexOf(" " & wordArray(ctrc)) + 1
                    If ctra > 0 Then
                        ctra = ctra + wordArray(ctrc).Length
                        If listOfNonLetters.IndexOf(wMid(trgSeg, ctra + 1, 1)) > -1 And wMid(trgSeg, ctra + 2, 1) = " " Then ctra = -16
                    End If
                    orgTerm = wReplace(srcOrig, " " & wordArray(ctrc) & " ", " " & w06 & wordArray(ctrc) & w07 & " ", 1, 1, 0)
                Else
                    orgTerm = wReplace(srcOrig, " " & wordArray(ctrc) & " ", " " & transTerm & w06 & trgTerm & w07 & " ", 1, 1, 0)
                End If
                If ctra <> -16 Then
                    srcSeg = wReplace(srcSeg, srcOrig, orgTerm, 0, 0, 0)
                    srcPtr = srcPtr + 2
                    origPosition = origPosition + 2
                    If transTerm.Length < 1 Then
                        If ctrc > 2 Then trgPtr = trgPtr - (wordArray(ctrc - 2).Length + 1)
                        trgMinPos = trgMinPos - (wordArray(ctrc).Length + 1)
                    Else
                        If ctrc > 2 Then trgPtr = trgPtr - 1
                        trgMinPos = trgMinPos - 1
                    End If
                End If
            End If
            If ctrc > 2 Then
                trgPtr = trgPtr + (wordArray(ctrc - 2).Length + 1)
                srcPtr = srcPtr + (wordArray(ctrc - 2).Length + 1)
            End If
            trgMinPos = trgMinPos + (wordArray(ctrc).Length + 1)
            origPosition = origPosition + (wordArray(ctrc).Length + 1)
        Next
    End Sub

    Sub writeStringIntoFile(ByVal theFileName As String, ByRef theString As String)
        Dim ctr As Integer
        ctr = fileChannel
        pushFileVariables(6, False)
        fileChannel = 10
        fnPtr(fileChannel, 3) = 0
        closeBinaryFile()
        fileExists(theFileName, 1)
        fileName(fileChannel, 0) = theFileName
        flObject(fileChannel).bUnicode = 2
        flObject(fileChannel).bStatus = 0
        openBinaryFile(1)
        flObject(fileChannel).bUnicode = 2
        writeBinaryText(0, theString, False)
        closeBinaryFile()
        fileName(fileChannel, 0) = ""
        fileChannel = ctr
        popFileVariables(6, False)
    End Sub

    Function getFileNumberToDisk() As Integer
        If fileChannel > 22 Then fileChannel = 0
        If fnPtr(fileChannel, 3) = 5 Then
            Return 21
        Else
            Return fileChannel
        End If
    End Function

End Module
