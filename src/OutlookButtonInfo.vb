' Holds the settings of one numbered save-button slot and turns them into ribbon XML. A slot is
' created with a fixed integer ID, then filled by SetButtonData or emptied by SetNoButtonData.
' Only a filled slot produces XML: GetXML yields a pair of group buttons and GetXMLTab one large
' tab button. Each ribbon ID is built from the slot number padded to two digits. ValidateSavePath
' normalises the save folder and creates it, reporting problems in message boxes.
Imports System.IO

Public Class OutlookButtonInfo
    ''' <summary>
    ''' Slot number fixed at construction. It drives the default logo name and the ribbon IDs,
    ''' independently of the string ID passed to SetButtonData.
    ''' </summary>
    Private prvButtonId As Integer

    Private prvHasBtn As Boolean
    Private prvLabel As String
    Private prvSavePath As String
    Private prvCategory As String
    Private prvSentCategory As String
    Private prvSOLMEVIAFolderName As String
    Private prvLogoImage As String
    '''<summary>String representation of the ID which is used to store Outlook categories and GALTAFEN SET-UP configuration.</summary>
    Private prvBtnId As String

    ''' <summary>Used to set all the configuration data, related to the BUTTON</summary>
    Public Sub SetButtonData(ByVal whatBtnId As String, whatLabel As String, whatSavePath As String, whatCategory As String, whatSentCategory As String, whatSOLMEVIAFolderName As String, whatLogoName As String)
        ' Every text value is trimmed, so a value padded with spaces is stored the same as one
        ' without.
        prvHasBtn = True
        prvBtnId = whatBtnId.Trim

        prvLabel = whatLabel.Trim
        prvSavePath = whatSavePath.Trim
        prvCategory = whatCategory.Trim
        prvSentCategory = whatSentCategory.Trim

        ' An empty sent category falls back to the main category, so setting only the category
        ' covers both.
        If prvSentCategory.Length = 0 Then
            prvSentCategory = prvCategory
        End If

        prvSOLMEVIAFolderName = whatSOLMEVIAFolderName.Trim
        prvLogoImage = whatLogoName.Trim

        ' With no logo given, the name comes from the slot number padded to two digits: slot 3
        ' gives "outlook03.bmp" and slot 12 gives "outlook12.bmp".
        If prvLogoImage.Length = 0 Then
            If prvButtonId < 10 Then
                prvLogoImage = "outlook0" & prvButtonId.ToString.Trim & ".bmp"
            Else
                prvLogoImage = "outlook" & prvButtonId.ToString.Trim & ".bmp"
            End If
        End If
    End Sub
    ''' <summary>Used to set BUTTON data to empty</summary>
    Public Sub SetNoButtonData()
        ' Every value is cleared to an empty string rather than Nothing, so later Trim and Length
        ' calls on them still work. The slot number is kept.
        prvHasBtn = False
        prvBtnId = ""
        prvLabel = ""
        prvSavePath = ""
        prvCategory = ""
        prvSentCategory = ""
        prvSOLMEVIAFolderName = ""
        prvLogoImage = ""
    End Sub
    ''' <summary>Used to retrieve the string version of the button ID</summary>
    Public ReadOnly Property GetBtnId() As String
        Get
            Return prvBtnId
        End Get
    End Property


    Public ReadOnly Property GetButtonId() As Integer
        Get
            Return prvButtonId
        End Get
    End Property

    ''' <summary>
    ''' Setting this directly hides or shows the slot in the XML without touching its other values.
    ''' </summary>
    Public Property HasButton() As Boolean
        Get
            Return prvHasBtn
        End Get
        Set(value As Boolean)
            prvHasBtn = value
        End Set
    End Property
    Public Property ButtonLabel() As String
        Get
            Return prvLabel
        End Get
        Set(value As String)
            prvLabel = value.Trim
        End Set
    End Property
    Public Property SavePath() As String
        Get
            Return prvSavePath
        End Get
        Set(value As String)
            prvSavePath = value.Trim
        End Set
    End Property
    Public Property Category() As String
        Get
            Return prvCategory
        End Get
        Set(value As String)
            prvCategory = value.Trim
        End Set
    End Property
    Public Property SentCategory() As String
        Get
            Return prvSentCategory
        End Get
        Set(value As String)
            prvSentCategory = value.Trim
        End Set
    End Property
    Public Property SOLMEVIAFolderName() As String
        Get
            Return prvSOLMEVIAFolderName
        End Get
        Set(value As String)
            prvSOLMEVIAFolderName = value.Trim
        End Set
    End Property
    Public Property LogoImage() As String
        Get
            Return prvLogoImage
        End Get
        Set(value As String)
            ' Unlike the other setters, this one stores the value as given, without trimming.
            prvLogoImage = value
        End Set
    End Property

    ''' <summary>
    ''' Strings start empty rather than Nothing, and the slot has no button until SetButtonData
    ''' runs.
    ''' </summary>
    Public Sub New(whatButtonId As Integer)
        prvLabel = ""
        prvSavePath = ""
        prvCategory = ""
        prvSentCategory = ""
        prvSOLMEVIAFolderName = ""
        prvLogoImage = ""
        prvBtnId = ""

        prvButtonId = whatButtonId
    End Sub

    Public Function GetXML() As String
        Dim myRes As String
        Dim myBtnIdStr As String

        ' A slot without a button yields an empty string.
        If prvHasBtn = False Then Return ""

        ' The number is padded to two digits: slot 5 gives "btnSave05" and "btnSaveNoAttach05",
        ' and slot 12 gives "btnSave12".
        If prvButtonId < 10 Then
            myBtnIdStr = "0" & prvButtonId.ToString.Trim
        Else
            myBtnIdStr = prvButtonId.ToString.Trim
        End If

        ' Each configured slot yields a pair of buttons: a normal save and a "no attachments"
        ' variant. Both share the label, escaped for XML, and the image callback. Ribbon control
        ' IDs must be unique, so slot IDs must differ.
        myRes = "<button id=""btnSave" & myBtnIdStr & """" & vbNewLine

        myRes = myRes & "     label=""" & Security.SecurityElement.Escape(prvLabel) & """" & vbNewLine
        myRes = myRes & "     getImage=""GetImageBtn""" & vbNewLine
        myRes = myRes & "     onAction=""OnSaveClick"" />"

        myRes = myRes & "<button id=""btnSaveNoAttach" & myBtnIdStr & """" & vbNewLine
        myRes = myRes & "     label=""" & Security.SecurityElement.Escape(prvLabel) & " (no attachments)""" & vbNewLine
        myRes = myRes & "     getImage=""GetImageBtn""" & vbNewLine
        myRes = myRes & "     onAction=""OnSaveClickNoAttachments"" />"

        Return myRes
    End Function
    Public Function GetXMLTab() As String
        Dim myRes As String
        Dim myBtnIdStr As String

        If prvHasBtn = False Then Return ""

        If prvButtonId < 10 Then
            myBtnIdStr = "0" & prvButtonId.ToString.Trim
        Else
            myBtnIdStr = prvButtonId.ToString.Trim
        End If

        ' The tab variant is a single large button with its own ID prefix and the OnSaveTabClick
        ' handler. The label is escaped, so "R&D" is written as "R&amp;D".
        myRes = "<button id=""btnSaveTab" & myBtnIdStr & """ getImage=""GetImageBtn"" label=""" & Security.SecurityElement.Escape(prvLabel) & """ size=""large"" onAction=""OnSaveTabClick"" />"

        Return myRes
    End Function

    ''' <summary>Intended to be called after the data is read from the configuration file.
    ''' Used to validate well the data, that was read for this button. It will attempt to create directories</summary>
    Public Sub ValidateSavePath()
        Dim myEx As Exception

        ' An empty path only shows a warning and returns; nothing else is checked.
        If prvSavePath.Length = 0 Then
            MsgBox(My.Resources.strings.error_save_path_not_defined & prvLabel & "!", MsgBoxStyle.Critical, My.Resources.strings.error_title)
            Return
        End If

        ' Makes sure the stored path ends in a backslash, so a file name can be appended to it
        ' directly.
        If prvSavePath.EndsWith("\") = False Then prvSavePath += "\"

        If IO.Directory.Exists(prvSavePath) = False Then
            Try
                ' CreateDirectory also creates any missing parent folders. A failure is shown with
                ' its reason, and the path stays as set.
                IO.Directory.CreateDirectory(prvSavePath)
            Catch ex As Exception
                myEx = ex
            End Try

            If myEx IsNot Nothing Then
                MsgBox(My.Resources.strings.error_failed_to_create_directory & prvLabel & "!" & vbNewLine & prvSavePath & vbNewLine & My.Resources.strings.error_reason & myEx.Message, MsgBoxStyle.Critical, My.Resources.strings.error_title)
                Return
            End If
        End If

    End Sub

End Class
