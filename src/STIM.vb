''' <summary>
''' Output modes of the stimulation and the link to MATLAB, reached through its automation
''' object "Matlab.Application".
''' </summary>
Module STIM

    Public Enum GENMODE
        genAcoustical
        genElectricalNIC
        genElectricalRIB
        genElectricalRIB2
        genVocoder
    End Enum

    Private mMatlab As Object

    Public Function MatlabConnect() As String
        Try
            mMatlab = CreateObject("Matlab.Application")
        Catch ex As Exception
            Return "MATLAB: " & ex.Message
        End Try
        Return ""
    End Function

    Public Sub MatlabDisconnect()
        mMatlab = Nothing
    End Sub

    ''' <summary>Runs a command in MATLAB. Returns "" or MATLAB's error text.</summary>
    Public Function Matlab(ByVal szCmd As String) As String
        If mMatlab Is Nothing Then Return "MATLAB is not connected."
        Return mMatlab.Execute(szCmd)
    End Function

    ''' <summary>Reads the real part of the MATLAB variable szName into m.</summary>
    Public Sub MatlabGetRealMatrix2(ByVal szName As String, ByRef m(,) As Double)
        Dim mImag(,) As Double = New Double(UBound(m, 1), UBound(m, 2)) {}
        mMatlab.GetFullMatrix(szName, "base", m, mImag)
    End Sub

End Module
