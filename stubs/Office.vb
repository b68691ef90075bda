' Stand-in for Office's type library (office.dll), which no registry serves: only the ribbon
' interfaces that the add-in calls. The host that loads the add-in implements IRibbonUI and
' IRibbonControl, as Office does.
Namespace Microsoft.Office.Core
    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
        Sub ActivateTab(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface
End Namespace
