''' <summary>
''' The customization of the Menu workbook that the add-in lives in. The host creates it with the
''' Excel it runs in and asks it for the ribbon object.
''' </summary>
Public Class ThisWorkbook
    Public ReadOnly Property Application As Microsoft.Office.Interop.Excel.Application

    Public Sub New(ByVal objApplication As Microsoft.Office.Interop.Excel.Application)
        Application = objApplication
        Globals.ThisWorkbook = Me
    End Sub

    Public Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New Ribbon()
    End Function
End Class

Friend NotInheritable Class Globals
    Friend Shared Property ThisWorkbook As ThisWorkbook
End Class
