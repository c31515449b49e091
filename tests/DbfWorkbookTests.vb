''' <summary>
''' Runs the add-in inside a hosted Excel and checks how a sheet it has saved as a dBASE table
''' behaves afterwards. Changing that sheet and using File Save or File Close goes through the
''' add-in's prompts and rewrites the .dbf, while a CSV workbook is left to Excel. OpenDbf writes
''' and opens a one-record CSV and answers the add-in's save sequence, leaving NAME.dbf open. The
''' last test covers the button's enabled state and the limit on open tables.
''' </summary>
Public Class DbfWorkbookTests
    Inherits HostTest

    ''' <summary>Saves a new comma-separated sheet as NAME.dbf through the add-in, which opens it.</summary>
    Private Function OpenDbf(ByVal Excel As Host, ByVal Name As String) As String
        Excel.Run("open " & Csv(Name & ".csv", "Name,Amount", "alpha,2.5"))
        ' Answers are used in the order the dialogs appear: Yes to the first prompt, the save
        ' dialog under the name it offers, then OK.
        Using Person As New User(User.Click("Yes"), User.SaveAs(), User.Click("OK"))
            Excel.Click("ExcelToDBF_SaveAs")
        End Using
        Return Path.Combine(Folder, Name & ".dbf")
    End Function

    <Fact>
    Public Sub FileSaveWritesADbfInPlaceAndLeavesOtherWorkbooksToExcel()
        Dim Excel As New Host(AddInPath)
        Dim Data As String = OpenDbf(Excel, "data")
        Dim Before As Microsoft.Office.Interop.Excel.Workbook = Excel.Application.ActiveWorkbook
        Excel.Run("set B2 9.75")
        Using Person As New User(User.Click("Yes"), User.Click("OK"), User.Click("OK"))
            Excel.Run("click FileSave")
            Assert.Equal({Message(1, 1), Message(5, 1)}, Person.Messages)
        End Using
        ' Each record starts with the one-byte deletion flag, a space here, and the amount is
        ' right-aligned in its numeric field.
        Assert.Equal(" alpha                9.75", Table(Data).Last())
        Assert.NotSame(Before, Excel.Application.ActiveWorkbook)
        Assert.EndsWith("data.dbf" & vbLf & "NAME,AMOUNT" & vbLf & "alpha,9.75" & vbLf, Excel.Run("show"))

        Dim Other As String = Csv("other.csv", "Code", "a")
        Excel.Run("open " & Other)
        Excel.Run("set A2 b")
        ' No answers are queued, so any dialog would land in Messages as unanswered; an empty list
        ' shows the CSV was saved by Excel alone.
        Using Person As New User()
            Excel.Run("click FileSave")
            Assert.Empty(Person.Messages)
        End Using
        Assert.Equal("Code" & vbLf & "b" & vbLf, File.ReadAllText(Other))
    End Sub

    <Fact>
    Public Sub FileCloseOfAChangedDbfAsksToSaveIt()
        Dim Excel As New Host(AddInPath)
        Dim Data As String = OpenDbf(Excel, "data")
        Dim Written() As String = Table(Data)
        Dim Question As String = Message(9, 1) & " data.dbf?"
        Excel.Run("set B2 1.25")
        ' Cancel keeps data.dbf open; No then closes it without writing, so its records still
        ' match those read before the edit.
        Using Person As New User(User.Click("Cancel"), User.Click("No"))
            Excel.Run("click FileClose")
            Assert.Equal("data.dbf", Excel.Application.ActiveWorkbook.Name)
            Excel.Run("click FileClose")
            Assert.Equal({Question, Question}, Person.Messages)
        End Using
        Assert.Equal(Written, Table(Data))
        Assert.Equal("data.csv", Excel.Application.ActiveWorkbook.Name)

        Excel.Run("open " & Data)
        Excel.Run("set B2 8.5")
        Using Person As New User(User.Click("Yes"), User.Click("Yes"), User.Click("OK"))
            Excel.Run("click FileClose")
            Assert.Equal({Question, Message(1, 1)}, Person.Messages)
        End Using
        Assert.Equal(" alpha                 8.5", Table(Data).Last())
        Assert.Equal("data.csv", Excel.Application.ActiveWorkbook.Name)

        Excel.Run("open " & Data)
        Using Person As New User()
            Excel.Run("click FileClose")
            Assert.Empty(Person.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub TheButtonNeedsAWorkbookAndDbfWorkbooksAreLimited()
        Dim Excel As New Host(AddInPath)
        Assert.StartsWith("ExcelToDBF_SaveAs ""Save Sheet as DBF IV"" disabled", Excel.Run("ribbon"))
        Dim Data As String = OpenDbf(Excel, "data")
        Assert.StartsWith("ExcelToDBF_SaveAs ""Save Sheet as DBF IV"" enabled", Excel.Run("ribbon"))
        Using Person As New User(User.Click("OK"))
            ' Data.dbf plus copies 2 to MaxNumWB + 1 makes one more table than MaxNumWB. The
            ' single message, with data{MaxNumWB}.dbf left active, shows that only the last open
            ' was refused.
            For Copy As Integer = 2 To MaxNumWB + 1
                File.Copy(Data, Path.Combine(Folder, $"data{Copy}.dbf"))
                Excel.Run("open " & Path.Combine(Folder, $"data{Copy}.dbf"))
            Next
            Assert.Equal({Message(13, 1)}, Person.Messages)
        End Using
        Assert.Equal($"data{MaxNumWB}.dbf", Excel.Application.ActiveWorkbook.Name)
        While Excel.Application.ActiveWorkbook IsNot Nothing
            Excel.Run("click FileClose")
        End While
        Assert.StartsWith("ExcelToDBF_SaveAs ""Save Sheet as DBF IV"" disabled", Excel.Run("ribbon"))
    End Sub

End Class
