Imports System.Globalization
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a folder of its own and a user for whom the add-in has started before
''' (FirstUse set), unless the test changes that. FirstUse and the UI culture are put back after.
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

    Public Sub Dispose() Implements IDisposable.Dispose
        If FirstUse Is Nothing Then AddInKey().DeleteValue("FirstUse", False) Else AddInKey().SetValue("FirstUse", FirstUse)
        Thread.CurrentThread.CurrentUICulture = Culture
        Directory.Delete(Folder, True)
    End Sub

End Class
