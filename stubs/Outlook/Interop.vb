' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), which is not served as a
' package. It holds only the types and members that the add-in and the host call, and keeps one
' mailbox in memory: folders, mails, the category list and the current user.

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeDistributionListAddressEntry = 1
        olExchangeRemoteUserAddressEntry = 5
        olSmtpAddressEntry = 30
    End Enum

    Public Enum OlSaveAsType
        olMSG = 3
    End Enum

    Public Class Application
        Public Event NewMailEx(EntryIDCollection As String)

        Private prvSession As [NameSpace]
        Private prvExplorer As Explorer
        Private prvInspector As Inspector

        Public Sub New(whatUserAddress As String)
            prvSession = New [NameSpace](whatUserAddress)
            prvExplorer = New Explorer(prvSession.DefaultStore.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
        End Sub

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return prvSession
            End Get
        End Property

        Public Function GetNamespace(Type As String) As [NameSpace]
            ' Type is ignored and any string gives the same session, while Outlook's GetNamespace
            ' accepts only "MAPI".
            Return prvSession
        End Function

        Public Function ActiveExplorer() As Explorer
            Return prvExplorer
        End Function

        ''' <summary>Nothing while no item window is open.</summary>
        Public Function ActiveInspector() As Inspector
            Return prvInspector
        End Function

        ''' <summary>Opens the item in a window, or with Nothing closes the open one.</summary>
        Friend Sub OpenInspector(whatItem As Object)
            prvInspector = If(whatItem Is Nothing, Nothing, New Inspector(whatItem))
        End Sub

        ''' <summary>As Outlook does, it goes on when a handler fails.</summary>
        Friend Sub OnNewMailEx(whatEntryIDs As String)
            Try
                RaiseEvent NewMailEx(whatEntryIDs)
            Catch ex As System.Exception
                Console.Error.WriteLine("NewMailEx handler failed: " & ex.Message)
            End Try
        End Sub
    End Class

    Public Class [NameSpace]
        Private prvCategories As New Categories
        Private prvCurrentUser As Recipient
        Private prvStore As Store

        Friend Sub New(whatUserAddress As String)
            prvCurrentUser = New Recipient(whatUserAddress, OlMailRecipientType.olOriginator)
            prvStore = New Store(Me, "Mailbox")
        End Sub

        Public ReadOnly Property Categories As Categories
            Get
                Return prvCategories
            End Get
        End Property

        Public ReadOnly Property CurrentUser As Recipient
            Get
                Return prvCurrentUser
            End Get
        End Property

        Public ReadOnly Property DefaultStore As Store
            Get
                Return prvStore
            End Get
        End Property

        ''' <summary>Nothing when no folder has that EntryID.</summary>
        Public Function GetFolderFromID(EntryIDFolder As String) As MAPIFolder
            ' Outlook's GetFolderFromID raises an error for an unknown EntryID, whereas this stub
            ' returns Nothing.
            Return prvStore.GetRootFolder.AllFolders.FirstOrDefault(Function(myFolder) myFolder.EntryID = EntryIDFolder)
        End Function

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return prvStore.GetDefaultFolder(FolderType)
        End Function

        Public Function GetItemFromID(EntryIDItem As String) As Object
            For Each myFolder As MAPIFolder In prvStore.GetRootFolder.AllFolders
                For Each myItem As Object In myFolder.ItemList
                    If myItem.EntryID = EntryIDItem Then Return myItem
                Next
            Next
            Throw New COMException("The operation failed. An object could not be found.")
        End Function
    End Class

    Public Class Categories
        Inherits OneBasedList(Of Category)

        Public Function Add(Name As String) As Category
            Dim myCategory As New Category(Name)
            ItemList.Add(myCategory)
            Return myCategory
        End Function
    End Class

    Public Class Category
        Public ReadOnly Property Name As String

        Friend Sub New(whatName As String)
            Name = whatName
        End Sub
    End Class

    Public Class Store
        Private prvSession As [NameSpace]
        Private prvRoot As MAPIFolder
        Private prvDefaults As New Dictionary(Of OlDefaultFolders, MAPIFolder)

        Friend Sub New(whatSession As [NameSpace], whatName As String)
            prvSession = whatSession
            prvRoot = New MAPIFolder(Me, Nothing, whatName)
            prvDefaults(OlDefaultFolders.olFolderInbox) = prvRoot.Folders.Add("Inbox")
            prvDefaults(OlDefaultFolders.olFolderDrafts) = prvRoot.Folders.Add("Drafts")
            prvDefaults(OlDefaultFolders.olFolderSentMail) = prvRoot.Folders.Add("Sent Items")
        End Sub

        Friend ReadOnly Property Session As [NameSpace]
            Get
                Return prvSession
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return prvDefaults(FolderType)
        End Function

        Public Function GetRootFolder() As MAPIFolder
            Return prvRoot
        End Function
    End Class

    Public Class MAPIFolder
        Private prvStore As Store
        Private prvParent As MAPIFolder
        Private prvFolders As Folders
        Private prvItems As New List(Of Object)

        Public ReadOnly Property Name As String
        Public ReadOnly Property EntryID As String = Guid.NewGuid.ToString("N")

        Friend Sub New(whatStore As Store, whatParent As MAPIFolder, whatName As String)
            prvStore = whatStore
            prvParent = whatParent
            Name = whatName
            prvFolders = New Folders(Me)
        End Sub

        ''' <summary>For example \\Mailbox\Inbox\Club.</summary>
        Public ReadOnly Property FullFolderPath As String
            Get
                If prvParent Is Nothing Then Return "\\" & Name
                Return prvParent.FullFolderPath & "\" & Name
            End Get
        End Property

        Public ReadOnly Property Store As Store
            Get
                Return prvStore
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return prvFolders
            End Get
        End Property

        ''' <summary>Each call gives a new collection, which Sort orders on its own.</summary>
        Public ReadOnly Property Items As Items
            Get
                Return New Items(prvItems)
            End Get
        End Property

        Friend ReadOnly Property ItemList As List(Of Object)
            Get
                Return prvItems
            End Get
        End Property

        ''' <summary>This folder and all below it.</summary>
        Friend Function AllFolders() As List(Of MAPIFolder)
            Dim myAll As New List(Of MAPIFolder) From {Me}
            For Each myFolder As MAPIFolder In prvFolders
                myAll.AddRange(myFolder.AllFolders)
            Next
            Return myAll
        End Function

        Friend Sub AddItem(whatItem As Object)
            prvItems.Add(whatItem)
            If TypeOf whatItem Is MailItem Then CType(whatItem, MailItem).Parent = Me
        End Sub
    End Class

    Public Class Folders
        Implements IEnumerable

        Private prvOwner As MAPIFolder
        Private prvList As New List(Of MAPIFolder)

        Friend Sub New(whatOwner As MAPIFolder)
            prvOwner = whatOwner
        End Sub

        ''' <summary>Throws, as Outlook does, when there is no subfolder of that name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As MAPIFolder
            Get
                For Each myFolder As MAPIFolder In prvList
                    ' Index is always read as a name, so a number such as 1 matches only a folder
                    ' named "1". Outlook's Folders.Item also takes a one-based index.
                    If String.Compare(myFolder.Name, CStr(Index), True) = 0 Then Return myFolder
                Next
                Throw New COMException("The attempted operation failed. An object could not be found.")
            End Get
        End Property

        Public Function Add(Name As String) As MAPIFolder
            If prvList.Any(Function(myExisting) String.Compare(myExisting.Name, Name, True) = 0) Then
                Throw New COMException("Cannot create the folder.")
            End If
            Dim myFolder As New MAPIFolder(prvOwner.Store, prvOwner, Name)
            prvList.Add(myFolder)
            Return myFolder
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return prvList.GetEnumerator
        End Function
    End Class

    Public Class Items
        Implements IEnumerable

        Private prvList As List(Of Object)

        Friend Sub New(whatItems As List(Of Object))
            ' The list is copied, so each Items is a snapshot: items added or moved later do not
            ' appear in it. In Outlook, Items reflects the folder's current contents.
            prvList = New List(Of Object)(whatItems)
        End Sub

        ''' <summary>Property is a name in brackets, such as [LastModificationTime].</summary>
        Public Sub Sort([Property] As String, Descending As Boolean)
            Dim myName As String = [Property].Trim("["c, "]"c)

            prvList = prvList.OrderBy(Function(myItem) CallByName(myItem, myName, CallType.Get)).ToList
            If Descending Then prvList.Reverse()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return prvList.GetEnumerator
        End Function
    End Class

    Public Class MailItem
        Public ReadOnly Property EntryID As String = Guid.NewGuid.ToString("N")
        Public Property Parent As Object
        Public Property Sent As Boolean
        Public Property Sender As AddressEntry
        Public Property SenderEmailAddress As String = ""
        Public ReadOnly Property Recipients As New Recipients
        ''' <summary>Outlook's "none" date until the mail is received or sent.</summary>
        Public Property ReceivedTime As Date = #1/1/4501#
        Public Property CreationTime As Date = Now
        Public Property LastModificationTime As Date = Now
        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property HTMLBody As String = ""
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatPlain
        ''' <summary>Comma-separated names, "" when none.</summary>
        Public Property Categories As String = ""
        Public ReadOnly Property Attachments As New Attachments
        Public Property SaveSentMessageFolder As MAPIFolder

        Public Sub Save()
            LastModificationTime = Now
        End Sub

        ''' <summary>
        ''' The sent copy goes to SaveSentMessageFolder, else to Sent Items, sent by the current user.
        ''' </summary>
        Public Sub Send()
            Dim myStore As Store = CType(Parent, MAPIFolder).Store
            Dim myUser As Recipient = myStore.Session.CurrentUser

            Sent = True
            Sender = myUser.AddressEntry
            SenderEmailAddress = myUser.Address
            ReceivedTime = Now
            Move(If(SaveSentMessageFolder, myStore.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)))
            LastModificationTime = Now
        End Sub

        Public Function Move(DestFldr As MAPIFolder) As Object
            CType(Parent, MAPIFolder).ItemList.Remove(Me)
            DestFldr.AddItem(Me)
            Return Me
        End Function

        ''' <summary>Writes the mail in Outlook's MSG format through MsgKit.</summary>
        Public Sub SaveAs(Path As String, Type As OlSaveAsType)
            ' Type is ignored and the file is always written as MSG, while Outlook's SaveAs writes
            ' the format that Type names.
            Using myEmail As New MsgKit.Email(New MsgKit.Sender(SenderEmailAddress, SenderEmailAddress), Subject)
                For Each myRecipient As Recipient In Recipients
                    Select Case myRecipient.Type
                        Case OlMailRecipientType.olCC
                            myEmail.Recipients.AddCc(myRecipient.Address)
                        Case OlMailRecipientType.olBCC
                            myEmail.Recipients.AddBcc(myRecipient.Address)
                        Case Else
                            myEmail.Recipients.AddTo(myRecipient.Address)
                    End Select
                Next
                myEmail.BodyText = Body
                If BodyFormat = OlBodyFormat.olFormatHTML Then myEmail.BodyHtml = HTMLBody
                If Sent Then myEmail.SentOn = ReceivedTime
                For Each myAttachment As Attachment In Attachments
                    myEmail.Attachments.Add(New MemoryStream(myAttachment.Content), myAttachment.FileName)
                Next
                myEmail.Save(Path)
            End Using
        End Sub
    End Class

    Public Class Recipients
        Inherits OneBasedList(Of Recipient)

        Public Function Add(Name As String) As Recipient
            Dim myRecipient As New Recipient(Name, OlMailRecipientType.olTo)
            ItemList.Add(myRecipient)
            Return myRecipient
        End Function
    End Class

    Public Class Recipient
        Public Property Address As String
        Public Property AddressEntry As AddressEntry
        Public Property Type As Integer

        Public Sub New(whatAddress As String, whatType As Integer)
            Address = whatAddress
            Type = whatType
            AddressEntry = New AddressEntry(whatAddress)
        End Sub
    End Class

    Public Class AddressEntry
        Public Property Address As String
        Public Property AddressEntryUserType As OlAddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry

        Public Sub New(whatAddress As String)
            Address = whatAddress
        End Sub

        Public Function GetExchangeUser() As ExchangeUser
            Return TryCast(Me, ExchangeUser)
        End Function

        Public Function GetExchangeDistributionList() As ExchangeDistributionList
            Return TryCast(Me, ExchangeDistributionList)
        End Function
    End Class

    Public Class ExchangeUser
        Inherits AddressEntry

        Public Property PrimarySmtpAddress As String

        Public Sub New(whatAddress As String, whatSmtpAddress As String)
            MyBase.New(whatAddress)
            AddressEntryUserType = OlAddressEntryUserType.olExchangeUserAddressEntry
            PrimarySmtpAddress = whatSmtpAddress
        End Sub
    End Class

    Public Class ExchangeDistributionList
        Inherits AddressEntry

        Public ReadOnly Property Members As New List(Of AddressEntry)

        Public Sub New(whatAddress As String)
            MyBase.New(whatAddress)
            AddressEntryUserType = OlAddressEntryUserType.olExchangeDistributionListAddressEntry
        End Sub
    End Class

    Public Class Attachments
        Inherits OneBasedList(Of Attachment)

        ''' <summary>Attaches a copy of the file at Source.</summary>
        Public Function Add(Source As String) As Attachment
            Dim myAttachment As New Attachment(Path.GetFileName(Source), File.ReadAllBytes(Source))
            ItemList.Add(myAttachment)
            Return myAttachment
        End Function
    End Class

    Public Class Attachment
        Public Const PR_ATTACH_CONTENT_ID As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"

        Public ReadOnly Property FileName As String
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor
        Friend ReadOnly Property Content As Byte()

        Friend Sub New(whatFileName As String, whatContent As Byte())
            FileName = whatFileName
            Content = whatContent
        End Sub

        Public Sub SaveAsFile(Path As String)
            File.WriteAllBytes(Path, Content)
        End Sub
    End Class

    Public Class PropertyAccessor
        Private prvProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Throws, as Outlook does, for a property the item does not have.</summary>
        Public Function GetProperty(SchemaName As String) As Object
            If Not prvProperties.ContainsKey(SchemaName) Then
                Throw New COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
            End If
            Return prvProperties(SchemaName)
        End Function

        Public Sub SetProperty(SchemaName As String, Value As Object)
            prvProperties(SchemaName) = Value
        End Sub
    End Class

    Public Class Explorer
        Private prvSelection As New Selection

        Public Property CurrentFolder As MAPIFolder

        Friend Sub New(whatFolder As MAPIFolder)
            CurrentFolder = whatFolder
        End Sub

        Public ReadOnly Property Selection As Selection
            Get
                Return prvSelection
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return CurrentFolder.Name & " - Outlook"
            End Get
        End Property
    End Class

    Public Class Selection
        Inherits OneBasedList(Of Object)
    End Class

    ''' <summary>The collections of Outlook's object model: Count, a one-based Item and For Each.</summary>
    Public Class OneBasedList(Of T)
        Implements IEnumerable

        Friend ReadOnly Property ItemList As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return ItemList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                ' Index must be a number, because a name fails in CInt here. In Outlook,
                ' Categories and Recipients also accept a name as the index.
                Return ItemList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ItemList.GetEnumerator
        End Function
    End Class

    Public Class Inspector
        Public ReadOnly Property CurrentItem As Object

        Friend Sub New(whatItem As Object)
            CurrentItem = whatItem
        End Sub
    End Class

End Namespace
