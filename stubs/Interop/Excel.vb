' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): only the members that the
' add-in and the host program call. Workbooks.Open reads a comma-separated text file or a dBASE
' file into one sheet: row 1 holds the field names, numbers come as Double, text as String and
' blanks as Nothing. Paths are given back with backslashes, as Excel gives them.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlCellType
        xlCellTypeLastCell = 11
    End Enum

    Public Class Application

        Public ReadOnly Workbooks As New Workbooks(Me)
        Public ReadOnly LanguageSettings As New Microsoft.Office.Core.LanguageSettings
        Public UseSystemSeparators As Boolean = True
        Public DecimalSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        Public Event WorkbookOpen(ByVal Wb As Workbook)
        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)
        Public Event SheetChange(ByVal Sh As Object, ByVal Target As Range)

        ''' <summary>The workbook opened last among those still open.</summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.List.LastOrDefault()
            End Get
        End Property

        Friend Sub RaiseWorkbookOpen(ByVal Wb As Workbook)
            RaiseEvent WorkbookOpen(Wb)
        End Sub

        Friend Function RaiseWorkbookBeforeClose(ByVal Wb As Workbook) As Boolean
            Dim Cancel As Boolean
            RaiseEvent WorkbookBeforeClose(Wb, Cancel)
            Return Cancel
        End Function

        Friend Sub RaiseSheetChange(ByVal Sh As Worksheet, ByVal Target As Range)
            RaiseEvent SheetChange(Sh, Target)
        End Sub

    End Class

    Public Class Workbooks
        Implements IEnumerable

        Friend ReadOnly List As New List(Of Workbook)
        Private ReadOnly Application As Application

        Friend Sub New(ByVal Application As Application)
            Me.Application = Application
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Workbook
            Get
                Return List(Index - 1)
            End Get
        End Property

        ''' <summary>Opens the file as the active workbook; a path may use "\" or "/".</summary>
        Public Function Open(ByVal Filename As String) As Workbook
            Dim Wb As New Workbook(Application, Replace(Filename, "\", "/"))
            List.Add(Wb)
            Application.RaiseWorkbookOpen(Wb)
            Return Wb
        End Function

    End Class

    Public Class Workbook

        Public ReadOnly Name As String
        Public ReadOnly Path As String
        Friend ReadOnly Application As Application
        ''' <summary>
        ''' Worksheets is a List counted from 0, unlike Excel's Worksheets collection, which counts
        ''' from 1.
        ''' </summary>
        Public ReadOnly Worksheets As New List(Of Worksheet)

        Friend Sub New(ByVal Application As Application, ByVal Filename As String)
            Me.Application = Application
            Filename = IO.Path.GetFullPath(Filename)
            Name = IO.Path.GetFileName(Filename)
            Path = Replace(IO.Path.GetDirectoryName(Filename), "/", "\")
            Dim Sheet As New Worksheet(Me, IO.Path.GetFileNameWithoutExtension(Filename))
            Worksheets.Add(Sheet)
            Dim Rows As List(Of Object()) = If(LCase(IO.Path.GetExtension(Filename)) = ".dbf", ReadDbf(Filename), ReadCsv(Filename))
            For Row As Integer = 1 To Rows.Count
                For Column As Integer = 1 To Rows(Row - 1).Length
                    If Rows(Row - 1)(Column - 1) IsNot Nothing Then Sheet.Values((Row, Column)) = Rows(Row - 1)(Column - 1)
                Next
            Next
        End Sub

        Public ReadOnly Property ActiveSheet As Object
            Get
                ' This is always the first sheet, whereas Excel gives whichever sheet is selected.
                Return Worksheets(0)
            End Get
        End Property

        ''' <summary>Closes the workbook unless a WorkbookBeforeClose handler cancels.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            ' SaveChanges is ignored and nothing is saved or asked here, unlike Excel, which saves
            ' on True, discards on False and asks the user when the argument is left out and the
            ' workbook has changes.
            If Not Application.RaiseWorkbookBeforeClose(Me) Then
                Application.Workbooks.List.Remove(Me)
            End If
        End Sub

        ''' <summary>Excel's own save: the sheet as comma-separated text, in the workbook's file.</summary>
        Public Sub Save()
            File.WriteAllText(Path & "\" & Name, ActiveSheet.ToString())
        End Sub

        Private Shared Function ReadCsv(ByVal Filename As String) As List(Of Object())
            Dim Rows As New List(Of Object())
            For Each Line As String In File.ReadAllLines(Filename)
                Rows.Add(Line.Split(","c).Select(AddressOf Range.Typed).ToArray())
            Next
            Return Rows
        End Function

        ''' <summary>Reads a dBASE table: the field names as row 1, then one row a record.</summary>
        Private Shared Function ReadDbf(ByVal Filename As String) As List(Of Object())
            Dim Bytes() As Byte = File.ReadAllBytes(Filename)
            Dim Ansi As Encoding = Encoding.GetEncoding(1252)
            Dim Names As New List(Of Object), Types As New List(Of Char), Lengths As New List(Of Integer)
            Dim Position As Integer = 32
            While Bytes(Position) <> &HD
                Names.Add(Ansi.GetString(Bytes, Position, 11).Split(ChrW(0))(0))
                Types.Add(ChrW(Bytes(Position + 11)))
                Lengths.Add(Bytes(Position + 16))
                Position += 32
            End While
            Dim Rows As New List(Of Object()) From {Names.ToArray()}
            Position = BitConverter.ToInt16(Bytes, 8)
            For Record As Integer = 1 To BitConverter.ToInt32(Bytes, 4)
                Position += 1
                Dim Values(Names.Count - 1) As Object
                For Field As Integer = 0 To Names.Count - 1
                    Dim Text As String = Ansi.GetString(Bytes, Position, Lengths(Field)).Trim()
                    If Text <> "" Then
                        Values(Field) = If(Types(Field) = "N"c, CObj(Double.Parse(Text, CultureInfo.InvariantCulture)), Text)
                    End If
                    Position += Lengths(Field)
                Next
                Rows.Add(Values)
            Next
            Return Rows
        End Function

    End Class

    Public Class Worksheet

        Public ReadOnly Name As String
        Public ReadOnly Parent As Workbook
        Friend ReadOnly Values As New Dictionary(Of (Integer, Integer), Object)

        Friend Sub New(ByVal Parent As Workbook, ByVal Name As String)
            Me.Parent = Parent
            Me.Name = Name
        End Sub

        ''' <summary>All the sheet's cells; Cells(row, column) is one of them.</summary>
        Public ReadOnly Property Cells As Range
            Get
                ' Cells is only cell A1 here, so Cells.Value gives one value rather than Excel's
                ' whole-sheet array; only its indexer reaches other cells.
                Return New Range(Me, 1, 1, 1, 1)
            End Get
        End Property

        Public ReadOnly Property Range(ByVal Cell1 As Range, ByVal Cell2 As Range) As Range
            Get
                Return New Range(Me, Cell1.Row, Cell1.Column, Cell2.Row, Cell2.Column)
            End Get
        End Property

        ''' <summary>The cells as comma-separated text, a row a line.</summary>
        Public Overrides Function ToString() As String
            Dim Last As Range = Cells.SpecialCells(XlCellType.xlCellTypeLastCell)
            Return String.Concat(Enumerable.Range(1, Last.Row).Select(Function(Row) String.Join(",", Enumerable.Range(1, Last.Column).Select(
                Function(Column) Convert.ToString(Cells(Row, Column).Value, CultureInfo.InvariantCulture))) & vbLf))
        End Function

    End Class

    Public Class Range

        Private ReadOnly Sheet As Worksheet
        Public ReadOnly Row, Column As Integer
        Private ReadOnly LastRow, LastColumn As Integer

        Friend Sub New(ByVal Sheet As Worksheet, ByVal Row As Integer, ByVal Column As Integer, ByVal LastRow As Integer, ByVal LastColumn As Integer)
            Me.Sheet = Sheet
            Me.Row = Row
            Me.Column = Column
            Me.LastRow = LastRow
            Me.LastColumn = LastColumn
        End Sub

        ''' <summary>The cell at (row, column), counted from this range's first cell.</summary>
        Default Public ReadOnly Property Item(ByVal Row As Integer, ByVal Column As Integer) As Range
            Get
                Return New Range(Sheet, Me.Row + Row - 1, Me.Column + Column - 1, Me.Row + Row - 1, Me.Column + Column - 1)
            End Get
        End Property

        ''' <summary>xlCellTypeLastCell: the cell at the last used row and column (A1 on an empty sheet).</summary>
        Public Function SpecialCells(ByVal Type As XlCellType) As Range
            ' Only cells holding a value count, so clearing the last ones moves the last cell back
            ' at once; Excel's last cell also counts formatted cells and does not shrink until the
            ' workbook is saved.
            Dim R As Integer = 1, C As Integer = 1
            For Each Cell As (Integer, Integer) In Sheet.Values.Keys
                R = Math.Max(R, Cell.Item1)
                C = Math.Max(C, Cell.Item2)
            Next
            Return New Range(Sheet, R, C, R, C)
        End Function

        ''' <summary>One cell gives its value; more give a 2-D array indexed from 1.</summary>
        Public Property Value As Object
            Get
                If Row = LastRow And Column = LastColumn Then Return CellValue(Row, Column)
                Dim Values As Array = Array.CreateInstance(GetType(Object), {LastRow - Row + 1, LastColumn - Column + 1}, {1, 1})
                For R As Integer = Row To LastRow
                    For C As Integer = Column To LastColumn
                        Values.SetValue(CellValue(R, C), R - Row + 1, C - Column + 1)
                    Next
                Next
                Return Values
            End Get
            Set(ByVal NewValue As Object)
                If NewValue Is Nothing Then
                    Sheet.Values.Remove((Row, Column))
                Else
                    ' A range of several cells stores NewValue in its first cell only, whereas
                    ' Excel writes it to every cell.
                    Sheet.Values((Row, Column)) = NewValue
                End If
                Sheet.Parent.Application.RaiseSheetChange(Sheet, Me)
            End Set
        End Property

        ''' <summary>What Excel makes of typed text: Nothing when blank, a Double when it reads as a number.</summary>
        Public Shared Function Typed(ByVal Text As String) As Object
            Dim Number As Double
            If Text = "" Then Return Nothing
            If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Number) Then Return Number
            Return Text
        End Function

        Private Function CellValue(ByVal R As Integer, ByVal C As Integer) As Object
            Dim Found As Object = Nothing
            Sheet.Values.TryGetValue((R, C), Found)
            Return Found
        End Function

    End Class

End Namespace
