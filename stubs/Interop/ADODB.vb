' Stand-in for ADO with the Jet OLE DB provider's dBASE IV driver (namespace ADODB), which do not
' exist here: a small working replacement with only the members that the add-in calls. The
' connection's Data Source is the folder; CREATE TABLE writes an empty dBASE IV table NAME.DBF
' there (Char(n) as C of n, Numeric as N 20 wide, 0 decimals); a recordset appends records to it.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockPessimistic = 2
    End Enum

    Public Class Connection

        Public ConnectionString As String
        Friend Folder As String

        Public Sub Open()
            Folder = Regex.Match(ConnectionString, "Data Source=""([^""]*)""").Groups(1).Value
        End Sub

        ''' <summary>Runs "CREATE TABLE name (field Char(n), field Numeric, ...)".</summary>
        Public Sub Execute(ByVal CommandText As String)
            Dim Table As Match = Regex.Match(CommandText, "^CREATE TABLE (\w+) \((.*)\)$", RegexOptions.IgnoreCase)
            Dim Fields As MatchCollection = Regex.Matches(Table.Groups(2).Value, "(\w+) (Char|Numeric)(?:\((\d+)\))?", RegexOptions.IgnoreCase)
            Dim Header(32 * Fields.Count + 33) As Byte
            Header(0) = 3
            Header(1) = CByte(Today.Year - 1900)
            Header(2) = CByte(Today.Month)
            Header(3) = CByte(Today.Day)
            Dim RecordLength As Integer = 1
            For Field As Integer = 0 To Fields.Count - 1
                Dim Descriptor As Integer = 32 * (Field + 1)
                Dim Length As Integer = If(Fields(Field).Groups(3).Success, CInt(Fields(Field).Groups(3).Value), 20)
                Encoding.ASCII.GetBytes(UCase(Fields(Field).Groups(1).Value)).CopyTo(Header, Descriptor)
                Header(Descriptor + 11) = If(LCase(Fields(Field).Groups(2).Value) = "char", AscW("C"c), AscW("N"c))
                Header(Descriptor + 16) = CByte(Length)
                RecordLength += Length
            Next
            Header(32 * Fields.Count + 32) = &HD
            Header(32 * Fields.Count + 33) = &H1A
            BitConverter.GetBytes(CShort(32 * Fields.Count + 33)).CopyTo(Header, 8)
            BitConverter.GetBytes(CShort(RecordLength)).CopyTo(Header, 10)
            File.WriteAllBytes(Folder & Table.Groups(1).Value & ".DBF", Header)
        End Sub

        Public Sub Close()
        End Sub

    End Class

    Public Class Recordset

        Private Table As FileStream
        Private Types, Lengths, Decimals As New List(Of Integer)
        Private Count As Integer

        ''' <summary>Reads the table's header as the file stands now and goes to its end.</summary>
        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
            Table = New FileStream(ActiveConnection.Folder & Source & ".DBF", FileMode.Open)
            Dim Header(Table.Length - 1) As Byte
            Table.Read(Header, 0, Header.Length)
            Count = BitConverter.ToInt32(Header, 4)
            Dim Descriptor As Integer = 32
            While Header(Descriptor) <> &HD
                Types.Add(Header(Descriptor + 11))
                Lengths.Add(Header(Descriptor + 16))
                Decimals.Add(Header(Descriptor + 17))
                Descriptor += 32
            End While
            Table.Position = BitConverter.ToInt16(Header, 8) + Count * (Lengths.Sum() + 1)
        End Sub

        ''' <summary>Appends one record: Char padded or cut, Numeric right-aligned with its decimals, Nothing blank.</summary>
        Public Sub AddNew(ByVal FieldList As Object, ByVal Values As Object)
            Dim Record As New StringBuilder(" ")
            For Field As Integer = 0 To Types.Count - 1
                Dim Text As String = ""
                Dim Index As Integer = Array.IndexOf(FieldList, Field)
                If Index >= 0 AndAlso Values(Index) IsNot Nothing Then
                    If Types(Field) = AscW("N"c) Then
                        Text = CDbl(Values(Index)).ToString("F" & Decimals(Field), CultureInfo.InvariantCulture).PadLeft(Lengths(Field))
                    Else
                        Text = CStr(Values(Index))
                    End If
                End If
                Record.Append(Left(Text.PadRight(Lengths(Field)), Lengths(Field)))
            Next
            Dim Bytes() As Byte = Encoding.GetEncoding(1252).GetBytes(Record.ToString())
            Table.Write(Bytes, 0, Bytes.Length)
            Count += 1
        End Sub

        ''' <summary>Writes the end-of-file mark and the record count.</summary>
        Public Sub Close()
            Table.WriteByte(&H1A)
            Table.Position = 4
            Table.Write(BitConverter.GetBytes(Count), 0, 4)
            Table.Close()
        End Sub

    End Class

End Namespace
