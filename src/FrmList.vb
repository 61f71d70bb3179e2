Option Compare Text
Option Explicit On

''' <summary>
''' Lets the user pick one item from lstChoices. OK puts the chosen item into txtCurrentValue and
''' closes; Cancel closes and leaves txtCurrentValue as it was.
''' </summary>
Friend Class FrmList
    Inherits System.Windows.Forms.Form

    Private Sub CmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdOK.Click
        If lstChoices.SelectedIndex >= 0 Then txtCurrentValue.Text = lstChoices.Text
        Me.Close()
    End Sub

    Private Sub CmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancel.Click
        Me.Close()
    End Sub

    Private Sub lstChoices_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstChoices.DoubleClick
        CmdOK_Click(eventSender, eventArgs)
    End Sub
End Class
