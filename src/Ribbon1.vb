' Supplies Outlook's ribbon markup and handles its button callbacks. GetCustomUI picks an embedded
' XML template by ribbon ID and fills its placeholders with button markup that StringsStorage
' builds from the INI file, so the first call here also triggers that load or its exception. The
' click and image callbacks recover a button number from the last two characters of the control
' ID. They pass that number to the Inspector held by StringsStorage or to its image lookup.
Imports Office = Microsoft.Office.Core
Imports System.IO

<System.Runtime.InteropServices.ComVisible(True)>
Public Class Ribbon1
    Implements Office.IRibbonExtensibility

    Private ribbon As Office.IRibbonUI

    Public Sub New()
    End Sub

#Region "IRibbonExtensibility implementation"

    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Office.IRibbonExtensibility.GetCustomUI
        Dim xmlUI As String

        ' Any other ribbon ID returns an empty string, which gives that Outlook window no custom
        ' UI.
        If ribbonID.CompareTo("Microsoft.Outlook.Explorer") = 0 Then
            ' The template has to exist as a resource, because GetResourceText returns Nothing
            ' when no name matches and the Replace calls below expect a string.
            xmlUI = GetResourceText("WellaTro.ribbonExplorer.xml")
        ElseIf ribbonID.CompareTo("Microsoft.Outlook.Mail.Read") = 0 Then
            xmlUI = GetResourceText("WellaTro.ribbonRead.xml")
        ElseIf ribbonID.CompareTo("Microsoft.Outlook.Mail.Compose") = 0 Then
            xmlUI = GetResourceText("WellaTro.ribbonComposer.xml")
        Else
            Return ""
        End If

        Dim xmlButtonTagTAB As String = StringsStorage.GetInstance().RibbonButtonsTABXML

        ' The tab markup can be inserted up to three times, so each copy swaps every "btnSave" for
        ' another prefix to keep control IDs apart. An ID such as "btnSave03" would become
        ' "btnNew03" and "btnRead03", keeping the two-digit suffix that the callbacks read.
        Dim xmlButtonTagTABNew As String = xmlButtonTagTAB.Replace("btnSave", "btnNew")
        Dim xmlButtonTagTABRead As String = xmlButtonTagTAB.Replace("btnSave", "btnRead")

        ' A template without a given placeholder is left unchanged by that Replace, so each
        ' template only needs the placeholders it uses.
        xmlUI = xmlUI.Replace("@@BUTTONS@@", StringsStorage.GetInstance().RibbonButtonsXML)
        xmlUI = xmlUI.Replace("@@BUTTONSTAB@@", xmlButtonTagTAB)
        xmlUI = xmlUI.Replace("@@BUTTONSTABNEW@@", xmlButtonTagTABNew)
        xmlUI = xmlUI.Replace("@@BUTTONSTABREAD@@", xmlButtonTagTABRead)

        Return xmlUI
    End Function

#End Region

#Region "Ribbon Callbacks"
    'Create callback methods here. For more information about adding callback methods, visit https://go.microsoft.com/fwlink/?LinkID=271226

    Public Sub Ribbon_Load(ByVal ribbonUI As Office.IRibbonUI)
        ribbon = ribbonUI
    End Sub
    Public Sub OnSaveClick(control As Office.IRibbonControl)
        Dim SavedId As String = control.Id.Trim()
        Dim whichButton As Integer
        ' Control IDs must end in two digits. "btnSave07" yields 7, while "btnSave7" gives "e7",
        ' fails IsNumeric and the click is ignored. An ID shorter than two characters makes
        ' Substring throw.
        Dim suffix As String = SavedId.Substring(SavedId.Length - 2)

        If Not IsNumeric(suffix) Then
            Return
        Else
            ' Relies on implicit String-to-Integer conversion, which the IsNumeric check above
            ' guards.
            whichButton = suffix
        End If

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "BUTTON " + control.Id + " pressed")
        ' Passing False here, against True in OnSaveClickNoAttachments, is the only difference
        ' between the two handlers' save calls.
        StringsStorage.GetInstance().Inspector.SaveButton(whichButton, False)

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "After BUTTON " + control.Id + " pressed")
    End Sub
    Public Sub OnSaveClickNoAttachments(control As Office.IRibbonControl)
        Dim SavedId As String = control.Id.Trim()
        Dim whichButton As Integer
        Dim suffix As String = SavedId.Substring(SavedId.Length - 2)

        If Not IsNumeric(suffix) Then
            Return
        Else
            whichButton = suffix
        End If

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "BUTTON " + control.Id + " pressed")
        ' Identical to OnSaveClick apart from passing True as the second argument.
        StringsStorage.GetInstance().Inspector.SaveButton(whichButton, True)

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "After BUTTON " + control.Id + " pressed")
    End Sub
    ''' <summary>
    ''' Parses the number exactly like OnSaveClick and differs only in the log text, so a tab button
    ''' and a group button with the same suffix save through the same button number.
    ''' </summary>
    Public Sub OnSaveTabClick(control As Office.IRibbonControl)
        Dim SavedId As String = control.Id.Trim()
        Dim whichButton As Integer
        Dim suffix As String = SavedId.Substring(SavedId.Length - 2)

        If Not IsNumeric(suffix) Then
            Return
        Else
            whichButton = suffix
        End If

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "TAB BUTTON " + control.Id + " pressed")
        StringsStorage.GetInstance().Inspector.SaveButton(whichButton, False)

        LogsEngine.GetInstance().LogMessage(5,
                                            "UI",
                                            "After TAB BUTTON " + control.Id + " pressed")
    End Sub
    Public Function GetImageBtn(control As Office.IRibbonControl) As System.Drawing.Bitmap
        Dim SavedId As String = control.Id.Trim()
        Dim whichButton As Integer
        Dim suffix As String = SavedId.Substring(SavedId.Length - 2)

        If Not IsNumeric(suffix) Then
            ' Returning Nothing leaves the control without a custom image.
            Return Nothing
        Else
            whichButton = suffix
        End If
        ' GetImageForButton throws for a number with no button entry and can return Nothing for
        ' some names.
        Return StringsStorage.GetInstance().GetImageForButton(whichButton)
    End Function
#End Region

#Region "Helpers"

    ''' <summary>
    ''' Matches manifest resource names without regard to case, for example
    ''' "WellaTro.ribbonRead.xml". Returns Nothing when no name matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        Dim i As Integer

        For i = 0 To resourceNames.Length - 1
            ' Manifest names are scanned in order, and the first case-insensitive match is read
            ' whole, with its reader disposed by Using.
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next

        Return Nothing
    End Function

#End Region

End Class
