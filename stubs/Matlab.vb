' Stand-in for MATLAB's automation server, a host program that is not to be had here.
' CreateObject("Matlab.Application") makes this class through its ProgId. Execute answers as
' MATLAB does to a statement that ends in ";": it prints nothing.
<Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class MatlabApplication

    Public Function Execute(ByVal szCommand As String) As String
        Execute = ""
    End Function

End Class
