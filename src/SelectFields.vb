''' <summary>
''' Lets the user review and edit the DBF field definitions in a grid whose columns hold name, type,
''' character width and digit count. Load fills nColumns rows from the shared one-based arrays
''' Name_Field, type_variable, Len_string and number_digits, with grid row r mapped to index r + 1.
''' DataGridViewActivateCell greys and clears whichever size cell the row's type does not use, and
''' the combo handler reads that grey to know the row's current type. OK validates every row, writes
''' back to the arrays and sets PressedOKButton; closing any other way leaves it unset.
''' </summary>
Public Class SelectFields

    Private Sub SelectFields_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = "ExcelToDBF - " & Message(15, Language)

        List_Fields.Columns(0).HeaderText = Message(16, Language)
        List_Fields.Columns(1).HeaderText = Message(17, Language)
        List_Fields.Columns(2).HeaderText = Message(18, Language)
        List_Fields.Columns(3).HeaderText = Message(19, Language)

        Button2.Text = Message(22, Language)
        Button5.Text = Message(21, Language)
        Button6.Text = Message(20, Language)

        Dim Field As Integer

        ' RowCount must be set before the loop indexes rows; a row whose type is neither Char nor
        ' Numeric keeps both size cells white.
        List_Fields.RowCount = nColumns
        For Field = 1 To nColumns

            List_Fields.Rows(Field - 1).Cells(0).Value = Name_Field(Field)
            List_Fields.Rows(Field - 1).Cells(1).Value = type_variable(Field)
            Call DataGridViewActivateCell(type_variable(Field), Field - 1)

        Next Field

    End Sub

#Region "List Fields"

    ''' <summary>
    ''' Editing is blocked on the cell the row's committed type does not use: the width cell for
    ''' Numeric, the digit cell for Char.
    ''' </summary>
    Private Sub List_Fields_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles List_Fields.CellBeginEdit

        Select Case List_Fields.CurrentCell.ColumnIndex

            Case 2
                If List_Fields.CurrentRow.Cells(1).Value = "Numeric" Then
                    e.Cancel = True
                End If

            Case 3
                If List_Fields.CurrentRow.Cells(1).Value = "Char" Then
                    e.Cancel = True
                End If

        End Select

    End Sub
#End Region

#Region "Buttons OK and Cancel"

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button1.Click

        Dim Field, Field1 As Integer
        For Field = 1 To List_Fields.RowCount

            type_variable(Field) = List_Fields.Rows(Field - 1).Cells(1).Value
            Name_Field(Field) = List_Fields.Rows(Field - 1).Cells(0).Value

            ' The shared arrays are overwritten row by row as validation runs, so a rejected row
            ' leaves earlier rows already changed even though PressedOKButton stays False.
            Name_Field(Field) = UCase(AlphaNumericText(Name_Field(Field)))

            If Name_Field(Field) = "" Or Len(Name_Field(Field)) > 10 Then
                MsgBox(Message(12, Language), MsgBoxStyle.Critical, Message(6, Language))
                Exit Sub : End If

            Select Case type_variable(Field)

                Case "Numeric"
                    ' Val reads the leading number of the text, so "12abc" gives 12 and an empty
                    ' cell gives 0, which passes as a digit count but fails the 1 to 254 width
                    ' check for Char.
                    number_digits(Field) = Val(List_Fields.Rows(Field - 1).Cells(3).Value)
                    If number_digits(Field) < 0 Or number_digits(Field) > 18 Then
                        MsgBox(Message(24, Language), MsgBoxStyle.Critical, Message(6, Language))
                        Exit Sub : End If

                Case "Char"
                    Len_string(Field) = Val(List_Fields.Rows(Field - 1).Cells(2).Value)
                    If Len_string(Field) < 1 Or Len_string(Field) > 254 Then
                        MsgBox(Message(23, Language), MsgBoxStyle.Critical, Message(6, Language))
                        Exit Sub : End If

            End Select

        Next Field

        ' Pairwise comparison of the uppercased names, so "id" and "ID" in two rows count as
        ' duplicates; it runs only after every row passed the checks above.
        For Field = 1 To List_Fields.RowCount - 1
            For Field1 = Field + 1 To List_Fields.RowCount
                If Name_Field(Field) = Name_Field(Field1) Then
                    MsgBox(Message(8, Language), MsgBoxStyle.Critical, Message(6, Language))
                    Exit Sub
                End If
            Next Field1
        Next Field

        ' Set only when all checks pass; Button2 closes without it.
        PressedOKButton = True
        Me.Close()

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button2.Click
        Me.Close()
    End Sub
