Imports Microsoft.Office.Tools.Outlook

''' <summary>
''' The add-in itself. Outlook creates it with its Application, raises Startup, takes the ribbon
''' from CreateRibbonExtensibilityObject, and raises Shutdown when it closes.
''' </summary>
Public Class ThisAddIn
    Inherits OutlookAddInBase

    Friend Shared _ThisAddIn As ThisAddIn

    Friend Application As Microsoft.Office.Interop.Outlook.Application
    Private prvInspector As clsInspector

    Public Sub New(ByVal whatApplication As Microsoft.Office.Interop.Outlook.Application)
        Application = whatApplication
        Globals.ThisAddIn = Me
    End Sub

    ''' <summary>
    ''' The inspector loads the INI, starts the log and adds the categories. When that fails, for
    ''' example with no INI, the message names the reason and Outlook goes on without the add-in.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        Try
            prvInspector = New clsInspector(Application)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, My.Resources.strings.error_title)
        End Try
    End Sub

    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        If prvInspector IsNot Nothing Then prvInspector.Class_Terminate()
    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New Ribbon1()
    End Function

    ''' <summary>The add-in has no form regions.</summary>
    Friend Function GetFormRegions() As IList(Of IFormRegion)
        Return New List(Of IFormRegion)
    End Function

    Friend Function GetFormRegions(ByVal whatWindow As Object, ByVal whatType As Type) As Object
        Return Activator.CreateInstance(whatType, GetFormRegions())
    End Function
End Class
