Imports System.Threading
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook

''' <summary>The rules and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub Ini_IdsFallbacksDefaultsAndNumbers()
        ' Covers fallbacks for unreadable numbers, id precedence, sections without an id, and a
        ' flagged button in section 10, past the default button range.
        Dim myIni As String = "[CONFIG]
LOGS_LEVEL=high
SAVE_AS_MSG=2
MAX_BUTTONS=many
[BUTTON1]
CLUB_ID=club
BUTTON_ID=button
CATEGORY=One
SAVE_PATH={root}/one
[BUTTON2]
LABEL=No id
SAVE_PATH={root}/two
[BUTTON3]
BUTTON_ID=three
SAVE_PATH={root}/three
SAVE_NEW_MAILS_TO_SOLMEVIA=1
[BUTTON10]
BUTTON_ID=ten
SAVE_PATH={root}/ten
SAVE_NEW_MAILS_TO_SOLMEVIA=1
[BUTTON11]
BUTTON_ID=eleven
SAVE_PATH={root}/eleven
"
        Using myOutlook As New Harness(myIni)
            Dim myStorage As StringsStorage = StringsStorage.GetInstance
            Dim myButtons As OutlookButtonInfo() = myStorage.GetButtonsInfo.GetElementsWithButtons

            ' CLUB_ID wins over BUTTON_ID, and section 2 has neither, so it is dropped. The
            ' unreadable MAX_BUTTONS falls back to a count that reaches section 10 but not 11.
            Assert.Equal({"club", "three", "ten"}, myButtons.Select(Function(myButton) myButton.GetBtnId))
            ' Without SENT_CATEGORY, the sent category falls back to CATEGORY.
            Assert.Equal("One", myButtons(0).SentCategory)
            ' Default image names use the zero-padded section number, not the position in the
            ' list.
            Assert.Equal({"outlook03.bmp", "outlook10.bmp"}, myButtons.Skip(1).Select(Function(myButton) myButton.LogoImage))
            ' Sections 3 and 10 are both flagged; the highest id, 10, wins.
            Assert.Equal(10, myStorage.SaveNewMailButtonId)
            ' The unreadable LOGS_LEVEL "high" falls back to 2.
            Assert.Equal(2, myStorage.GetLogsLevel)
            ' SAVE_AS_MSG=2 counts as on, like 1.
            Assert.True(myStorage.SaveAsMSG)
            ' Dropped buttons get no save folder created.
            Assert.False(Directory.Exists(myOutlook.Root & "/two"))
            Assert.False(Directory.Exists(myOutlook.Root & "/eleven"))
            Assert.DoesNotContain("No id", myOutlook.Host.RibbonXML)
        End Using
        ' MAX_BUTTONS=0 yields no buttons even though section 1 has an id; an absent SAVE_AS_MSG
        ' means off.
        Using myOutlook As New Harness("[CONFIG]" & vbLf & "MAX_BUTTONS=0" & vbLf & "[BUTTON1]" & vbLf & "CLUB_ID=1")
            Assert.Empty(StringsStorage.GetInstance.GetButtonsInfo.GetElementsWithButtons)
            Assert.False(StringsStorage.GetInstance.SaveAsMSG)
        End Using
    End Sub

    <Fact>
    Public Sub Log_LevelsClampedAndFilteredByTheConfiguredOne()
        Using myOutlook As New Harness("[CONFIG]" & vbLf & "LOGS_LEVEL=2")
            ' Level 0 is raised to 1 and logged as Critical Error. Level 3 is above the configured
            ' 2 and is dropped.
            LogsEngine.GetInstance.LogMessage(0, "TEST", "below the scale")
            LogsEngine.GetInstance.LogMessage(3, "TEST", "filtered")

            Assert.Contains(" Critical Error " & vbTab & " TEST " & vbTab & " below the scale", myOutlook.Log)
            Assert.DoesNotContain("filtered", myOutlook.Log)
            ' The start message has a level above 2, so it is filtered out too.
            Assert.DoesNotContain("Starting addin", myOutlook.Log)
        End Using
        Using myOutlook As New Harness("[CONFIG]" & vbLf & "LOGS_LEVEL=6")
            ' Level 9 is lowered to 6 and logged as Verbose.
            LogsEngine.GetInstance.LogMessage(9, "TEST", "above the scale")

            Assert.Contains(" Verbose " & vbTab & " TEST " & vbTab & " above the scale", myOutlook.Log)
        End Using
    End Sub

    <Fact>
    Public Sub Callbacks_ControlIdWithoutANumberAtTheEnd_DoNothing()
        Using myOutlook As New Harness(JobTests.Ini)
            Dim myRibbon As Ribbon1 = CType(myOutlook.Host.Ribbon, Ribbon1)
            ' "XY" takes the place of the number the callbacks parse from the end of the id, so no
            ' button can be found.
            Dim myControl As New Control With {.Id = "btnSaveXY"}
            Dim myMail As MailItem = myOutlook.Receive("Stays")

            ' A mail is selected, so the save callbacks could act if the id were valid.
            myOutlook.Host.SelectItem(1, False)
            myRibbon.OnSaveClick(myControl)
            myRibbon.OnSaveClickNoAttachments(myControl)
            myRibbon.OnSaveTabClick(myControl)

            ' The image callback returns Nothing for such an id.
            Assert.Null(myRibbon.GetImageBtn(myControl))
            Assert.Equal("", myMail.Categories)
            Assert.Equal("\\Mailbox\Inbox", myOutlook.FolderPath(myMail))
        End Using
    End Sub

    <Fact>
    Public Sub Categories_NeverAddedTwice()
        ' Category names differ only in case: Shared and shared, Own and own. The sent category
        ' matches the built-in one in another case, to show names are compared without regard to
        ' case.
        Dim myIni As String = "[CONFIG]
MAX_BUTTONS=3
[BUTTON1]
CLUB_ID=1
SAVE_PATH={root}/one
CATEGORY=Shared
SENT_CATEGORY=SENT_BY_SOLMEVIA
SOLMEVIA_OUTLOOK_FOLDER=One
[BUTTON2]
CLUB_ID=2
SAVE_PATH={root}/two
CATEGORY=shared
SENT_CATEGORY=Own
[BUTTON3]
CLUB_ID=3
SAVE_PATH={root}/two
CATEGORY=own
"
        Using myOutlook As New Harness(myIni)
            Dim myMail As MailItem = myOutlook.Receive("Twice")

            ' The existing category Red must survive filing.
            myMail.Categories = "Red"
            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            ' The second click on the already filed mail must not add Shared again.
            myOutlook.SelectAndClick("Inbox\One", 1, "btnSave01")

            ' Three names remain, each kept in the spelling first added.
            Assert.Equal({"sent_by_solmevia", "Shared", "Own"}, myOutlook.CategoryNames)
            Assert.Equal("Red,Shared", myMail.Categories)
        End Using
    End Sub

    <Fact>
    Public Sub FileName_EncodedCutMarkedAndReplaced_MailInItsFolderNotMoved()
        Using myOutlook As New Harness(JobTests.Ini)
            ' The 60-letter sender and the 95-character subject with ":" and "/" force cutting
            ' before encoding.
            Dim myReceived As MailItem = myOutlook.Host.ReceiveMail(New String("a"c, 60) & "@example.com", "Agenda: item/1 " & New String("x"c, 80), "")
            ' A mail already sent by the user is filed under its first recipient, marked S, and is
            ' not moved.
            Dim myOwn As New MailItem With {.Sent = True, .Sender = New AddressEntry(OutlookHost.Host.UserAddress),
                                            .SenderEmailAddress = OutlookHost.Host.UserAddress, .Subject = "Own", .ReceivedTime = Now}
            myOwn.Recipients.Add("club@example.org")
            myOutlook.Host.Deliver(myOwn)

            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            ' The third click files the received mail again from Club; the listing still holds one
            ' file for it.
            myOutlook.SelectAndClick("Inbox\Club", 1, "btnSave01")

            Dim myTime = Function(myMail As MailItem) Format(myMail.ReceivedTime, "dd.MM.yyyy hh:mm:ss").Replace(":", "%3A")
            ' The subject is cut to 70 characters (15 of "Agenda: item/1 " plus 55 x) and then
            ' encoded. The sender is cut to its first 50 characters, which are all a's.
            Assert.Equal({"Agenda%3A item%2F1 " & New String("x"c, 55) & " [" & New String("a"c, 50) & " %28" & myTime(myReceived) & "%29 R].eml",
                          "Own [club@example.org %28" & myTime(myOwn) & "%29 S].eml"}, myOutlook.Saved("club"))
            ' A sent mail gets the button's sent category rather than its normal one.
            Assert.Equal("Club sent", myOwn.Categories)
            Assert.Contains("Email not to be moved to SOLMEVIA folder", myOutlook.Log)
            Assert.Equal("\\Mailbox\Inbox\Club", myOutlook.FolderPath(myReceived))
        End Using
    End Sub

    <Fact>
    Public Sub Eml_RecipientsListsHtmlBodyAndContentId()
        Using myOutlook As New Harness(JobTests.Ini)
            ' CreationTime is given in UTC, and the HTML body points at an image by content id.
            Dim myMail As New MailItem With {.Sent = True, .Sender = New AddressEntry(Harness.Sender), .SenderEmailAddress = Harness.Sender, .Subject = "News",
                                             .ReceivedTime = Now, .BodyFormat = OlBodyFormat.olFormatHTML, .HTMLBody = "<p>Hello<img src=""cid:logo1""></p>", .Body = "Hello",
                                             .CreationTime = New Date(2026, 3, 5, 10, 0, 0, DateTimeKind.Utc)}
            ' The distribution list has one plain member and one Exchange member; the Exchange
            ' member's SMTP address is expected.
            Dim myList As New ExchangeDistributionList("/o=Club/cn=Team")
            myList.Members.Add(New AddressEntry("one@example.org"))
            myList.Members.Add(New ExchangeUser("/o=Club/cn=Two", "two@example.org"))
            myMail.Recipients.Add("to@example.org")
            myMail.Recipients.Add("Team").AddressEntry = myList
            ' The CC entry resolves to an Exchange user, whose SMTP address goes in the Cc header.
            myMail.Recipients.Add("Boss").Type = OlMailRecipientType.olCC
            myMail.Recipients(3).AddressEntry = New ExchangeUser("/o=Club/cn=Boss", "boss@example.org")
            ' The BCC entry must not appear, and a recipient with no address entry must be skipped
            ' without failing.
            myMail.Recipients.Add("hidden@example.org").Type = OlMailRecipientType.olBCC
            myMail.Recipients.Add("Unresolved").AddressEntry = Nothing
            ' Tags the attachment with the content id the HTML refers to, expected back as a
            ' bracketed Content-ID.
            myMail.Attachments.Add(myOutlook.WriteFile("logo.png", "png")).PropertyAccessor.SetProperty(Attachment.PR_ATTACH_CONTENT_ID, "logo1")
            myOutlook.Host.Deliver(myMail)
            Dim myCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture

            Try
                ' Saving under German culture shows the Date header does not use the thread
                ' culture. The Finally restores the culture for the tests that follow.
                Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            Finally
                Thread.CurrentThread.CurrentCulture = myCulture
            End Try

            Dim myEml As String = File.ReadAllText(Path.Combine(myOutlook.Root, "club", Assert.Single(myOutlook.Saved("club"))))
            ' The header takes CreationTime with English day and month names and GMT.
            Assert.Contains(vbCrLf & "Date: Thu, 05 Mar 2026 10:00:00 GMT" & vbCrLf, myEml)
            ' List members are expanded in order after the plain recipient, and the unresolved
            ' recipient is left out.
            Assert.Contains("To: to@example.org, one@example.org, two@example.org" & vbCrLf & "Cc: boss@example.org" & vbCrLf, myEml)
            Assert.DoesNotContain("hidden@example.org", myEml)
            Assert.Contains("text/html", myEml)
            Assert.Contains("cid:logo1", myEml)
            Assert.Contains("<logo1>", myEml)
        End Using
    End Sub

    <Fact>
    Public Sub Msg_WrittenWhenTheEmlConversionFails()
        Using myOutlook As New Harness(JobTests.Ini)
            ' A sender that is not an address makes the .eml conversion fail. The mail is then
            ' saved as .msg under the same name, with a log line and no box.
            Dim myMail As MailItem = myOutlook.Host.ReceiveMail("no address", "Broken", "Body")

            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")

            Assert.Equal({JobTests.FileName(myMail, ".msg")}, myOutlook.Saved("club"))
            Assert.Contains("Failed to save email as EML file", myOutlook.Log)
            Assert.Empty(myOutlook.Boxes)
        End Using
    End Sub

    <Fact>
    Public Sub SaveButton_NothingSelectedWarnsNoSavePathShowsAnError_NothingChanged()
        ' Button 2 loses its save path.
        Dim myIni As String = JobTests.Ini.Replace("SAVE_PATH={root}/tournament", "")

        Using myOutlook As New Harness(myIni)
            Dim myMail As MailItem = myOutlook.Receive("Untouched")

            ' Clicked with nothing selected, only a log warning is written.
            myOutlook.Click("btnSave01")
            myOutlook.Host.SelectItem(1, False)
            ' The one click on button 2 shows both error boxes in this order, and the mail stays
            ' untouched.
            myOutlook.Click("btnSave02")

            Assert.Contains("has no selected items", myOutlook.Log)
            Assert.Equal({"Error: Save path is not defined for button Tournament!",
                          "Error: Failed to save the mail to GALTAFEN!" & vbCrLf & "Reason: the button is missing from the configuration."}, myOutlook.Boxes)
            Assert.Equal("", myMail.Categories)
            Assert.Equal("\\Mailbox\Inbox", myOutlook.FolderPath(myMail))
            Assert.Empty(myOutlook.Saved("club"))
        End Using
    End Sub

    <Fact>
    Public Sub DelayedPass_StopsAtTheFirstMailWithoutTheMarker()
        Using myOutlook As New Harness(JobTests.Ini)
            ' The draft is sent with its marker, then a later mail without a marker is filed to
            ' Club.
            Dim myDraft As MailItem = myOutlook.Host.NewDraft("friend@example.net", "Invitation", "")

            myOutlook.Click("btnSave01")
            Dim myLater As MailItem = myOutlook.Receive("Later")
            myOutlook.SelectAndClick("Inbox", 1, "btnSave01")
            ' The pass reaches the later mail, which has no marker, and stops. The draft keeps its
            ' marker and gets no sent copy.
            Thread.Sleep(12000)

            Assert.Contains("sent_by_solmevia_1", myDraft.Categories)
            Assert.Equal({JobTests.FileName(myLater, ".eml")}, myOutlook.Saved("club"))
        End Using
    End Sub

    ''' <summary>
    ''' Lets a test hand any control id straight to the ribbon callbacks without going through the
    ''' host.
    ''' </summary>
    Private Class Control
        Implements IRibbonControl

        Public Property Id As String Implements IRibbonControl.Id
    End Class
End Class
