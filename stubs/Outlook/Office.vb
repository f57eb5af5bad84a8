' Stand-in for Office's ribbon interfaces (Microsoft.Office.Core) and the VSTO runtime
' (Microsoft.Office.Tools): the plainest types that the add-in derives from, implements or names.
' The host in Program.vb raises the add-in's events and asks it for its ribbon through them.

Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public Interface Factory
        Function GetRibbonFactory() As Microsoft.Office.Tools.Ribbon.RibbonFactory
    End Interface

    Public Interface IFormRegion
    End Interface

    Public Class FormRegionCollectionBase
        Inherits ObjectModel.ReadOnlyCollection(Of IFormRegion)

        Public Sub New(list As IList(Of IFormRegion))
            MyBase.New(list)
        End Sub
    End Class

    ''' <summary>
    ''' The base of an add-in's ThisAddIn. Outlook raises Startup once the add-in is created and
    ''' Shutdown when it closes, and takes the ribbon from CreateRibbonExtensibilityObject.
    ''' </summary>
    Public MustInherit Class OutlookAddInBase
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        Friend Function GetRibbonObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function

        Friend Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Friend Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Interface RibbonFactory
    End Interface

    Public Class RibbonCollectionBase
        Protected Sub New(factory As RibbonFactory)
        End Sub

        ''' <summary>The add-in has one ribbon object, so every window shares this collection.</summary>
        Protected Function GetRibbonContextCollection(Of T)(context As Object) As T
            Return CType(CObj(Me), T)
        End Function
    End Class

End Namespace
