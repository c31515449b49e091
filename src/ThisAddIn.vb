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
        DeactivateMyButton = Application.Workbooks.Count = 0
        SetRegistryKey()
    End Sub

    ''' <summary>
    ''' A .dbf workbook is tracked from its file's write time, unless MaxNumWB of them are open
    ''' already; then it is closed again.
    ''' </summary>
    Private Sub Application_WorkbookOpen(ByVal Wb As Excel.Workbook) Handles Application.WorkbookOpen
        If LCase(Right(Wb.Name, 4)) = ".dbf" Then
            If nWB = MaxNumWB Then
                MsgBox(Message(13, Language), MsgBoxStyle.Critical, Message(6, Language))
                CloseDBF = True
                Wb.Close(False)
                CloseDBF = False
            Else
                nWB = nWB + 1
                NameWB(nWB) = Wb.Name
                nSheets(nWB) = Wb.Worksheets.Count
                LastSheetChange(nWB) = System.IO.File.GetLastWriteTime(Wb.Path & "\" & Wb.Name)
            End If
        End If
        DeactivateMyButton = False
        MyRibbon.Invalidate()
    End Sub

    Private Sub Application_SheetChange(ByVal Sh As Object, ByVal Target As Excel.Range) Handles Application.SheetChange
        If NumberWorkbook(Sh.Parent.Name) > 0 Then
            LastSheetChange(NumberWorkbook(Sh.Parent.Name)) = Now
        End If
    End Sub

    ''' <summary>
    ''' A tracked .dbf changed since its file was written asks Message 9: Yes saves it in place, No
    ''' closes it as it is, Cancel keeps it open. The add-in's own closes (CloseDBF) are not asked.
    ''' </summary>
    Private Sub Application_WorkbookBeforeClose(ByVal Wb As Excel.Workbook, ByRef Cancel As Boolean) Handles Application.WorkbookBeforeClose
        If CloseDBF Then Exit Sub
        If NumberWorkbook(Wb.Name) > 0 Then
            If LastSheetChange(NumberWorkbook(Wb.Name)) > System.IO.File.GetLastWriteTime(Wb.Path & "\" & Wb.Name) Then
                Select Case MsgBox(Message(9, Language) & " " & Wb.Name & "?", MsgBoxStyle.YesNoCancel, Message(6, Language))
                    Case MsgBoxResult.Yes
                        SaveToDBF("Save", True)
                    Case MsgBoxResult.Cancel
                        Cancel = True
                        Exit Sub
                End Select
            End If
            ' A save closes the workbook itself and stops tracking it.
            If NumberWorkbook(Wb.Name) > 0 Then CloseWB(Wb.Name)
        End If
        DeactivateMyButton = True
        For Each Other As Excel.Workbook In Application.Workbooks
            If Other IsNot Wb Then DeactivateMyButton = False
        Next
        MyRibbon.Invalidate()
    End Sub

End Class

Friend NotInheritable Class Globals
    Friend Shared ThisAddIn As ThisAddIn
End Class
