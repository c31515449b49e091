Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The add-in class that the VSTO runtime creates with Excel's Application. Office asks it for
''' the ribbon object, then raises Startup.
''' </summary>
Public Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddInBase

    Friend WithEvents Application As Excel.Application

    Public Declare Sub SHChangeNotify Lib "shell32.dll" (ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer)

    Public Sub New(ByVal Application As Excel.Application)
        Me.Application = Application
        Globals.ThisAddIn = Me
    End Sub

    Public Overrides Function CreateRibbonExtensibilityObject() As Microsoft.Office.Core.IRibbonExtensibility
        Return New Ribbon
    End Function

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        Init()
        MaxNumWB = 10
        ReDim NameWB(MaxNumWB)
        ReDim nSheets(MaxNumWB)
        ReDim LastSheetChange(MaxNumWB)
        SetRegistryKey()
    End Sub

End Class

Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As ThisAddIn
End Class
