''' <summary>
''' Checks the Save Sheet as DBF IV path: the fields proposed from a sheet's headings and values,
''' the dBASE file written after SelectFields, and the cases that stop with nothing written.
''' SaveShowing answers the first prompt and the save dialog and captures the grid as first shown.
''' It then lets each test finish the dialog before the file is read back with Table.
''' </summary>
Public Class SaveTests
    Inherits HostTest

    ''' <summary>
    ''' Clicks Save Sheet as DBF IV, answers Yes and the save dialog as offered, and gives the rows
    ''' that SelectFields shows before Finish ends it.
    ''' </summary>
    Private Shared Function SaveShowing(ByVal Excel As Host, ByVal Finish As Action(Of SelectFields)) As String()
        Dim Shown() As String = Nothing
        ' Finish must end the dialog: a later dialog would find no answer left, be recorded as
        ' unanswered and fail the single-message check.
        Using Person As New User(User.Click("Yes"), User.SaveAs(), User.Fields(
                                 Sub(Dialog)
                                     Shown = Grid(Dialog)
                                     Finish(Dialog)
                                 End Sub))
            Excel.Click("ExcelToDBF_SaveAs")
            Assert.Equal({Message(1, 1)}, Person.Messages)
        End Using
        Return Shown
    End Function

    <Fact>
    Public Sub SaveSheetAsDbfWritesTheTableAndOpensIt()
        Dim Excel As New Host(AddInPath)
        Excel.Run("open " & Csv("data.csv", "Name,Amount,Empty,Note", "alpha,2.5,,x", "beta,3.125,,", "gamma,7,,longer text"))
        Dim Shown() As String = SaveShowing(Excel, Sub(Dialog)
                                                       Dialog.List_Fields.Rows(3).Cells(2).Value = "20"
                                                       Dialog.Button1.PerformClick()
                                                   End Sub)
        ' Widths come from the longest value, so 'longer text' gives 11, and an empty column gets
        ' 1. Amount shows no width but 3 decimals, from 3.125, and is written 20 wide.
        Assert.Equal({"Name Char 5 ", "Amount Numeric  3", "Empty Char 1 ", "Note Char 11 "}, Shown)
        Assert.Equal({"NAME C 5 0", "AMOUNT N 20 3", "EMPTY C 1 0", "NOTE C 20 0",
                      " alpha               2.500 x                   ",
                      " beta                3.125                     ",
                      " gamma               7.000 longer text         "}, Table(Path.Combine(Folder, "data.dbf")))
        Assert.EndsWith("data.dbf" & vbLf & "NAME,AMOUNT,EMPTY,NOTE" & vbLf & "alpha,2.5,,x" & vbLf & "beta,3.125,," & vbLf & "gamma,7,,longer text" & vbLf, Excel.Run("show"))
    End Sub

    <Fact>
    Public Sub FieldsFollowTheSheetsHeadingsAndFirstValues()
        Dim Excel As New Host(AddInPath)
        Excel.Application.UseSystemSeparators = False
        Excel.Application.DecimalSeparator = ","
        Dim LongText As New String("z"c, 300)
        ' The first heading becomes NetSalesof: spaces and % are dropped, then the name is cut to
        ' 10 characters. The 300-character value is capped at 254.
        Excel.Run("open " & Csv("rules.csv", "Net Sales % of total,Category01,Category02,Long", "1.5,,,a", "12abc,x,," & LongText, ",3.5,,", "2.25,,,"))
        Dim Shown() As String = SaveShowing(Excel, Sub(Dialog) Dialog.Button1.PerformClick())
        Assert.Equal({"NetSalesof Numeric  2", "Category01 Char 3 ", "Category02 Char 1 ", "Long Char 254 "}, Shown)
        Dim Written() As String = Table(Path.Combine(Folder, "rules.dbf"))
        Assert.Equal({"NETSALESOF N 20 2", "CATEGORY01 C 3 0", "CATEGORY02 C 1 0", "LONG C 254 0"}, Written.Take(4))
        ' Substring(1, 23) skips the deletion flag and takes the 20-wide numeric field and the
        ' 3-wide Category01. 12abc becomes 12.00, while 3.5 in a Char field keeps the comma the
        ' sheet shows.
        Assert.Equal({"                1.50   ", "               12.00x  ", "                    3,5", "                2.25   "},
                     Written.Skip(4).Select(Function(Record) Record.Substring(1, 23)))
        Assert.Equal(LongText.Substring(0, 254), Written(5).Substring(25))

        Excel.Run("open " & Csv("headings.csv", "Code,Description"))
        Assert.Equal({"Code Char 4 ", "Descriptio Char 11 "}, SaveShowing(Excel, Sub(Dialog) Dialog.Button2.PerformClick()))
    End Sub

    <Fact>
    Public Sub SaveStopsWithoutWritingOnEmptySheetsHeldTargetsNoAndCancel()
        Dim Excel As New Host(AddInPath)
        Excel.Run("open " & Csv("empty.csv"))
        Excel.Run("open " & Csv("noheading.csv", ",b", "1,2"))
        Dim Held As New FileStream(Path.Combine(Folder, "held.dbf"), FileMode.Create)
        Excel.Run("open " & Csv("data.csv", "Name", "alpha"))
        ' Answers follow the five clicks in turn. First come Yes, the save dialog onto held.dbf
        ' and two OKs, then No. Next are Yes, the save dialog and Cancel at a dialog that records
        ' no message, then Yes and OK for each of the two sheets that cannot be saved.
        Using Person As New User(User.Click("Yes"), User.SaveAs("held.dbf"), User.Click("OK"), User.Click("OK"),
                                 User.Click("No"),
                                 User.Click("Yes"), User.SaveAs(), User.Click("Cancel"),
                                 User.Click("Yes"), User.Click("OK"), User.Click("Yes"), User.Click("OK"))
            Excel.Click("ExcelToDBF_SaveAs")
            Excel.Click("ExcelToDBF_SaveAs")
            Excel.Click("ExcelToDBF_SaveAs")
            ' Closing the active CSV needs no answer and brings up the sheet opened before it,
            ' first noheading.csv and then empty.csv.
            Excel.Run("click FileClose")
            Excel.Click("ExcelToDBF_SaveAs")
            Excel.Run("click FileClose")
            Excel.Click("ExcelToDBF_SaveAs")
            Assert.Equal({Message(1, 1), Message(4, 1), Message(1, 1), Message(1, 1), Message(1, 1), Message(11, 1), Message(1, 1), Message(10, 1)},
                         Person.Messages.Where(Function(Text) Not Text.Contains("exists")))
        End Using
        Held.Close()
        ' Only held.dbf exists, and it is still empty, so none of the stops wrote a table.
        Assert.Equal({"held.dbf"}, Directory.GetFiles(Folder, "*.dbf").Select(AddressOf Path.GetFileName))
        Assert.Equal(0, New FileInfo(Path.Combine(Folder, "held.dbf")).Length)
    End Sub

End Class
