' Exports the active Excel worksheet as a dBASE IV table and keeps a small list of open DBF
' workbooks. Init fills a two-language message table that every prompt reads through Language, so
' it must run before any other routine here shows a message. SaveToDBF reads the heading row and
' data, infers a type and width for each column into the shared arrays, and shows the SelectFields
' dialog. It then creates a temporary table through the Jet OLE DB provider, patches field names
' and decimal counts into the file's raw header, adds rows with ADO, and renames the file onto the
' target. NumberWorkbook and CloseWB look up and compact the open-workbook list, and
' SetRegistryKey offers a one-time .dbf file association.
Imports System.Globalization
Imports System.Windows.Forms
Imports ADODB
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Besides its routines, the module holds public state that other parts of the add-in read and
''' write. The field arrays Name_Field, type_variable, number_digits and Len_string are parallel and
''' used from index 1; index 0 is allocated but left unused.
''' </summary>
Module Module1

    ''' <summary>
    ''' Column 1 of Message holds the English text and column 2 the Italian, so Language must be 1
    ''' or 2. Entries 1 to 24 are set in both languages, and row 0 and column 0 stay Nothing.
    ''' </summary>
    Public Sub Init()

        Message(1, 1) = "Only the active sheet will be saved as DBF IV. " + "Some features could be lost. " + "Do you want to continue?"

        Message(2, 1) = "Save Sheet as DBF IV"

        Message(3, 1) = "DBF files"

        Message(4, 1) = "A file with the same name is currently open. " + "Please close the file before continuing."

        Message(5, 1) = "In order to save changes, " + "the DBF file will be closed and then reopened automatically."

        Message(6, 1) = "ExcelToDBF"

        Message(7, 1) = "All files"

        Message(8, 1) = "Variables cannot have the same names. " + "Please rename variables before continuing."

        Message(9, 1) = "Do you want to save changes made to"

        Message(10, 1) = "Operation failed. The Workbook is empty."

        Message(11, 1) = "Operation failed. The heading row with names of variables is missing."

        Message(12, 1) = "The length of names of variables can vary from one to a maximum of 10 " + "alphanumeric characters. Please rename variables before continuing."

        Message(13, 1) = "The limit of DBF files that can be opened " + "has been overcome. Therefore, this file will be closed."

        Message(14, 1) = "ExcelToDBF has been installed correctly. " + "Do you want to associate DBF files to Excel? " + "By answering 'Yes', DBF files will be opened by Excel automatically."

        Message(15, 1) = "Select Field Type"

        Message(16, 1) = "Field Name"

        Message(17, 1) = "Field Type"

        Message(18, 1) = "Chars Number"

        Message(19, 1) = "Digits after decimal point"

        Message(20, 1) = "All Fields As Numeric"

        Message(21, 1) = "All Fields As Char"

        Message(22, 1) = "Cancel"

        Message(23, 1) = "The number of chars for char fields can vary from 1 to 254."

        Message(24, 1) = "The number of digits after decimal point can vary from 0 to 18."


        Message(1, 2) = "Solo il foglio di lavoro attivo verrà salvato come file DBF IV. " + "Alcune caratteristiche verranno perse. " + "Vuoi continuare?"

        Message(2, 2) = "Salva il foglio di lavoro come file DBF IV"

        Message(3, 2) = "File DBF"

        Message(4, 2) = "Un file con lo stesso nome è al momento aperto. " + "Si prega di chiuderlo prima di continuare."

        Message(5, 2) = "Affinchè le modifiche possano essere apportate, " + "il file DBF verrà chiuso e poi riaperto automaticamente."

        Message(6, 2) = "ExcelToDBF"

        Message(7, 2) = "Tutti i file"

        Message(8, 2) = "Le variabili non possono essere nominate allo stesso modo. " + "Si prega di rinominare le variabili prima di continuare."

        Message(9, 2) = "Salvare le modifiche apportate a"

        Message(10, 2) = "Operazione fallita. La cartella di lavoro è vuota."

        Message(11, 2) = "Operazione fallita. Manca la riga di intestazione con i nomi delle variabili."

        Message(12, 2) = "La lunghezza dei nomi delle variabili può variare da uno ad un " + "massimo di 10 caratteri alfanumerici. " + "Si prega di rinominare le variabili prima di continuare."

        Message(13, 2) = "Il limite di fle DBF che possono essere aperti " + "è stato superato. Pertanto, questo file verrà chiuso."

        Message(14, 2) = "ExcelToDBF è stato installato correttamente. " + "Desideri associare i file DBF ad Excel? " + "Rispondendo 'Sì', i file DBF verranno aperti automaticamente con Excel."

        Message(15, 2) = "Seleziona Tipologia Campi"

        Message(16, 2) = "Nome Campo"

        Message(17, 2) = "Tipologia Campo"

        Message(18, 2) = "Numero caratteri"

        Message(19, 2) = "Cifre dopo il punto decimale"

        Message(20, 2) = "Segna tutti come Numeric"

        Message(21, 2) = "Segna tutti come Char"

        Message(22, 2) = "Annulla"

        Message(23, 2) = "Il numero di caratteri per campi 'char' può variare da 1 a 254."

        Message(24, 2) = "Il numero di cifre dopo il punto decimale per campi 'numeric' " + "può variare da 0 a 18."

    End Sub

    ''' <summary>
    ''' When OptionChosen is "SaveAs" the user picks a target file; any other value overwrites the
    ''' active workbook's own file. When ClosingDBF is True, the reopen notice is not shown and the
    ''' result is not opened again.
    ''' </summary>
    Public Sub SaveToDBF(ByVal OptionChosen As String, ByVal ClosingDBF As Boolean)

        Dim DecimalSeparator As String
        Dim Separator As String
        Dim ColumnHeading As Object
        Dim InputDB As SelectFields
        Dim Row, Column, LC, LR As Integer
        Dim CellValue As Object
        Dim Type_Value As Integer
        Dim FileStream As System.IO.FileStream
        Dim Bytes() As Byte
        Dim DBF_FileName As String
        Dim UniqueNames As Boolean
        Dim WB_Name As String
        Dim InitialFolder As String
        Dim Colonna As Integer
        Dim Riga As Integer
        Dim RecSet As Recordset
        Dim Conn As Connection
        Dim Rnd As Random
        Dim aValues() As Object
        Dim aFields() As Object
        Dim TempTableName As String
        Dim SqlString As String
        Dim WB As Excel.Workbook
        Dim WS As Excel.Worksheet

        Select Case MsgBox(Message(1, Language), MsgBoxStyle.YesNo, Message(6, Language))

            Case MsgBoxResult.No

                Exit Sub

        End Select

        WB = Globals.ThisAddIn.Application.ActiveWorkbook

        WS = CType(WB.ActiveSheet, Excel.Worksheet)

        With WS

            ' The last cell of the used area bounds both the heading scan (LC) and the data rows
            ' (LR).
            LC = .Cells.SpecialCells(Excel.XlCellType.xlCellTypeLastCell).Column

            LR = .Cells.SpecialCells(Excel.XlCellType.xlCellTypeLastCell).Row

            ' Range.Value on several cells returns a 1-based two-dimensional array. On an empty
            ' sheet the last cell is A1, and its Value is Nothing, which leads to the
            ' empty-workbook message.
            ColumnHeading = .Range(.Cells(1, 1), .Cells(1, LC)).Value

            If IsNothing(ColumnHeading) Then

                MsgBox(Message(10, Language), MsgBoxStyle.Critical, Message(6, Language))

                Exit Sub

            End If

            ' A single cell's Value is a scalar, not an array. Widening the range to two columns
            ' keeps ColumnHeading(1, Column) indexable.
            If LC = 1 Then

                ColumnHeading = .Range(.Cells(1, 1), .Cells(1, 2)).Value

            End If

            ' Fields end at the first empty heading cell. For example, headings in A, B and D give
            ' nColumns = 2, and column D is not exported. If no heading is empty, the loop leaves
            ' Column = LC + 1, so nColumns = LC.
            For Column = 1 To LC

                If ColumnHeading(1, Column) Is Nothing Then

                    Exit For

                End If

            Next Column

            nColumns = Column - 1

            If nColumns = 0 Then

                MsgBox(Message(11, Language), MsgBoxStyle.Critical, Message(6, Language))

                Exit Sub

            End If

            If OptionChosen = "SaveAs" Then

                Dim FileDlg As New SaveFileDialog

                FileDlg.Title = Message(2, Language)

                FileDlg.Filter = Message(3, Language) + " (*.dbf)|*.dbf|" + Message(7, Language) + " (*.*)|*.*"

                FileDlg.AddExtension = True

                ' The suggested file name is the sheet's name.
                FileDlg.FileName = .Name

                If WB.Path = "" Then

                    FileDlg.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                Else

                    FileDlg.InitialDirectory = WB.Path

                End If

                If FileDlg.ShowDialog() = DialogResult.OK Then

                    ' Slashes are turned into backslashes so that the InStrRev searches for "\"
                    ' find the folder part.
                    DBF_FileName = Replace(FileDlg.FileName, "/", "\")

                    ' Here InitialFolder is the quoted folder with its trailing backslash, ready
                    ' for the Jet Data Source. It is reassigned unquoted after the connection
                    ' opens.
                    InitialFolder = """" & Mid(DBF_FileName, 1, InStrRev(DBF_FileName, "\")) & """"

                    ' The open-file check is skipped when the target is the workbook's own file,
                    ' because that file is closed and replaced later.
                    If Not (LCase(WB.Path & "\" & WB.Name) = LCase(DBF_FileName)) Then

                        If System.IO.File.Exists(DBF_FileName) Then

                            If IsFileOpen(DBF_FileName) Then

                                MsgBox(Message(4, Language), MsgBoxStyle.Critical, Message(6, Language))

                                Exit Sub

                            End If

                        End If

                    End If

                Else

                    Exit Sub

                End If

            Else

                InitialFolder = """" & WB.Path & "\"""

                DBF_FileName = WB.Path & "\" & WB.Name

            End If

            ' DecimalSeparator is the culture's separator, which Double.ToString uses. Separator
            ' is the one Excel displays. The two differ only when Excel's own separator setting
            ' overrides the system one.
            DecimalSeparator = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator

            If Globals.ThisAddIn.Application.UseSystemSeparators Then

                Separator = DecimalSeparator

            Else

                Separator = Globals.ThisAddIn.Application.DecimalSeparator

            End If

            ' Each ReDim to nColumns gives indices 0 through nColumns. The loops use 1 through
            ' nColumns.
            ReDim Name_Field(nColumns)

            ReDim type_variable(nColumns)

            ReDim number_digits(nColumns)

            ReDim Len_string(nColumns)

            For Column = 1 To nColumns

                ' Non-alphanumeric characters are stripped before the cut to 10. For example,
                ' "Total Sales-2" becomes "TotalSales2" and then "TotalSales".
                Name_Field(Column) = Mid(AlphaNumericText(ColumnHeading(1, Column).ToString), 1, 10)

                ' With no data rows, the field is Char and sized to its heading text.
                If LR = 1 Then

                    type_variable(Column) = "Char"

                    Len_string(Column) = Len(ColumnHeading(1, Column))

                Else

                    ' The block starts at sheet row 1, so CellValue(Row, 1) is the cell in sheet
                    ' row Row.
                    CellValue = .Range(.Cells(1, Column), .Cells(LR, Column)).Value

                    ' This finds the first non-empty data cell, whose type decides the field type.
                    ' If every data cell is empty, the loop ends with Row = LR + 1.
                    For Row = 2 To LR

                        If Not CellValue(Row, 1) Is Nothing Then

                            Exit For

                        End If

                    Next Row

                    If Row <= LR Then

                        ' Only Double or Decimal values make a column Numeric. Strings, dates,
                        ' booleans and anything else make it Char.
                        Select Case VarType(CellValue(Row, 1))

                            Case VariantType.Double, VariantType.Decimal

                                Type_Value = 1

                            Case Else

                                Type_Value = 0

                        End Select

                        If Type_Value Then

                            type_variable(Column) = "Numeric"

                            number_digits(Column) = 0

                            ' number_digits becomes the largest count of digits after the
                            ' separator in any numeric cell's ToString form. For example, 3.14 and
                            ' 2.5 give 2. String cells in a Numeric column are not counted.
                            For Riga = Row To LR

                                If Not CellValue(Riga, 1) Is Nothing Then

                                    If VarType(CellValue(Riga, 1)) = VariantType.Decimal Or VarType(CellValue(Riga, 1)) = VariantType.Double Then

                                        If InStrRev(CellValue(Riga, 1).ToString, DecimalSeparator) > 0 Then

                                            If Len(Mid(CellValue(Riga, 1).ToString, InStrRev(CellValue(Riga, 1).ToString, DecimalSeparator) + 1)) > number_digits(Column) Then

                                                number_digits(Column) = Len(Mid(CellValue(Riga, 1).ToString, InStrRev(CellValue(Riga, 1).ToString, DecimalSeparator) + 1))

                                            End If

                                        End If

                                    End If

                                End If

                            Next Riga

                        Else

                            type_variable(Column) = "Char"

                            Len_string(Column) = 0

                            ' Len_string becomes the longest ToString length among the column's
                            ' non-empty cells.
                            For Riga = Row To LR

                                If Not CellValue(Riga, 1) Is Nothing Then

                                    If Len(CellValue(Riga, 1).ToString) > Len_string(Column) Then

                                        Len_string(Column) = Len(CellValue(Riga, 1).ToString)

                                    End If

                                End If

                            Next Riga

                        End If

                    Else

                        ' A column whose data cells are all empty becomes Char(1).
                        type_variable(Column) = "Char"

                        Len_string(Column) = 1

                    End If

                End If

                If type_variable(Column) = "Char" Then

                    ' Char widths are clamped to 254, the limit the dialog messages state.
                    If Len_string(Column) > 254 Then

                        Len_string(Column) = 254

                    End If

                End If

            Next Column

            ' Export continues only if PressedOKButton is True after the modal dialog closes. It
            ' is cleared first so that a value left from an earlier export cannot carry over.
            PressedOKButton = False

            InputDB = New SelectFields

            InputDB.ShowDialog()

            If Not PressedOKButton Then

                Exit Sub

            End If

            Conn = New Connection

            RecSet = New Recordset

            Rnd = New Random

            ReDim aFields(nColumns - 1)

            ReDim aValues(nColumns - 1)

            ' With Jet's dBASE IV driver, Data Source is a folder, and each .dbf file in it is a
            ' table. So the new table's file appears in the target's folder.
            Conn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" + _
            "Data Source=" & InitialFolder & ";Extended Properties=" & _
            """DBASE IV;"";"

            Conn.Open()

            ' From here on, InitialFolder is the unquoted folder path with its trailing backslash,
            ' used to build file paths.
            InitialFolder = Mid(DBF_FileName, 1, InStrRev(DBF_FileName, "\"))

            ' The temporary table name is a random eight-digit number. It is redrawn until no .DBF
            ' file with that name exists in the folder.
            TempTableName = Rnd.Next(10000000, 99999999).ToString

            While System.IO.File.Exists(InitialFolder & TempTableName & ".DBF")

                TempTableName = Rnd.Next(10000000, 99999999).ToString

            End While

            ' Full_Name_Field keeps the names of up to 10 characters. CREATE TABLE gets versions
            ' cut to 8, and the full names are written into the header bytes afterwards.
            Dim Full_Name_Field(nColumns) As String

            For Column = 1 To nColumns

                Full_Name_Field(Column) = Name_Field(Column)

                Name_Field(Column) = Mid(Name_Field(Column), 1, 8)

            Next Column

            ' Cutting names to 8 can create duplicates. For example, "Amount2023" and "Amount2024"
            ' both become "Amount20". The earlier name of each clashing pair is replaced by 8
            ' random uppercase letters, and the scan repeats until no two names match.
            Do

                UniqueNames = True

                For Row = 1 To nColumns - 1

                    For Colonna = Row + 1 To nColumns

                        If Name_Field(Row) = Name_Field(Colonna) Then

                            UniqueNames = False

                            Name_Field(Row) = ""

                            For Column = 1 To 8

                                Name_Field(Row) &= Chr(Rnd.Next(65, 90))

                            Next Column

                        End If

                    Next Colonna

                Next Row

            Loop While Not UniqueNames

            ' The statement built here looks like "CREATE TABLE 12345678 (Name Char(20), Price
            ' Numeric)". Numeric gets no width or precision here; the decimal count is patched
            ' into the header below.
            SqlString = "CREATE TABLE " & TempTableName & " ("

            For Column = 1 To nColumns

                SqlString = SqlString & Name_Field(Column) & " " & type_variable(Column)

                If type_variable(Column) = "Char" Then

                    SqlString = SqlString & "(" & Len_string(Column).ToString & ")"

                End If

                If Column < nColumns Then

                    SqlString = SqlString & ", "

                End If

            Next Column

            SqlString = SqlString & ")"

            Conn.Execute(SqlString)

            ' The full names are restored for the header patch that follows.
            For Column = 1 To nColumns

                Name_Field(Column) = Full_Name_Field(Column)

            Next Column

            ' The whole temporary file is read into memory. In the dBASE header, a 32-byte file
            ' header is followed by 32-byte field descriptors. Field n's descriptor starts at byte
            ' 32*n, with its name in the first bytes and its decimal count at offset 17. For field
            ' 2, the name starts at byte 64 and the decimals sit at byte 81.
            FileStream = New System.IO.FileStream(InitialFolder & TempTableName & ".DBF", IO.FileMode.Open)

            ReDim Bytes(FileStream.Length - 1)

            FileStream.Read(Bytes, 0, Bytes.Length)

            For Column = 1 To nColumns

                For Row = 1 To Len(Name_Field(Column))

                    Bytes(32 * Column + Row - 1) = Asc(Mid(Name_Field(Column), Row, 1))

                Next Row

                If type_variable(Column) = "Numeric" Then

                    ' Decimal counts are clamped to 18, matching the 0–18 range in the dialog
                    ' messages.
                    If number_digits(Column) > 18 Then

                        number_digits(Column) = 18

                    End If

                    Bytes(32 * Column + 17) = CByte(number_digits(Column))

                End If

            Next Column

            ' The patched bytes are written back over the file from offset 0 before ADO opens the
            ' table.
            FileStream.Position = 0

            FileStream.Write(Bytes, 0, Bytes.Length)

            FileStream.Close()

            ' aFields lists the field ordinals 0 to nColumns-1, which AddNew pairs with aValues by
            ' position.
            For Column = 0 To nColumns - 1

                aFields(Column) = Column

            Next Column

            RecSet.Open(TempTableName, Conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)

            ' Each sheet row below the heading, through LR, becomes one record, including empty
            ' rows, whose values are Nothing.
            For Row = 2 To LR

                ' As with the heading, a single-column row is read two cells wide so that the
                ' value stays a two-dimensional array.
                If nColumns = 1 Then

                    CellValue = .Range(.Cells(Row, 1), .Cells(Row, 2)).Value

                Else

                    CellValue = .Range(.Cells(Row, 1), .Cells(Row, nColumns)).Value

                End If

                For Column = 0 To nColumns - 1

                    If Not CellValue(1, Column + 1) Is Nothing Then

                        Select Case VarType(CellValue(1, Column + 1))

                            ' A string in a Numeric field is converted with Val after the culture
                            ' separator is swapped for ".". For example, "3,5" in a comma culture
                            ' gives 3.5. Val reads only the leading numeric part, so "abc" gives
                            ' 0. A string in a Char field is cut to the field width.
                            Case VariantType.String

                                Select Case type_variable(Column + 1)

                                    Case "Numeric"

                                        CellValue(1, Column + 1) = Val(Replace(CellValue(1, Column + 1), DecimalSeparator, "."))

                                    Case "Char"

                                        If Len(CellValue(1, Column + 1)) > Len_string(Column + 1) Then

                                            CellValue(1, Column + 1) = Mid(CellValue(1, Column + 1).ToString, 1, Len_string(Column + 1))

                                        End If

                                End Select

                            ' A number in a Char field becomes text with Excel's displayed
                            ' separator. For example, 1234.5 with culture "." and Excel "," gives
                            ' "1234,5". The text is then cut to the field width.
                            Case VariantType.Double, VariantType.Decimal

                                If type_variable(Column + 1) = "Char" Then

                                    CellValue(1, Column + 1) = Convert.ToString(CellValue(1, Column + 1))

                                    CellValue(1, Column + 1) = Replace(CellValue(1, Column + 1), DecimalSeparator, Separator)

                                    If Len(CellValue(1, Column + 1)) > Len_string(Column + 1) Then

                                        CellValue(1, Column + 1) = Mid(CellValue(1, Column + 1).ToString, 1, Len_string(Column + 1))

                                    End If

                                End If

                        End Select

                    End If

                    ' Values of any other type, including numbers bound for Numeric fields, pass
                    ' to ADO unchanged.
                    aValues(Column) = CellValue(1, Column + 1)

                Next Column

                RecSet.AddNew(aFields, aValues)

            Next Row

            ' The recordset and connection are closed before the file is renamed or deleted below.
            RecSet.Close()

            Conn.Close()

            ' When the target is this workbook's own file, the workbook is removed from the list
            ' and closed without saving, and the old file is deleted so that the temporary file
            ' can take its name. CloseDBF is True only during WB.Close and is public, so
            ' close-event code can read it.
            If LCase(WB.Path & "\" & WB.Name) = LCase(DBF_FileName) Then

                If Not ClosingDBF Then

                    MsgBox(Message(5, Language), MsgBoxStyle.Information, Message(6, Language))

                End If

                CloseWB(WB.Name)

                CloseDBF = True

                WB.Close(False)

                CloseDBF = False

                My.Computer.FileSystem.DeleteFile(DBF_FileName)

            Else

                ' For another target, any existing file there is deleted; it was checked earlier
                ' for not being locked. If the active workbook is itself a .dbf, it is closed too,
                ' and the new file is opened in its place.
                If System.IO.File.Exists(DBF_FileName) Then

                    My.Computer.FileSystem.DeleteFile(DBF_FileName)

                End If

                If LCase(Right(WB.Name, 4)) = ".dbf" Then

                    CloseWB(WB.Name)

                    CloseDBF = True

                    WB.Close(False)

                    CloseDBF = False

                End If

            End If

            ' RenameFile takes a bare name, so the temporary file stays in the target folder and
            ' takes the target's file name.
            WB_Name = Mid(DBF_FileName, InStrRev(DBF_FileName, "\") + 1)

            My.Computer.FileSystem.RenameFile(InitialFolder & TempTableName & ".DBF", WB_Name)

            If Not ClosingDBF Then

                Globals.ThisAddIn.Application.Workbooks.Open(InitialFolder & WB_Name)

                ' The reopened file's write time is stored in its slot. NumberWorkbook returns 0
                ' if the name is not in NameWB.
                LastSheetChange(NumberWorkbook(WB_Name)) = System.IO.File.GetLastWriteTime(InitialFolder & WB_Name)

            End If

        End With

    End Sub

    ''' <summary>
    ''' The file is opened with FileShare.None, and any failure counts as open. That includes a
    ''' locked file, denied access or a missing file.
    ''' </summary>
    Public Function IsFileOpen(ByVal Filename As String) As Boolean

        Dim hFileTry As IO.FileStream

        Try

            hFileTry = New System.IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)

            hFileTry.Close()

            Return False

        Catch

            Return True

        End Try

    End Function

    ''' <summary>
    ''' Only 0–9, a–z and "_" survive, compared in lower case while the kept characters keep their
    ''' original case. Letters outside a–z, such as accented ones, are removed. After a removal, i
    ''' steps back so the next character, which has shifted into place, is checked. For example,
    ''' "A-b c" gives "Abc".
    ''' </summary>
    Public Function AlphaNumericText(ByVal Text As String) As String

        Dim i As Integer

        Dim Carattere As Char

        Do

            i = i + 1

            Carattere = LCase(Mid(Text, i, 1))

            If Not ((Carattere >= "0" And Carattere <= "9") Or (Carattere >= "a" And Carattere <= "z") Or Carattere = "_") Then

                Text = Mid(Text, 1, i - 1) + Mid(Text, i + 1)

                i = i - 1

            End If

        Loop While i < Len(Text)

        Return Text

    End Function

    ''' <summary>
    ''' Linear, case-sensitive search over NameWB(1..nWB). An Integer function that never assigns
    ''' its result returns 0, so 0 means not found.
    ''' </summary>
    Public Function NumberWorkbook(ByVal Name As String) As Integer

        Dim K As Integer

        For K = 1 To nWB

            If Name = NameWB(K) Then

                NumberWorkbook = K

                Exit Function

            End If

        Next K

    End Function

    ''' <summary>
    ''' The entry is removed by shifting later entries down one slot in all three parallel arrays,
    ''' then clearing the last slot. For example, with nWB = 3, closing slot 1 moves 2 to 1 and 3 to
    ''' 2, clears slot 3 and leaves nWB = 2.
    ''' </summary>
    Public Sub CloseWB(ByVal Name As String)

        Dim K As Integer

        If nWB > 1 Then

            If NumberWorkbook(Name) < nWB Then

                For K = NumberWorkbook(Name) To nWB - 1

                    NameWB(K) = NameWB(K + 1)

                    LastSheetChange(K) = LastSheetChange(K + 1)

                    nSheets(K) = nSheets(K + 1)

                Next K

            End If

        End If

        NameWB(nWB) = Nothing

        LastSheetChange(nWB) = Nothing

        nSheets(nWB) = Nothing

        nWB = nWB - 1

    End Sub

    Public Sub SetRegistryKey()

        Dim RegistryKey As Microsoft.Win32.RegistryKey
        Dim OpenFile As String
        Dim Answer As MsgBoxResult
        Dim Icon As String
        Dim Frame As String
        Dim KeyPath As String

        KeyPath = "Software\Microsoft\Office\Excel\Addins\ExcelToDBF"

        RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(KeyPath, True)

        ' The FirstUse value is only a marker, so the association prompt appears once per user. It
        ' holds one zero byte, since Mono's registry loses an empty binary value.
        If IsNothing(RegistryKey.GetValue("FirstUse")) Then

            RegistryKey.SetValue("FirstUse", New Byte() {0}, Microsoft.Win32.RegistryValueKind.Binary)

            RegistryKey.Close()

            Answer = MsgBox(Message(14, Language), MsgBoxStyle.YesNo, Message(6, Language))

            If Answer = MsgBoxResult.Yes Then

                ' The .dbf association borrows Excel.Sheet.12's open command and icon. Quotes are
                ' stripped, backslashes are doubled for .reg string syntax, and the command is cut
                ' just after the first "EXE", which drops its arguments.
                RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey("Excel.Sheet.12\shell\open\command")

                OpenFile = RegistryKey.GetValue("").ToString

                RegistryKey.Close()

                OpenFile = Replace(OpenFile, """", "")

                OpenFile = Replace(OpenFile, "\", "\\")

                OpenFile = Mid(OpenFile, 1, InStr(OpenFile, "EXE") + 2)

                RegistryKey = My.Computer.Registry.ClassesRoot.OpenSubKey("Excel.Sheet.12\DefaultIcon")

                Icon = RegistryKey.GetValue("").ToString

                RegistryKey.Close()

                Icon = Replace(Icon, """", "")

                Icon = Replace(Icon, "\", "\\")

                ' DefaultIcon holds "path,index". Frame keeps the comma and index, and Icon keeps
                ' the path.
                Frame = Mid(Icon, InStr(1, Icon, ","))

                Icon = Mid(Icon, 1, InStr(1, Icon, ",") - 1)

                ' The .reg file is written to the Documents folder after any earlier copy is
                ' deleted.
                KeyPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\SetRegistryKey.reg"

                System.IO.File.Delete(KeyPath)

                Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(KeyPath)

                    sw.WriteLine("Windows Registry Editor Version 5.00")

                    sw.WriteLine()

                    ' The "[-...]" line deletes any existing .dbf key, so the import recreates it
                    ' with only the entries below. The open command passes /e, and the ddeexec
                    ' entry sends open("%1").
                    sw.WriteLine("[-HKEY_CLASSES_ROOT\.dbf]")

                    sw.WriteLine("[HKEY_CLASSES_ROOT\.dbf]")

                    sw.WriteLine("@=""dbf""")

                    sw.WriteLine("[HKEY_CLASSES_ROOT\.dbf\DefaultIcon]")

                    sw.WriteLine("@=""\""" & Icon & "\""" & Frame & """")

                    sw.WriteLine("[HKEY_CLASSES_ROOT\.dbf\shell\open\command]")

                    sw.WriteLine("@=""\""" & OpenFile & "\"" /e""")

                    sw.WriteLine("[HKEY_CLASSES_ROOT\.dbf\shell\open\ddeexec]")

                    sw.WriteLine("@=""[open(\""%1\"")]""")

                    sw.Close()

                End Using

                ' Set an instance of StartInfo

                Dim StartInfo As New System.Diagnostics.ProcessStartInfo

                StartInfo.FileName = "regedit.exe"

                ' regedit /S imports the file silently. Polling once a second until regedit exits
                ' ensures the import has finished before the .reg file is deleted.
                StartInfo.Arguments = "/S """ & KeyPath & """"

                ' Start regedit.exe using the StartInfo instance

                Dim RegEditProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(StartInfo)

                Do

                    System.Threading.Thread.Sleep(1000)

                Loop Until RegEditProcess.HasExited() = True

                System.IO.File.Delete(KeyPath)

                ' A per-user Explorer FileExts entry for .dbf takes precedence over the class key,
                ' so it is removed. Any error, such as the key being absent, is ignored.
                KeyPath = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.dbf"

                Try

                    My.Computer.Registry.CurrentUser.DeleteSubKeyTree(KeyPath)

                Catch

                End Try

                ' 0x8000000 is SHCNE_ASSOCCHANGED, which tells the Windows shell that file
                ' associations changed, so icons and handlers refresh.
                ThisAddIn.SHChangeNotify(&H8000000, 0, 0, 0)

            End If

        Else

            RegistryKey.Close()

        End If

    End Sub

    ''' <summary>
    ''' Indexed as (message number 1–24, language 1–2).
    ''' </summary>
    Public Message(24, 2) As String

    ''' <summary>
    ''' Selects the Message column: 1 for English, 2 for Italian.
    ''' </summary>
    Public Language As Integer

    ''' <summary>
    ''' Number of entries in use in the parallel arrays NameWB, LastSheetChange and nSheets, filled
    ''' from index 1.
    ''' </summary>
    Public nWB As Integer

    Public MaxNumWB As Integer

    Public LastSheetChange() As DateTime

    Public nSheets() As Integer

    Public NameWB() As String

    Public CloseDBF As Boolean

    Public PressedRibbonButtonCloseDBF As Boolean

    Public MouseUnderBarExcel As Boolean

    ''' <summary>
    ''' Number of exported fields, counted up to the first empty heading cell. It sizes the field
    ''' arrays below.
    ''' </summary>
    Public nColumns As Integer

    Public Name_Field() As String

    Public type_variable() As String

    Public number_digits() As Integer

    Public Len_string() As Integer

    ''' <summary>
    ''' Must be True after the SelectFields dialog closes for SaveToDBF to write anything.
    ''' </summary>
    Public PressedOKButton As Boolean

    Public DeactivateMyButton As Boolean

    Public MyRibbon As Microsoft.Office.Core.IRibbonUI

End Module
