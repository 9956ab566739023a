Imports System.Globalization

Module FWintern

    ''' <summary>Position and size of a window.</summary>
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    <Flags()> Public Enum VariableFlags
        vfNumeric = 1
        vfPositive = 2
        vfInteger = 4
        vfMin = 8
        vfMax = 16
        vfNonZero = 32
        vfUnique = 64
        vfLink = 128
        vfLinkSet1 = 256
        vfLinkSet2 = 512
        vfLinkSet3 = 1024
        vfLinkSet4 = 2048
    End Enum

    ''' <summary>A constant or variable of the experiment, as shown in the settings dialog.
    ''' varDefault is the default of a constant, szDefault that of a variable, szValue the current value.</summary>
    Public Structure ExpVariable
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim dMin As Double
        Dim dMax As Double
        Dim varDefault As String
        Dim szDefault As String
        Dim szValue As String
    End Structure

    Public gszExpTypeNames(2) As String
    Public glExpAFC(2) As Integer
    Public glExpIFC(2) As Integer
    Public glExpMode(2) As Integer
    Public gszExpResponseNames(2) As String
    Public gszExpRequestText(2) As String
    Public gconstExp() As ExpVariable
    Public gvarExp() As ExpVariable

    Public gblnCancel As Boolean
    Public gblnOutputStable As Boolean
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean

    Private mItemList As New clsItemList

    Public Sub Main()
        Dim szArgs() As String = Environment.GetCommandLineArgs()
        Events.OnLoad()
        INISettings.Load(If(szArgs.Length > 1, Path.GetFullPath(szArgs(1)), Path.Combine(Application.StartupPath, "ExpSuite.ini")))
        frmSettings.ApplySettings()
        Application.Run(frmMain)
    End Sub

    ''' <summary>The one item list of the program.</summary>
    Public Function ItemList() As clsItemList
        Return mItemList
    End Function

    ''' <summary>Checks each non-empty cell of the row against the flags of its column.
    ''' Returns "" or a message naming row and column.</summary>
    Public Function CheckItemListFlags(ByVal lRow As Integer) As String
        For Each col As DataColumn In mItemList.Table.Columns
            Dim szValue As String = mItemList.Item(lRow, col.ColumnName)
            Dim lFlags As clsItemList.ItemListFlags = col.ExtendedProperties("Flags")
            If szValue = "" Or Not lFlags.HasFlag(clsItemList.ItemListFlags.ifNumeric) Then Continue For
            Dim szError As String = CheckNumber(szValue, lFlags.HasFlag(clsItemList.ItemListFlags.ifPositive), lFlags.HasFlag(clsItemList.ItemListFlags.ifInteger),
                lFlags.HasFlag(clsItemList.ItemListFlags.ifMin), col.ExtendedProperties("Min"), lFlags.HasFlag(clsItemList.ItemListFlags.ifMax), col.ExtendedProperties("Max"))
            If Len(szError) Then Return "Item " & TStr(lRow + 1) & ", column " & col.ColumnName & ": " & szValue & " " & szError & "."
        Next
        Return ""
    End Function

    ''' <summary>"" when szValue is a number within the limits asked for, else the reason.</summary>
    Public Function CheckNumber(ByVal szValue As String, ByVal blnPositive As Boolean, ByVal blnInteger As Boolean, ByVal blnMin As Boolean, ByVal dMin As Double, ByVal blnMax As Boolean, ByVal dMax As Double) As String
        Dim dValue As Double
        If Not Double.TryParse(szValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return "is not a number"
        If blnPositive And dValue < 0 Then Return "must not be negative"
        If blnInteger And dValue <> Int(dValue) Then Return "must be an integer"
        If blnMin And dValue < dMin Then Return "must be at least " & TStr(dMin)
        If blnMax And dValue > dMax Then Return "must not exceed " & TStr(dMax)
        Return ""
    End Function

    ''' <summary>Number to text with "." as decimal sign.</summary>
    Public Function TStr(ByVal dValue As Double) As String
        Return dValue.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>UBound of the array, or -1 for Nothing.</summary>
    Public Function GetUbound(ByVal arr As Array) As Integer
        If arr Is Nothing Then Return -1
        Return UBound(arr)
    End Function

    ''' <summary>With lMs = 0 sets lStart to now. Else waits until lMs after lStart and moves
    ''' lStart on by lMs. Returns True if the run was canceled.</summary>
    Public Function WaitHP(ByRef lStart As Long, ByVal lMs As Long) As Boolean
        If lMs = 0 Then
            lStart = DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond
        Else
            lStart += lMs
            Do While DateTime.Now.Ticks \ TimeSpan.TicksPerMillisecond < lStart And Not gblnCancel
                Application.DoEvents()
                Threading.Thread.Sleep(1)
            Loop
        End If
        Return gblnCancel
    End Function

    Public Sub PlayWaveOnError()
        Beep()
    End Sub

End Module
