Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>Issue 14: the aligner ends with its TM in a tab, "AI deep search" sends the keywords to
''' the AI engine and writes the chosen term to the glossary, and the MT setup dialog tests an
''' engine again and again. The engines are the stand-in of stubs/EngineStandIn, started on a free
''' loopback port with a glossary file and stopped at the end.</summary>
<Collection("Program")>
Public Class AlignAiMtTests
    Private ReadOnly fx As ProgramFixture

    Public Sub New(fx As ProgramFixture)
        Me.fx = fx
        fx.Messages.Clear()
    End Sub

    ''' <summary>Runs onTick on the form's thread every 50 ms while action runs (for the dialogs that
    ''' open inside a dialog the guard is answering).</summary>
    Private Shared Sub whileRunning(ByVal onTick As Action, ByVal action As Action)
        Dim helper As New Timer With {.Interval = 50}
        AddHandler helper.Tick, Sub() onTick()
        helper.Start()
        Try
            action()
        Finally
            helper.Stop()
            helper.Dispose()
        End Try
    End Sub

    ''' <summary>The glossary the stand-in translates from, written as the program writes files.</summary>
    Private Function writeGlossary(ByVal ParamArray pairs() As String) As String
        Dim thePath As String = Path.Combine(fx.AppDir, "standin-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt")
        writeStringIntoFile(thePath, String.Join(vbCrLf, pairs.Select(Function(p) p.Replace("=", vbTab) & vbTab)) & vbCrLf)
        Return thePath
    End Function

    Private Shared Function freePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Starts the stand-in engine on a free loopback port and waits until it answers.</summary>
    Private Shared Function startStandIn(ByVal theFile As String, ByRef port As Integer) As Process
        port = freePort()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EngineStandIn.exe")
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & theFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.BeginOutputReadLine()
        Dim clock As Stopwatch = Stopwatch.StartNew
        Do
            Try
                Using c As New TcpClient()
                    c.Connect(IPAddress.Loopback, port)
                End Using
                Return p
            Catch ex As SocketException
                If clock.ElapsedMilliseconds > 20000 Then Throw
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Function

    ''' <summary>Stops the stand-in, and puts back the engine setups and the languages of the tab.</summary>
    Private Shared Sub stopStandIn(ByVal p As Process, ByVal savedDefs() As String, ByVal savedLangs() As String)
        If Not p.HasExited Then p.Kill()
        p.WaitForExit(5000)
        p.Dispose()
        For i As Integer = 0 To savedDefs.Length - 1
            mtProperties(i).mtDef = savedDefs(i)
            mtProperties(i).mtUrl = ""
        Next
        flObject(fileChannel).bSourceLang = savedLangs(0)
        flObject(fileChannel).bTargetLang = savedLangs(1)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 1. Align

    Private Shared Function parallel(ByVal first As String, ByVal n As Integer) As String
        Return String.Join(vbCrLf, Enumerable.Range(1, n).Select(Function(i) String.Format(first, i)))
    End Function

    ''' <summary>Closes the aligned TM a test opened (and deletes it), stops the main timer and
    ''' gives back the channel.</summary>
    Private Sub closeAlignedTm(ByVal tmPath As String, ByVal savedChannel As Integer)
        fx.Run(Sub()
                   MachineTranslation.closeBinaryFile()
                   DirectCast(GetType(Solnorix).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Timer).Stop()
               End Sub)
        If tmPath.Length > 0 Then File.Delete(tmPath)
        fileName(fileChannel, 0) = ""
        fileChannel = savedChannel
    End Sub

    ''' <summary>Align with the progress bar opened from inside the modal aligner, while the aligner
    ''' stays the active form (as the window manager may leave it): the bar still goes when its job
    ''' is done, the dialog closes and the TM opens in its tab. The name's language part comes from
    ''' the codes typed, not from the pasted texts.</summary>
    <Fact>
    Public Sub AlignEndsWithItsTmInATabWhileTheAlignerIsActive()
        Dim savedChannel As Integer = fileChannel
        Dim tmName As String = ""
        Dim barStuck As Boolean
        Try
            fx.Answer = Function(f)
                            If Not TypeOf f Is filterTest Then Return False
                            DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = "en"
                            DialogsTests.findControl(Of TextBox)(f, "TextBox2").Text = "fr"
                            Dim source As TextBox = DialogsTests.findControl(Of TextBox)(f, "TextBox3")
                            source.Text = parallel("Line {0} says the cat sleeps on the warm windowsill for the whole afternoon.", 14)
                            DialogsTests.findControl(Of TextBox)(f, "TextBox4").Text = parallel("La ligne {0} dit que le chat dort sur le rebord chaud tout l'après-midi.", 14)
                            DialogsTests.findControl(Of CheckBox)(f, "CheckBox2").Checked = True
                            ' A paste ends with a key released in the text box.
                            source.GetType().GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(source, {New KeyEventArgs(Keys.V Or Keys.Control)})
                            tmName = DialogsTests.findControl(Of TextBox)(f, "TextBox6").Text
                            Dim barSeen As Stopwatch = Nothing
                            whileRunning(Sub()
                                             Dim bar As Form = Application.OpenForms.OfType(Of progressBar).FirstOrDefault(Function(b) b.Visible)
                                             If bar Is Nothing Then Exit Sub
                                             If barSeen Is Nothing Then barSeen = Stopwatch.StartNew
                                             f.Activate()
                                             If barSeen.ElapsedMilliseconds > 8000 Then
                                                 barStuck = True
                                                 bar.Dispose()
                                             End If
                                         End Sub,
                                         Sub() DialogsTests.findControl(Of Button)(f, "Button1").PerformClick())
                            Return True
                        End Function
            fx.Run(Sub()
                       timerFunctionNumber = -17
                       fx.Main.processTimerFunctionNumber()
                   End Sub)
            Assert.False(barStuck, "the progress bar stayed open after its job")
            Assert.StartsWith("ALIGNED_en_fr_", tmName)
            Assert.Equal(Path.Combine(fx.AppDir, tmName), fileName(fileChannel, 0))
            Assert.Equal(14, fx.Run(Function() fx.Grid.RowCount))
            Assert.Equal({"filterTest: +Tools Aligner"}, fx.Messages.Select(Function(m) m.Substring(0, Math.Min(m.Length, 26))))
        Finally
            closeAlignedTm(If(tmName.Length > 0, Path.Combine(fx.AppDir, tmName), ""), savedChannel)
        End Try
    End Sub

    ''' <summary>Align keeps the user's initials (Settings > General), and the aligned TM carries them
    ''' in its header and its entries.</summary>
    <Fact>
    Public Sub AlignKeepsTheInitialsAndWritesThemIntoTheTm()
        Dim savedChannel As Integer = fileChannel
        Dim savedInitials As String = fileUserInitials
        Dim tmPath As String = ""
        Try
            fileUserInitials = "VC"
            fx.Answer = Function(f)
                            If Not TypeOf f Is filterTest Then Return False
                            DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = "en"
                            DialogsTests.findControl(Of TextBox)(f, "TextBox2").Text = "fr"
                            DialogsTests.findControl(Of TextBox)(f, "TextBox3").Text = parallel("Line {0} says the cat sleeps on the warm windowsill for the whole afternoon.", 14)
                            DialogsTests.findControl(Of TextBox)(f, "TextBox4").Text = parallel("La ligne {0} dit que le chat dort sur le rebord chaud tout l'après-midi.", 14)
                            tmPath = Path.Combine(fx.AppDir, DialogsTests.findControl(Of TextBox)(f, "TextBox6").Text)
                            DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                            Return True
                        End Function
            fx.Run(Sub()
                       timerFunctionNumber = -17
                       fx.Main.processTimerFunctionNumber()
                   End Sub)
            Assert.Equal("VC", fileUserInitials)
            Dim lines As String() = File.ReadAllLines(tmPath)
            Assert.Equal({"%VC", "VC"}, {lines(0).Split(ChrW(9))(1), lines(1).Split(ChrW(9))(1)})
        Finally
            closeAlignedTm(tmPath, savedChannel)
            fileUserInitials = savedInitials
        End Try
    End Sub

    ''' <summary>With no file open, "click here to align" on the welcome text opens the aligner;
    ''' after Cancel the welcome text is back, so the aligner can be reached again.</summary>
    <Fact>
    Public Sub CancelledAlignerGivesBackTheWelcomeText()
        Dim welcome As Label = fx.Run(Function() DirectCast(GetType(Solnorix).GetProperty("ToolStripStatusLabel1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Label))
        Dim savedName As String = fileName(fileChannel, 0)
        Try
            fx.Run(Sub()
                       fileName(fileChannel, 0) = ""
                       fx.Main.showFirstHelp(True)
                       welcome.GetType().GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(welcome, {New MouseEventArgs(MouseButtons.Left, 1, 20, welcome.Height - 2, 0)})
                   End Sub)
            ' The main form's timer opens the aligner; the guard cancels it.
            Dim clock As Stopwatch = Stopwatch.StartNew
            Do Until fx.Messages.Count > 0 And fx.Run(Function() welcome.Visible) Or clock.ElapsedMilliseconds > 10000
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal({"filterTest: +Tools Aligner"}, fx.Messages)
            Assert.True(fx.Run(Function() welcome.Visible), "no welcome text after Cancel")
            Assert.Contains("or click here to align", fx.Run(Function() welcome.Text))
        Finally
            fx.Run(Sub()
                       fx.Main.showFirstHelp(False)
                       DirectCast(GetType(Solnorix).GetProperty("Timer1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(fx.Main), Timer).Stop()
                   End Sub)
            fileName(fileChannel, 0) = savedName
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 2. AI deep search

    ''' <summary>A1 (the OpenAI engine, channel 7) pointed at the stand-in, with a key; the full
    ''' setup, no context, the concordance dialog on "Translation memory".</summary>
    Private Shared Sub pointA1At(ByVal port As Integer)
        resetMT("openai")
        mtProperties(7).mtDef = mtProperties(7).mtDef.Replace("[active=no]", "[active=yes]").Replace("https://api.openai.com/v1/chat/completions", "http://127.0.0.1:" & port & "/openai/v1/chat/completions").Replace("[key=]", "[key=any-key-the-user-types]")
        mtProperties(7).mtUrl = ""
        catMinimalSetup = False
        theContext = ""
        concordanceChoice = 0
    End Sub

    ''' <summary>The state an AI deep search changes, and its restoring.</summary>
    Private Shared Function aiState() As Object()
        Return {tuFields, catGlossaryFile(0), CatGloContent(0), CatGloIndex(0), CatGloIndexCase(0), concordanceChoice, theGeneralPrompt, theContext, findConc(fileChannel), catMinimalSetup, gloAddToCritical, typeOfFilter(fileChannel), findConcExact(fileChannel), concordanceIndex(fileChannel), thisPrompt}
    End Function

    Private Shared Sub restoreAiState(ByVal saved As Object())
        tuFields = saved(0) : catGlossaryFile(0) = saved(1) : CatGloContent(0) = saved(2) : CatGloIndex(0) = saved(3) : CatGloIndexCase(0) = saved(4)
        concordanceChoice = saved(5) : theGeneralPrompt = saved(6) : theContext = saved(7) : findConc(fileChannel) = saved(8)
        catMinimalSetup = saved(9) : gloAddToCritical = saved(10) : typeOfFilter(fileChannel) = saved(11)
        findConcExact(fileChannel) = saved(12) : concordanceIndex(fileChannel) = saved(13) : thisPrompt = saved(14)
    End Sub

    ''' <summary>The CAT concordance dialog with "AI deep search" and the keyword, then OK in the
    ''' "AI-driven terminology" dialog with the term typed and "Add to critical glossary" ticked;
    ''' gives the reply the dialog showed (Nothing when it did not come).</summary>
    Private Function aiDeepSearch(ByVal keyword As String, ByVal term As String) As String
        Dim reply As String = Nothing
        fx.Answer = Function(f)
                        If TypeOf f Is busForm AndAlso busFormDialogName = "CATconcordance" Then
                            ' The keywords first, in the box that has the focus, then the pick.
                            DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text = keyword
                            DialogsTests.findControl(Of ComboBox)(f, "ComboBox1").SelectedIndex = 1
                            DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                            Return True
                        End If
                        If TypeOf f Is filterTest AndAlso f.Text = "AI-driven terminology" Then
                            reply = DialogsTests.findControl(Of TextBox)(f, "TextBox1").Text
                            DialogsTests.findControl(Of TextBox)(f, "TextBox3").Text = term
                            DialogsTests.findControl(Of CheckBox)(f, "CheckBox1").Checked = True
                            DialogsTests.findControl(Of Button)(f, "Button2").PerformClick()
                            Return True
                        End If
                        Return False
                    End Function
        runWithRepliesOnThePool(Sub() fx.Main.runCatConcordance())
        Return reply
    End Function

    ''' <summary>Runs program code on the form's thread, the engines' replies continuing on the
    ''' thread pool: Mono's WinForms synchronization context posts through one control made on
    ''' the first thread that had one, which in a test run may be another test's thread with no
    ''' message loop, where the program's single UI thread would have them run. The forms the
    ''' program makes meanwhile (a progress bar) do not install that context again.</summary>
    Private Sub runWithRepliesOnThePool(ByVal action As Action)
        fx.Run(Sub()
                   Dim context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                   Dim autoInstall As Boolean = WindowsFormsSynchronizationContext.AutoInstall
                   Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                   WindowsFormsSynchronizationContext.AutoInstall = False
                   Try
                       action()
                   Finally
                       WindowsFormsSynchronizationContext.AutoInstall = autoInstall
                       Threading.SynchronizationContext.SetSynchronizationContext(context)
                   End Try
               End Sub)
    End Sub

    ''' <summary>The CAT concordance dialog with "AI deep search" chosen sends its keywords to the
    ''' AI engine (A1 pointed at the stand-in); the reply shows in the "AI-driven terminology"
    ''' dialog, and its OK, with "Add to critical glossary" ticked, writes the term to the glossary
    ''' file.</summary>
    <Fact>
    Public Sub AiDeepSearchSendsTheKeywordsAndOkWritesTheTerm()
        ' The first tab, where a document is open.
        Dim savedChannel As Integer = fileChannel
        fileChannel = 0
        Dim engineFile As String = writeGlossary("dog=chien", "Text=Texte")
        Dim clientGlossary As String = writeGlossary("cat=chat")
        Dim port As Integer
        Dim standIn As Process = startStandIn(engineFile, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
        Dim saved As Object() = aiState()
        Dim reply As String = Nothing
        Try
            fx.Run(Sub()
                       pointA1At(port)
                       flObject(fileChannel).bSourceLang = "en"
                       flObject(fileChannel).bTargetLang = "fr"
                       ' The fields of a unit, as a segment of an open document leaves them.
                       tuFields = Enumerable.Repeat("", 31).ToArray
                       catGlossaryFile(0) = clientGlossary
                       readFileIntoString(clientGlossary, CatGloContent(0), "")
                   End Sub)
            reply = aiDeepSearch("dog", "chien")
            Dim what As String = String.Join(" | ", fx.Messages)
            Assert.True(reply IsNot Nothing, "no AI-driven terminology dialog: " & what)
            ' The stand-in translated the prompt, whose text is the keyword.
            Assert.True(reply.Contains("Texte: chien"), reply & " / " & what)
            Dim written As String = ""
            readFileIntoString(clientGlossary, written, "")
            Assert.True(written.Contains(vbCrLf & "dog" & vbTab & "chien" & vbTab), written & " / " & reply & " / " & what)
            Assert.Contains("cat" & vbTab & "chat", written)
        Finally
            stopStandIn(standIn, savedDefs, savedLangs)
            restoreAiState(saved)
            fileChannel = savedChannel
            File.Delete(engineFile)
            File.Delete(clientGlossary)
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 3 and 4. MT setup Test against the stand-in

    ''' <summary>Opens the MT setup of channel (as Customize... does), points it at url with a key,
    ''' clicks Test, then Test again, then Test with wrongUrl; gives what the result window showed
    ''' each time, and whether the dialog was enabled and on screen.</summary>
    Private Function testInSetup(ByVal channel As Integer, ByVal url As String, ByVal wrongUrl As String) As List(Of String)
        Dim shown As New List(Of String)
        fx.Answer = Function(f)
                        If Not TypeOf f Is filterTest Then Return False
                        shown.Add("left " & If(f.Left >= 0, "on screen", f.Left.ToString))
                        Dim context As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                        DialogsTests.findControl(Of TextBox)(f, "TextBox3").Text = url
                        DialogsTests.findControl(Of TextBox)(f, "TextBox7").Text = "any-key-the-user-types"
                        For Each theUrl As String In {url, url, wrongUrl}
                            DialogsTests.findControl(Of TextBox)(f, "TextBox3").Text = theUrl
                            ' As in the AI test: the reply's continuation runs on the thread pool.
                            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
                            ' A result window that holds the dialog up (modal) is closed and noted.
                            Dim modal As Boolean
                            whileRunning(Sub()
                                             For Each c As Form In Application.OpenForms.OfType(Of tmCompanion).Where(Function(w) w.Visible And w.Modal).ToList
                                                 modal = True
                                                 c.Close()
                                             Next
                                         End Sub,
                                         Sub() DialogsTests.findControl(Of Button)(f, "Button3").PerformClick())
                            Application.DoEvents()
                            shown.Add(If(modal, "modal result window", If(Application.OpenForms.OfType(Of tmCompanion).Any(Function(w) w.Visible), thisEntry, "no result window")))
                            shown.Add("enabled " & (f.Enabled And f.Visible And DialogsTests.findControl(Of Button)(f, "Button3").Enabled))
                        Next
                        Threading.SynchronizationContext.SetSynchronizationContext(context)
                        DialogsTests.findControl(Of Button)(f, "Button2").PerformClick()
                        Return True
                    End Function
        fx.Run(Sub()
                   mtChannel = channel
                   showFilterTest("setupMT")
                   For Each c As Form In Application.OpenForms.OfType(Of tmCompanion).ToList
                       MachineTranslation.closeForm(c)
                   Next
               End Sub)
        Return shown
    End Function

    ''' <summary>The MT setup's Test with the DeepL, ChatGPT and MyMemory templates pointed at the
    ''' stand-in shows the translation computed from its file, twice in a row, with the dialog
    ''' usable in between; a port where nothing listens gives "No answer from the engine."</summary>
    <Fact>
    Public Sub MtSetupTestsTheEngineAgainAndAgain()
        ' The first tab, where a document is open.
        Dim savedChannel As Integer = fileChannel
        fileChannel = 0
        Dim glossary As String = writeGlossary("This=Cette", "sentence=phrase", "tests=teste", "the=la", "machine translation=traduction automatique", "engine=moteur")
        Dim port As Integer
        Dim standIn As Process = startStandIn(glossary, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
        Dim savedSource As String = sourceAsSeenInBrowser
        Try
            fx.Run(Sub()
                       flObject(fileChannel).bSourceLang = "en"
                       flObject(fileChannel).bTargetLang = "fr"
                       sourceAsSeenInBrowser = "This sentence tests the machine translation engine."
                   End Sub)
            Dim wrongUrl As String = "http://127.0.0.1:" & freePort() & "/v2/translate"
            For Each engine In {(2, "deepl", "/v2/translate"), (7, "openai", "/v1/chat/completions"), (4, "mymemory", "/api/get?langpair={sl}|{tl}&q={ss}")}
                Dim theEngine = engine
                fx.Messages.Clear()
                fx.Run(Sub() resetMT(theEngine.Item2))
                Dim shown As List(Of String) = testInSetup(theEngine.Item1, "http://127.0.0.1:" & port & theEngine.Item3, wrongUrl)
                Dim what As String = theEngine.Item2 & ": " & String.Join(" | ", shown) & " / " & String.Join(" | ", fx.Messages)
                Assert.True(shown.Count = 7, what)
                Assert.True(shown(0) = "left on screen", what)
                For Each i As Integer In {1, 3}
                    Assert.True(shown(i).Contains("Cette phrase teste la traduction automatique moteur."), what)
                    Assert.True(shown(i + 1) = "enabled True", what)
                Next
                Assert.True(shown(5).Contains("No answer from the engine."), what)
                Assert.True(shown(6) = "enabled True", what)
            Next
        Finally
            stopStandIn(standIn, savedDefs, savedLangs)
            sourceAsSeenInBrowser = savedSource
            fileChannel = savedChannel
            File.Delete(glossary)
        End Try
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 5. Pretranslate with MT

    ''' <summary>DeepL (channel 2) active at url with a key, MT used where there is no match.</summary>
    Private Shared Sub pointDeepLAt(ByVal url As String)
        resetMT("deepl")
        mtProperties(2).mtDef = Text.RegularExpressions.Regex.Replace(mtProperties(2).mtDef, "\[key=[^\]]*\]", "[key=any-key-the-user-types][active=yes]").Replace("https://api.deepl.com/v2/translate", url)
        mtProperties(2).mtUrl = ""
        catUsesMT = True
        catMinimalSetup = False
    End Sub

    ''' <summary>☰ Pretranslate at 70 with "Use machine translation where there is no match" ticked
    ''' (the menu row, as CatModeTests.menu chooses it).</summary>
    Private Sub pretranslateWithMt(ByVal cat As CatModeTests)
        fx.Answer = Function(f) cat.pretranslationAt70(f, True)
        runWithRepliesOnThePool(Sub()
                                    theDGV2key = "Pretranslate"
                                    GetType(Solnorix).GetMethod("processDGVcellMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(fx.Main, Nothing)
                                End Sub)
    End Sub

    ''' <summary>The engine stand-in serving pairs and the document of CatModeTests: test gets them
    ''' and the stand-in's port; the MT settings, the languages and the stand-in are restored after.</summary>
    Private Sub withEngineAndDocument(ByVal pairs() As String, ByVal test As Action(Of CatModeTests, Integer))
        Dim engineFile As String = writeGlossary(pairs)
        Dim port As Integer
        Dim standIn As Process = startStandIn(engineFile, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim savedUse As Boolean = catUsesMT, savedMinimal As Boolean = catMinimalSetup
        Using cat As New CatModeTests(fx)
            Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
            Try
                test(cat, port)
            Finally
                stopStandIn(standIn, savedDefs, savedLangs)
                catUsesMT = savedUse : catMinimalSetup = savedMinimal
                File.Delete(engineFile)
            End Try
        End Using
    End Sub

    ''' <summary>☰ Pretranslate with "Use machine translation where there is no match" ticked and
    ''' DeepL pointed at the stand-in: the two segments of the document (CatModeTests) without a TM
    ''' match at 70 get the engine's translation, in the grid and in the work file.</summary>
    <Fact>
    Public Sub PretranslateWithMtFillsTheSegmentsWithoutMatch()
        withEngineAndDocument({"manual=manuel", "first=d'abord", "This sentence has no match at all.=Cette phrase n'a aucune correspondance."},
            Sub(cat, port)
                fx.Run(Sub() pointDeepLAt("http://127.0.0.1:" & port & "/v2/translate"))
                cat.openDoc()
                pretranslateWithMt(cat)
                Dim targets As String() = cat.gridTargets()
                Assert.Equal("Cette phrase n'a aucune correspondance.", targets(5))
                Assert.Contains("manuel", targets(4))
                Assert.Equal("Cette phrase n'a aucune correspondance.", cat.workFileTargets()(5))
            End Sub)
    End Sub

    ''' <summary>DeepL called before at another address (its line read then, as a call reads it),
    ''' then its setup (F4 > MT > Customize...) OK with the stand-in's URL: Pretranslate with MT
    ''' calls the new address.</summary>
    <Fact>
    Public Sub ChangedEngineUrlIsUsedByTheNextMtCall()
        withEngineAndDocument({"This sentence has no match at all.=Cette phrase n'a aucune correspondance."},
            Sub(cat, port)
                fx.Run(Sub() pointDeepLAt("http://127.0.0.1:" & freePort() & "/v2/translate"))
                cat.openDoc()
                fx.Answer = Function(f)
                                If Not TypeOf f Is filterTest Then Return False
                                DialogsTests.findControl(Of TextBox)(f, "TextBox3").Text = "http://127.0.0.1:" & port & "/v2/translate"
                                DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                                Return True
                            End Function
                fx.Run(Sub()
                           mtChannel = 2
                           getMTparameters()
                           showFilterTest("setupMT")
                       End Sub)
                pretranslateWithMt(cat)
                Assert.Equal("Cette phrase n'a aucune correspondance.", cat.gridTargets()(5))
            End Sub)
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 7. AI terminology into a glossary made by "New glossary..."

    ''' <summary>With a document open (CatModeTests), F4 > Glossaries > "New glossary..." made the
    ''' active critical glossary, then AI deep search "window" with "fenêtre" added to it: the file
    ''' keeps its header and its first entry, and gets the new term.</summary>
    <Fact>
    Public Sub AiTermGoesIntoTheNewActiveGlossaryWithoutOverwritingIt()
        Dim engineFile As String = writeGlossary("window=fenêtre")
        Dim newGlo As String = Path.Combine(fx.AppDir, "glo-" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".txt")
        Dim port As Integer
        Dim standIn As Process = startStandIn(engineFile, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim saved As Object() = aiState()
        Dim savedUse As (glo1 As Boolean, glo As Integer) = (userUsesGlo1, whichGlo)
        Using cat As New CatModeTests(fx)
            Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
            Try
                cat.openDoc()
                fx.Run(Sub() pointA1At(port))
                Call New SettingsNewTmTests(fx).newFileAsUser(4, newGlo, "the new active critical glossary?")
                Dim reply As String = aiDeepSearch("window", "fenêtre")
                Assert.True(reply IsNot Nothing, "no AI-driven terminology dialog: " & String.Join(" | ", fx.Messages))
                Dim lines As String() = File.ReadAllLines(newGlo).Where(Function(l) l.Length > 0).ToArray
                Assert.Equal(3, lines.Length)
                Assert.StartsWith("!", lines(0))
                Assert.StartsWith("Edit source text (press Enter)" & vbTab, lines(1))
                Assert.StartsWith("window" & vbTab & "fenêtre" & vbTab, lines(2))
            Finally
                stopStandIn(standIn, savedDefs, savedLangs)
                restoreAiState(saved)
                userUsesGlo1 = savedUse.glo1 : whichGlo = savedUse.glo
                File.Delete(engineFile)
                File.Delete(newGlo)
            End Try
        End Using
    End Sub

    ''' <summary>After ☰ Pretranslate of the document (CatModeTests), whose pass splits its units, AI
    ''' deep search "ferry" with "Fähre" added to the critical glossary: the term line is in the
    ''' glossary file and in its index.</summary>
    <Fact>
    Public Sub AiTermGoesIntoTheCriticalGlossaryAfterPretranslate()
        Dim engineFile As String = writeGlossary("ferry=Fähre")
        Dim clientGlossary As String = writeGlossary("cat=chat")
        Dim port As Integer
        Dim standIn As Process = startStandIn(engineFile, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim saved As Object() = aiState()
        Using cat As New CatModeTests(fx)
            Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
            Try
                cat.openDoc()
                cat.menu("Pretranslate", Function(f) cat.pretranslationAt70(f, False))
                fx.Run(Sub()
                           pointA1At(port)
                           catGlossaryFile(0) = clientGlossary
                           readFileIntoString(clientGlossary, CatGloContent(0), "")
                       End Sub)
                Dim reply As String = aiDeepSearch("ferry", "Fähre")
                Assert.True(reply IsNot Nothing, "no AI-driven terminology dialog: " & String.Join(" | ", fx.Messages))
                Dim written As String = ""
                readFileIntoString(clientGlossary, written, "")
                Assert.Contains(vbCrLf & "ferry" & vbTab & "Fähre" & vbTab, written)
                Assert.Contains("ferry" & vbTab & "fähre" & vbTab, CatGloIndex(0))
            Finally
                stopStandIn(standIn, savedDefs, savedLangs)
                restoreAiState(saved)
                File.Delete(engineFile)
                File.Delete(clientGlossary)
            End Try
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------------
    ' 8. Settings > Agents > Set up...

    ''' <summary>With a document open (CatModeTests), F4 > Agents, A1 selected, Set up... opens the
    ''' setup of its engine line: Cancel leaves the line, OK with the stand-in's URL, a key and
    ''' Active changes it, A1 stays selected after both, and the settings OK writes it into the
    ''' settings file; read back as at a start, AI deep search sends to the stand-in.</summary>
    <Fact>
    Public Sub AgentSetUpSavesItsEngineLineForAiDeepSearch()
        Dim engineFile As String = writeGlossary("dog=chien", "Text=Texte")
        Dim clientGlossary As String = writeGlossary("cat=chat")
        Dim port As Integer
        Dim standIn As Process = startStandIn(engineFile, port)
        Dim savedDefs() As String = mtProperties.Select(Function(m) m.mtDef).ToArray
        Dim saved As Object() = aiState()
        Dim url As String = "http://127.0.0.1:" & port & "/openai/v1/chat/completions"
        Dim shown As New List(Of String)
        Using cat As New CatModeTests(fx)
            Dim savedLangs As String() = {flObject(fileChannel).bSourceLang, flObject(fileChannel).bTargetLang}
            Try
                cat.openDoc()
                fx.Run(Sub()
                           resetMT("openai")
                           catMinimalSetup = False : theContext = "" : concordanceChoice = 0
                           catGlossaryFile(0) = clientGlossary
                       End Sub)
                Dim before As String = mtProperties(7).mtDef
                fx.Answer = Function(f)
                                If Not TypeOf f Is busForm Then Return False
                                DialogsTests.findControl(Of TabControl)(f, "TabControl1").SelectedIndex = 7
                                Dim agents As ListView = DialogsTests.findControl(Of ListView)(f, "ListView1")
                                For Each theButton As String In {"Button2", "Button1"}
                                    agents.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "A1:ChatGPT").Selected = True
                                    ' The setup: the URL, a key and Active, then Cancel, then OK. Any
                                    ' other layout (the splash, whose first close is refused) is noted and closed.
                                    whileRunning(Sub()
                                                     Dim setup As filterTest = Application.OpenForms.OfType(Of filterTest).FirstOrDefault(Function(d) d.Visible)
                                                     If setup Is Nothing Then Exit Sub
                                                     shown.Add(filterDialog & " " & DialogsTests.findControl(Of TextBox)(setup, "TextBox1").Text)
                                                     If filterDialog <> "setupMT" Then setup.Close() : setup.Close() : Exit Sub
                                                     DialogsTests.findControl(Of TextBox)(setup, "TextBox3").Text = url
                                                     DialogsTests.findControl(Of TextBox)(setup, "TextBox7").Text = "any-key-the-user-types"
                                                     DialogsTests.findControl(Of CheckBox)(setup, "CheckBox1").Checked = True
                                                     DialogsTests.findControl(Of Button)(setup, theButton).PerformClick()
                                                 End Sub,
                                                 Sub() DialogsTests.findControl(Of Button)(f, "Button3").PerformClick())
                                    shown.Add((mtProperties(7).mtDef = before) & " " & String.Join(",", agents.SelectedItems.Cast(Of ListViewItem).Select(Function(i) i.Text)))
                                Next
                                DialogsTests.findControl(Of Button)(f, "Button1").PerformClick()
                                Return True
                            End Function
                fx.Run(Sub() fx.Main.openSettingsDialog())
                Assert.Equal({"setupMT A1:ChatGPT", "True A1:ChatGPT", "setupMT A1:ChatGPT", "False A1:ChatGPT"}, shown)
                fx.Run(Sub()
                           mtProperties(7).mtDef = before
                           mtProperties(7).mtUrl = ""
                           fx.Main.loadConfig()
                       End Sub)
                Assert.Contains("[url=" & url & "]", mtProperties(7).mtDef)
                Dim reply As String = aiDeepSearch("dog", "chien")
                Assert.True(reply IsNot Nothing AndAlso reply.Contains("Texte: chien"), reply & " / " & String.Join(" | ", fx.Messages))
            Finally
                stopStandIn(standIn, savedDefs, savedLangs)
                restoreAiState(saved)
                fx.Run(Sub() fx.Main.saveConfig())
                File.Delete(engineFile)
                File.Delete(clientGlossary)
            End Try
        End Using
    End Sub

End Class
