Imports System.IO
Imports System.Text

''' <summary>
''' Helpers around the file of the current channel: its refreshed length, the kind of a TM file
''' picked by name, and the HTML form of a colour.
''' </summary>
Partial Public Module AppState

#Region "File length and file type"

    ''' <summary>
    ''' Reads the length of the file open on fileChannel again into flObject(fileChannel).bFileLenChars
    ''' (after the file was written to): the stream length, halved for UTF-16 as openBinaryFile
    ''' counts it. A web file ("://") keeps the length its server reported; a closed stream keeps the
    ''' previous length.
    ''' </summary>
    Public Sub RefreshLenOfFile()
        If fileName(fileChannel, 0).IndexOf("://") > -1 Then Exit Sub
        If flObject(fileChannel).bStream Is Nothing Then Exit Sub
        Try
            flObject(fileChannel).bFileLenChars = flObject(fileChannel).bStream.Length
        Catch ex As Exception
            Exit Sub
        End Try
        If flObject(fileChannel).bUnicode Mod 2 = 0 Then
            flObject(fileChannel).bFileLenChars = CLng(flObject(fileChannel).bFileLenChars / 2)
        End If
    End Sub

    ''' <summary>The file position after the last character of the current file. File positions
    ''' leave out the BOM (counted in characters in a UTF-16 file).</summary>
    Public Function endOfFilePtr() As Long
        Return flObject(fileChannel).bFileLenChars - If(flObject(fileChannel).bUnicode Mod 2 = 0, flObject(fileChannel).bBomSize \ 2, flObject(fileChannel).bBomSize)
    End Function

    ''' <summary>
    ''' What the file theFile holds, from its first characters: 2 a translation memory (a TXT TM whose
    ''' header line starts with "%", as makeTXTheader writes it, or a TMX file), 1 a glossary (a TXT
    ''' glossary whose header starts with "!", or a TBX file), 0 anything else or a file that cannot
    ''' be read.
    ''' </summary>
    Public Function thisFileType(ByVal theFile As String) As Integer
        Dim head As String
        Try
            If Not File.Exists(theFile) Then Return 0
            Dim buf(4095) As Byte
            Dim n As Integer
            Using fs As New FileStream(theFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                n = fs.Read(buf, 0, buf.Length)
            End Using
            If n < 2 Then Return 0
            ' The byte order mark gives the encoding; without one, UTF-8 reads the ASCII header.
            If buf(0) = &HFF And buf(1) = &HFE Then
                head = Encoding.Unicode.GetString(buf, 2, n - 2)
            ElseIf buf(0) = &HFE And buf(1) = &HFF Then
                head = Encoding.BigEndianUnicode.GetString(buf, 2, n - 2)
            ElseIf n > 2 AndAlso buf(0) = &HEF And buf(1) = &HBB And buf(2) = &HBF Then
                head = Encoding.UTF8.GetString(buf, 3, n - 3)
            Else
                head = Encoding.UTF8.GetString(buf, 0, n)
            End If
        Catch ex As Exception
            Return 0
        End Try

        ' XML files: TMX is a memory, TBX (martif or tbx root) a glossary.
        If head.IndexOf("<tmx", StringComparison.OrdinalIgnoreCase) > -1 Then Return 2
        If head.IndexOf("<martif", StringComparison.OrdinalIgnoreCase) > -1 Or
           head.IndexOf("<tbx", StringComparison.OrdinalIgnoreCase) > -1 Then Return 1

        ' TXT files: the header line opens with "%" for a TM and "!" for a glossary.
        head = head.TrimStart(" "c, ChrW(9), ChrW(13), ChrW(10), ChrW(&HFEFF))
        If head.StartsWith("%") Then Return 2
        If head.StartsWith("!") Then Return 1
        Return 0
    End Function

#End Region

#Region "Colours"

    ''' <summary>The colour as HTML/CSS text "#RRGGBB" (upper-case hex, alpha ignored), the form of
    ''' termLightHighlight1 and of what ColorTranslator.FromHtml reads back.</summary>
    Public Function htmlColor(ByVal theColor As Color) As String
        Return "#" & theColor.R.ToString("X2") & theColor.G.ToString("X2") & theColor.B.ToString("X2")
    End Function

#End Region

End Module
