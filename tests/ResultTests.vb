''' <summary>
''' These tests run the Result View entries on hand-filled answers. Entry 0 groups items into
''' per-group percentages in a frmResult that saves CSV, entry 1 adds d prime scores computed
''' through MATLAB, and entry 2 opens the stimulus calculator. Answer writes RESPONSE and CORRECT
''' directly, and Execute finds the window that an entry opens by comparing the open forms before
''' and after the call.
''' </summary>
<Collection("Program")>
Public Class ResultTests

    Private ReadOnly lst As ExpSuite.clsItemList = ExpSuite.ItemList

    ''' <summary>Fills RESPONSE and CORRECT of the items as a subject who answers "0" (Tiefer) to all
    ''' items but the given ones.</summary>
    Private Sub Answer(ByVal lRows As Integer, Optional ByVal lAnswerOne() As Integer = Nothing)
        For i As Integer = 0 To lRows - 1
            ' Only the listed rows answer 1. CORRECT is 1 when the answer's text equals the row's
            ' ORDER.
            Dim lResponse As Integer = If(lAnswerOne IsNot Nothing AndAlso lAnswerOne.Contains(i), 1, 0)
            lst.Item(i, "RESPONSE") = CStr(lResponse)
            lst.Item(i, "CORRECT") = If(CStr(lResponse) = lst.Item(i, "ORDER"), "1", "0")
        Next
    End Sub

    ''' <summary>Runs Result View entry lIndex; returns the result window it opened and the message boxes.</summary>
    Private Function Execute(ByVal lIndex As Integer, ByRef szTexts As List(Of String)) As ExpSuite.frmResult
        ' The forms are captured beforehand, so that only a result window opened by this call is
        ' returned. SingleOrDefault returns Nothing when none opened.
        Dim before() As Form = Application.OpenForms.Cast(Of Form).ToArray()
        szTexts = CloseMessageBoxes(Sub() ExpSuite.Result.Execute(lIndex))
        Return Application.OpenForms.OfType(Of ExpSuite.frmResult).Except(before.OfType(Of ExpSuite.frmResult)).SingleOrDefault()
    End Function

    Private Function Column(ByVal frm As ExpSuite.frmResult, ByVal szCol As String) As String()
        Return Enumerable.Range(0, frm.ResultList.ItemCount).Select(Function(i) frm.ResultList.Item(i, szCol)).ToArray()
    End Function

    <Fact>
    Public Sub AverageResultsGroupTheItemsAndSaveThemAsCsv()
        StartProgram(NewIni("MD=0.5;0.1", "Upper SIPI Phase=0", "Upper Period=8500", "(Upper) Pulse Period=500"))
        ExpSuite.Events.OnCreateItemList()
        ' Only three items are answered: MD 0.1 has one item, answered correctly (100 %), and MD
        ' 0.5 has two, both wrong (0 %). Rows are sorted by ascending MD.
        Answer(3, {0})
        Dim szTexts As List(Of String) = Nothing
        Using frm As ExpSuite.frmResult = Execute(0, szTexts)
            Assert.Equal("Percentage Correct", frm.Text)
            Assert.Equal({"0.1", "0.5"}, Column(frm, "MD"))
            Assert.Equal({"1", "2"}, Column(frm, "# of Items"))
            Assert.Equal({"1", "0"}, Column(frm, "# of Correct"))
            Assert.Equal({"100", "0"}, Column(frm, "% Correct"))
            Dim szFile As String = frm.Save()
            ' The file name ends with the window's PostFix, "correct".
            Assert.EndsWith("_correct.csv", szFile)
            Assert.Equal("Index,Pulse Period,SIPI Width,MD,Upper SIPI Phase,Lower SIPI Phase,Upper Period,Lower Period,SIPI Factor,# of Items,# of Correct,% Correct",
                         File.ReadLines(szFile).First())
        End Using

        lst.Clear()
        ' With no items, no window opens. A single empty item opens none either, but shows one
        ' message.
        Assert.Null(Execute(0, szTexts))
        lst.ItemCount = 1
        Assert.Null(Execute(0, szTexts))
        Assert.Equal({"There is no item with a valid 'Correct' entry."}, szTexts)
    End Sub

    <Fact>
    Public Sub TypeTwoResultsAreSortedLikeTypeOne()
        StartProgram(NewIni("ExpType=2", "(Upper) Pulse Period=1000;500", "Lower Pulse Period=800;400", "MD=0.5", "Upper SIPI Phase=0",
                            "Upper Period=8500", "Order=0"))
        ExpSuite.Events.OnCreateItemList()
        Answer(2)
        Dim szTexts As List(Of String) = Nothing
        Using frm As ExpSuite.frmResult = Execute(0, szTexts)
            ' The INI lists 1000 before 500, yet the rows come out in ascending order.
            Assert.Equal({"500", "1000"}, Column(frm, "Upper Pulse Period"))
            Assert.Equal({"400", "800"}, Column(frm, "Lower Pulse Period"))
        End Using
    End Sub

    <Fact>
    Public Sub DPrimeScoresComeFromMatlabForGroupsWithBothDirections()
        StartConnected("MD=0.5;0.1", "Upper SIPI Phase=0", "Upper Period=8500", "(Upper) Pulse Period=500", "Order=0;1;0;1;1;0;1;0")
        ' MD 0.5: 4 downward items with 3 correct and 4 upward with 3 correct; MD 0.1: all downward correct.
        For i As Integer = 8 To 15
            lst.Item(i, "ORDER") = "0"
        Next
        ' For MD 0.5, both directions have 3 of 4 correct, so d' = z(0.75) - z(0.25) = 0.674 +
        ' 0.674 = 1.349. MD 0.1 has no upward items, so it shows "---".
        Answer(16, {1, 2, 3, 4})
        Dim szTexts As List(Of String) = Nothing
        Using frm As ExpSuite.frmResult = Execute(1, szTexts)
            Assert.Equal({"0.1", "0.5"}, Column(frm, "MD"))
            Assert.Equal({"---", "1.349"}, Column(frm, "d Prime Score"))
            Assert.Equal({"100", "75"}, Column(frm, "% Correct downward"))
            Assert.Equal({"---", "75"}, Column(frm, "% Correct upward"))
        End Using
        Assert.Empty(szTexts)

        ' Rows 1, 3, 4 and 6 are exactly the order-1 rows of MD 0.5, so both rates are 100 %. They
        ' are limited to 0.99, giving z(0.99) - z(0.01) = 2.326 + 2.326 = 4.653, and a message is
        ' shown.
        Answer(8, {1, 3, 4, 6})
        Using frm As ExpSuite.frmResult = Execute(1, szTexts)
            Assert.Equal("4.653", Column(frm, "d Prime Score")(1))
        End Using
        Assert.Equal({"Results contain 100% values. These values are set to 99%."}, szTexts)
    End Sub

    <Fact>
    Public Sub DPrimeScoresAndTheCalculatorNeedMatlab()
        For Each szLine As String In {"StimOutput=genAcoustical", "StimOutput=genVocoder"}
            StartProgram(NewIni(szLine))
            ' Connecting the vocoder output still gives no MATLAB connection, so both MATLAB
            ' entries refuse.
            If szLine.EndsWith("Vocoder") Then ExpSuite.Output.Connect()
            Dim szTexts As List(Of String) = Nothing
            For Each lIndex As Integer In {1, 2}
                Assert.Null(Execute(lIndex, szTexts))
                Assert.StartsWith("You have to be connected to MATLAB.", Assert.Single(szTexts))
            Next
        Next
        ' Any command other than dPrimeScores comes back as MATLAB-style error text.
        Assert.Equal("??? Undefined function or variable in: x=1;", ExpSuite.STIM.Matlab("x=1;"))
    End Sub

    <Fact>
    Public Sub StimulusCalculatorConvertsBetweenDbFsAndLdig()
        StartConnected()
        Dim szTexts As List(Of String) = Nothing
        Execute(2, szTexts)
        Using calc As ExpSuite.StimulusCalculator = Application.OpenForms.OfType(Of ExpSuite.StimulusCalculator).Single()
            calc.txtLdig.Text = "127"
            calc.cmdToDBFS.PerformClick()
            ' 127 is full scale, which is 0 dBFS. Then -6 dBFS gives 127 × 10^(-6/20) = 127 ×
            ' 0.5012 ≈ 63.65.
            Assert.Equal("0", calc.txtDBFS.Text)
            calc.txtDBFS.Text = "-6"
            calc.cmdToLdig.PerformClick()
            Assert.Equal("63.65", calc.txtLdig.Text)
            calc.txtDBFS.Text = "six"
            szTexts = CloseMessageBoxes(AddressOf calc.cmdToLdig.PerformClick)
            ' A value that is not a number shows a message and leaves Ldig unchanged.
            Assert.Equal({"'six' is not a number."}, szTexts)
            Assert.Equal("63.65", calc.txtLdig.Text)
        End Using
    End Sub

End Class
