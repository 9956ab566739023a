' Stand-in for MATLAB, which is not available here: the automation object "Matlab.Application"
' with the two members the program calls. Execute knows only dPrimeScores,
' [a,b]=dPrimeScores(pDown,pUp): a = z(pDown) - z(1 - pUp), where rates of 1 and 0 become 0.99
' and 0.01 and then b = 1 (else 0). Any other command gives MATLAB-style error text.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports MathNet.Numerics.Distributions

<ProgId("Matlab.Application")>
Public Class MatlabApplication

    Private ReadOnly mVars As New Dictionary(Of String, Double)

    Public Function Execute(ByVal szCmd As String) As String
        Dim m As Match = Regex.Match(szCmd, "^\s*\[(\w+),(\w+)\]\s*=\s*dPrimeScores\(([^,]+),([^)]+)\);?\s*$")
        If Not m.Success Then Return "??? Undefined function or variable in: " & szCmd
        Dim lErr As Integer = 0
        Dim pDown As Double = LimitRate(Val(m.Groups(3).Value), lErr)
        Dim pUp As Double = LimitRate(Val(m.Groups(4).Value), lErr)
        mVars(m.Groups(1).Value) = Normal.InvCDF(0, 1, pDown) - Normal.InvCDF(0, 1, 1 - pUp)
        mVars(m.Groups(2).Value) = lErr
        Return ""
    End Function

    ''' <summary>Copies the variable into pr(0, 0).</summary>
    Public Sub GetFullMatrix(ByVal szName As String, ByVal szWorkspace As String, ByRef pr(,) As Double, ByRef pi(,) As Double)
        pr(0, 0) = mVars(szName)
    End Sub

    Private Shared Function LimitRate(ByVal p As Double, ByRef lErr As Integer) As Double
        If p < 1 And p > 0 Then Return p
        lErr = 1
        Return If(p >= 1, 0.99, 0.01)
    End Function

End Class
