''' <summary>
''' Answers the modal windows a test raises: before the call that blocks, Answer queues one action
''' per window, taken in order as each window opens; each action gets the window and closes it.
''' </summary>
Public Module Dialogs
    Private ReadOnly Pending As New Queue(Of Action(Of Form))
    Private ReadOnly Seen As New HashSet(Of Form)
    Private WithEvents Poll As Timer
    ''' <summary>The captions of the windows answered so far, and the texts of the message boxes among them.</summary>
    Public ReadOnly Captions As New List(Of String)
    Public ReadOnly Messages As New List(Of String)

    Public Sub Answer(ByVal ParamArray actions As Action(Of Form)())
        Pending.Clear()
        For Each a As Action(Of Form) In actions
            Pending.Enqueue(a)
        Next
        Captions.Clear()
        Messages.Clear()
        If Poll Is Nothing Then Poll = New Timer With {.Interval = 50}
        Poll.Start()
    End Sub

    ''' <summary>Clicks the window's button whose text, without "&amp;", is the one given.</summary>
    Public Function Click(ByVal buttonText As String) As Action(Of Form)
        Return Sub(f) AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText).PerformClick()
    End Function

    ''' <summary>Types the text into the window's first text box, then clicks OK.</summary>
    Public Function Type(ByVal text As String) As Action(Of Form)
        Return Sub(f)
                   AllControls(f).OfType(Of TextBox)().First().Text = text
                   Click("OK")(f)
               End Sub
    End Function

    ''' <summary>Enters the path as the file name of a file dialog, then clicks Save or Open.</summary>
    Public Function ChooseFile(ByVal path As String) As Action(Of Form)
        Return Sub(f)
                   AllControls(f).OfType(Of ComboBox)().Last(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   AllControls(f).OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub
    End Function

    Public Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Poll.Tick
        Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not Seen.Contains(f))
        If top Is Nothing OrElse Pending.Count = 0 Then
            If Pending.Count = 0 Then Poll.Stop()
            Return
        End If
        Seen.Add(top)
        Captions.Add(top.Text)
        Dim text As Reflection.FieldInfo = top.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If text IsNot Nothing Then Messages.Add(CStr(text.GetValue(top)))
        ' Run outside the tick, so that a window the action opens is answered by a later tick.
        Dim act As Action(Of Form) = Pending.Dequeue()
        top.BeginInvoke(New MethodInvoker(Sub()
                                              Try
                                                  act(top)
                                              Catch ex As Exception
                                                  ' A failed action closes its window, so that the test ends and reports it.
                                                  Captions.Add("FAILED: " & ex.Message)
                                                  top.Close()
                                              End Try
                                          End Sub))
    End Sub
End Module
