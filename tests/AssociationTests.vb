Imports Microsoft.Win32

Public Class AssociationTests
    Inherits HostTest

    Private Const FileExts As String = "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.dbf"

    ''' <summary>A key tree's keys and values, to put it back as the test found it.</summary>
    Private Shared Function Snapshot(ByVal Root As RegistryKey, ByVal KeyPath As String) As List(Of (KeyPath As String, Name As String, Value As Object))
        Dim Entries As New List(Of (KeyPath As String, Name As String, Value As Object))
        Using Key As RegistryKey = Root.OpenSubKey(KeyPath)
            ' An absent key gives an empty list, so Restore only deletes the tree.
            If Key Is Nothing Then Return Entries
            ' Each key is listed before its values and subkeys with Nothing as its name, so
            ' Restore recreates empty keys and parents before children; a default value is named
            ' "" and stays apart from this marker.
            Entries.Add((KeyPath, Nothing, Nothing))
            Entries.AddRange(Key.GetValueNames().Select(Function(Name) (KeyPath, Name, Key.GetValue(Name))))
            For Each SubKey As String In Key.GetSubKeyNames()
                Entries.AddRange(Snapshot(Root, KeyPath & "\" & SubKey))
            Next
        End Using
        Return Entries
    End Function

    Private Shared Sub Restore(ByVal Root As RegistryKey, ByVal Entries As List(Of (KeyPath As String, Name As String, Value As Object)), ByVal KeyPath As String)
        ' False stops a missing tree from throwing, as when the test itself deleted it.
        Root.DeleteSubKeyTree(KeyPath, False)
        For Each Entry In Entries
            Using Key As RegistryKey = Root.CreateSubKey(Entry.KeyPath)
                If Entry.Name IsNot Nothing Then Key.SetValue(Entry.Name, Entry.Value)
            End Using
        Next
    End Sub

    Private Shared Function DefaultValue(ByVal KeyPath As String) As Object
        Using Key As RegistryKey = Registry.ClassesRoot.OpenSubKey(KeyPath)
            Return Key?.GetValue("")
        End Using
    End Function

    <Fact>
    Public Sub FirstStartOffersOnceToOpenDbfFilesWithExcel()
        ' The .dbf class key and the per-user .dbf key are both saved first, so the Finally block
        ' puts them back whatever the asserts do.
        Dim DbfClass = Snapshot(Registry.ClassesRoot, ".dbf"), UserChoice = Snapshot(Registry.CurrentUser, FileExts)
        Try
            Registry.ClassesRoot.DeleteSubKeyTree(".dbf", False)
            Registry.CurrentUser.CreateSubKey(FileExts).Close()
            AddInKey().DeleteValue("FirstUse")
            Using Person As New User(User.Click("No"))
                Dim Excel As New Host(AddInPath)
                Assert.Equal({Message(14, 1)}, Person.Messages)
            End Using
            ' Answering No still records FirstUse but leaves .dbf unregistered.
            Assert.NotNull(AddInKey().GetValue("FirstUse"))
            Assert.Null(Registry.ClassesRoot.OpenSubKey(".dbf"))

            ' FirstUse is cleared again so that the next start asks once more.
            AddInKey().DeleteValue("FirstUse")
            Using Person As New User(User.Click("Yes"))
                Dim Excel As New Host(AddInPath)
                Assert.Equal({Message(14, 1)}, Person.Messages)
            End Using
            Dim ExcelExe As String = """C:\Program Files\Microsoft Office\Office16\EXCEL.EXE"""
            Assert.Equal({"dbf", ExcelExe & ",1", ExcelExe & " /e", "[open(""%1"")]"},
                         {".dbf", ".dbf\DefaultIcon", ".dbf\shell\open\command", ".dbf\shell\open\ddeexec"}.Select(AddressOf DefaultValue))
            Assert.Null(Registry.CurrentUser.OpenSubKey(FileExts))
            Assert.False(File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SetRegistryKey.reg")))
            Assert.NotNull(AddInKey().GetValue("FirstUse"))

            ' With FirstUse now set, a third start shows no message at all.
            Using Person As New User()
                Dim Excel As New Host(AddInPath)
                Assert.Empty(Person.Messages)
            End Using
        Finally
            Restore(Registry.ClassesRoot, DbfClass, ".dbf")
            Restore(Registry.CurrentUser, UserChoice, FileExts)
        End Try
    End Sub

End Class
