' Stand-in for Outlook itself, the program that hosts the add-in. "Outlook.exe <add-in .dll>" loads
' the add-in as Outlook does: it creates its ThisAddIn with the Application, raises Startup, takes
' its ribbon object and asks it for the ribbon of the active window. Then it reads one command a line
' from standard input for what an Outlook user does (see Host.Execute), and raises Shutdown at the end.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Tools.Outlook

Namespace OutlookHost

    Public Class Host
        Public Const UserAddress As String = "me@example.org"

        Private prvAddIn As OutlookAddInBase
        Private prvRibbonXML As New Dictionary(Of String, String)

        Public ReadOnly Property Application As New Application(UserAddress)
        Public ReadOnly Property Ribbon As IRibbonExtensibility

        ''' <summary>
        ''' As Outlook does, the add-in's own folder serves the assemblies it names, here also those
        ''' that its resources name by type.
        ''' </summary>
        Public Sub Load(whatAddInPath As String)
            Dim myFolder As String = Path.GetDirectoryName(Path.GetFullPath(whatAddInPath))

            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(mySender, myArgs)
                    Dim myFile As String = Path.Combine(myFolder, New AssemblyName(myArgs.Name).Name & ".dll")
                    Return If(File.Exists(myFile), Assembly.LoadFrom(myFile), Nothing)
                End Function
            Dim myType As Type = Assembly.LoadFrom(whatAddInPath).GetTypes.First(Function(myCandidate) myCandidate.IsSubclassOf(GetType(OutlookAddInBase)))

            prvAddIn = CType(Activator.CreateInstance(myType, Application), OutlookAddInBase)
            prvAddIn.OnStartup()
            _Ribbon = prvAddIn.GetRibbonObject
        End Sub

        Public Sub Quit()
            prvAddIn.OnShutdown()
        End Sub

        Private ReadOnly Property Root As MAPIFolder
            Get
                Return Application.Session.DefaultStore.GetRootFolder
            End Get
        End Property

        Private Function ActiveRibbonId() As String
            Dim myItem As Object = Application.ActiveInspector?.CurrentItem

            If myItem Is Nothing Then Return "Microsoft.Outlook.Explorer"
            If TypeOf myItem Is MailItem AndAlso Not CType(myItem, MailItem).Sent Then Return "Microsoft.Outlook.Mail.Compose"
            Return "Microsoft.Outlook.Mail.Read"
        End Function

        ''' <summary>
        ''' The ribbon XML of the active window. As Outlook does, it asks for each ribbon id once and
        ''' then calls the onLoad callback that the XML names.
        ''' </summary>
        Public Function RibbonXML() As String
            Dim myId As String = ActiveRibbonId()

            If Not prvRibbonXML.ContainsKey(myId) Then
                Dim myXML As String = Ribbon.GetCustomUI(myId)
                Dim myOnLoad As XAttribute = If(String.IsNullOrEmpty(myXML), Nothing, XDocument.Parse(myXML).Root.Attribute("onLoad"))

                prvRibbonXML(myId) = myXML
                If myOnLoad IsNot Nothing Then Callback(myOnLoad.Value, New RibbonUI)
            End If
            Return prvRibbonXML(myId)
        End Function

        ''' <summary>
        ''' Calls the callback that the active window's ribbon names in whatAttribute (onAction,
        ''' getImage) for the control, with an IRibbonControl of that id.
        ''' </summary>
        Public Function CallControl(whatControlId As String, whatAttribute As String) As Object
            Dim myControl As XElement = XDocument.Parse(RibbonXML).Descendants.FirstOrDefault(Function(myElement) CStr(myElement.Attribute("id")) = whatControlId)

            If myControl?.Attribute(whatAttribute) Is Nothing Then
                Throw New ArgumentException("The ribbon of this window has no " & whatAttribute & " for " & whatControlId)
            End If
            Return Callback(myControl.Attribute(whatAttribute).Value, New RibbonControl(whatControlId))
        End Function

        Private Function Callback(whatName As String, whatArgument As Object) As Object
            Try
                Return Ribbon.GetType.GetMethod(whatName).Invoke(Ribbon, {whatArgument})
            Catch ex As TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Return Nothing
            End Try
        End Function

        ''' <summary>A mail from whatFrom to the current user arrives in the Inbox.</summary>
        Public Function ReceiveMail(whatFrom As String, whatSubject As String, whatBody As String, ParamArray whatFiles() As String) As MailItem
            Dim myMail As New MailItem With {.Sent = True, .Sender = New AddressEntry(whatFrom), .SenderEmailAddress = whatFrom,
                                             .Subject = whatSubject, .Body = whatBody, .ReceivedTime = Now}

            myMail.Recipients.Add(UserAddress)
            For Each myFile As String In whatFiles
                myMail.Attachments.Add(myFile)
            Next
            Deliver(myMail)
            Return myMail
        End Function

        ''' <summary>The item lands in the Inbox and NewMailEx is raised with its EntryID.</summary>
        Public Sub Deliver(whatItem As Object)
            Application.Session.DefaultStore.GetDefaultFolder(OlDefaultFolders.olFolderInbox).AddItem(whatItem)
            Application.OnNewMailEx(whatItem.EntryID)
        End Sub

        ''' <summary>A new draft to whatTo opens in a compose window.</summary>
        Public Function NewDraft(whatTo As String, whatSubject As String, whatBody As String) As MailItem
            Dim myMail As New MailItem With {.Subject = whatSubject, .Body = whatBody}

            myMail.Recipients.Add(whatTo)
            Application.Session.DefaultStore.GetDefaultFolder(OlDefaultFolders.olFolderDrafts).AddItem(myMail)
            Application.OpenInspector(myMail)
            Return myMail
        End Function

        ''' <summary>Selects the Nth item (one-based) of the current folder, and opens it when asked.</summary>
        Public Sub SelectItem(whatIndex As Integer, whatOpen As Boolean)
            Dim myItem As Object = Application.ActiveExplorer.CurrentFolder.ItemList(whatIndex - 1)

            Application.ActiveExplorer.Selection.ItemList.Clear()
            Application.ActiveExplorer.Selection.ItemList.Add(myItem)
            Application.OpenInspector(If(whatOpen, myItem, Nothing))
        End Sub

        ''' <summary>Shows the folder at a path below the mailbox, such as Inbox\Club.</summary>
        Public Sub ChangeFolder(whatPath As String)
            Dim myFolder As MAPIFolder = Root

            For Each myName As String In whatPath.Split("\"c)
                myFolder = myFolder.Folders(myName)
            Next
            Application.ActiveExplorer.CurrentFolder = myFolder
            Application.ActiveExplorer.Selection.ItemList.Clear()
            Application.OpenInspector(Nothing)
        End Sub

        Public Sub List(whatOut As TextWriter)
            For Each myFolder As MAPIFolder In Root.AllFolders
                whatOut.WriteLine(myFolder.FullFolderPath)
                For Each myItem As Object In myFolder.ItemList
                    whatOut.WriteLine("  " & myItem.Subject & " | categories: " & myItem.Categories & " | " & If(myItem.Sent, "sent", "not sent"))
                Next
            Next
            whatOut.WriteLine("Categories: " & String.Join(", ", Application.Session.Categories.Cast(Of Category).Select(Function(myCategory) myCategory.Name)))
        End Sub

        ''' <summary>
        ''' Runs one command; False for quit. Arguments are split at spaces, and "..." keeps one
        ''' together:
        '''   mail FROM SUBJECT [BODY [FILE ...]]   a mail arrives
        '''   draft TO SUBJECT [BODY]               a new draft opens in a compose window
        '''   select N | open N                     the Nth item of the current folder
        '''   folder PATH                           shows a folder, such as Inbox\Club
        '''   ribbon                                prints the active window's ribbon XML
        '''   click ID                              clicks a ribbon control
        '''   image ID FILE                         saves a control's image to FILE
        '''   list                                  folders, their items and the category list
        '''   wait SECONDS | quit
        ''' </summary>
        Public Function Execute(whatLine As String, whatOut As TextWriter) As Boolean
            Dim myArgs As List(Of String) = Regex.Matches(whatLine, """([^""]*)""|\S+").Cast(Of Match).
                Select(Function(myMatch) If(myMatch.Groups(1).Success, myMatch.Groups(1).Value, myMatch.Value)).ToList

            If myArgs.Count = 0 Then Return True
            Select Case myArgs(0).ToLower
                Case "mail"
                    ReceiveMail(myArgs(1), myArgs(2), If(myArgs.Count > 3, myArgs(3), ""), myArgs.Skip(4).ToArray)
                Case "draft"
                    NewDraft(myArgs(1), myArgs(2), If(myArgs.Count > 3, myArgs(3), ""))
                Case "select", "open"
                    SelectItem(CInt(myArgs(1)), myArgs(0).ToLower = "open")
                Case "folder"
                    ChangeFolder(myArgs(1))
                Case "ribbon"
                    whatOut.WriteLine(RibbonXML)
                Case "click"
                    CallControl(myArgs(1), "onAction")
                Case "image"
                    CType(CallControl(myArgs(1), "getImage"), Drawing.Image).Save(myArgs(2))
                Case "list"
                    List(whatOut)
                Case "wait"
                    Threading.Thread.Sleep(CInt(CDbl(myArgs(1)) * 1000))
                Case "quit"
                    Return False
                Case Else
                    whatOut.WriteLine("unknown command: " & myArgs(0))
            End Select
            Return True
        End Function
    End Class

    Friend Class RibbonUI
        Implements IRibbonUI
    End Class

    Friend Class RibbonControl
        Implements IRibbonControl

        Public ReadOnly Property Id As String Implements IRibbonControl.Id

        Public Sub New(whatId As String)
            Id = whatId
        End Sub
    End Class

    Module Program
        Function Main(whatArgs() As String) As Integer
            Dim myHost As New Host

            If whatArgs.Length <> 1 Then
                Console.Error.WriteLine("usage: mono Outlook.exe <path of the add-in's .dll>")
                Return 2
            End If
            myHost.Load(whatArgs(0))
            For Each myLine As String In {"ribbon"}.Concat(ReadLines)
                Try
                    If Not myHost.Execute(myLine, Console.Out) Then Exit For
                Catch ex As System.Exception
                    Console.WriteLine("error: " & ex.Message)
                End Try
            Next
            myHost.Quit()
            Return 0
        End Function

        Private Iterator Function ReadLines() As IEnumerable(Of String)
            Dim myLine As String = Console.ReadLine

            Do While myLine IsNot Nothing
                Yield myLine
                myLine = Console.ReadLine
            Loop
        End Function
    End Module

End Namespace
