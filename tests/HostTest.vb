Imports System.Globalization
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a folder of its own and a user for whom the add-in has started before
''' (FirstUse set), unless the test changes that. FirstUse and the UI culture are put back after,
''' and the add-in forgets the workbooks it tracked, as a new Excel process would.
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected Shared ReadOnly AddInPath As String = GetType(Ribbon).Assembly.Location
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly FirstUse As Object = AddInKey().GetValue("FirstUse")
    Private ReadOnly Culture As CultureInfo = Thread.CurrentThread.CurrentUICulture

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        AddInKey().SetValue("FirstUse", New Byte() {0})
    End Sub

    ''' <summary>The add-in's key, opened anew: Mono's registry lets go of a key that the add-in closes.</summary>
    Protected Shared Function AddInKey() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Excel\Addins\ExcelToDBF")
    End Function

    ''' <summary>Writes a comma-separated file in the test's folder and gives its path.</summary>
    Protected Function Csv(ByVal Name As String, ByVal ParamArray Lines() As String) As String
        Dim FilePath As String = Path.Combine(Folder, Name)
        File.WriteAllLines(FilePath, Lines)
        Return FilePath
    End Function

    ''' <summary>The table as a dBASE reader sees it: "NAME TYPE WIDTH DECIMALS" a field, then each record's text.</summary>
    Protected Shared Function Table(ByVal FilePath As String) As String()
        Dim Bytes() As Byte = File.ReadAllBytes(FilePath)
        Dim HeaderLength As Integer = BitConverter.ToInt16(Bytes, 8), RecordLength As Integer = BitConverter.ToInt16(Bytes, 10)
        Dim Count As Integer = BitConverter.ToInt32(Bytes, 4)
        Assert.Equal(HeaderLength + Count * RecordLength + 1, Bytes.Length)
        Assert.Equal(Of Byte)(&H1A, Bytes.Last())
        Dim Text As String = System.Text.Encoding.GetEncoding(1252).GetString(Bytes)
        Return Enumerable.Range(1, (HeaderLength - 33) \ 32).Select(Function(F) $"{Text.Substring(32 * F, 11).TrimEnd(ChrW(0))} {Text(32 * F + 11)} {Bytes(32 * F + 16)} {Bytes(32 * F + 17)}").
            Concat(Enumerable.Range(0, Count).Select(Function(R) Text.Substring(HeaderLength + R * RecordLength, RecordLength))).ToArray()
    End Function

    ''' <summary>The rows of the SelectFields dialog: name, type, chars and decimals.</summary>
    Protected Shared Function Grid(ByVal Dialog As SelectFields) As String()
        Return Dialog.List_Fields.Rows.Cast(Of DataGridViewRow)().Select(Function(Row) String.Join(" ", Row.Cells.Cast(Of DataGridViewCell)().Select(Function(C) C.Value))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If FirstUse Is Nothing Then AddInKey().DeleteValue("FirstUse", False) Else AddInKey().SetValue("FirstUse", FirstUse)
        Thread.CurrentThread.CurrentUICulture = Culture
        Directory.Delete(Folder, True)
        nWB = 0
    End Sub

End Class
