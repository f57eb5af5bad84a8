' Outlook add-in engine that tags mail with button-configured categories, moves it into a named
' Inbox subfolder, and writes it to disk as EML or MSG. SaveButton handles a user's button press
' and the NewMailEx handler handles incoming mail through SaveEmail; both share CheckFolderToSave,
' SaveEmailToFile and the category logic. A draft is sent instead of saved at once. SaveButton
' tags it with the marker plus its button id, queues the destination folder's EntryID in
' prvSaveNewFolders and starts a ten-second timer. The timer pass finds the sent copy by that tag,
' removes the tag and writes the file. The queue is shared between the caller's thread and the
' timer's handler and is guarded by prvObjBlock.
Imports System.IO
Imports Microsoft.Office.Interop.Outlook


Public Class clsInspector

    'App Reference and connection events
    Private WithEvents oAp As Microsoft.Office.Interop.Outlook.Application

    ''' <summary>
    ''' Queue of folders to scan after a send. The key is the trimmed, lowercased FullFolderPath, so
    ''' one folder is queued once whatever its spelling. The value is the EntryID the timer pass
    ''' uses to reopen the folder.
    ''' </summary>
    Private prvSaveNewFolders As New SortedList(Of String, String)
    ''' <summary>
    ''' The bare marker is added to the category list and to mail sent by SaveEmail. SaveButton
    ''' appends "_" and the button id, and only that suffixed form is picked up by the timer pass.
    ''' </summary>
    Private prvCatSOLMEVIASend As String = "sent_by_solmevia"
    ''' <summary>
    ''' Interval of 10000 ms. Timers.Timer repeats by default, so the handler stops it first and
    ''' each Start gives one pass.
    ''' </summary>
    Private WithEvents prvSentTimer As New System.Timers.Timer(10000)
    ''' <summary>
    ''' Lock for prvSaveNewFolders, because the timer's Elapsed handler can run on a different
    ''' thread from the button code.
    ''' </summary>
    Private prvObjBlock As New Object
    ''' <summary>
    ''' One flag for every queued folder: the pass uses the value set by the most recent SaveButton
    ''' send.
    ''' </summary>
    Private prvTimerNoAttach As Boolean


    ''' <summary>
    ''' oAp must be set before Class_Initialize because CheckCategories reads categories through it.
    ''' Assigning the WithEvents field also hooks NewMailEx.
    ''' </summary>
    Public Sub New(ByVal whatApp As Microsoft.Office.Interop.Outlook.Application)
        oAp = whatApp
        Class_Initialize()
    End Sub


    Public Sub ClearAllSaveNewFolder()
        SyncLock prvObjBlock
            prvSaveNewFolders.Clear()
        End SyncLock
    End Sub


    ''' <summary>
    ''' A folder with an empty path is ignored. The existence check keeps SortedList.Add from
    ''' throwing on a key that is already queued.
    ''' </summary>
    Public Sub AddSaveNewFolder(ByVal whatFolder As MAPIFolder)
        Dim folderKey As String = whatFolder.FullFolderPath.Trim.ToLower

        If folderKey.Length = 0 Then
            Exit Sub
        End If

        If SaveNewFolderExists(whatFolder) = True Then
            Exit Sub
        End If

        SyncLock prvObjBlock
            prvSaveNewFolders.Add(folderKey, whatFolder.EntryID)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Matching uses the same trimmed, lowercased path as AddSaveNewFolder, so "\\Box\Inbox\X " and
    ''' "\\box\inbox\x" count as one folder.
    ''' </summary>
    Public Function SaveNewFolderExists(ByVal whatFolder As MAPIFolder) As Boolean
        Dim folderKey As String = whatFolder.FullFolderPath.Trim.ToLower
        Dim result As Boolean

        SyncLock prvObjBlock
            result = prvSaveNewFolders.ContainsKey(folderKey)
        End SyncLock

        Return result
    End Function


    ''' <summary>
    ''' Returns the Inbox subfolder named by the button, creating it when missing. Returns Nothing
    ''' when an argument is Nothing, the name is empty, or the mail already sits in that folder; the
    ''' last case sets isInSOLMEVIAFolder to True. Throws when the folder cannot be created.
    ''' </summary>
    Private Function CheckFolderToSave(ByVal whatBtn As OutlookButtonInfo, ByVal whatEmail As MailItem, ByRef isInSOLMEVIAFolder As Boolean) As MAPIFolder
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Start checking GALTAFEN folder for moving email.")
        isInSOLMEVIAFolder = False
        If whatBtn Is Nothing OrElse whatEmail Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Checking GALTAFEN folder for moving email failed. Either button info or email are nothing")
            Return Nothing
        End If

        Dim curFolder As MAPIFolder = whatEmail.Parent
        ' For a draft, when the folder shown in the explorer differs from the draft's parent, the
        ' shown folder wins. Its store then decides which Inbox is used. Other mail keeps its parent.
        If oAp.ActiveExplorer IsNot Nothing AndAlso whatEmail.Sent = False Then
            If oAp.ActiveExplorer.CurrentFolder.FullFolderPath.CompareTo(curFolder.FullFolderPath) <> 0 Then
                curFolder = oAp.ActiveExplorer.CurrentFolder
            End If
        End If
        ' The Inbox is taken from the store of the chosen folder, so the target subfolder lives in
        ' the same mailbox as that folder, not in the default one.
        Dim solmeviaInboxFolder As MAPIFolder = curFolder.Store.GetDefaultFolder(OlDefaultFolders.olFolderInbox)

        Dim solmeviaFolder As MAPIFolder = Nothing
        ' The lowercased copy is used only for the emptiness test. The path and the lookups below
        ' use the name trimmed but in its original case.
        Dim solmeviaFolderName As String = whatBtn.SOLMEVIAFolderName.ToLower.Trim
        If solmeviaFolderName.Length = 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Checking GALTAFEN folder for moving email failed. Email folder for the button is not set.")
            Return Nothing
        End If

        ' Example: Inbox "\\Box\Inbox" and button name " Clients " give "\\Box\Inbox\Clients". The
        ' comparison that follows ignores case.
        Dim solmeviaFolderPath As String = solmeviaInboxFolder.FullFolderPath & "\" & whatBtn.SOLMEVIAFolderName.Trim
        If curFolder.FullFolderPath.ToLower.CompareTo(solmeviaFolderPath.ToLower) = 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Checking GALTAFEN folder for moving email failed. Mail already in SOLMEVIA folder")
            isInSOLMEVIAFolder = True
            Return Nothing
        Else
            Dim err As System.Exception = Nothing
            Try
                ' Any exception from this lookup, such as for a missing subfolder, leads to the
                ' creation attempt below.
                solmeviaFolder = solmeviaInboxFolder.Folders(whatBtn.SOLMEVIAFolderName.Trim)
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Checking GALTAFEN folder for moving email finished. Moving email to: " + solmeviaFolder.FullFolderPath.Trim)
            Catch ex As System.Exception
                err = ex
            End Try

            If err IsNot Nothing Then
                err = Nothing
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "ENGINE", "Missing GALTAFEN folder for moving email. Inbox folder searched: " + solmeviaInboxFolder.FullFolderPath + " for folder: " + whatBtn.SOLMEVIAFolderName.Trim)
                Try
                    solmeviaFolder = solmeviaInboxFolder.Folders.Add(whatBtn.SOLMEVIAFolderName)
                Catch ex As System.Exception
                    err = ex
                End Try

                If err IsNot Nothing Then
                    LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "ENGINE", "Checking GALTAFEN folder for moving email failed. Could not create GALTAFEN folder in Inbox (" + solmeviaInboxFolder.FullFolderPath + "\" + whatBtn.SOLMEVIAFolderName.Trim + "). Reason: " + err.Message)
                    ' SaveButton invokes this before its Try block, so this exception goes past
                    ' it; SaveEmail logs it. Any category saved earlier stays saved.
                    Throw New System.Exception("Cannot create GALTAFEN MAPI Folder!" + vbCrLf + "Reason: " + err.Message)
                End If
            End If
        End If

        Return solmeviaFolder
    End Function 'CheckFolderToSave


    ''' <summary>
    ''' Starts the shared LogsEngine once, with the configured level and path; a later instance
    ''' reuses the running engine. It registers this object as StringsStorage's Inspector, then
    ''' makes sure every needed category exists.
    ''' </summary>
    Private Sub Class_Initialize()
        Dim logsLevel As Integer = StringsStorage.GetInstance.GetLogsLevel
        Dim logsPath As String = StringsStorage.GetInstance.GetLogsPath
        If LogsEngine.GetInstance.IsStarted = False Then
            LogsEngine.GetInstance.StartLogEngine(logsLevel, logsPath)
        End If
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Starting addin")
        StringsStorage.GetInstance.Inspector = Me
        CheckCategories()
    End Sub 'Class_Initialize


    ''' <summary>
    ''' Ensures the session's category list holds the marker and each button's received and sent
    ''' category. Names are compared trimmed and case-insensitively. The GoTo labels skip the Add
    ''' when a match is found or the button's name is empty.
    ''' </summary>
    Private Sub CheckCategories()
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Start checking GALTAFEN email categories.")
        Dim ns As [NameSpace] = oAp.GetNamespace("MAPI")
        Dim CatCount As Integer = ns.Categories.Count
        ' Outlook collections are 1-based, hence 1 To Count.
        For I As Integer = 1 To CatCount
            If Trim(ns.Categories(I).Name.ToLower).CompareTo(prvCatSOLMEVIASend.ToLower) = 0 Then
                GoTo nextCat
            End If
        Next
        ns.Categories.Add(prvCatSOLMEVIASend)

