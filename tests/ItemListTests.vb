''' <summary>
''' These tests build item lists from INI files made by NewIni and check the rows OnCreateItemList
''' makes for experiment types 0, 1 and 2. They also check the message and return value 1 for each
''' refused setting, and the messages CheckItemListFlags gives when one cell is bad.
''' </summary>
<Collection("Program")>
Public Class ItemListTests

    Private ReadOnly lst As ExpSuite.clsItemList = ExpSuite.ItemList

    <Fact>
    Public Sub TypeZeroGivesEightyItemsFromTheDefaults()
        StartProgram(NewIni())
        Assert.Equal(0, ExpSuite.Events.OnCreateItemList())
        ' The default settings yield 80 items. Row 0 holds the first value of each list, and row
        ' 79 holds the last.
        Assert.Equal(80, lst.ItemCount)
        Assert.Equal({"1", "500", "0", "0.1", "0", "0", "8500", "8000", "1", "64", "64", "0"},
                     {"INDEX", "PULSE PERIOD", "SIPI WIDTH", "MD", "UPPER SIPI PHASE", "LOWER SIPI PHASE", "UPPER PERIOD", "LOWER PERIOD",
                      "SIPI FACTOR", "AMP L", "AMP R", "ORDER"}.Select(Function(c) lst.Item(0, c)))
        Assert.Equal({"80", "1000", "0.9", "90", "4500", "4000", "1"}, {"INDEX", "PULSE PERIOD", "MD", "UPPER SIPI PHASE", "UPPER PERIOD", "LOWER PERIOD", "ORDER"}.Select(Function(c) lst.Item(79, c)))
    End Sub

    <Fact>
    Public Sub TypeOneFillsUpperAndLowerPulsePeriodsAndSipiFactors()
        StartProgram(NewIni("ExpType=1", "Lower Pulse Period=400;800", "Lower SIPI Factor=2"))
        Assert.Equal(0, ExpSuite.Events.OnCreateItemList())
        Assert.Equal(80, lst.ItemCount)
        Assert.Equal({"500", "400", "1", "2"}, {"UPPER PULSE PERIOD", "LOWER PULSE PERIOD", "UPPER SIPI FACTOR", "LOWER SIPI FACTOR"}.Select(Function(c) lst.Item(0, c)))
        Assert.Equal({"1000", "800"}, {"UPPER PULSE PERIOD", "LOWER PULSE PERIOD"}.Select(Function(c) lst.Item(79, c)))
    End Sub

    <Fact>
    Public Sub TypeTwoTakesTheAmplitudesAtTheModulationDepthIndex()
        StartProgram(NewIni("ExpType=2", "Lower Amplitude Left=50;51;52;53;54", "Lower Amplitude Right=60;61;62;63;64"))
        Assert.Equal(0, ExpSuite.Events.OnCreateItemList())
        ' 52 and 62 are the third entries of the five-value lists, so the test expects MD 0.5 to
        ' be the third modulation depth.
        Dim lRow As Integer = Enumerable.Range(0, lst.ItemCount).First(Function(i) lst.Item(i, "MD") = "0.5")
        Assert.Equal({"64", "64", "52", "62"}, {"UPPER AMP L", "UPPER AMP R", "LOWER AMP L", "LOWER AMP R"}.Select(Function(c) lst.Item(lRow, c)))
    End Sub

    <Fact>
    Public Sub CreateItemListRefusesMissingValuesAndLevelsOutsideTheElectrodesRange()
        Dim r As Integer
        ' Each pair holds INI lines joined by "|" and a fragment of the one message expected.
        For Each c As String() In {({"MD=", "No Modulation Depth specified"}),
                                   ({"(Upper) Amplitude Left=64", "Each amplitude list needs one value per Modulation Depth"}),
                                   ({"StimOutput=genElectricalRIB2|THRL=10|MCLL=50|THRR=10|MCLR=80", "Amplitude Left (=64) must not exceed MCL (=50)."}),
                                   ({"StimOutput=genElectricalNIC|THRL=70|MCLL=90|THRR=10|MCLR=80", "Amplitude Left (=64) must be at least at THR (=70)."}),
                                   ({"StimOutput=genElectricalNIC|ElectrodeL=0|THRL=10|MCLL=80", "No Electrodes/Acoust. Channel specified"}),
                                   ({"StimOutput=genElectricalNIC|ElectrodeR=2|THRR=10|MCLR=80|THRL=10|MCLL=80", "Right Channel: Signal not specified for electrode 2"}),
                                   ({"StimOutput=genVocoder", "Vocoder not implemented (yet)!"})}
            StartProgram(NewIni(c(0).Split("|"c)))
            ' CloseMessageBoxes closes the boxes that the call opens and returns their texts.
            ' Exactly one box and a result of 1 are expected.
            Dim szTexts As List(Of String) = CloseMessageBoxes(Sub() r = ExpSuite.Events.OnCreateItemList())
            Assert.Equal(1, r)
            Assert.Contains(c(1), Assert.Single(szTexts))
        Next
    End Sub

    <Fact>
    Public Sub CheckItemListFlagsNamesTheItemAndColumnOfABadCell()
        StartProgram(NewIni())
        ExpSuite.Events.OnCreateItemList()
        ' The row argument is zero-based, while the message counts items from 1, so row 3 is
        ' reported as "Item 4".
        Assert.Equal("", ExpSuite.CheckItemListFlags(3))
        lst.Item(3, "SIPI WIDTH") = "150"
        Assert.Equal("Item 4, column SIPI Width: 150 must not exceed 100.", ExpSuite.CheckItemListFlags(3))
        lst.Item(3, "SIPI WIDTH") = "x"
        Assert.Equal("Item 4, column SIPI Width: x is not a number.", ExpSuite.CheckItemListFlags(3))
        ' SIPI Width gets a valid value back, so that the next message comes only from ORDER.
        lst.Item(3, "SIPI WIDTH") = "6"
        lst.Item(3, "ORDER") = "0.5"
        Assert.Equal("Item 4, column Order: 0.5 must be an integer.", ExpSuite.CheckItemListFlags(3))
    End Sub

End Class
