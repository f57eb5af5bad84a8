Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Forms = System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
Imports OutlookHost

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the add-in in the Outlook stand-in as Outlook does, with the INI written into a new config
''' folder first ({root} in it stands for a new folder of this test). The add-in's singletons start
''' anew. Message boxes are closed as they show, and "title: text" of each is kept in Boxes (Mono's
''' message box keeps its text in msgbox_text).
''' Dispose closes Outlook and deletes the test's folder.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Const Sender As String = "sender@example.com"

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath, "wellatro-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Host As New Host
    Public ReadOnly Boxes As New List(Of String)
    Private prvWatching As Boolean = True
    Private prvWatcher As New Thread(AddressOf CloseBoxes) With {.IsBackground = True}

    Public Sub New(whatIni As String)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Directory.CreateDirectory(ConfigFolder)
        If whatIni IsNot Nothing Then File.WriteAllText(ConfigFolder & "SOLMEVIAOutlook.ini", whatIni.Replace("{root}", Root))
        For Each myType As Type In {GetType(StringsStorage), GetType(LogsEngine), GetType(clsSMTPServer)}
            myType.GetField("prvInstance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        Next
        GetType(ThisAddIn).GetField("_ThisAddIn", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        prvWatcher.Start()
        Host.Load(GetType(ThisAddIn).Assembly.Location)
    End Sub

    Public ReadOnly Property ConfigFolder As String
        Get
            Return Root & "/GALTAFEN/"
        End Get
    End Property

    Private Sub CloseBoxes()
        Dim myClosed As New HashSet(Of Form)

        Do While prvWatching
            Thread.Sleep(50)
            For Each myForm As Form In Forms.Application.OpenForms.Cast(Of Form).Where(Function(myOpen) Not myClosed.Contains(myOpen)).ToList
                SyncLock Boxes
                    Boxes.Add(myForm.Text & ": " & CStr(myForm.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(myForm)))
                End SyncLock
                myClosed.Add(myForm)
                myForm.BeginInvoke(New MethodInvoker(AddressOf myForm.Close))
            Next
        Loop
    End Sub

    ''' <summary>A mail from Sender arrives with the given files attached.</summary>
    Public Function Receive(whatSubject As String, ParamArray whatFiles() As String) As MailItem
        Return Host.ReceiveMail(Sender, whatSubject, "Body of " & whatSubject, whatFiles)
    End Function

    ''' <summary>Shows the folder, selects its Nth item and clicks the control.</summary>
    Public Sub SelectAndClick(whatFolder As String, whatIndex As Integer, whatControlId As String)
        Host.ChangeFolder(whatFolder)
        Host.SelectItem(whatIndex, False)
        Click(whatControlId)
    End Sub

    Public Sub Click(whatControlId As String)
        Host.CallControl(whatControlId, "onAction")
    End Sub

    Public Function FolderPath(whatMail As MailItem) As String
        Return CType(whatMail.Parent, MAPIFolder).FullFolderPath
    End Function

    Public Function Log() As String
        Using myReader As New StreamReader(New FileStream(ConfigFolder & "SOLMEVIAOutlook.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return myReader.ReadToEnd
        End Using
    End Function

    Public Function CategoryNames() As String()
        Return Host.Application.Session.Categories.Cast(Of Category).Select(Function(myCategory) myCategory.Name).ToArray
    End Function

    ''' <summary>Names of the files in a folder below Root, sorted.</summary>
    Public Function Saved(whatFolder As String) As String()
        If Not Directory.Exists(Path.Combine(Root, whatFolder)) Then Return {}
        Return Directory.GetFiles(Path.Combine(Root, whatFolder)).Select(Function(myFile) Path.GetFileName(myFile)).OrderBy(Function(myName) myName).ToArray
    End Function

    Public Function WriteFile(whatName As String, whatText As String) As String
        Dim myFile As String = Path.Combine(Root, whatName)
        File.WriteAllText(myFile, whatText)
        Return myFile
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Quit()
        prvWatching = False
        prvWatcher.Join()
        Directory.Delete(Root, True)
    End Sub
End Class
