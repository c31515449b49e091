''' <summary>
''' Checks the SelectFields grid: OK refuses a row that breaks a limit, and the type combo box and
''' the set-all buttons rewrite rows. Edit builds an answer that fills cells and clicks OK. Each
''' refusal raises one message box, closed by the OK queued after it, and the dialog stays up for
''' the next answer. The last answer works the grid directly and ends with Button2, after which no
''' file exists.
''' </summary>
Public Class SelectFieldsTests
    Inherits HostTest

    ''' <summary>Sets grid cells (row, column, value) and clicks OK.</summary>
    Private Shared Function Edit(ByVal ParamArray Cells() As (Row As Integer, Column As Integer, Value As String)) As Action(Of Form)
        Return User.Fields(Sub(Dialog)
                               For Each Cell In Cells
                                   ' Columns are name, type, width and decimals, in the order Grid
                                   ' reports them.
                                   Dialog.List_Fields.Rows(Cell.Row).Cells(Cell.Column).Value = Cell.Value
                               Next
                               Dialog.Button1.PerformClick()
                           End Sub)
    End Function

    <Fact>
    Public Sub OkChecksEachRowAndTheButtonsSetEveryType()
        Dim Excel As New Host(AddInPath)
        Excel.Run("open " & Csv("prices.csv", "Code,Price", "a,1.5"))
        Dim AllNumeric() As String = Nothing, AllChar() As String = Nothing, Greyed As Color, Kept As String = Nothing
        ' Each Edit is refused once: an 11-character name, then width 255 where 254 passes, then
        ' 19 decimals where 18 passes, then a name with a space. Refused values stay in the grid.
        Using Person As New User(User.Click("Yes"), User.SaveAs(),
                                 Edit((0, 0, "ElevenChars")), User.Click("OK"),
                                 Edit((0, 0, "Code"), (0, 2, "255")), User.Click("OK"),
                                 Edit((0, 2, "254"), (1, 3, "19")), User.Click("OK"),
                                 Edit((1, 3, "18"), (1, 0, "co de")), User.Click("OK"),
                                 User.Fields(Sub(Dialog)
                                                 ' Binds the grid first, as Mono's grid otherwise does at the first combo box
                                                 ' edit, going back to the first cell.
                                                 Dim Bound = Dialog.List_Fields.BindingContext
                                                 Dialog.List_Fields.CurrentCell = Dialog.List_Fields.Rows(0).Cells(1)
                                                 Dialog.List_Fields.BeginEdit(False)
                                                 Dim Types As ComboBox = Dialog.List_Fields.EditingControl
                                                 ' The user's width stays when the combo box is loaded again with the row's
                                                 ' type, as a grid that reuses it does at the next edit.
                                                 Dialog.List_Fields.Rows(0).Cells(2).Value = "7"
                                                 ' Index -1 then 0 repeats a load of the list, and
                                                 ' Kept records whether the 7 typed just before
                                                 ' survives it.
                                                 Types.SelectedIndex = -1
                                                 Types.SelectedIndex = 0
                                                 Kept = Dialog.List_Fields.Rows(0).Cells(2).Value
                                                 ' Index 1 then blanks the width, so Kept ends as 7
                                                 ' followed by an empty value.
                                                 Types.SelectedIndex = 1
                                                 Kept &= "|" & Dialog.List_Fields.Rows(0).Cells(2).Value
                                                 ' Button6 makes every row Numeric with blank, greyed
                                                 ' widths, and Button5 then makes every row Char.
                                                 Dialog.Button6.PerformClick()
                                                 AllNumeric = Grid(Dialog)
                                                 Greyed = Dialog.List_Fields.Rows(0).Cells(2).Style.BackColor
                                                 Dialog.Button5.PerformClick()
                                                 AllChar = Grid(Dialog)
                                                 Dialog.Button2.PerformClick()
                                             End Sub))
            Excel.Click("ExcelToDBF_SaveAs")
            Assert.Equal({Message(1, 1), Message(12, 1), Message(23, 1), Message(24, 1), Message(8, 1)}, Person.Messages)
        End Using
        Assert.Equal({"Code Numeric  0", "co de Numeric  18"}, AllNumeric)
        Assert.Equal(Color.Gray, Greyed)
        Assert.Equal("7|", Kept)
        Assert.Equal({"Code Char 254 ", "co de Char 1 "}, AllChar)
        Assert.Empty(Directory.GetFiles(Folder, "*.dbf"))
    End Sub

End Class
