' Stand-in for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which is not
' to be had here: Format hands on to Microsoft.VisualBasic's Format.
Namespace Global.Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        Public Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            Format = Microsoft.VisualBasic.Strings.Format(expression, style)
        End Function

    End Module

End Namespace
