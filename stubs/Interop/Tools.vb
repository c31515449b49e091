' Stand-in for the VSTO runtime (Microsoft.Office.Tools): the base of the add-in class. The host
' program creates the add-in with Excel's Application, asks it for the ribbon object and raises
' Startup and Shutdown, as Office and the VSTO runtime do.
Namespace Microsoft.Office.Tools

    Public MustInherit Class AddInBase

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Public Overridable Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
            Return Nothing
        End Function

        Public Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
