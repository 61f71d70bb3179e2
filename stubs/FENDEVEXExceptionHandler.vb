' Stand-in for FENDEVEXExceptionHandler, the maker's error dialog library: the dialog is a plain
' message box with the message and the exception's own message.
Namespace FENDEVEXExceptionHandler
    Public Class HandledExceptionManager
        Public Enum UserErrorDefaultButton
            [Default] = 0
            Button1 = 1
            Button2 = 2
            Button3 = 3
        End Enum

        Public Shared Function ShowDialog(ByVal whatHappened As String, ByVal howUserAffected As String, ByVal whatUserCanDo As String, ByVal exceptionObject As Exception, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, ByVal defaultButton As UserErrorDefaultButton) As DialogResult
            Dim text As String = whatHappened
            If howUserAffected <> "" Then text &= vbCrLf & howUserAffected
            If whatUserCanDo <> "" Then text &= vbCrLf & whatUserCanDo
            If exceptionObject IsNot Nothing Then text &= vbCrLf & exceptionObject.Message
            Dim button As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
            If defaultButton = UserErrorDefaultButton.Button2 Then button = MessageBoxDefaultButton.Button2
            If defaultButton = UserErrorDefaultButton.Button3 Then button = MessageBoxDefaultButton.Button3
            Return MessageBox.Show(text, "Error", buttons, icon, button)
        End Function
    End Class
End Namespace
