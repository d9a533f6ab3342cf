' Stand-in for the gamepad (its MODE switch), a device that is not to be had here:
' there is no pad, so its MODE is never on.
Module HUI

    Public Function IsModeEnabled(ByRef szError As String) As Integer
        szError = ""
        IsModeEnabled = 0
    End Function

End Module
