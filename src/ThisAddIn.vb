Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in's start, as VSTO runs it: the host hands over Excel's Application and asks for the
''' ribbon. Pricing and MyRibbon reach the workbook only through Globals.ThisAddIn.Application.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Friend Application As Excel.Application

    Protected Overrides Sub Initialize()
        Application = HostApplication
        Globals.ThisAddIn = Me
    End Sub

    Protected Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New MyRibbon()
    End Function
End Class

Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As ThisAddIn
End Class
