Imports System.Globalization

''' <summary>
''' Converts dB FS to L_dig and back. L_dig is the acoustic level in digital units, 0 to 127,
''' where 127 is full scale: dB FS = 20 * log10(L_dig / 127).
''' </summary>
Public Class StimulusCalculator
    Inherits Form

    ''' <summary>
    ''' Each box is the input of one button and the output of the other.
    ''' </summary>
    Friend txtDBFS As New TextBox With {.Location = New Point(10, 30), .Width = 120}
    Friend txtLdig As New TextBox With {.Location = New Point(200, 30), .Width = 120}
    Friend WithEvents cmdToLdig As New Button With {.Text = "dB FS -> L_dig", .Location = New Point(10, 60), .Width = 120}
    Friend WithEvents cmdToDBFS As New Button With {.Text = "L_dig -> dB FS", .Location = New Point(200, 60), .Width = 120}

    Public Sub New()
        Text = "Stimulus Calculator"
        Size = New Size(350, 140)
        Controls.AddRange({New Label With {.Text = "dB FS", .Location = New Point(10, 8)}, txtDBFS,
                           New Label With {.Text = "L_dig", .Location = New Point(200, 8)}, txtLdig, cmdToLdig, cmdToDBFS})
    End Sub

    Private Sub cmdToLdig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToLdig.Click
        Dim dValue As Double
        ' Example: -6 dB FS gives 127 * 10^(-0.3), about 63.65 after rounding to two decimals.
        If ReadNumber(txtDBFS, dValue) Then txtLdig.Text = TStr(Math.Round(127 * 10 ^ (dValue / 20), 2))
    End Sub

    Private Sub cmdToDBFS_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdToDBFS.Click
        Dim dValue As Double
        ' Example: 63.5 gives 20 * log10(0.5), about -6.02; a value of 0 makes Log10 return
        ' negative infinity.
        If ReadNumber(txtLdig, dValue) Then txtDBFS.Text = TStr(Math.Round(20 * Math.Log10(dValue / 127), 2))
    End Sub

    Private Function ReadNumber(ByVal txt As TextBox, ByRef dValue As Double) As Boolean
        ' The invariant culture means "." is the decimal sign; without thousands separators
        ' allowed, "1,5" is rejected.
        If Double.TryParse(txt.Text, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return True
        MsgBox("'" & txt.Text & "' is not a number.", MsgBoxStyle.Critical, Text)
        Return False
    End Function

End Class
