''' <summary>
''' Writes timestamped, tab-separated log lines at numbered levels to one text file, appending to
''' it, through a single shared instance from GetInstance. StartLogEngine must run first: it sets
''' the level threshold and opens the file. A level below 1 or an empty path leaves the engine
''' started but silent. LogMessage clamps each level to 1–6, drops any above the threshold and
''' flushes after each line. StopLogEngine flushes and closes the writer.
''' </summary>
Public Class LogsEngine
    Private Shared prvInstance As LogsEngine

    Private prvTypes As List(Of String)
    Private prvPath As String
    Private prvLevel As Integer
    Private prvIsStarted As Boolean
    Private prvCanLog As Boolean

    Private prvFileStream As IO.StreamWriter

    ''' <summary>Named levels on LogMessage's scale.</summary>
    Public Enum ELogLevel
        Warning = 4
        Diagnostic = 6
    End Enum

    Private Sub New()
        prvTypes = New List(Of String)
        prvTypes.Add("Critical Error")
        prvTypes.Add("Error")
        prvTypes.Add("Critical Warning")
        prvTypes.Add("Warning")
        prvTypes.Add("Info")
        prvTypes.Add("Verbose")
    End Sub

    Public ReadOnly Property IsStarted() As Boolean
        Get
            Return prvIsStarted
        End Get
    End Property

    Public Sub StopLogEngine()
        If prvFileStream Is Nothing Then Return

        Try
            prvFileStream.Flush()
        Catch ex As Exception

        End Try

        Try
            prvFileStream.Close()
            prvFileStream.Dispose()
        Catch ex As Exception

        End Try

        prvFileStream = Nothing
    End Sub
    Public Sub StartLogEngine(whatLogLvl As Integer, whatLogFile As String)
        Dim myEx As Exception

        ' Only the first call takes effect, and later calls keep the first level and path.
        If prvIsStarted = True Then Return

        prvCanLog = False

        prvLevel = whatLogLvl
        prvPath = whatLogFile.Trim

        If prvLevel < 1 OrElse prvPath.Length = 0 Then
            prvIsStarted = True
            Return
        End If

        Try
            ' The file is opened for appending. If the open fails, the engine still counts as
            ' started, but LogMessage writes nothing.
            prvFileStream = My.Computer.FileSystem.OpenTextFileWriter(prvPath, True)
        Catch ex As Exception
            myEx = ex
        End Try

        If myEx Is Nothing Then
            prvCanLog = True
        End If

        prvIsStarted = True
    End Sub

    Public Shared Function GetInstance() As LogsEngine
        If prvInstance Is Nothing Then prvInstance = New LogsEngine

        Return prvInstance
    End Function

    'levels: 1-Critical Error, 2 - Error, 3 - Critical Warning, 4 - Warning, 5 - Info, 6 - Verbose
    Public Sub LogMessage(whatLvl As Integer, whatCategory As String, whatText As String)
        Dim myLine As String

        If prvIsStarted = False OrElse prvCanLog = False Then Return

        ' Levels out of range are clamped, not rejected: 0 logs as "Critical Error" and 9 logs as
        ' "Verbose". The result is then compared with the threshold, so with a threshold of 4,
        ' level 5 is dropped.
        If whatLvl < 1 Then
            whatLvl = 1
        ElseIf whatLvl > 6 Then
            whatLvl = 6
        End If

        If whatLvl > prvLevel Then Return

        myLine = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & vbTab & " " & prvTypes(whatLvl - 1) & " " & vbTab & " " & whatCategory.Trim & " " & vbTab & " " & whatText.Trim

        Try
            prvFileStream.WriteLine(myLine)
            prvFileStream.Flush()
        Catch ex As Exception

        End Try

    End Sub

End Class
