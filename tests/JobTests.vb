Imports System.Drawing
Imports System.Threading
Imports Microsoft.Office.Interop.Outlook

''' <summary>One test for each job of the add-in, each started as Outlook starts it.</summary>
Public Class JobTests
    ''' <summary>
    ''' The button numbers and the {root} placeholder in this text matter to the rest of the tests.
    ''' MAX_BUTTONS allows three buttons, but only sections 1 and 2 exist; button 1 has a sent
    ''' category and a colour image, while button 2 has neither. Harness swaps {root} for the test
    ''' folder, so both save paths land inside it. Other tests derive variants with Replace on exact
    ''' substrings such as "LOGS_LEVEL=6", so changing a line here can silently make those
    ''' replacements miss.
    ''' </summary>
    Public Const Ini As String = "[CONFIG]
LOGS_LEVEL=6
MAX_BUTTONS=3

[BUTTON1]
CLUB_ID=1
LABEL=Club
SAVE_PATH={root}/club
CATEGORY=Club
SENT_CATEGORY=Club sent
SOLMEVIA_OUTLOOK_FOLDER=Club
BUTTON_IMAGE=green

[BUTTON2]
CLUB_ID=2
LABEL=Tournament
SAVE_PATH={root}/tournament
CATEGORY=Tournament
SOLMEVIA_OUTLOOK_FOLDER=Tournament
"

    ''' <summary>The file name that a received mail gets: subject, sender and received time, URL-encoded.</summary>
    Public Shared Function FileName(whatMail As MailItem, whatEnding As String) As String
        ' Builds the name the add-in gives a received mail. The subject has "/" and ":"
        ' percent-encoded, followed by the sender and the received time in 12-hour "hh" form,
        ' wrapped in %28 and %29, then R. For example, "Minutes 1/2" becomes "Minutes 1%2F2 ["
        ' plus the sender, " %28", the time with %3A for colons, and "%29 R]" plus the ending.
        ' Nothing is cut, so the helper only matches short subjects and senders.
        Return whatMail.Subject.Replace("/", "%2F").Replace(":", "%3A") & " [" & whatMail.SenderEmailAddress & " %28" &
            Format(whatMail.ReceivedTime, "dd.MM.yyyy hh:mm:ss").Replace(":", "%3A") & "%29 R]" & whatEnding
    End Function

    <Fact>
    Public Sub StartUp_StartsLogCreatesSavePathsAndAddsEachCategoryOnce()
        Using myOutlook As New Harness(Ini)
            Assert.Contains("Starting addin", myOutlook.Log)
            Assert.True(Directory.Exists(myOutlook.Root & "/club"))
            Assert.True(Directory.Exists(myOutlook.Root & "/tournament"))
            ' The built-in category comes first, then each button's categories in button order.
            ' Button 2 has no SENT_CATEGORY, so only three names follow.
            Assert.Equal({"sent_by_solmevia", "Club", "Club sent", "Tournament"}, myOutlook.CategoryNames)
            Assert.Empty(myOutlook.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub StartUp_WithoutIni_ShowsTheExpectedPathAndOutlookGoesOn()
        ' Passing Nothing writes no INI file at all.
        Using myOutlook As New Harness(Nothing)
            Dim myBox As String = Assert.Single(myOutlook.Boxes)

            Assert.StartsWith("Error: ", myBox)
            ' The error box must name the full path where the INI file was expected.
            Assert.Contains("(" & myOutlook.ConfigFolder & "SOLMEVIAOutlook.ini)", myBox)
            ' The add-in must not block mail: a new message still lands in the Inbox unfiled.
            Assert.Equal("\\Mailbox\Inbox", myOutlook.FolderPath(myOutlook.Receive("Still here")))
        End Using
    End Sub

    <Fact>
    Public Sub Ribbons_HoldTheConfiguredButtonsInEachWindow()
        ' The label holds &, quotes and angle brackets, so the ribbon XML has to escape it for the
        ' parse and the label checks to work.
        Using myOutlook As New Harness(Ini.Replace("LABEL=Tournament", "LABEL=Tournament & ""Cup"" <2>"))
            Dim myExplorer As String = myOutlook.Host.RibbonXML
            ' Reads the label back through an XML parser, so escaped characters count as decoded
            ' text rather than raw markup.
            Dim myLabel = Function(myId As String) XDocument.Parse(myExplorer).Descendants.First(Function(myElement) CStr(myElement.Attribute("id")) = myId).Attribute("label").Value

            Assert.Contains("<button id=""btnSave02""", myExplorer)
            ' Matches the exact line break and five-space indent, so whitespace changes in the
            ' generated ribbon break this check.
            Assert.Contains("<button id=""btnSaveNoAttach01""" & vbNewLine & "     label=""Club (no attachments)""", myExplorer)
            Assert.Contains("<button id=""btnSaveTab02""", myExplorer)
            Assert.Equal("Tournament & ""Cup"" <2> (no attachments)", myLabel("btnSaveNoAttach02"))
            Assert.Equal("Tournament & ""Cup"" <2>", myLabel("btnSaveTab02"))
            myOutlook.Receive("Read me")
            ' Opening the selected item switches the ribbon to the read window, which shows the
            ' read-tab buttons.
            myOutlook.Host.SelectItem(1, True)
            Dim myRead As String = myOutlook.Host.RibbonXML
            Assert.Contains("<button id=""btnSave01""", myRead)
            Assert.Contains("<button id=""btnReadTab01""", myRead)
            myOutlook.Host.NewDraft("friend@example.net", "New", "")
            Dim myCompose As String = myOutlook.Host.RibbonXML
            Assert.Contains("<button id=""btnSaveNoAttach02""", myCompose)
            Assert.Contains("<button id=""btnNewTab02""", myCompose)
            Assert.All({myExplorer, myRead, myCompose}, Sub(myXML) Assert.DoesNotContain("@@", myXML))
            ' The first idMso in each ribbon names the built-in tab that hosts the buttons for
            ' that window kind.
            Assert.Equal({"TabMail", "TabReadMessage", "TabNewMailMessage"},
                         {myExplorer, myRead, myCompose}.Select(Function(myXML) XDocument.Parse(myXML).Descendants.First(Function(myElement) myElement.Attribute("idMso") IsNot Nothing).Attribute("idMso").Value))
            ' A window kind with no buttons gets an empty ribbon string.
            Assert.Equal("", myOutlook.Host.Ribbon.GetCustomUI("Microsoft.Outlook.Contact"))
        End Using
    End Sub

    <Fact>
    Public Sub ButtonImages_ColourNameFileMissingFileOrDefaultName()
        ' Covers each way an image is chosen: a colour name in mixed case, a file in the config
        ' folder, a missing file, and no BUTTON_IMAGE.
        Dim myIni As String = "[CONFIG]
MAX_BUTTONS=4
[BUTTON1]
CLUB_ID=1
SAVE_PATH={root}/a
BUTTON_IMAGE=gReEn
[BUTTON2]
CLUB_ID=2
SAVE_PATH={root}/a
BUTTON_IMAGE=logo.png
[BUTTON3]
CLUB_ID=3
SAVE_PATH={root}/a
BUTTON_IMAGE=missing.png
[BUTTON4]
CLUB_ID=4
SAVE_PATH={root}/a
"
        Using myOutlook As New Harness(myIni)
            Dim myImage = Function(myId As String) CType(myOutlook.Host.CallControl(myId, "getImage"), Bitmap)
            ' The images are written after the add-in has started, so these checks rely on files
            ' being read when getImage is called.
            Using myLogo As New Bitmap(2, 2), myDefault As New Bitmap(3, 3)
                myLogo.Save(myOutlook.ConfigFolder & "logo.png", Imaging.ImageFormat.Png)
                myDefault.Save(myOutlook.ConfigFolder & "outlook04.bmp", Imaging.ImageFormat.Bmp)
            End Using

            ' "gReEn" must give the RGB value 0,128,0, so colour names are matched regardless of
            ' case.
            Assert.Equal(Color.FromArgb(0, 128, 0).ToArgb, myImage("btnSave01").GetPixel(0, 0).ToArgb)
            ' A width of 2 shows logo.png was loaded, here through the no-attachment button of the
            ' same number.
            Assert.Equal(2, myImage("btnSaveNoAttach02").Width)
            ' A missing file falls back to a white image.
            Assert.Equal(Color.White.ToArgb, myImage("btnSaveTab03").GetPixel(0, 0).ToArgb)
            ' Button 4 has no image setting, so it uses outlook04.bmp, named from the zero-padded
            ' button number, whose width is 3.
            Assert.Equal(3, myImage("btnSave04").Width)
        End Using
    End Sub

    <Fact>
    Public Sub FileAMail_CategoryInboxSubfolderAndEml()
        Using myOutlook As New Harness(Ini)
            ' The slash in the subject exercises the %2F encoding in the saved file name.
            Dim myMail As MailItem = myOutlook.Receive("Minutes 1/2", myOutlook.WriteFile("agenda.txt", "Agenda"))

            Assert.Equal("\\Mailbox\Inbox", myOutlook.FolderPath(myMail))
            ' Filing does three things: it sets the category, moves the mail to the button's
            ' subfolder and writes the .eml file.
            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")

            Assert.Equal("Club", myMail.Categories)
            Assert.Equal("\\Mailbox\Inbox\Club", myOutlook.FolderPath(myMail))
            Assert.Equal({FileName(myMail, ".eml")}, myOutlook.Saved("club"))
            Dim myEml As String = File.ReadAllText(Path.Combine(myOutlook.Root, "club", FileName(myMail, ".eml")))
            Assert.Contains("From: " & Harness.Sender, myEml)
            Assert.Contains("To: " & OutlookHost.Host.UserAddress, myEml)
            Assert.Contains("Body of Minutes 1/2", myEml)
            Assert.Contains("filename=agenda.txt", myEml)
            Assert.Empty(myOutlook.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutAttachments_EmlLeavesThemOut()
        Using myOutlook As New Harness(Ini)
            Dim myMail As MailItem = myOutlook.Receive("Minutes", myOutlook.WriteFile("agenda.txt", "Agenda"))

            ' Uses the no-attachment button, so the mail is still filed and categorised but the
            ' .eml leaves the attachment out.
            myOutlook.SelectAndClick("Inbox", 1, "btnSaveNoAttach01")

            Assert.Equal("Club", myMail.Categories)
            Assert.Equal("\\Mailbox\Inbox\Club", myOutlook.FolderPath(myMail))
            Dim myEml As String = File.ReadAllText(Path.Combine(myOutlook.Root, "club", Assert.Single(myOutlook.Saved("club"))))
            Assert.Contains("Body of Minutes", myEml)
            Assert.DoesNotContain("agenda.txt", myEml)
        End Using
    End Sub

    <Fact>
    Public Sub TabButtons_FileFromTheMainAndTheReadWindow()
        Using myOutlook As New Harness(Ini)
            Dim myFirst As MailItem = myOutlook.Receive("First")
            Dim mySecond As MailItem = myOutlook.Receive("Second")

            ' Item 1 is "First", so after it moves to Club, item 1 of the Inbox is "Second".
            myOutlook.SelectAndClick("Inbox", 1, "btnSaveTab01")
            myOutlook.Host.SelectItem(1, True)
            myOutlook.Click("btnReadTab02")

            Assert.Equal("\\Mailbox\Inbox\Club", myOutlook.FolderPath(myFirst))
            Assert.Equal("Tournament", mySecond.Categories)
            Assert.Equal("\\Mailbox\Inbox\Tournament", myOutlook.FolderPath(mySecond))
            Assert.Equal({FileName(myFirst, ".eml")}, myOutlook.Saved("club"))
            Assert.Equal({FileName(mySecond, ".eml")}, myOutlook.Saved("tournament"))
        End Using
    End Sub

    <Fact>
    Public Sub SendAndFileADraft_SentCopyWrittenAfterTheDelay()
        ' Button 2 loses its folder setting, so its sent mail stays in Sent Items.
        Using myOutlook As New Harness(Ini.Replace("SOLMEVIA_OUTLOOK_FOLDER=Tournament", ""))
            Dim myDraft As MailItem = myOutlook.Host.NewDraft("friend@example.net", "Invitation", "Come along")

            ' Clicking in a compose window sends the draft. It gets its sent category plus a
            ' marker ending in the button number, and no file is written yet.
            myOutlook.Click("btnSave01")
            Dim myNoFolder As MailItem = myOutlook.Host.NewDraft("team@example.net", "Draw", "")
            myOutlook.Click("btnSave02")

            Assert.True(myDraft.Sent)
            Assert.Equal("\\Mailbox\Inbox\Club", myOutlook.FolderPath(myDraft))
            Assert.Equal("Club sent,sent_by_solmevia_1", myDraft.Categories)
            Assert.Equal("\\Mailbox\Sent Items", myOutlook.FolderPath(myNoFolder))
            Assert.Empty(myOutlook.Saved("club"))
            ' Sending takes longer than the delay: the sent copy is not in its folder at the first pass.
            Dim myClub As MAPIFolder = myDraft.Parent
            ' Moving the mail out of the Club folder makes the first delayed pass miss it, as if
            ' sending were still under way.
            myDraft.Move(myOutlook.Host.Application.Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts))
            Thread.Sleep(12000)
            Assert.Empty(myOutlook.Saved("club"))
            ' The pass still saves the Tournament mail, which has no folder setting and waits in
            ' Sent Items.
            Assert.StartsWith("Draw [team@example.net %28", Assert.Single(myOutlook.Saved("tournament")))
            myDraft.Move(myClub)
            ' After the mail is back in Club, the next pass writes its copy, ending in S for sent,
            ' and drops the marker. Both sleeps assume a pass runs inside each wait.
            Thread.Sleep(11000)
            Assert.Equal("Club sent", myDraft.Categories)
            Dim myFile As String = Assert.Single(myOutlook.Saved("club"))
            Assert.StartsWith("Invitation [friend@example.net %28", myFile)
            Assert.EndsWith("%29 S].eml", myFile)
        End Using
    End Sub

    <Fact>
    Public Sub NewMail_FiledThroughTheHighestFlaggedButton_OtherItemsSkipped()
        ' Inserts the flag before every SOLMEVIA_OUTLOOK_FOLDER line, so both buttons are flagged;
        ' the mail is expected to go through button 2.
        Dim myIni As String = Ini.Replace("SOLMEVIA_OUTLOOK_FOLDER=", "SAVE_NEW_MAILS_TO_SOLMEVIA=1" & vbLf & "SOLMEVIA_OUTLOOK_FOLDER=")

        Using myOutlook As New Harness(myIni)
            Dim myMail As MailItem = myOutlook.Receive("Results")
            ' Console.Error is captured while an item that is not a mail arrives, then restored.
            ' The empty capture shows that item is skipped without error output.
            Dim myErrors As New StringWriter, myOldError As TextWriter = Console.Error
            Console.SetError(myErrors)
            myOutlook.Host.Deliver(New ReportItem)
            Console.SetError(myOldError)

            Assert.Equal("", myErrors.ToString)

            Assert.Equal("Tournament", myMail.Categories)
            Assert.Equal("\\Mailbox\Inbox\Tournament", myOutlook.FolderPath(myMail))
            Assert.Equal({FileName(myMail, ".eml")}, myOutlook.Saved("tournament"))
            Assert.Empty(myOutlook.Saved("club"))
            myOutlook.Host.ChangeFolder("Inbox\Tournament")
            ' New mail is still filed while its target folder is the one being shown.
            Assert.Equal("\\Mailbox\Inbox\Tournament", myOutlook.FolderPath(myOutlook.Receive("While it is shown")))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsMsg_OutlookFormatWithACounterWhenTheNameIsTaken()
        ' Inserts SAVE_AS_MSG=1 right after MAX_BUTTONS, inside the CONFIG section.
        Using myOutlook As New Harness(Ini.Replace("MAX_BUTTONS=3", "MAX_BUTTONS=3" & vbLf & "SAVE_AS_MSG=1"))
            Dim myMail As MailItem = myOutlook.Receive("Report", myOutlook.WriteFile("table.csv", "a;b"))

            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            ' The second click files the mail again from Inbox\Club. The name is already taken, so
            ' the new file gets a leading "0" counter.
            myOutlook.SelectAndClick("Inbox\Club", 1, "btnSave01")

            Assert.Equal({"0" & FileName(myMail, ".msg"), FileName(myMail, ".msg")}, myOutlook.Saved("club"))
            Dim myBytes As Byte() = File.ReadAllBytes(Path.Combine(myOutlook.Root, "club", FileName(myMail, ".msg")))
            ' Checks the file's leading bytes against a fixed signature, not just the .msg ending.
            Assert.Equal(New Byte() {&HD0, &HCF, &H11, &HE0}, myBytes.Take(4))
            ' The attachment name appears in UTF-16 text inside the .msg bytes.
            Assert.Contains("table.csv", System.Text.Encoding.Unicode.GetString(myBytes))
        End Using
    End Sub

    <Fact>
    Public Sub Log_TabSeparatedLinesUpToTheConfiguredLevel()
        ' Level 4 keeps only the four most severe log levels.
        Using myOutlook As New Harness(Ini.Replace("LOGS_LEVEL=6", "LOGS_LEVEL=4"))
            myOutlook.Receive("Anything")
            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            ' Splitting on both CR and LF while dropping empty entries handles CRLF as well as LF
            ' line ends.
            Dim myLines As String() = myOutlook.Log.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

            Assert.Contains(myLines, Function(myLine) myLine.Contains("Missing GALTAFEN folder"))
            For Each myLine As String In myLines
                ' Each line has four tab-separated fields: a 24-hour timestamp, a level name, a
                ' source and a text. Each field is padded with spaces, hence the Trim.
                Dim myFields As String() = myLine.Split(CChar(vbTab))
                Assert.Equal(4, myFields.Length)
                Date.ParseExact(myFields(0).Trim, "yyyy-MM-dd HH:mm:ss", Nothing)
                Assert.Contains(myFields(1).Trim, {"Critical Error", "Error", "Critical Warning", "Warning"})
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Shutdown_LogsStoppingAndClosesTheLog()
        Using myOutlook As New Harness(Ini)
            myOutlook.Host.Quit()
            Dim myLog As String = myOutlook.Log

            Assert.EndsWith("Addin is stopping", myLog.TrimEnd)
            ' After shutdown the log is closed, so later messages must leave the file unchanged.
            LogsEngine.GetInstance.LogMessage(1, "TEST", "after the close")
            Assert.Equal(myLog, myOutlook.Log)
        End Using
    End Sub
End Class

''' <summary>An item that is no mail, such as a delivery report.</summary>
Public Class ReportItem
    ''' <summary>
    ''' Any object with an EntryID that is not a MailItem, used to show such items are skipped.
    ''' </summary>
    Public ReadOnly Property EntryID As String = Guid.NewGuid.ToString("N")
End Class