nextCat:

        Dim btns() As OutlookButtonInfo = StringsStorage.GetInstance.GetButtonsInfo.GetElementsWithButtons
        For Each oneButton As OutlookButtonInfo In btns
            ' Re-read because the marker, or the previous button's sent category, may just have
            ' been added.
            CatCount = ns.Categories.Count
            For I As Integer = 1 To CatCount
                ' The marker was just ensured, so the list has at least one entry and this
                ' empty-name check runs on the first iteration.
                If oneButton.Category.Length = 0 Then
                    LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Category " & oneButton.GetButtonId.ToString & " not set")
                    GoTo nextCat2
                End If

                If Trim(ns.Categories(I).Name.ToLower).CompareTo(oneButton.Category.ToLower) = 0 Then
                    LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Found received category " & oneButton.GetButtonId.ToString & ": " & oneButton.Category)
                    GoTo nextCat2
                End If
            Next

            ns.Categories.Add(oneButton.Category)
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Added received category " & oneButton.GetButtonId.ToString & ": " & oneButton.Category)
nextCat2:
            If oneButton.SentCategory.Length = 0 Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Sent category " & oneButton.GetButtonId.ToString & " not set")
                GoTo nextCat3
            End If

            CatCount = ns.Categories.Count
            For I As Integer = 1 To CatCount
                If Trim(ns.Categories(I).Name).ToLower.CompareTo(oneButton.SentCategory.ToLower) = 0 Then
                    LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Found sent category " & oneButton.GetButtonId.ToString & ": " & oneButton.SentCategory)
                    GoTo nextCat3
                End If
            Next I

            ns.Categories.Add(oneButton.SentCategory)
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Added sent category " & oneButton.GetButtonId.ToString & ": " & oneButton.SentCategory)
nextCat3:

        Next 'For Each oneButton As OutlookButtonInfo
    End Sub


    ''' <summary>
    ''' Picks which category a mail gets. An unsent item counts as sent, since it is about to go
    ''' out. A sent item counts only when its sender address equals the current user's. Example: an
    ''' incoming message from someone else returns False and receives the button's Category.
    ''' </summary>
    Public Function IsMailSentEx(ByVal mItem As MailItem) As Boolean
        If mItem.Sent = True Then
            If mItem.Sender.Address = oAp.Session.CurrentUser.Address Then
                Return True
            End If
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Unlike IsMailSentEx, an unsent item returns False here. This decides the "S"/"R" direction
    ''' and which address goes into the file name.
    ''' </summary>
    Public Function isMailSent(ByVal mItem As MailItem) As Boolean
        If mItem.Sent = True Then
            If mItem.Sender.Address = oAp.Session.CurrentUser.Address Then
                Return True
            End If
            Return False
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Percent-encodes a string character by character using Asc codes. Letters, digits and "- . _
    ''' ~ @ [ ]" and the space pass through unchanged; anything else becomes "%" plus its hex code.
    ''' Example: "(" (40) becomes "%28" and ":" (58) becomes "%3A".
    ''' </summary>
    Public Function URLEncode(ByVal StringVal As String, ByVal SpaceAsPlus As Boolean) As String
        Dim StringLen As Integer = Len(StringVal)

        If StringLen = 0 Then
            Return ""
        End If

        Dim TempAns As String = ""
        Dim CurChr As String
        Dim Unicode As Integer

        Dim Counter As Integer
        Dim KeepChr As Boolean

        Dim AddSpace As String
        If SpaceAsPlus = True Then
            AddSpace = "+"
        Else
            AddSpace = "%20"
        End If

        For Counter = 0 To StringLen - 1
            CurChr = StringVal.Substring(Counter, 1)
            Unicode = Asc(CurChr)

            Select Case Unicode
                Case 48 To 57     '0 - 9 
                    KeepChr = True
                Case 65 To 90     'A - Z 
                    KeepChr = True
                Case 97 To 122     'a - z 
                    KeepChr = True
                Case 45, 46, 95, 126, 32, 64, 91, 93      '- . _ ~ <space> @ [ ] 
                    KeepChr = True
                Case Else     'Change to %XY (X, Y are hex digits) 
                    KeepChr = False
            End Select

            If KeepChr = True Then
                TempAns = TempAns & CurChr
            Else
                If Unicode = 32 Then
                    TempAns = TempAns & AddSpace
                ElseIf Unicode >= 0 AndAlso Unicode <= 15 Then
                    TempAns = TempAns & "%" & "0" & Hex(Unicode)
                Else
                    TempAns = TempAns & "%" & Hex(Unicode)
                End If
            End If

        Next
        Return TempAns
    End Function 'URLEncode


    ''' <summary>
    ''' Builds "Subject [address (time) S|R]", encodes it and appends ".msg" inside whatSavePath.
    ''' The address is cut to 50 characters and the subject to 70. Sent mail uses the first
    ''' recipient's address, or "" when there is none. Received mail uses the sender's address. The
    ''' same name is used whether the content is later written as EML or MSG.
    ''' </summary>
    Private Function GetEmailFileName(ByVal whatEmail As MailItem, ByVal whatSavePath As String) As String
        Dim Dir As String, Email As String
        Dim msgFileName As String

        Dim isSent As Boolean = isMailSent(whatEmail)
        If isSent = True Then
            Dir = "S"
            If whatEmail.Recipients.Count > 0 Then
                Dim rc As Recipient = whatEmail.Recipients.Item(1)
                Email = rc.Address
            Else
                Email = ""
            End If
        Else
            Dir = "R"
            Email = whatEmail.SenderEmailAddress
        End If

        If Email.Length > 50 Then Email = Email.Substring(0, 50).Trim
        Dim ReceivedTime As String = "(" & dateToFileNameText(whatEmail.ReceivedTime) & ")"

        Dim Subject As String
        If whatEmail.Subject Is Nothing Then
            Subject = ""
        Else
            Subject = whatEmail.Subject.Trim
        End If

        If Subject.Length > 70 Then
            Subject = whatEmail.Subject.Substring(0, 70).Trim
        End If
        msgFileName = Subject & " [" & Email & " " & ReceivedTime & " " & Dir & "]"
        ' ".msg" is appended after encoding, so its dot is never escaped.
        msgFileName = URLEncode(msgFileName, False) & ".msg"

        GetEmailFileName = whatSavePath
        If GetEmailFileName.EndsWith(Path.DirectorySeparatorChar) = False Then GetEmailFileName = GetEmailFileName & Path.DirectorySeparatorChar
        GetEmailFileName = GetEmailFileName & msgFileName

        ' On a collision a counter is put in front of the name, starting at 0: "0name.msg", then
        ' "1name.msg", until a free name is found.
        If File.Exists(GetEmailFileName) = True Then
            Dim I As Integer
            Do
                GetEmailFileName = whatSavePath
                If GetEmailFileName.EndsWith(Path.DirectorySeparatorChar) = False Then GetEmailFileName = GetEmailFileName & Path.DirectorySeparatorChar
                GetEmailFileName = GetEmailFileName & I.ToString.Trim & msgFileName
                If File.Exists(GetEmailFileName) = False Then Exit Do
                I = I + 1
            Loop
        End If
    End Function 'GetEmailFileName


    ''' <summary>
    ''' "hh" is the 12-hour clock with no AM/PM marker. The colons become "%3A" once URLEncode runs.
    ''' </summary>
    Private Function dateToFileNameText(whatDate As Date) As String
        Dim strTemp As String
        strTemp = Format(whatDate, "dd.MM.yyyy hh:mm:ss")

        Return strTemp
    End Function

    ''' <summary>
    ''' Unless SaveAsMSG is set, writes EML through clsSMTPServer.SaveEmail first. A False result or
    ''' an exception from it falls back to Outlook's MSG SaveAs under the same name. An MSG failure
    ''' is logged and shown in a message box, not rethrown. Exceptions from GetEmailFileName still
    ''' reach the caller.
    ''' </summary>
    Private Sub SaveEmailToFile(ByVal whatEmail As MailItem, ByVal whatPath As String, ByVal whatIgnoreAttach As Boolean)
        Dim emlFileName As String
        Dim err As System.Exception = Nothing
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "FILE_SAVE", "Start saving email to file")
        emlFileName = GetEmailFileName(whatEmail, whatPath)
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "FILE_SAVE", "File name: " + emlFileName)
        If emlFileName.Length > 0 Then
            Dim hasSavedToEml As Boolean
            If StringsStorage.GetInstance.SaveAsMSG = False Then
                Try
                    hasSavedToEml = clsSMTPServer.GetInstance.SaveEmail(whatEmail, emlFileName, whatIgnoreAttach)
                Catch ex As System.Exception
                    err = ex
                End Try

                If err IsNot Nothing Then
                    LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "FILE_SAVE", "Failed to save email as EML file. Reason: " + err.Message)
                    err = Nothing
                Else
                    If hasSavedToEml = True Then
                        Exit Sub
                    End If
                End If
            End If
            Try
                whatEmail.SaveAs(emlFileName, OlSaveAsType.olMSG)
            Catch ex As System.Exception
                err = ex
            End Try

            If err IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "FILE_SAVE", err.Message)
                MsgBox(My.Resources.strings.error_save_email + vbCrLf + My.Resources.strings.error_reason + err.Message, vbCritical, My.Resources.strings.error_title)
            Else
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "FILE_SAVE", "Saved email as msg (Save to eml failed)")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the shared log engine. A later instance restarts it, because Class_Initialize checks
    ''' IsStarted.
    ''' </summary>
    Friend Sub Class_Terminate()
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "ENGINE", "Addin is stopping")
        LogsEngine.GetInstance.StopLogEngine()
    End Sub 'Class_Terminate


    Public Sub SaveTabButton(ByVal whatId As Integer)
    End Sub


    ''' <summary>
    ''' Path for incoming mail from NewMailEx. It adds the matching category, saving the item only
    ''' when that changed, and resolves the target folder. An unsent item is sent with the bare
    ''' marker, and no file is written for it. Otherwise the mail is moved and then written to
    ''' SavePath. Every error is logged only; no message box is shown.
    ''' </summary>
    Public Sub SaveEmail(ByVal whatEmail As MailItem, ByVal whatInfo As OutlookButtonInfo, ByVal whatWithNoAttach As Boolean)
        Dim err As System.Exception = Nothing
        Dim curCat As String
        Dim isSent As Boolean = IsMailSentEx(whatEmail)
        If isSent = True Then
            curCat = whatInfo.SentCategory
        Else
            curCat = whatInfo.Category
        End If
        Dim strCurCats As String = whatEmail.Categories
        Dim isCatChanged As Boolean = False
        If Len(strCurCats) = 0 Then
            strCurCats = curCat
            whatEmail.Categories = strCurCats
            isCatChanged = True
        Else
            ' A substring test, case-insensitive: category "Work" counts as present when
            ' "Workshop" is already set, and is not added.
            If InStr(1, strCurCats, curCat, vbTextCompare) < 1 Then
                strCurCats = strCurCats & "," & curCat
                whatEmail.Categories = strCurCats
                isCatChanged = True
            End If
        End If
        If isCatChanged = True Then
            whatEmail.Save()
            isCatChanged = False
        End If
        Dim isFromSOLMEVIAFolder As Boolean
        Dim destFolder As MAPIFolder = Nothing
        Try
            destFolder = CheckFolderToSave(whatInfo, whatEmail, isFromSOLMEVIAFolder)
            If whatEmail.Sent = False Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "NewMail", "Saving not sent email.")
                ' Redirects the sent copy into the button's folder rather than Sent Items, unless
                ' the draft already sits in that folder.
                If destFolder IsNot Nothing AndAlso isFromSOLMEVIAFolder = False Then whatEmail.SaveSentMessageFolder = destFolder
                If whatEmail.Categories.Length = 0 Then
                    whatEmail.Categories = prvCatSOLMEVIASend
                Else
                    whatEmail.Categories = whatEmail.Categories & "," & prvCatSOLMEVIASend
                End If
                whatEmail.Send()
                Exit Sub
            End If

            If destFolder IsNot Nothing AndAlso isFromSOLMEVIAFolder = False Then
                ' Move returns the item in its new folder, so the variable is replaced and the
                ' file is written from the moved copy.
                whatEmail = whatEmail.Move(destFolder)
            End If

        Catch ex As System.Exception
            err = ex
        End Try

        ' A folder or send failure stops here, so no file is written for that mail.
        If err IsNot Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "NewMail", err.Message)
            Exit Sub
        End If

        If whatInfo.SavePath.Length > 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "NewMail", "Saving email to file.")
            Try
                SaveEmailToFile(whatEmail, whatInfo.SavePath, whatWithNoAttach)
            Catch ex As System.Exception
                err = ex
            End Try

            If err IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "NewMail", "Failed to save message to file! Reason: " + err.Message)
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' User path: checks the button's config and save directory, then picks the open inspector's
    ''' mail or else the first selected explorer item. It applies the category and resolves the
    ''' target folder. A draft is sent and saved later by the timer; any other mail is moved and
    ''' written to disk now. Config and selection failures show a message box as well as a log
    ''' entry.
    ''' </summary>
    Public Sub SaveButton(ByVal whatBtnId As Integer, ByVal whatWithNoAttach As Boolean)
        Dim err As System.Exception = Nothing
        Dim procName As String = "SaveButton" + whatBtnId.ToString
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Button pressed.")

        Dim saveButtonInfo As OutlookButtonInfo = StringsStorage.GetInstance.GetButtonsInfo.GetElementById(whatBtnId)
        If saveButtonInfo Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Missing info for button.")
            MsgBox(My.Resources.strings.error_failed_to_save_galtafen + vbCrLf + My.Resources.strings.error_reason_missing_from_config, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        If saveButtonInfo.SavePath.Length = 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Missing saving path")
            MsgBox(My.Resources.strings.error_failed_to_save_galtafen + vbCrLf + My.Resources.strings.error_reason_missing_from_config, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        ' The save directory is created on demand. Failure to create it is reported as a
        ' configuration error.
        If Directory.Exists(saveButtonInfo.SavePath) = False Then
            Try
                Directory.CreateDirectory(saveButtonInfo.SavePath)
            Catch ex As System.Exception
                err = ex
            End Try

            If err IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Saving path could not be created. Reason: " + err.Message)
                MsgBox(My.Resources.strings.error_failed_to_save_galtafen + vbCrLf + My.Resources.strings.error_reason_missing_from_config, vbCritical, My.Resources.strings.error_title)
                Exit Sub
            End If
        End If
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Button pressed 1.")
        Dim selItem As Object = Nothing
        Dim selMailItem As MailItem = Nothing
        ' With no open inspector, only the first selected item is used, even when several are
        ' selected.
        If oAp.ActiveInspector Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Mail Inspector is nothing")
            If oAp.ActiveExplorer.Selection.Count = 0 Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Active explorer " + oAp.ActiveExplorer.Caption + " has no selected items")
                Exit Sub
            End If

            selItem = oAp.ActiveExplorer.Selection.Item(1)
            selMailItem = TryCast(selItem, MailItem)
        Else
            If oAp.ActiveInspector.CurrentItem IsNot Nothing AndAlso TypeOf oAp.ActiveInspector.CurrentItem Is MailItem Then
                selMailItem = CType(oAp.ActiveInspector.CurrentItem, MailItem)
            Else
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Current item of mail inspector is not mailitem")
            End If

        End If

        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Button pressed 3.")
        ' Also covers an open inspector showing a non-mail item: the explorer selection is tried
        ' next.
        If selMailItem Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "MailItem is nothing. Trying to load from active explorer")
            If oAp.ActiveExplorer.Selection.Count > 0 Then
                selItem = oAp.ActiveExplorer.Selection.Item(1)
                selMailItem = TryCast(selItem, MailItem)
            End If

        End If
        If selMailItem Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Missing MailItem")
            MsgBox(My.Resources.strings.error_selected_item, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        Dim curCat As String
        Dim isSent As Boolean = IsMailSentEx(selMailItem)
        If isSent = True Then
            curCat = saveButtonInfo.SentCategory
        Else
            curCat = saveButtonInfo.Category
        End If
        Dim strCurCats As String = selMailItem.Categories
        Dim isCatChanged As Boolean = False
        If Len(strCurCats) = 0 Then
            strCurCats = curCat
            selMailItem.Categories = strCurCats
            isCatChanged = True
        Else
            If InStr(1, strCurCats, curCat, vbTextCompare) < 1 Then
                strCurCats = strCurCats & "," & curCat
                selMailItem.Categories = strCurCats
                isCatChanged = True
            End If
        End If
        If isCatChanged = True Then
            selMailItem.Save()
            isCatChanged = False
        End If
        Dim isFromSOLMEVIAFolder As Boolean
        Dim destFolder As MAPIFolder = CheckFolderToSave(saveButtonInfo, selMailItem, isFromSOLMEVIAFolder)
        Try
            If selMailItem.Sent = False Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Saving not sent email.")
                ' When destFolder is Nothing, Outlook's own sent folder is kept. That default
                ' folder is what gets queued below.
                If destFolder IsNot Nothing AndAlso isFromSOLMEVIAFolder = False Then selMailItem.SaveSentMessageFolder = destFolder
                If selMailItem.Categories.Length = 0 Then
                    ' Marker plus button id, for example "sent_by_solmevia_3". The timer pass reads
                    ' the id after the last underscore to find that button's SavePath.
                    selMailItem.Categories = prvCatSOLMEVIASend & "_" & whatBtnId.ToString.Trim
                Else
                    selMailItem.Categories = selMailItem.Categories & "," & prvCatSOLMEVIASend & "_" & whatBtnId.ToString.Trim
                End If
                selMailItem.Send()
                ' The sent copy only appears in destFolder (else in Sent Items) after Outlook
                ' finishes sending. So the folder is queued here and the file is written by the
                ' delayed timer pass.
                AddSaveNewFolder(If(destFolder, oAp.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)))
                ' The flag is read later on the timer thread. A second send before the pass
                ' overwrites it for every queued folder.
                prvTimerNoAttach = whatWithNoAttach
                prvSentTimer.Start()
                Exit Sub
            End If

            If destFolder IsNot Nothing AndAlso isFromSOLMEVIAFolder = False Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Moving email to SOLMEVIA folder: " + destFolder.FullFolderPath)
                ' Move returns the relocated item, which the file save below must use.
                selMailItem = selMailItem.Move(destFolder)
            Else
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Email not to be moved to SOLMEVIA folder")
            End If
        Catch ex As System.Exception
            err = ex
        End Try

        If err IsNot Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, err.Message)
            MsgBox(My.Resources.strings.error_selected_item + vbCrLf + My.Resources.strings.error_reason + err.Message, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        ' SavePath was checked as non-empty at the top, so this test always passes here.
        If saveButtonInfo.SavePath.Length > 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, procName, "Saving email to file.")
            Try
                SaveEmailToFile(selMailItem, saveButtonInfo.SavePath, whatWithNoAttach)
            Catch ex As System.Exception
                err = ex
            End Try

            If err IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, procName, "Failed to save message to file! Reason: " + err.Message)
                MsgBox(My.Resources.strings.error_selected_item + vbCrLf + My.Resources.strings.error_reason + err.Message, vbCritical, My.Resources.strings.error_title)
                Exit Sub
            End If
        End If
    End Sub 'SaveButton 


    ''' <summary>
    ''' Runs for each batch of newly arrived items when the option is on. SaveNewMailButtonId below
    ''' zero means no button is configured. That is reported to the user with a message box on every
    ''' event.
    ''' </summary>
    Private Sub oAp_NewMailEx(ByVal EntryIDCollection As String) Handles oAp.NewMailEx
        LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "NEW_MAIL", "NewMailEx event started")

        If StringsStorage.GetInstance.SaveNewMailsToSOLMEVIA = False Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Diagnostic, "NEW_MAIL", "Save new mails flag is not set")
            Exit Sub
        End If

        If StringsStorage.GetInstance.SaveNewMailButtonId < 0 Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "NEW_MAIL", "New mails path is not set")
            MsgBox(My.Resources.strings.error_failed_to_save_galtafen + vbCrLf + My.Resources.strings.error_reason_missing_from_config, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        Dim EntryIDItems() As String
        Dim varEntryID As String
        Dim I As Integer
        Dim lngCount As Integer

        Dim saveButtonInfo As OutlookButtonInfo = StringsStorage.GetInstance.GetButtonsInfo.GetElementById(StringsStorage.GetInstance.SaveNewMailButtonId)
        If saveButtonInfo Is Nothing Then
            LogsEngine.GetInstance.LogMessage(LogsEngine.ELogLevel.Warning, "NEW_MAIL", "Missing info for button.")
            MsgBox(My.Resources.strings.error_failed_to_save_galtafen + vbCrLf + My.Resources.strings.error_reason_missing_from_config, vbCritical, My.Resources.strings.error_title)
            Exit Sub
        End If

        ' Outlook passes EntryIDs comma-separated. Example: "A,B" splits into two entries, so
        ' UBound is 1 and the loop runs 0 to 1.
        EntryIDItems = Split(EntryIDCollection, ",")
        lngCount = UBound(EntryIDItems)

        For I = LBound(EntryIDItems) To lngCount
            varEntryID = EntryIDItems(I)
            Dim objMsg As Object = oAp.Session.GetItemFromID(varEntryID)
            ' Non-mail items, such as meeting requests, are passed over.
            If TypeOf objMsg Is MailItem Then
                Dim msgItem As MailItem = CType(objMsg, MailItem)
                SaveEmail(msgItem, saveButtonInfo, False)
            End If
        Next 'For I = LBound(EntryIDItems)
    End Sub 'NewMailEx


    ''' <summary>
    ''' Delayed pass for sent drafts. For each queued folder it walks the items newest-modified
    ''' first and handles the leading run that carries the marker. Each match has its marker removed
    ''' and is written to the SavePath of the button whose id the marker holds. The walk stops at
    ''' the first mail without the marker.
    ''' </summary>
    Private Sub prvSentTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles prvSentTimer.Elapsed
        prvSentTimer.Stop()
        Dim foldersList() As String
        ' Snapshot and clear under one lock. ClearAllSaveNewFolder takes the same lock again,
        ' which SyncLock allows on the same thread. Folders queued after this point, and folders
        ' whose sent copy is not there yet, wait for the next pass.
        SyncLock prvObjBlock
            foldersList = prvSaveNewFolders.Values.ToArray
            ClearAllSaveNewFolder()
        End SyncLock

        For Each oneFolder As String In foldersList
            Dim saveFlt As MAPIFolder = oAp.GetNamespace("MAPI").GetFolderFromID(oneFolder)
            If saveFlt Is Nothing Then Continue For
            Dim fltItems As Items = saveFlt.Items
            Dim isSaved As Boolean = False
            ' Descending by modification time, so the freshly sent copies come first. Iterating
            ' fltItems, the object that was sorted, keeps that order.
            fltItems.Sort("[LastModificationTime]", True)

            For Each tempItem As Object In fltItems
                If TypeOf tempItem Is MailItem Then
                    Dim tempMail As MailItem = CType(tempItem, MailItem)
                    ' IndexOf here is case-sensitive and matches the marker anywhere in the
                    ' category string.
                    Dim catPos As Integer = tempMail.Categories.IndexOf(prvCatSOLMEVIASend)
                    If catPos >= 0 Then
                        ' Cuts out only the marker entry. Example: "Work,sent_by_solmevia_3,X"
                        ' yields "sent_by_solmevia_3".
                        Dim catDelimit As Integer = tempMail.Categories.IndexOf(",", catPos + 1)
                        Dim curCatName As String
                        If catDelimit >= 0 Then
                            curCatName = tempMail.Categories.Substring(catPos, catDelimit - catPos)
                        Else
                            curCatName = tempMail.Categories.Substring(catPos)
                        End If
                        ' The bare marker "sent_by_solmevia" yields "solmevia", which is not
                        ' numeric, so mails tagged by SaveEmail are skipped.
                        catPos = curCatName.LastIndexOf("_")
                        If catPos < 0 Then Continue For
                        Dim buttonIDstr As String = curCatName.Substring(catPos + 1).Trim
                        If buttonIDstr.Length = 0 OrElse Not IsNumeric(buttonIDstr) Then Continue For
                        Dim buttonId As Integer
                        buttonId = CInt(buttonIDstr)
                        Dim btnInfo As OutlookButtonInfo = StringsStorage.GetInstance.GetButtonsInfo.GetElementById(buttonId)
                        If btnInfo Is Nothing Then Continue For
                        ' ",name" is removed first and the bare name second, which covers the
                        ' marker in the middle or at the end. Example: "Work,sent_by_solmevia_3"
                        ' becomes "Work".
                        tempMail.Categories = tempMail.Categories.Replace("," + curCatName, "").Replace(curCatName, "")
                        ' Saved before writing the file, so the stored file no longer carries the
                        ' marker.
                        tempMail.Save()
                        SaveEmailToFile(tempMail, btnInfo.SavePath, prvTimerNoAttach)
                        isSaved = True
                    Else
                        ' The first mail without the marker ends the scan of this folder; older
                        ' items are not examined.
                        Exit For
                    End If
                End If
            Next

            ' Sending can take longer than the delay: the folder is queued again for another pass.
            If isSaved = False Then
                ' A folder with nothing saved is re-queued and the timer restarted, so it is
                ' polled every ten seconds until a marked mail appears.
                AddSaveNewFolder(saveFlt)
                prvSentTimer.Start()
            End If
        Next
    End Sub

End Class
