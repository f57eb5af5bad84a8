' Holds the add-in's settings in one lazily created shared instance whose constructor reads the
' INI file, so the first GetInstance call either loads everything or throws. LoadConfigFile
' resolves the config directory and derives the log, pickup and temp paths from it. It reads the
' CONFIG section and starts LogsEngine, then fills one OutlookButtonInfo per BUTTONn section and
' turns the set into ribbon XML. Ribbon1 reads that XML and calls GetImageForButton. The Inspector
' property is assigned from outside and used by the ribbon click handlers.
Imports System.IO

Public Class StringsStorage

    Private Shared prvInstance As StringsStorage
    ''' <summary>
    ''' Filled by LoadConfigFile from the button set; Ribbon1 substitutes it into the ribbon
    ''' templates.
    ''' </summary>
    Private prvRibbonButtonsXML As String = ""
    Private prvRibbonButtonsTABXML As String = ""
    Private prvInspector As clsInspector
    Private prvConfigIsLoaded As Boolean
    Private prvLogsLevel As Integer
    Private prvLogsPath As String
    ''' <summary>
    ''' Kept as is when MAX_BUTTONS is missing or not numeric.
    ''' </summary>
    Private prvMaxButtons As Integer = 10
    ''' <summary>
    ''' Changed only by a numeric SAVE_AS_MSG, where any non-zero number means True.
    ''' </summary>
    Private prvSaveAsMsg As Boolean
    Private prvConfigFile As String
    Private prvExtendedConfigPath As String = "an PC CADDIE\Outlook\"
    Private prvBntInfo As OutlookButtonsInfo = New OutlookButtonsInfo()
    ''' <summary>
    ''' True once any button section sets SAVE_NEW_MAILS_TO_SOLMEVIA to 1.
    ''' </summary>
    Private prvSaveNewMailsToSOLMEVIA As Boolean
    ''' <summary>
    ''' 0 means no button set SAVE_NEW_MAILS_TO_SOLMEVIA to 1, because button numbers start at 1.
    ''' </summary>
    Private prvSaveNewMailBtnId As Integer = 0
    Private prvLoadInAddsTAB As Boolean
    Private prvSMTPPickupPath As String
    Private prvSMTPTempPath As String


    Public ReadOnly Property SaveAsMSG As Boolean
        Get
            Return Me.prvSaveAsMsg
        End Get
    End Property

    Public ReadOnly Property GetSMTPTempPath As String
        Get
            Return Me.prvSMTPTempPath
        End Get
    End Property

    Public ReadOnly Property GetSMTPPickupPath As String
        Get
            Return Me.prvSMTPPickupPath
        End Get
    End Property


    Public ReadOnly Property SaveNewMailsToSOLMEVIA As Boolean
        Get
            Return Me.prvSaveNewMailsToSOLMEVIA
        End Get
    End Property

    Public ReadOnly Property SaveNewMailButtonId As Integer
        Get
            Return Me.prvSaveNewMailBtnId
        End Get
    End Property

    Public ReadOnly Property LoadInAddInsTAB As Boolean
        Get
            Return Me.prvLoadInAddsTAB
        End Get
    End Property

    Public ReadOnly Property GetButtonsInfo As OutlookButtonsInfo
        Get
            Return Me.prvBntInfo
        End Get
    End Property

    Public ReadOnly Property GetMaxButtons As Integer
        Get
            Return Me.prvMaxButtons
        End Get
    End Property

    Public ReadOnly Property GetConfigFile As String
        Get
            Return Me.prvConfigFile
        End Get
    End Property

    Public ReadOnly Property ConfigIsLoaded As Boolean
        Get
            ' Set True only as the last step of a successful LoadConfigFile.
            Return Me.prvConfigIsLoaded
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from GetInstance; a missing or unreadable config makes
    ''' construction throw.
    ''' </summary>
    Private Sub New()
        Me.LoadConfigFile()
    End Sub

    Public ReadOnly Property GetLogsLevel As Integer
        Get
            Return Me.prvLogsLevel
        End Get
    End Property

    Public ReadOnly Property GetLogsPath As String
        Get
            If Not Me.prvConfigIsLoaded Then
                Me.LoadConfigFile()
            End If

            Return Me.prvLogsPath
        End Get
    End Property

    ''' <summary>
    ''' This class never assigns it, so it stays Nothing until outside code sets it; the ribbon save
    ''' handlers call through it.
    ''' </summary>
    Public Property Inspector As clsInspector
        Get
            Return Me.prvInspector
        End Get
        Set(value As clsInspector)
            Me.prvInspector = value
        End Set
    End Property

    Public Shared Function GetInstance() As StringsStorage
        If (prvInstance Is Nothing) Then
            ' The field is assigned only after the constructor returns. A failed load therefore
            ' leaves it Nothing, and the next GetInstance call tries the whole load again.
            prvInstance = New StringsStorage()
        End If

        Return prvInstance
    End Function
    Public Property RibbonButtonsXML() As String
        Get
            If Not Me.prvConfigIsLoaded Then
                Me.LoadConfigFile()
            End If

            Return Me.prvRibbonButtonsXML
        End Get
        Set(ByVal value As String)
            ' The setter overrides the generated XML until a later load regenerates it.
            Me.prvRibbonButtonsXML = value
        End Set
    End Property
    Public Property RibbonButtonsTABXML() As String
        Get
            If Not Me.prvConfigIsLoaded Then
                Me.LoadConfigFile()
            End If

            Return Me.prvRibbonButtonsTABXML
        End Get
        Set(ByVal value As String)
            Me.prvRibbonButtonsTABXML = value
        End Set
    End Property

    ''' <summary>
    ''' Reads SOLMEVIAOutlook.ini from the directory returned by mdApi.GetConfigPath, builds one
    ''' OutlookButtonInfo per BUTTONn section, then generates the ribbon XML. Any failure to
    ''' locate the config throws.
    ''' </summary>
    Private Sub LoadConfigFile()
        'start reading config file
        Dim err As System.Exception
        Dim error_error As Boolean = False
        Dim error_description As String = ""
        Dim logs_level As String = ""
        Dim maxButtons As String = ""
        Dim bntNo As Integer

        err = Nothing

        Try
            ' GetConfigPath can fail by throwing or through the error flag and description it
            ' fills. Both cases become an exception built from the localized messages.
            Me.prvConfigFile = mdApi.GetConfigPath(error_error, error_description)
        Catch ex As Exception
            err = ex
        End Try

        If err IsNot Nothing Then
            Throw New Exception(My.Resources.strings.error_find_config_file + vbCrLf + My.Resources.strings.error_reason + err.Message)
        End If

        If error_error Then
            Throw New Exception(My.Resources.strings.error_find_config_file + vbCrLf + My.Resources.strings.error_reason + error_description)
        End If

        ' These paths are derived before the INI name is appended below, so they sit beside
        ' the INI. For example, "C:\X\" gives "C:\X\SOLMEVIAOutlook.log" and "C:\X\SOLMEVIAOutlook.ini".
        ' No separator is added here, so the directory must already end with one.
        Me.prvLogsPath = Me.prvConfigFile + "SOLMEVIAOutlook.log"
        Me.prvSMTPPickupPath = Me.prvConfigFile + "SMTPPickup\"
        Me.prvSMTPTempPath = Me.prvConfigFile + "SMTPTemp\"
        Me.prvConfigFile += "SOLMEVIAOutlook.ini"

        ' Dir returns an empty string when the file does not exist, so a missing INI stops the
        ' load before any key is read.
        If Len(Dir(Me.prvConfigFile)) = 0 Then
            Throw New Exception(My.Resources.strings.error_failed_to_start + vbCrLf +
                            My.Resources.strings.error_missing_config + vbCrLf +
                            "(" + Me.prvConfigFile + ")" + vbCrLf +
                            My.Resources.strings.error_start_solmevia_details)
        End If

        ' These are reset before the button loop. Only a button with SAVE_NEW_MAILS_TO_SOLMEVIA=1
        ' sets them again.
        Me.prvSaveNewMailsToSOLMEVIA = False
        Me.prvSaveNewMailBtnId = 0


        ' The default log level is set before the file is read; a missing or non-numeric
        ' LOGS_LEVEL keeps 2.
        Me.prvLogsLevel = 2
        ' logs_level is reused as scratch for SAVE_AS_MSG here and for a per-button key later. An
        ' empty or non-numeric value leaves prvSaveAsMsg unchanged, which is False on a first
        ' load. "0" gives False, and "1" or "2" gives True.
        logs_level = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                    "SAVE_AS_MSG",
                                                   "0",
                                                   "CONFIG", 5).Trim()
        If logs_level.Length > 0 Then
            If IsNumeric(logs_level) Then
                Me.prvSaveAsMsg = (CInt(logs_level) <> 0)
            End If
        End If

        logs_level = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                    "LOGS_LEVEL",
                                                   "2",
                                                   "CONFIG", 5).Trim()
        If logs_level.Length > 0 Then
            If IsNumeric(logs_level) Then
                Me.prvLogsLevel = CInt(logs_level)
            End If
        End If

        ' MAX_BUTTONS fixes how many BUTTONn sections are read. For example, 4 reads BUTTON1 to
        ' BUTTON4 and ignores a BUTTON5 section.
        maxButtons = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                    "MAX_BUTTONS",
                                                   "10",
                                                   "CONFIG", 5).Trim()
        If maxButtons.Length > 0 Then
            If IsNumeric(maxButtons) Then
                Me.prvMaxButtons = CInt(maxButtons)
            End If
        End If

        ' The log engine is started only once and only after the level and path are known. It has
        ' to start before the first LogMessage below.
        If Not LogsEngine.GetInstance().IsStarted Then
            LogsEngine.GetInstance().StartLogEngine(Me.prvLogsLevel, Me.prvLogsPath)
        End If

        LogsEngine.GetInstance().LogMessage(5,
                                            "INIT",
                                            "Started to load ini file. Found " + Me.prvMaxButtons.ToString())
        Dim btnInfo As OutlookButtonInfo

        ' Elements are created first and then fetched by a 1-based number, the same number the
        ' ribbon callbacks parse from control IDs.
        Me.prvBntInfo.AddAllElements(Me.prvMaxButtons)

        For bntNo = 1 To Me.prvMaxButtons
            btnInfo = Me.prvBntInfo.GetElementById(bntNo)

            ' A number with no element is logged and skipped rather than treated as an error.
            If btnInfo Is Nothing Then
                LogsEngine.GetInstance().LogMessage(5,
                                                    "INIT",
                                                    "Button not found for id: " + bntNo.ToString().Trim())
            Else
                Dim btn_section As String
                Dim btn_id As String
                Dim btn_path As String
                Dim btn_cat As String
                Dim btn_sent_cat As String
                Dim btn_solmevia_path As String
                Dim btn_image_path As String
                Dim btn_image As String
                Dim btn_label As String

                ' Section names have no padding: button 3 reads [BUTTON3] and button 12 reads
                ' [BUTTON12].
                btn_section = "BUTTON" + bntNo.ToString().Trim()
                btn_path = ""
                btn_cat = ""
                btn_sent_cat = ""
                btn_solmevia_path = ""
                btn_image_path = ""
                btn_label = ""
                ' CLUB_ID takes precedence; BUTTON_ID is read only when CLUB_ID is missing or
                ' empty.
                btn_id = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                        "CLUB_ID",
                                                        "",
                                                        btn_section, 50).Trim()

                If btn_id.Length = 0 Then
                    btn_id = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                        "BUTTON_ID",
                                                        "",
                                                        btn_section, 50).Trim()
                End If

                LogsEngine.GetInstance().LogMessage(5,
                                                    "INIT",
                                                    "Start reading settings for button " + btn_id)

                ' With neither ID key set, the button is marked as having no data and none of its
                ' other keys are read.
                If btn_id.Length = 0 Then
                    LogsEngine.GetInstance().LogMessage(5,
                                                        "INIT",
                                                        "Settings not found for button " + btn_id)
                    btnInfo.SetNoButtonData()
                Else
                    ' Missing keys default to empty strings, which are passed unchanged to
                    ' SetButtonData.
                    btn_path = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                            "SAVE_PATH",
                                                            "",
                                                            btn_section, 500).Trim()

                    btn_cat = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                            "CATEGORY",
                                                            "",
                                                            btn_section, 50).Trim()

                    btn_sent_cat = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                                "SENT_CATEGORY",
                                                            "",
                                                            btn_section, 50).Trim()

                    btn_solmevia_path = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                            "SOLMEVIA_OUTLOOK_FOLDER",
                                                            "",
                                                            btn_section, 500).Trim()

                    logs_level = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                                "SAVE_NEW_MAILS_TO_SOLMEVIA",
                                                                "0",
                                                                btn_section, 5).Trim()
                    ' When several sections set this key to 1, the loop keeps the highest such
                    ' button number; BUTTON2 and BUTTON5 both set gives 5. Any other number leaves
                    ' the earlier result alone.
                    If logs_level.Length > 0 Then
                        If IsNumeric(logs_level) Then
                            If CInt(logs_level) = 1 Then
                                Me.prvSaveNewMailsToSOLMEVIA = True
                                Me.prvSaveNewMailBtnId = bntNo
                            End If

                        End If
                    End If

                    btn_image = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                            "BUTTON_IMAGE",
                                                            "",
                                                            btn_section, 500).Trim()

                    ' An empty BUTTON_IMAGE leaves the image name empty, which GetImageForButton
                    ' matches neither as a colour nor as a file name.
                    If btn_image.Length > 0 Then
                        btn_image_path = btn_image
                    End If


                    btn_label = mdApi.ReadPrivateProfileString(Me.prvConfigFile,
                                                            "LABEL",
                                                            "",
                                                            btn_section, 50).Trim()

                    ' The data is stored before ValidateSavePath runs on it. The log line after
                    ' validation shows SavePath as it stands then.
                    btnInfo.SetButtonData(btn_id,
                                          btn_label,
                                          btn_path,
                                          btn_cat,
                                          btn_sent_cat,
                                          btn_solmevia_path,
                                          btn_image_path)

                    LogsEngine.GetInstance().LogMessage(5,
                                                        "INIT",
                                                        "Settings found for button " + btn_id)


                    btnInfo.ValidateSavePath()

                    LogsEngine.GetInstance().LogMessage(5,
                                                        "INIT",
                                                        "Save path validated for button " + btn_id + " (" + btnInfo.SavePath + ")")


                End If

            End If

        Next


        ' The ribbon XML is generated only after every button has been filled. The loaded flag is
        ' set last, so a throw anywhere above leaves it False.
        Me.prvRibbonButtonsXML = Me.prvBntInfo.GetXML()
        Me.prvRibbonButtonsTABXML = Me.prvBntInfo.GetXMLTab()
        LogsEngine.GetInstance().LogMessage(5,
                                            "INIT",
                                            "Finished loading config ini file.")
        LogsEngine.GetInstance().LogMessage(5,
                                            "INIT",
                                            Me.prvRibbonButtonsXML)

        Me.prvConfigIsLoaded = True
        'end reading config file
    End Sub

    ''' <summary>
    ''' Returns a built-in coloured logo for a known colour name, or a copy of an image file when
    ''' the name contains a dot. It returns Nothing when the name is neither, for example an empty
    ''' name.
    ''' </summary>
    Public Function GetImageForButton(whatButton As Integer) As System.Drawing.Image
        LogsEngine.GetInstance().LogMessage(5,
                                            "IMAGE",
                                            "Started retrieving image for button: " + whatButton.ToString())
        Dim btnInfo As OutlookButtonInfo
        btnInfo = Me.prvBntInfo.GetElementById(whatButton)

        ' A number with no element throws instead of returning Nothing, so callers must pass a
        ' number that AddAllElements created.
        If btnInfo Is Nothing Then
            Throw New System.Exception("Failed to load image for button " +
                                       whatButton.ToString() + "!" + vbCrLf +
                                       "Reason: Button info not loaded.")
        End If

        Dim fileName As String = btnInfo.LogoImage
        Dim logoImage As System.Drawing.Image = Nothing
        Dim fullName As String
        Dim errMsg As String = ""
        Dim err As Boolean

        LogsEngine.GetInstance().LogMessage(5,
                                            "IMAGE",
                                            "Image file name for button: " + whatButton.ToString + ": " + fileName)


        ' The comparison ignores case, so "Green" and "GREEN" both pick solmevia_green.
        If fileName.ToUpper() = "AQUA" Then
            logoImage = My.Resources.Resource.solmevia_aqua
        ElseIf fileName.ToUpper() = "BLUE" Then
            logoImage = My.Resources.Resource.solmevia_blue
        ElseIf fileName.ToUpper() = "GREEN" Then
            logoImage = My.Resources.Resource.solmevia_green
        ElseIf fileName.ToUpper() = "ORANGE" Then
            logoImage = My.Resources.Resource.solmevia_orange
        ElseIf fileName.ToUpper() = "PINK" Then
            logoImage = My.Resources.Resource.solmevia_pink
        ElseIf fileName.ToUpper() = "RED" Then
            logoImage = My.Resources.Resource.solmevia_red
        ElseIf fileName.ToUpper() = "SILVER" Then
            logoImage = My.Resources.Resource.solmevia_silver
        ElseIf fileName.ToUpper() = "TURQUOISE" Then
            logoImage = My.Resources.Resource.solmevia_turquoise
        ElseIf fileName.ToUpper() = "VIOLET" Then
            logoImage = My.Resources.Resource.solmevia_violet
        ElseIf fileName.ToUpper() = "YELLOW" Then
            logoImage = My.Resources.Resource.solmevia_yellow
        End If

        ' A name with a dot is taken as a file in the config directory. For example, "logo.png"
        ' with a directory of "C:\X" gives "C:\X\logo.png".
        If logoImage Is Nothing AndAlso fileName.Contains(".") Then

            ' The config directory is looked up again, and the error outputs are not checked.
            ' Unlike the path building in LoadConfigFile, a separator is appended when missing.
            fullName = mdApi.GetConfigPath(err, errMsg)
            If Not fullName.EndsWith(Path.DirectorySeparatorChar) Then
                fullName = fullName + Path.DirectorySeparatorChar
            End If

            fullName = fullName + fileName


            LogsEngine.GetInstance().LogMessage(5,
                                                "IMAGE",
                                                "Full Image path for button: " + whatButton.ToString + ": " + fullName)

            ' A missing file skips loading and falls through to the default logo below.
            If IO.File.Exists(fullName) Then
                Try
                    ' The image is copied, because one read from a stream needs that stream for as
                    ' long as it lives. The file is closed even when it fails to load.
                    Using fs As New System.IO.FileStream(fullName, System.IO.FileMode.Open,
                                          System.IO.FileAccess.Read), fileImage As System.Drawing.Image = System.Drawing.Image.FromStream(fs)
                        logoImage = New System.Drawing.Bitmap(fileImage)
                    End Using
                Catch ex As Exception
                    LogsEngine.GetInstance().LogMessage(5,
                                                        "IMAGE",
                                                        "Failed to load image: " + whatButton.ToString +
                                                        ": " + ex.GetType.ToString() + ": " + ex.Message)
                End Try
            End If

            ' A missing or unreadable file falls back to the default resource converted to a
            ' bitmap. Names without a dot never reach this fallback and return Nothing.
            If logoImage Is Nothing Then
                logoImage = My.Resources.Resource.solmevia_default.ToBitmap
            End If
        End If

        Return logoImage
    End Function
End Class
