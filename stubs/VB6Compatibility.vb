' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, not to be had
' here): the members of VB6.Support that the plug-in calls.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Module Support
        Private Const TwipsPerInch As Double = 1440

        ''' <summary>
        ''' The compatibility library's Format also takes first-day-of-week and first-week-of-year
        ''' arguments, but this stub has none and formats the value exactly as Strings.Format does.
        ''' </summary>
        Public Function Format(ByVal expression As Object, Optional ByVal style As Object = "") As String
            Return Strings.Format(expression, CStr(style))
        End Function

        Private Function DpiX() As Double
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return g.DpiX
            End Using
        End Function

        Private Function DpiY() As Double
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return g.DpiY
            End Using
        End Function

        Public Function TwipsToPixelsX(ByVal x As Double) As Double
            Return x * DpiX() / TwipsPerInch
        End Function

        Public Function TwipsToPixelsY(ByVal y As Double) As Double
            Return y * DpiY() / TwipsPerInch
        End Function

        Public Function PixelsToTwipsX(ByVal x As Double) As Double
            Return x * TwipsPerInch / DpiX()
        End Function

        Public Function PixelsToTwipsY(ByVal y As Double) As Double
            Return y * TwipsPerInch / DpiY()
        End Function

        Public Function GetItemString(ByVal listControl As Control, ByVal index As Integer) As String
            Dim list As ListControl = CType(listControl, ListControl)
            Dim items As System.Collections.IList = If(TypeOf list Is ComboBox, CType(CType(list, ComboBox).Items, System.Collections.IList), CType(CType(list, ListBox).Items, System.Collections.IList))
            Return list.GetItemText(items(index))
        End Function
    End Module
End Namespace
