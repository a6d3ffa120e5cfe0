' Stand-in for Office's shared library (Microsoft.Office.Core, office.dll), which can't be had here:
' the ribbon interfaces as MyRibbon uses them.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    ''' <summary>
    ''' The ribbon that Office hands to the customUI's onLoad callback.
    ''' </summary>
    Public Interface IRibbonUI
    End Interface

    ''' <summary>
    ''' The control that Office hands to each ribbon callback.
    ''' </summary>
    Public Interface IRibbonControl
    End Interface

End Namespace
