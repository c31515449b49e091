' Stands in for Excel as the program that loads the add-in (Excel's part, and no more). It
' registers the add-in and Excel's own open command and icon as their setups would, loads the
' add-in in Office's order, keeps the ribbon's controls as Office draws them and runs typed
' commands: open FILE, set CELL VALUE, click ID, ribbon, show, quit.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools
Imports Microsoft.Win32

Public Class Host
    Implements IRibbonUI

    Public ReadOnly Application As New Application
    Private ReadOnly AddIn As AddInBase
    Private ReadOnly Ribbon As IRibbonExtensibility
    Private ReadOnly Markup As XElement
    Private ReadOnly Enabled As New Dictionary(Of String, Boolean)
    Private ReadOnly Images As New Dictionary(Of String, Object)

    ''' <summary>Loads the add-in: Application handed in, ribbon object, GetCustomUI, onLoad, Startup.</summary>
    Public Sub New(ByVal AddInPath As String)
        Registry.CurrentUser.CreateSubKey("Software\Microsoft\Office\Excel\Addins\ExcelToDBF").SetValue("LoadBehavior", 3)
        Registry.ClassesRoot.CreateSubKey("Excel.Sheet.12\shell\open\command").SetValue("", """C:\Program Files\Microsoft Office\Office16\EXCEL.EXE"" /dde")
        Registry.ClassesRoot.CreateSubKey("Excel.Sheet.12\DefaultIcon").SetValue("", "C:\Program Files\Microsoft Office\Office16\EXCEL.EXE,1")
        ' As the VSTO runtime does, the add-in's folder is where its own references are found.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(Sender, E) LoadBeside(AddInPath, New AssemblyName(E.Name).Name)
        Dim AddInType As Type = Assembly.LoadFrom(AddInPath).GetTypes().First(Function(T) T.IsSubclassOf(GetType(AddInBase)))
        AddIn = Activator.CreateInstance(AddInType, Application)
        Ribbon = AddIn.CreateRibbonExtensibilityObject()
        Markup = XElement.Parse(Ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
        Callback(Markup.@onLoad, Me)
        AddIn.OnStartup()
        Invalidate()
    End Sub

    Private Shared Function LoadBeside(ByVal AddInPath As String, ByVal Name As String) As Assembly
        Dim Path As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(AddInPath)), Name & ".dll")
        Return If(IO.File.Exists(Path), Assembly.LoadFrom(Path), Nothing)
    End Function

    Private Function Controls(ByVal Kind As String) As IEnumerable(Of XElement)
        Return Markup.Descendants().Where(Function(E) E.Name.LocalName = Kind)
    End Function

    Private Function Callback(ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return Ribbon.GetType().GetMethod(Name).Invoke(Ribbon, Args)
    End Function

    ''' <summary>Asks the add-in again for each button's state and picture, as Office does.</summary>
    Public Sub Invalidate() Implements IRibbonUI.Invalidate
        For Each Button As XElement In Controls("button")
            Dim Control As New RibbonControl(Button.@id)
            Enabled(Control.Id) = If(Button.@getEnabled Is Nothing, Button.@enabled <> "false", Callback(Button.@getEnabled, Control))
            Images(Control.Id) = If(Button.@getImage Is Nothing, Nothing, Callback(Button.@getImage, Control))
        Next
    End Sub

    ''' <summary>Runs one typed command and gives what Excel would show; Nothing once Excel has quit.</summary>
    Public Function Run(ByVal Line As String) As String
        Dim Words() As String = Line.Trim().Split(New Char() {" "c}, 3)
        Select Case LCase(Words(0))
            Case "open"
                Application.Workbooks.Open(Line.Trim().Substring(4).Trim())
                Return Show()
            Case "set"
                Dim Cell As Match = Regex.Match(UCase(Words(1)), "^([A-Z]+)(\d+)$")
                Dim Sheet As Worksheet = Application.ActiveWorkbook.ActiveSheet
                Dim Column As Integer = Cell.Groups(1).Value.Aggregate(0, Function(N, C) N * 26 + AscW(C) - 64)
                Sheet.Cells(CInt(Cell.Groups(2).Value), Column).Value = Range.Typed(If(Words.Length > 2, Words(2), ""))
                Return Show()
            Case "click"
                Return Click(Words(1))
            Case "ribbon"
                Return String.Join(vbLf, Controls("button").Select(Function(B) $"{B.@id} ""{B.@label}"" " &
                    $"{If(Enabled(B.@id), "enabled", "disabled")} image {If(Images(B.@id) Is Nothing, "none", $"{Images(B.@id).Width}x{Images(B.@id).Height}")}").
                    Concat(Controls("command").Select(Function(C) $"{C.@idMso} -> {C.@onAction}")))
            Case "show"
                Return Show()
            Case "quit"
                For Index As Integer = Application.Workbooks.Count To 1 Step -1
                    Application.Workbooks(Index).Close()
                Next
                If Application.Workbooks.Count > 0 Then Return "quit cancelled"
                AddIn.OnShutdown()
                Return Nothing
        End Select
        Return "commands: open FILE | set CELL VALUE | click ID | ribbon | show | quit"
    End Function

    ''' <summary>
    ''' A button runs its onAction if it is enabled. A repurposed command runs its onAction with
    ''' cancelDefault True, then Excel's own save or close if that came back False.
    ''' </summary>
    Public Function Click(ByVal Id As String) As String
        Dim Control As New RibbonControl(Id)
        Dim Button As XElement = Controls("button").FirstOrDefault(Function(B) B.@id = Id)
        If Button IsNot Nothing Then
            If Not Enabled(Id) Then Return Id & " is disabled"
            Callback(Button.@onAction, Control)
            Return Show()
        End If
        Dim Args() As Object = {Control, True}
        Callback(Controls("command").First(Function(C) C.@idMso = Id).@onAction, Args)
        If Not CBool(Args(1)) Then
            If Id = "FileSave" Then Application.ActiveWorkbook.Save() Else Application.ActiveWorkbook.Close()
        End If
        Return Show()
    End Function

    ''' <summary>The active workbook's path and its sheet's cells, a row a line.</summary>
    Public Function Show() As String
        Dim Wb As Workbook = Application.ActiveWorkbook
        If Wb Is Nothing Then Return "(no workbook open)"
        Return Wb.Path & "\" & Wb.Name & vbLf & Wb.ActiveSheet.ToString()
    End Function

    Private Class RibbonControl
        Implements IRibbonControl

        Public ReadOnly Property Id As String Implements IRibbonControl.Id

        Public Sub New(ByVal Id As String)
            Me.Id = Id
        End Sub
    End Class

    Public Shared Sub Main(ByVal Args() As String)
        Dim Excel As New Host(Args(0))
        Dim Answer As String = Excel.Run("ribbon")
        While Answer IsNot Nothing
            Console.WriteLine(Answer)
            Console.Write("> ")
            Dim Line As String = Console.ReadLine()
            Try
                Answer = Excel.Run(If(Line, "quit"))
            Catch Failure As Exception
                Answer = Failure.GetBaseException().Message
            End Try
        End While
    End Sub

End Class
