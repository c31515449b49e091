' Stands in for Windows' regedit.exe (the script regedit.exe beside this file runs it under Mono):
' "regedit /S FILE" imports a .reg file into Mono's registry. [-KEY] deletes that key tree, [KEY]
' creates it, @="..." sets its default value. Keys are those of HKEY_CLASSES_ROOT, the only hive
' that the add-in's file names.
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Module RegEdit

    Sub Main(ByVal Args() As String)
        Dim Key As RegistryKey = Nothing
        For Each Line As String In IO.File.ReadAllLines(Args(Args.Length - 1))
            Dim Section As Match = Regex.Match(Line, "^\[(-?)HKEY_CLASSES_ROOT\\(.*)\]$")
            If Section.Success Then
                Key?.Close()
                Key = Nothing
                If Section.Groups(1).Value = "-" Then
                    Registry.ClassesRoot.DeleteSubKeyTree(Section.Groups(2).Value, False)
                Else
                    Key = Registry.ClassesRoot.CreateSubKey(Section.Groups(2).Value)
                End If
            ElseIf Line.StartsWith("@=""") Then
                Key.SetValue("", Regex.Replace(Line.Substring(3, Line.Length - 4), "\\(.)", "$1"))
            End If
        Next
        Key?.Close()
    End Sub

End Module
