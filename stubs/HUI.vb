' Stand-in for the gamepad's driver: there is no gamepad here. The gamepad mode is off (0)
' unless a test sets glModeEnabled.
Module HUI

    Public glModeEnabled As Integer

    ''' <summary>1 when the gamepad's mode is on.</summary>
    Public Function IsModeEnabled(ByRef szError As String) As Integer
        Return glModeEnabled
    End Function

End Module
