''' <summary>
''' Plays the user at the add-in's dialogs. A WinForms timer on the test's thread ticks inside each
''' modal loop and hands the dialog on top to the next answer; the text of each message box is
''' kept. A dialog that no answer is left for, or that its answer does not fit, is closed and kept.
''' </summary>
Friend Class User
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Answers As Queue(Of Action(Of Form))
    Private ReadOnly Clock As New Timer With {.Interval = 100}
    Private Answered As Form

    Public Sub New(ByVal ParamArray Answers() As Action(Of Form))
        Me.Answers = New Queue(Of Action(Of Form))(Answers)
        AddHandler Clock.Tick, AddressOf Answer
        Clock.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim Dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(F) F.Visible)
        If Dialog Is Nothing OrElse Dialog Is Answered Then Return
        Answered = Dialog
        Dim Text As Object = Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(Dialog)
        If Text IsNot Nothing Then Messages.Add(Text)
        ' The answer runs after the tick, so that a dialog it opens is answered in turn.
        Dialog.BeginInvoke(New MethodInvoker(
            Sub()
                Try
                    Answers.Dequeue()(Dialog)
                Catch Failure As Exception
                    Messages.Add($"unanswered: {Dialog.Text} ({Failure.Message})")
                    Dialog.Close()
                End Try
            End Sub))
    End Sub

    ''' <summary>Clicks the dialog's button that reads Text, such as "Yes", "No" or "Save".</summary>
    Public Shared Function Click(ByVal Text As String) As Action(Of Form)
        Return Sub(Dialog) Controls(Dialog).OfType(Of Button)().First(Function(B) B.Text.Replace("&", "") = Text).PerformClick()
    End Function

    ''' <summary>Saves from the save dialog, under Name when it is given, else under the name it offers.</summary>
    Public Shared Function SaveAs(Optional ByVal Name As String = Nothing) As Action(Of Form)
        Return Sub(Dialog)
                   If Name IsNot Nothing Then Controls(Dialog).OfType(Of ComboBox)().First(Function(C) C.DropDownStyle = ComboBoxStyle.DropDown).Text = Name
                   Click("Save")(Dialog)
               End Sub
    End Function

    ''' <summary>Hands the SelectFields dialog to the test's own steps.</summary>
    Public Shared Function Fields(ByVal Steps As Action(Of SelectFields)) As Action(Of Form)
        Return Sub(Dialog) Steps(DirectCast(Dialog, SelectFields))
    End Function

    Private Shared Function Controls(ByVal Parent As Control) As IEnumerable(Of Control)
        Return Parent.Controls.Cast(Of Control)().SelectMany(Function(C) Controls(C).Prepend(C))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class
