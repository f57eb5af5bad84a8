Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Net.Mail

Public Class clsSMTPServer
    Private Shared prvInstance As clsSMTPServer
    ''' <summary>
    ''' The pickup path is copied into this client once, when the instance is built.
    ''' </summary>
    Private prvServer As SmtpClient

    ''' <summary>
    ''' MAPI property tags in the schema form that PropertyAccessor.GetProperty takes.
    ''' </summary>
    Private Const PR_ATTACH_CONTENT_ID As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"
    Private Const PR_ATTACHMENT_HIDDEN As String = "http://schemas.microsoft.com/mapi/proptag/0x7FFE000B"

    Private Sub New()
        prvServer = New SmtpClient
        prvServer.PickupDirectoryLocation = StringsStorage.GetInstance.GetSMTPPickupPath
        ' With this delivery method, Send writes the message as a .eml file with a generated name
        ' in the pickup folder and opens no network connection.
        prvServer.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
    End Sub
    Public Shared Function GetInstance() As clsSMTPServer
        If prvInstance Is Nothing Then prvInstance = New clsSMTPServer
        Return prvInstance
    End Function

    ''' <summary>
    ''' Failures are logged at level 2 and not raised, so SaveEmail carries on. A folder that is
    ''' still missing then shows up as a later failure there.
    ''' </summary>
    Private Sub CreateSMTPDirectories()
        Dim myEx As Exception

        If IO.Directory.Exists(StringsStorage.GetInstance.GetSMTPPickupPath) = False Then
            Try
                IO.Directory.CreateDirectory(StringsStorage.GetInstance.GetSMTPPickupPath)
            Catch ex As Exception
                myEx = ex
            End Try
            If myEx IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to create directory for SMTP: " & StringsStorage.GetInstance.GetSMTPPickupPath)
                LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Error: " & myEx.Message)
                ' Reset so the temp folder's check below starts without the earlier error.
                myEx = Nothing
            End If
        End If

        If IO.Directory.Exists(StringsStorage.GetInstance.GetSMTPTempPath) = False Then
            Try
                IO.Directory.CreateDirectory(StringsStorage.GetInstance.GetSMTPTempPath)
            Catch ex As Exception
                myEx = ex
            End Try
            If myEx IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to create directory for SMTP: " & StringsStorage.GetInstance.GetSMTPTempPath)
                LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Error: " & myEx.Message)
                myEx = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Empties the temp folder left by earlier saves. Files or folders that cannot be deleted, for
    ''' example because they are still open, are silently left.
    ''' </summary>
    Private Sub CleanSaveTempDirtectory()
        Dim myPath As String = StringsStorage.GetInstance.GetSMTPTempPath
        Dim myDirInfo As New IO.DirectoryInfo(myPath)
        Dim myFileInfo As IO.FileInfo
        Dim myDirVar As IO.DirectoryInfo
        Dim myEx As Exception

        For Each myFileInfo In myDirInfo.GetFiles
            Try
                myFileInfo.Delete()
            Catch ex As Exception
                myEx = ex
            End Try
        Next

        For Each myDirVar In myDirInfo.GetDirectories
            Try
                myDirVar.Delete(True)
            Catch ex As Exception

            End Try
        Next

    End Sub
    Public Function SaveEmail(whatEmail As Outlook.MailItem, ByVal whatFileName As String, whatIgnoreAttach As Boolean) As Boolean
        Dim myMail As MailMessage
        Dim myAtch As Outlook.Attachment
        Dim myFileOutlook As String
        Dim myEx As Exception
        Dim myRecip As Outlook.Recipient
        Dim myAddress As String
        Dim myAddressA As List(Of String)
        ' Prefix for this save's attachment folder: the current time to the second plus an
        ' underscore. A counter is added to it below.
        Dim myPath As String = Now.ToString("yyyyMMddHHmmss") & "_"
        Dim myAllFiles As String()
        Dim myFileWalk As String
        Dim myHasAttach As Boolean
        Dim myDirIndex As Integer
        Dim myAttachment As Attachment
        Dim myContentId As String
        Dim myTempPath As String

        LogsEngine.GetInstance.LogMessage(5, "CONVERT_TO_EML", "Start saving email as EML: " & whatFileName)

        CreateSMTPDirectories()
        CleanSaveTempDirtectory()
        myTempPath = StringsStorage.GetInstance.GetSMTPTempPath

        ' Old .eml files are cleared out first because the file Send produces has a generated
        ' name. Afterwards, the first .eml found is taken as the new one.
        Try
            myAllFiles = IO.Directory.GetFiles(StringsStorage.GetInstance.GetSMTPPickupPath, "*.eml")
        Catch ex As Exception
            myAllFiles = New String() {}
        End Try

        For Each myFileWalk In myAllFiles
            Try
                IO.File.Delete(myFileWalk)
            Catch ex As Exception

            End Try
        Next

        myMail = New MailMessage

        ' One recipient may expand to several addresses, as a distribution list does. Blank or
        ' missing addresses are skipped. The recipient type picks To, CC or Bcc, and an originator
        ' becomes the Sender.
        For Each myRecip In whatEmail.Recipients
            myAddressA = GetSMTPAddress(myRecip.AddressEntry)

            If myAddressA.Count = 0 Then Continue For

            For Each myAddress In myAddressA
                If myAddress Is Nothing Then Continue For
                myAddress = myAddress.Trim
                If myAddress.Length = 0 Then Continue For

                If myRecip.Type = Outlook.OlMailRecipientType.olCC Then
                    myMail.CC.Add(myAddress)
                ElseIf myRecip.Type = Outlook.OlMailRecipientType.olTo Then
                    myMail.[To].Add(myAddress)
                ElseIf myRecip.Type = Outlook.OlMailRecipientType.olBCC Then
                    myMail.Bcc.Add(myAddress)
                ElseIf myRecip.Type = Outlook.OlMailRecipientType.olOriginator Then
                    myMail.Sender = New MailAddress(myAddress)
                End If
            Next
        Next

        ' From ends up as the last non-empty sender address. Sender keeps an originator set above;
        ' otherwise it takes the first such address.
        myAddressA = GetSMTPAddress(whatEmail.Sender)
        For Each myAddress In myAddressA
            myAddress = myAddress.Trim
            If myAddress.Length > 0 Then
                If myMail.Sender Is Nothing Then myMail.Sender = New MailAddress(myAddress)
                myMail.From = New MailAddress(myAddress)
            End If
        Next

        myMail.Subject = whatEmail.Subject

        ' HTML mail keeps its HTML body. Any other format, including rich text, is saved as the
        ' plain-text Body.
        If whatEmail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
            myMail.IsBodyHtml = True
            myMail.Body = whatEmail.HTMLBody
        Else
            myMail.IsBodyHtml = False
            myMail.Body = whatEmail.Body
        End If

        ' Attachments are copied only when the item has some and the caller did not ask to leave
        ' them out.
        If whatEmail.Attachments.Count > 0 AndAlso whatIgnoreAttach = False Then
            myHasAttach = True
            ' Finds the first free counter: a save in the same second as one whose folder still
            ' exists gets "_2" instead of "_1". The resulting path is the temp path plus prefix,
            ' counter and a backslash.
            For myDirIndex = 1 To 10000
                If IO.Directory.Exists(myTempPath & myPath & myDirIndex.ToString.Trim) Then

                Else
                    myPath = myTempPath & myPath & myDirIndex.ToString.Trim & "\"
                    Exit For
                End If
            Next

            IO.Directory.CreateDirectory(myPath)

            For Each myAtch In whatEmail.Attachments
                myFileOutlook = myAtch.FileName

                Try
                    ' Each attachment is written to the temp folder through Outlook and then read
                    ' back as a System.Net.Mail attachment. The first failure to save or load one
                    ' aborts the conversion and returns False. Its leftover folder is removed by
                    ' the next save's temp cleanup.
                    myAtch.SaveAsFile(myPath & myFileOutlook)
                Catch ex As Exception
                    myEx = ex
                End Try

                If myEx IsNot Nothing Then
                    LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to save attachment to TEMP. Attachment file name: " & myFileOutlook)
                    LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Error: " & myEx.Message)
                    myEx = Nothing
                    Return False
                End If

                Try
                    myAttachment = New Attachment(myPath & myFileOutlook)

                    ' The MAPI content ID is carried over so that "cid:" references in the
                    ' HTML body still point at inline attachments. An ordinary attachment has
                    ' none, and GetProperty throws for it.
                    myContentId = ""
                    Try
                        myContentId = CStr(myAtch.PropertyAccessor.GetProperty(PR_ATTACH_CONTENT_ID)).Trim
                    Catch ex As Exception

                    End Try
                    myAttachment.ContentId = myContentId

                    myMail.Attachments.Add(myAttachment)
                Catch ex As Exception
                    myEx = ex
                End Try

                If myEx IsNot Nothing Then
                    LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to load attachment from TEMP. Attachment file name: " & myFileOutlook)
                    LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Error: " & myEx.Message)
                    myEx = Nothing
                    Return False
                End If
            Next

        End If

        ' Custom headers carry the creation and received times in day-month-year form. Reading the
        ' received time is guarded, so a failure there drops only that header.
        myMail.Headers.Set("DateCreated", whatEmail.CreationTime.ToString("dd MMM yyyy HH:mm:ss"))
        Try
            myMail.Headers.Set("DateReceived", whatEmail.ReceivedTime.ToString("dd MMM yyyy HH:mm:ss"))
        Catch ex As Exception

        End Try

        ' The Date header uses the creation time, not the received time, in the RFC 1123 form that
        ' mail readers expect: English names and the zone, such as "Thu, 05 Mar 2026 10:00:00 GMT".
        myMail.Headers.Set("Date", whatEmail.CreationTime.ToUniversalTime.ToString("r"))

        Try
            ' A failed write is remembered, not returned at once, so the message and the temp
            ' folder are still released first.
            prvServer.Send(myMail)
        Catch ex As Exception
            myEx = ex
        End Try
        ' Closes the attachments' files, so that their folder can be removed.
        myMail.Dispose()

        If myHasAttach = True Then
            Try
                IO.Directory.Delete(myPath, True)
            Catch ex As Exception
            End Try
        End If

        If myEx IsNot Nothing Then
            LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to save EML file. Reason: " & myEx.Message)
            myEx = Nothing
            Return False
        End If

        Try
            myAllFiles = IO.Directory.GetFiles(StringsStorage.GetInstance.GetSMTPPickupPath, "*.eml")
        Catch ex As Exception
            myEx = ex
        End Try

        If myEx IsNot Nothing Then
            LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to query SMTP Pickup folder for EML files. Reason: " & myEx.Message)
            myEx = Nothing
            Return False
        End If

        ' No .eml in the pickup folder means Send produced nothing there, and this is reported as
        ' a failure.
        If myAllFiles.Length = 0 Then
            LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to find EML file in SMTP Pickup folder.")
            Return False
        End If

        ' The pickup folder was emptied of .eml files before Send, so the first file listed is
        ' taken as the one just written.
        myFileOutlook = myAllFiles(0)

        ' Replaces the last three characters of the requested name, so "C:\Saved\Mail.msg" becomes
        ' "C:\Saved\Mail.eml".
        whatFileName = whatFileName.Substring(0, whatFileName.Length - 3) & "eml"

        ' An existing file of that name is deleted so Move can take its place. If that delete
        ' fails, it is only logged; the Move below then fails and returns False.
        If IO.File.Exists(whatFileName) Then
            Try
                IO.File.Delete(whatFileName)
            Catch ex As Exception
                myEx = ex
            End Try

            If myEx IsNot Nothing Then
                LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to delete previous EML file from GALTAFEN folder. Reason: " & myEx.Message)
                myEx = Nothing
            End If
        End If

        Try
            IO.File.Move(myFileOutlook, whatFileName)
        Catch ex As Exception
            myEx = ex
        End Try

        If myEx IsNot Nothing Then
            LogsEngine.GetInstance.LogMessage(2, "CONVERT_TO_EML", "Failed to move EML file from SMTP Pickup folder to GALTAFEN folder. Reason: " & myEx.Message)
            myEx = Nothing
            Return False
        End If

        LogsEngine.GetInstance.LogMessage(5, "CONVERT_TO_EML", "Converted email to EML and moved to GALTAFEN folder.")

        Return True
    End Function
    ''' <summary>
    ''' Returns an empty list, never Nothing, for an entry it cannot resolve, so callers loop over
    ''' the result without a check. Entry types other than SMTP, Exchange user and Exchange
    ''' distribution list also yield an empty list.
    ''' </summary>
    Private Function GetSMTPAddress(whatEntry As Outlook.AddressEntry) As List(Of String)
        Dim myRet As New List(Of String)
        Dim myEx As Exception
        Dim myUser As Outlook.ExchangeUser
        Dim myEmail As String
        Dim myExDist As Outlook.ExchangeDistributionList
        Dim myMember As Outlook.AddressEntry
        Dim myAddresses As List(Of String)

        ' A draft's missing Sender or an unresolved recipient has no entry.
        If whatEntry Is Nothing Then Return myRet

        If whatEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olSmtpAddressEntry Then
            If whatEntry.Address Is Nothing Then
            Else
                myRet.Add(whatEntry.Address)
            End If
            Return myRet
        End If

        If whatEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeDistributionListAddressEntry Then
            myExDist = whatEntry.GetExchangeDistributionList
            ' Members are resolved recursively, so nested lists are flattened into their members'
            ' addresses.
            For Each myMember In myExDist.Members
                myAddresses = GetSMTPAddress(myMember)
                myRet.AddRange(myAddresses.ToArray)
            Next
            Return myRet
        End If

        If whatEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry OrElse whatEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
            Try
                myUser = whatEntry.GetExchangeUser
            Catch ex As Exception
                myEx = ex
            End Try

            ' A failed or empty Exchange lookup yields no address rather than an error.
            If myEx IsNot Nothing OrElse myUser Is Nothing Then Return myRet

            Try
                myEmail = myUser.PrimarySmtpAddress
            Catch ex As Exception
                myEx = ex
            End Try

            If myEx IsNot Nothing Then Return myRet

            If myEmail Is Nothing Then
            Else
                myRet.Add(myEmail)
            End If
            Return myRet
        End If

        Return myRet
    End Function
End Class
