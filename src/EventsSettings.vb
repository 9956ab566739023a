''' <summary>
''' The experiment's part of the settings: the callbacks of the settings dialog and the values
''' that Events and the stimulus read.
''' </summary>
Module EventsSettings

    ' The variables, one entry per ";"-separated value; Nothing when the value is empty.
    Public gBasePP() As String
    Public gTargetPP() As String
    Public gSipiWidth() As String
    Public gMD() As String
    Public gBaseSipiPhase() As String
    Public gTargetSipiPhase() As String
    Public gBasePeriod() As String
    Public gTargetPeriod() As String
    Public gBaseSipiFactor() As String
    Public gTargetSipiFactor() As String
    Public gUpperAmpL() As String
    Public gUpperAmpR() As String
    Public gLowerAmpL() As String
    Public gLowerAmpR() As String
    Public gOrder() As String

    ' The constants (ms, except the number and the rove ratio in %).
    Public glTrapLength As Integer
    Public glRampOn As Integer
    Public glRampOff As Integer
    Public glTrapNumber As Integer
    Public gsTrapInterval As Single
    Public gsRoveRatio As Single

    ' The item list columns that Events.OnLoad defines (type 0).
    Private mColumns() As DataColumn

    ''' <summary>Turns the values of the constants and variables into the settings above.</summary>
    Public Sub OnSet()
        gBasePP = Values(0)
        gTargetPP = Values(1)
        gSipiWidth = Values(2)
        gMD = Values(3)
        gBaseSipiPhase = Values(4)
        gTargetSipiPhase = Values(5)
        gBasePeriod = Values(6)
        gTargetPeriod = Values(7)
        gBaseSipiFactor = Values(8)
        gTargetSipiFactor = Values(9)
        gUpperAmpL = Values(10)
        gUpperAmpR = Values(11)
        gLowerAmpL = Values(12)
        gLowerAmpR = Values(13)
        gOrder = Values(14)
        glTrapLength = Val(gconstExp(0).szValue)
        glRampOn = Val(gconstExp(1).szValue)
        glRampOff = Val(gconstExp(2).szValue)
        glTrapNumber = Val(gconstExp(3).szValue)
        gsTrapInterval = Val(gconstExp(4).szValue)
        gsRoveRatio = Val(gconstExp(5).szValue)
    End Sub

    Private Function Values(ByVal lIndex As Integer) As String()
        If gvarExp(lIndex).szValue = "" Then Return Nothing
        Return Split(gvarExp(lIndex).szValue, ";")
    End Function

    ''' <summary>The dialog has been opened. The experiment needs nothing prepared for it.</summary>
    Public Sub OnLoad()
    End Sub

    ''' <summary>A value has changed in the dialog. The experiment takes values only on OK.</summary>
    Public Sub OnChange()
    End Sub

    ''' <summary>Defines the item list columns of glExpType: those of Events.OnLoad, where types 1
    ''' and 2 have an Upper and a Lower pulse period and SIPI factor, and type 2 also an Upper and a
    ''' Lower Amp L and Amp R.</summary>
    Public Sub OnExpTypeChange()
        Dim myItemList As clsItemList = ItemList()
        If mColumns Is Nothing Then mColumns = myItemList.Table.Columns.Cast(Of DataColumn)().ToArray()
        myItemList.Reset()
        For Each col As DataColumn In mColumns
            Dim szNames() As String = {col.ColumnName}
            Select Case col.ColumnName
                Case "Pulse Period", "SIPI Factor"
                    If glExpType > 0 Then szNames = {"Upper " & col.ColumnName, "Lower " & col.ColumnName}
                Case "Amp L", "Amp R"
                    If glExpType = 2 Then szNames = {"Upper " & col.ColumnName, "Lower " & col.ColumnName}
            End Select
            For Each szName As String In szNames
                myItemList.AddCol(szName, col.ExtendedProperties("Flags"), col.Caption, col.ExtendedProperties("Min"), col.ExtendedProperties("Max"))
            Next
        Next
    End Sub

End Module