#End Region

#Region "Menu selection Field Type"

    Private Sub List_Fields_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles List_Fields.EditingControlShowing

        Dim ComboListIndexField As ComboBox

        ComboListIndexField = TryCast(e.Control, ComboBox)

        ' The grid reuses one combo box across edits, so the handler is removed before it is added
        ' to keep a single subscription.
        If ComboListIndexField IsNot Nothing Then
            RemoveHandler ComboListIndexField.SelectedIndexChanged, AddressOf ListFieldsComboIndexChanged
            AddHandler ComboListIndexField.SelectedIndexChanged, AddressOf ListFieldsComboIndexChanged
        End If

    End Sub

    Private Sub ListFieldsComboIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim ComboListIndexField As ComboBox
        ComboListIndexField = DirectCast(sender, ComboBox)

        ' Runs while the selection changes, before the cell value is committed, so the width and
        ' decimal cells update at once. The grid also fires it when it loads the reused combo box
        ' for the next edit; a type the row already shows (a grey width cell for Numeric) leaves
        ' the row's cells as the user edited them.
        If (ComboListIndexField.Text = "Numeric") = (Me.List_Fields.CurrentRow.Cells(2).Style.BackColor = Color.Gray) Then
            Exit Sub
        End If

        DataGridViewActivateCell(ComboListIndexField.Text, Me.List_Fields.CurrentRow.Index())

    End Sub

    ''' <summary>
    ''' Row is the zero-based grid index while the arrays are read at Row + 1. Values come back from
    ''' the shared arrays, not the grid, so switching a row's type and back drops widths or digits
    ''' typed since the form opened.
    ''' </summary>
    Sub DataGridViewActivateCell(ByVal TypeField As String, ByVal Row As Integer)

        Select Case TypeField

            Case "Char"
                List_Fields.Rows(Row).Cells(3).Value = ""
                List_Fields.Rows(Row).Cells(3).Style.BackColor = Color.Gray
                List_Fields.Rows(Row).Cells(2).Style.BackColor = Color.White
                ' A stored width of 0 is shown as 1, the smallest width the OK check accepts.
                If Len_string(Row + 1) = 0 Then
                    List_Fields.Rows(Row).Cells(2).Value = 1
                Else
                    List_Fields.Rows(Row).Cells(2).Value = Len_string(Row + 1)
                End If


            Case "Numeric"
                List_Fields.Rows(Row).Cells(2).Value = ""
                List_Fields.Rows(Row).Cells(2).Style.BackColor = Color.Gray
                List_Fields.Rows(Row).Cells(3).Style.BackColor = Color.White
                List_Fields.Rows(Row).Cells(3).Value = number_digits(Row + 1)

        End Select

    End Sub
#End Region

#Region "Set all Fields"
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click

        Dim Field As Integer

        For Field = 1 To List_Fields.RowCount
            ' Setting the cell value does not go through the combo handler, so the size cells are
            ' updated by an explicit call.
            List_Fields.Rows(Field - 1).Cells(1).Value = "Numeric"
            Call DataGridViewActivateCell("Numeric", Field - 1)
        Next Field

    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click

        Dim Field As Integer

        For Field = 1 To List_Fields.RowCount
            List_Fields.Rows(Field - 1).Cells(1).Value = "Char"
            Call DataGridViewActivateCell("Char", Field - 1)
        Next Field

    End Sub
#End Region

End Class
