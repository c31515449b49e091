Imports System.Globalization
Imports System.Threading

''' <summary>
''' For each UI culture, starts a host as on the add-in's first use. Checks that the ribbon label
''' and the one startup prompt come in that culture's language, and that FirstUse is set again.
''' </summary>
Public Class LoadTests
    Inherits HostTest

    <Theory>
    <InlineData("en-US", "Save Sheet as DBF IV", "ExcelToDBF has been installed correctly.")>
    <InlineData("it-IT", "Salva il foglio di lavoro come file DBF IV", "ExcelToDBF è stato installato correttamente.")>
    Public Sub HostLoadsTheRibbonAndStartupInOfficesLanguage(ByVal UICulture As String, ByVal Label As String, ByVal Prompt As String)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(UICulture)
        ' Removing FirstUse is what brings up the startup prompt; Dispose puts the earlier value
        ' back.
        AddInKey().DeleteValue("FirstUse")
        Using Person As New User(User.Click("No"))
            Dim Excel As New Host(AddInPath)
            Assert.StartsWith($"ExcelToDBF_SaveAs ""{Label}"" disabled image 32x32", Excel.Run("ribbon"))
            Assert.StartsWith(Prompt, Person.Messages.Single())
            Assert.StartsWith(Prompt, Message(14, Language))
            Assert.NotNull(AddInKey().GetValue("FirstUse"))
        End Using
    End Sub

End Class
