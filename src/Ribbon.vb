' Supplies the ribbon for an Excel add-in and answers its callbacks. GetCustomUI picks the Italian
' or default XML embedded in the assembly from the Office UI language and sets the shared Language
' index. The save and close callbacks act only when the active workbook's name ends in .dbf and
' otherwise leave Excel's own command to run. The save-as callback always calls Module1.SaveToDBF,
' and MyGetEnabled reports the inverse of the shared DeactivateMyButton flag.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices


<ComVisibleAttribute(True)> _
Public Class Ribbon
    Implements Microsoft.Office.Core.IRibbonExtensibility

    Public Function GetCustomUI(ByVal ribbonID As String) As String _
Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        Dim RibbonResource As String
        Dim LanguageID As Integer
        LanguageID = Globals.ThisAddIn.Application.LanguageSettings.LanguageID( _
        Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI)
        ' Language is set here, when Office asks for the markup, so other code sees the same
        ' choice as the ribbon; every language id but 1040 gets index 1 and the default XML.
        Select Case LanguageID
            Case 1040 ' Italian
                Language = 2
                RibbonResource = "ExcelToDBF.Ribbon_IT.xml"
            Case Else
                Language = 1
                RibbonResource = "ExcelToDBF.Ribbon.xml"
        End Select
        Return GetResourceText(RibbonResource)
    End Function


    Public Sub Ribbon_Load(ByVal ribbonUI As Microsoft.Office.Core.IRibbonUI) 'Setting ribbon object
        MyRibbon = ribbonUI
    End Sub

    Public Function GetImage(ByVal control As Microsoft.Office.Core.IRibbonControl) As System.Drawing.Bitmap
        Select Case control.Id
            Case "ExcelToDBF_SaveAs"
                Return New System.Drawing.Bitmap( _
                    My.Resources.SaveAsDBF)
        End Select
        ' Any control id other than ExcelToDBF_SaveAs gets Nothing and shows no custom image.
        Return Nothing
    End Function

    Public Sub MySave(ByVal control As Microsoft.Office.Core.IRibbonControl, ByRef cancelDefault As Boolean)
        Dim excel_file As Workbook
        excel_file = Globals.ThisAddIn.Application.ActiveWorkbook

        ' The last four characters are lowercased, so "DATA.DBF" matches and cancelDefault keeps
        ' the value Office passed; for any other workbook it is set False so Excel's built-in save
        ' runs.
        If LCase(Microsoft.VisualBasic.Right(excel_file.Name, 4)) = ".dbf" Then
            Module1.SaveToDBF("Save", False)
        Else
            cancelDefault = False
        End If
    End Sub

    Public Sub MyClose(ByVal control As Microsoft.Office.Core.IRibbonControl, ByRef cancelDefault As Boolean)
        Dim excel_file As Workbook
        excel_file = Globals.ThisAddIn.Application.ActiveWorkbook

        If LCase(Microsoft.VisualBasic.Right(excel_file.Name, 4)) = ".dbf" Then
            PressedRibbonButtonCloseDBF = True
        End If
        ' The built-in close proceeds for every workbook; for a .dbf file the flag is raised
        ' first.
        cancelDefault = False
    End Sub

    Public Sub SaveToDBF(ByVal control As Microsoft.Office.Core.IRibbonControl)
        Module1.SaveToDBF("SaveAs", False)
    End Sub

    Public Function MyGetEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean
        If DeactivateMyButton Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Shared Function GetResourceText(ByVal resourceName As String) As _
       String
        Dim asm As System.Reflection.Assembly = _
           System.Reflection.Assembly.GetExecutingAssembly()
        ' Names are matched ignoring case against the full manifest names, so callers pass the
        ' namespace-qualified name; with no match the result is Nothing.
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), _
                StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As IO.StreamReader = _
                        New IO.StreamReader(asm.GetManifestResourceStream( _
                              resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function

End Class
