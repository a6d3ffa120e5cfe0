' Stand-in for VSTO's add-in base (Microsoft.Office.Tools), which can't be had here: only what lets a
' host hand the add-in its Application and ask it for the ribbon object.
Namespace Microsoft.Office.Tools

    Public MustInherit Class AddInBase
        ''' <summary>
        ''' The host's application object, handed over when the add-in is loaded.
        ''' </summary>
        Protected HostApplication As Object

        ''' <summary>
        ''' What the host does when it loads the add-in.
        ''' </summary>
        Public Sub Load(application As Object)
            HostApplication = application
            Initialize()
        End Sub

        Protected MustOverride Sub Initialize()

        Protected Overridable Function CreateRibbonExtensibilityObject() As Core.IRibbonExtensibility
            Return Nothing
        End Function

        ''' <summary>
        ''' What the host asks when Office wants the add-in's ribbon.
        ''' </summary>
        Public Function RequestRibbon() As Core.IRibbonExtensibility
            Return CreateRibbonExtensibilityObject()
        End Function
    End Class

End Namespace
