''' <summary>
''' Supplies the experiment-specific event handlers that the host program calls, all for
''' two-interval pitch experiments. OnLoad declares three experiment types, the item-list columns,
''' and the stimulus constants and variables offered in the settings dialog, then registers the
''' settings callbacks. OnCreateItemList turns the variable arrays into one item row per
''' combination, after checking that every array is present, that each amplitude list covers every
''' modulation depth, and that amplitudes lie between THR and MCL. OnStimulateSelected,
''' OnStimulateAll and OnStartExperiment build each row's target and reference files with
''' CreateStimSequence and play them in the order held in the row's ORDER column; OnStartExperiment
''' also scores the subject's answer against that order. The methods share state through the global
''' g* arrays, the list returned by ItemList() and the gblnCancel flag, which the creation and
''' playback methods poll.
''' </summary>
Module Events

    Public Sub OnLoad()
        ' Define all types of experiments. For each experiment type set:
        ' - the name shown to the user in the settings and in the main window
        ' - the number of allowed responses (e.g. "yes/no", then use 2)
        ' - the number of intervals per trial
        ' - the available modes
        ' - the descriptions of the responses, separated by a ";" e.g. "Yes;No"
        ' - the test prompt/question
        gszExpTypeNames(0) = "Pitch Discrimination, Short IPI"
        ' The AFC count sizes the button and key arrays in OnExpShow and bounds the answers
        ' accepted in OnStartExperiment, which takes only response codes 0 to glExpAFC - 1. With
        ' 2, answers 0 and 1 are accepted. The IFC count and the mode value are only handed on to
        ' frmExp.Init.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = 3
        ' OnExpShow splits this string on ";", so "Tiefer" becomes response 0 and "Höher" response
        ' 1. That index is what OnStartExperiment compares with the ORDER column, so the order of
        ' the names here decides which answer counts as correct.
        gszExpResponseNames(0) = "Tiefer;Höher"
        ' Shown by OnExpShow and set again at the start of OnStartExperiment, which picks it by
        ' glExpType.
        gszExpRequestText(0) = "War der zweite Ton TIEFER oder HÖHER?"

        ' Type 1 differs from type 0 here only by name. Its item list is built differently in
        ' OnCreateItemList.
        gszExpTypeNames(1) = "Pitch Discrimination, Short IPI, Extended Setup"
        glExpAFC(1) = 2
        glExpIFC(1) = 2
        glExpMode(1) = 3
        gszExpResponseNames(1) = "Tiefer;Höher"
        gszExpRequestText(1) = "War der zweite Ton TIEFER oder HÖHER?"

        ' Type 2 differs from type 0 here only by name. Its item list additionally carries lower
        ' amplitudes.
        gszExpTypeNames(2) = "Pitch Discrimination, Short IPI, Pitch Ranking"
        glExpAFC(2) = 2
        glExpIFC(2) = 2
        glExpMode(2) = 3
        gszExpResponseNames(2) = "Tiefer;Höher"
        gszExpRequestText(2) = "War der zweite Ton TIEFER oder HÖHER?"

        ' Define the columns of the item list
        Dim myItemList As clsItemList
        ' The columns are declared on the list that every method in this module obtains through
        ' ItemList(); Reset runs first, before any AddCol call.
        myItemList = ItemList()
        myItemList.Reset()
        ' AddCol takes the column name, its flags, the unit, and two numbers that act as the
        ' bounds where ifMin and ifMax are set, e.g. SIPI Width below accepts 0 to 100 %. Later
        ' code reads and writes cells by the column name in upper case, such as "PULSE PERIOD".
        myItemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)
        myItemList.AddCol("Pulse Period", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifInteger, "us", 1, 0)
        myItemList.AddCol("SIPI Width", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "%", 0, 100)
        myItemList.AddCol("MD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "", 0, 1)
        myItemList.AddCol("Upper SIPI Phase", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "deg", 0, 180)
        myItemList.AddCol("Lower SIPI Phase", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "deg", 0, 180)
        myItemList.AddCol("Upper Period", clsItemList.ItemListFlags.ifNumeric, "Hz", 0, 0)
        myItemList.AddCol("Lower Period", clsItemList.ItemListFlags.ifNumeric, "Hz", 0, 0)
        myItemList.AddCol("SIPI Factor", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ' Both SIPI period columns accept whole microseconds from 0 to 32000, the same upper bound
        ' the Upper Period variable declares.
        myItemList.AddCol("Upper SIPI Period", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "us", 0, 32000)
        myItemList.AddCol("Lower SIPI Period", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "us", 0, 32000)
        myItemList.AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "cu/L_dig", 0, 0)
        myItemList.AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "cu/L_dig", 0, 0)
        myItemList.AddCol("Amp L Roved", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "cu", 0, 10)
        myItemList.AddCol("Amp R Roved", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "cu", 0, 10)
        ' Order is limited to the integers 0 and 1. Playback reads it with Val to choose whether
        ' the target or the reference pair is loaded first, and scoring compares it with the
        ' response index.
        myItemList.AddCol("Order", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifPositive Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "", 0, 1)
        ' Response and Correct are written by OnStartExperiment after each answer and blanked
        ' there again when an item is still Fresh or Processing at the start of its trial.
        myItemList.AddCol("Response", clsItemList.ItemListFlags.ifString, "", 0, 0)
        myItemList.AddCol("Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)
        myItemList.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)
        ' Only this local reference is dropped; later calls to ItemList() still reach the list
        ' with the columns just added.
        myItemList = Nothing

        ' Optional setup of the 'Result View' menu
        ' NOTE: Config value must (!) be separated with an ";"
        frmMain.SetResultList("Show Average Results;Show d'-Scores;Stimulus Calculator")

        ' ReDim with upper bound 5 yields six entries, indices 0 to 5, one for each With block
        ' below; adding a constant means raising this bound as well.
        ReDim gconstExp(5)

        ' OPTIONS STIMULUS CONSTANTS: Assign every constant used in CreateStimSequence to the control the operator
        ' should use to change that constant
        ' Provide an information in gconstExp(x).szDescription that briefly outlines the meaning of
        ' the variable and what values can be assigned.
        ' Add a 'magic string' to szUnit to indicate the unit (Hz, us, ms, deg, cu/L_dig, cu, %, ...)
        ' Flags: Please use OR-linked constants for the Flags property
        ' Specify the minimum and maximum value in the properties dMin and dMax
        ' Set a default value in the property varDefault (always 1 value)
        With gconstExp(0)
            ' Since Number * Period - (Period - Length) equals Length + Period * (Number - 1), the
            ' description matches the timeout formula in OnStimulateSelected and
            ' OnStartExperiment. With the defaults (length 600, interval 80, one trapezoid) that
            ' is 600 ms; with three trapezoids it is 600 + 2 * 80 = 760 ms.
            .szName = "Trapezoid Length"
            .szDescription = "Sets the length of each trapezoid in the stimulus." & vbCrLf & "The total stimulus length is: Trap. Number * Trap. Period - (Trap. Period - Trap. Length) + Offset/2"
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfMin Or VariableFlags.vfMax
            .dMax = 2500
            .dMin = 1
            ' Constants carry one default value as text, whereas the variables further down take
            ' ";"-separated lists in szDefault.
            .varDefault = "600"
        End With

        With gconstExp(1)
            .szName = "Ramp On Duration"
            .szDescription = "Sets the duration of the fade in ramp of the stimulus."
            .szUnit = "ms"
            ' Only vfMax is set and no dMin is assigned, so this ramp is bounded only from above
            ' at 2500 ms; the same holds for the off ramp below.
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfMax
            .dMax = 2500
            .varDefault = "150"
        End With


        With gconstExp(2)
            .szName = "Ramp Off Duration"
            .szDescription = "Sets the duration of fade out ramp in the stimulus."
            .szUnit = "ms"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfMax
            .dMax = 2500
            .varDefault = "150"
        End With

        With gconstExp(3)
            .szName = "Trapezoid Number"
            .szDescription = "Sets the number of trapezoids in the stimulus."
            .szUnit = ""
            ' Both vfMin and vfMax are set, so the number of trapezoids must lie between 1 and
            ' 1000, whole numbers only.
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfMin Or VariableFlags.vfMax
            .dMax = 1000
            .dMin = 1
            .varDefault = "1"
        End With

        With gconstExp(4)
            .szName = "Trapezoid Interval"
            .szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Must be between 32 and 1000 ms."
            .szUnit = "ms"
            ' vfInteger is absent here, unlike the other millisecond constants, so the interval
            ' may take fractional values between 32 and 1000 ms.
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax
            .dMax = 1000
            .dMin = 32
            .varDefault = "80"
        End With

        With gconstExp(5)
            .szName = "Rove Ratio"
            .szDescription = "Sets the Interval (+- Rove Ratio in % of the dynamic Range of the test person), in which the amplitudes of the steady state part of the stimulus randomly vary. Set to 0 if roving is not wanted."
            .szUnit = "% of (MCL-THR)"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax
            ' The ratio is bounded to 0 to 10; per its description, 0 switches roving off.
            .dMax = 10
            .dMin = 0
            .varDefault = "3"
        End With

        ' OPTIONS STIMULUS VARIABLES: Assign every variable used in CreateStimSequence to the control the user
        ' should use to change that variable
        ' Provide an information in gvarExp(x).szDescription that briefly outlines the meaning of
        ' the variable and what values can be assigned.
        ' Add a 'magic string' to szUnit to indicate the unit (Hz, us, ms, deg, cu/L_dig, cu, %, ...)
        ' Flags: Please use OR-linked constants for the Flags property
        ' Specify the minimum and maximum value in the properties dMin and dMax
        ' Set a default value in the property szDefault

        ReDim gvarExp(14)

        With gvarExp(0)
            .szName = "(Upper) Pulse Period"
            .szDescription = "Sets the period of pulses in the pulse train (for the stimulus with the lower modulation RATE)."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfNonZero Or VariableFlags.vfUnique Or VariableFlags.vfMin
            ' The default is a ";"-separated list; "500;1000" offers two pulse periods, and each
            ' value multiplies the number of item rows OnCreateItemList creates.
            .szDefault = "500;1000"
            .dMin = 1
        End With

        With gvarExp(1)
            .szName = "Lower Pulse Period"
            .szDescription = "Sets the period of pulses in the pulse train for the stimulus with the higher modulation RATE."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfNonZero Or VariableFlags.vfUnique Or VariableFlags.vfMin Or VariableFlags.vfLink Or VariableFlags.vfLinkSet1
            .szDefault = "500;1000"
            .dMin = 1
        End With

        With gvarExp(2)
            .szName = "SIPI Width"
            .szDescription = "SIPI Width."
            .szUnit = "%"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkSet1 Or VariableFlags.vfLinkSet3
            ' Three widths by default, while the phase variables below default to two values each.
            .szDefault = "0;6;12"
            .dMin = 0
            .dMax = 100
        End With

        With gvarExp(3)
            .szName = "MD"
            .szDescription = "Modulation Depth."
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax
            .dMin = 0
            .dMax = 1
            ' Five depths by default; each amplitude variable below also defaults to five values,
            ' which satisfies the check in OnCreateItemList that every amplitude list holds one
            ' value per modulation depth.
            .szDefault = "0.1;0.3;0.5;0.7;0.9"
        End With

        With gvarExp(4)
            .szName = "Upper SIPI Phase"
            .szDescription = "The SIPI Phase describes the placing of the SIPI pulse inside the AM-period."
            .szUnit = "deg"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkSet1 Or VariableFlags.vfLinkSet3
            ' Upper and Lower SIPI Phase share their flags, bounds and defaults; OnCreateItemList
            ' reads both phase arrays at one shared index, so they pair by position.
            .szDefault = "0;90"
            .dMin = 0
            .dMax = 180
        End With

        With gvarExp(5)
            .szName = "Lower SIPI Phase"
            .szDescription = "The SIPI Phase describes the placing of the SIPI pulse inside the AM-period."
            .szUnit = "deg"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkSet1 Or VariableFlags.vfLinkSet3
            .szDefault = "0;90"
            .dMin = 0
            .dMax = 180
        End With

        With gvarExp(6)
            .szName = "Upper Period"
            .szDescription = "Fundamental Period of the stimulus with the lower Pulse RATE. Linked to the corresponding upper stimulus."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkSet4
            .dMin = 0
            .dMax = 32000
            ' OnCreateItemList reads the upper and lower period arrays at the same index, so with
            ' these defaults 8500 pairs with 8000 and 4500 with 4000 in the same item row.
            .szDefault = "8500;4500"
        End With

        With gvarExp(7)
            .szName = "Lower Period"
            .szDescription = "Fundamental Period of the stimulus with the higher Pulse RATE. Linked to the corresponding lower stimulus."
            .szUnit = "us"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfLinkSet1 Or VariableFlags.vfLinkSet2 Or VariableFlags.vfLinkSet3
            .dMin = 0
            .dMax = 32000
            .szDefault = "8000;4000"
        End With

        With gvarExp(8)
            .szName = "(Upper) SIPI Factor"
            .szDescription = "Factor describing the proportionality of the Fundamental Periods and the corresponding SIPI periods (for the stimulus with the lower modulation RATE)."
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin
            ' A single default factor of 1; the lower factor below is read at the same index as
            ' this one when item rows are built.
            .szDefault = "1"
            .dMin = 0
        End With

        With gvarExp(9)
            .szName = "Lower SIPI Factor"
            .szDescription = "Factor describing the proportionality of the Fundamental Periods and the corresponding SIPI periods for the stimulus with the higher modulation RATE."
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfMin Or VariableFlags.vfLink Or VariableFlags.vfLinkSet1 Or VariableFlags.vfLinkSet4
            .szDefault = "1"
            .dMin = 0
        End With

        With gvarExp(10)
            .szName = "(Upper) Amplitude Left"
            .szDescription = "Sets the amplitude for the left channel (and the lower modulation RATE) according to the linked Modulation Depth. For acoustic simulation, the level is set in digital units, usually between 0 and 127. You find a dB FS <=> L_dig calculator in the 'Stimulus Calculator'."
            .szUnit = "cu/L_dig"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfLinkSet3
            ' Five values, one per default modulation depth; OnCreateItemList picks the amplitude
            ' at the row's MD index.
            .szDefault = "64;64;64;64;64"
        End With

        With gvarExp(11)
            .szName = "(Upper) Amplitude Right"
            .szDescription = "Sets the amplitude for the right channel (and the lower modulation RATE) according to the linked Modulation Depth. For acoustic simulation, the level is set in digital units, usually between 0 and 127. You find a dB FS <=> L_dig calculator in the 'Stimulus Calculator'."
            .szUnit = "cu/L_dig"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfLinkSet3
            .szDefault = "64;64;64;64;64"
        End With

        With gvarExp(12)
            .szName = "Lower Amplitude Left"
            .szDescription = "Sets the amplitude for the left channel and the higher modulation RATE according to the linked Modulation Depth. For acoustic simulation, the level is set in digital units, usually between 0 and 127. You find a dB FS <=> L_dig calculator in the 'Stimulus Calculator'."
            .szUnit = "cu/L_dig"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfLink Or VariableFlags.vfLinkSet3
            ' The lower amplitudes are only required and written to the item list for experiment
            ' type 2; types 0 and 1 ignore them.
            .szDefault = "64;64;64;64;64"
        End With

        With gvarExp(13)
            .szName = "Lower Amplitude Right"
            .szDescription = "Sets the amplitude for the right channel and the higher modulation RATE according to the linked Modulation Depth. For acoustic simulation, the level is set in digital units, usually between 0 and 127. You find a dB FS <=> L_dig calculator in the 'Stimulus Calculator'."
            .szUnit = "cu/L_dig"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfLink Or VariableFlags.vfLinkSet3
            .szDefault = "64;64;64;64;64"
        End With

        With gvarExp(14)
            .szName = "Order"
            ' Scoring in OnStartExperiment marks an answer correct when the response index equals
            ' this value, so order 0 (downward) is answered correctly with response 0, the first
            ' name in the response list.
            .szDescription = "Defines the movement of the pitch." & vbCrLf & "0: downward (first stimulus has the higher frequency, second stimulus the lower), 1: upward"
            .szUnit = "0;1"
            .Flags = VariableFlags.vfNumeric Or VariableFlags.vfPositive Or VariableFlags.vfInteger Or VariableFlags.vfMin Or VariableFlags.vfMax
            .dMax = 1
            .dMin = 0
            ' Both orders by default, which doubles the item count, since Order is the innermost
            ' loop when rows are built.
            .szDefault = "0;1"
        End With

        ' Registered only after the constant and variable arrays are filled, so the settings
        ' dialog handlers in EventsSettings find them complete.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)

    End Sub

    ''' <summary>
    ''' Prepares and shows the experiment window for experiment type lType, using the type tables
    ''' filled in OnLoad, and places it at rectPos.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = frmExp.EXPFLAGS.None)
        ' Preset the Experiment Window Properties:
        ' frmExp.Init (essential attributes; returns an empty string or an error message)
        ' frmExp.SetResponseNames
        ' frmExp.SetResponseButtons
        ' frmExp.SetResponseKeys
        ' frmExp.SetRequestText
        ' frmExp.Show
        ' frmExp.SetSize
        Dim constButtonIndex() As Integer
        Dim szResponseNames() As String
        Dim szError As String

        ' Init gets mode, AFC count, IFC count and flags, and returns an empty string on success;
        ' any other text is shown and the method returns before response names are set or the
        ' window is shown.
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If (Len(szError)) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' For types 0 to 2 this yields two names, so names and the two button and key entries
        ' below line up by index.
        szResponseNames = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(szResponseNames, Nothing, Nothing, Nothing)

        ' Sized to the AFC count: with 2 the array has indices 0 and 1. For a type outside 0 to 2
        ' the entries keep their default value 0 when passed on.
        ReDim constButtonIndex(glExpAFC(lType) - 1)
        Select Case lType
            Case 0, 1, 2
                ' Button 12 answers response 0 and button 11 answers response 1, so their indices
                ' follow the response names split above.
                constButtonIndex(0) = 12
                constButtonIndex(1) = 11
        End Select
        frmExp.SetResponseButtons(constButtonIndex, 0, 0)

        ' Re-dimensioned so the key codes start from a fresh array rather than the button numbers
        ' just passed.
        ReDim constButtonIndex(glExpAFC(lType) - 1)
        Select Case lType
            Case 0, 1, 2
                ' NumPad2 gives response 0 and NumPad8 response 1. Unlike SetResponseButtons,
                ' SetResponseKeys is called only inside this Case, so other types set no keys.
                constButtonIndex(0) = Keys.NumPad2
                constButtonIndex(1) = Keys.NumPad8
                frmExp.SetResponseKeys(constButtonIndex, Keys.Add, Keys.Add)
        End Select

        frmExp.SetRequestText(gszExpRequestText(lType), Color.Empty)
        ' The window is shown before it is sized; note that SetSize takes left, width, top and
        ' height in that order.
        frmExp.Show()
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

    End Sub

    ''' <summary>
    ''' Builds the item list for glExpType from the variable arrays, returning 0 on success; on any
    ''' failure it shows one message box and returns a nonzero value. Rows are the full combination
    ''' of pulse periods, depths, phases, periods, factors and orders, and each secondary array is
    ''' read at the index of its partner.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        ' Create the item list, depending on type of experiment, from the settings
        ' specified in the experiment options dialog and in the .INI file
        Dim szError As String
        Dim i As Integer
        Dim i1, i3, i4, i5, i6, i8, i9, iErrors As Integer
        Dim sUpperAmpL, sUpperAmpR, sLowerAmpL, sLowerAmpR As Double
        szError = ""
        Dim myItemList As clsItemList
        myItemList = ItemList()

        ' Only types 0, 1 and 2 are handled; any other type skips every check, leaves the list
        ' untouched and returns 0.
        Select Case glExpType

            Case 0
                ' Errorcheck
                If IsNothing(gBasePP) Then
                    szError = szError & "No Pulse Period specified" & vbCrLf
                End If

                If IsNothing(gSipiWidth) Then
                    szError = szError & "No SIPI Width specified" & vbCrLf
                End If

                If IsNothing(gMD) Then
                    szError = szError & "No Modulation Depth specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiPhase) Then
                    szError = szError & "No Upper SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gTargetSipiPhase) Then
                    szError = szError & "No Lower SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gBasePeriod) Then
                    szError = szError & "No Upper Period specified" & vbCrLf
                End If

                If IsNothing(gTargetPeriod) Then
                    szError = szError & "No Lower Period specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiFactor) Then
                    szError = szError & "No SIPI Factor specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpL) Then
                    szError = szError & "No Amplitude Left specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpR) Then
                    szError = szError & "No Amplitude Right specified" & vbCrLf
                End If

                If IsNothing(gOrder) Then
                    szError = szError & "No Order specified" & vbCrLf
                End If

                ' Len returns the length, which VB treats as True whenever it is not 0, so any
                ' collected text ends the method through Out.
                If Len(szError) Then
                    GoTo Out
                End If

                ' The amplitudes are read at the MD index, so each amplitude list needs a value
                ' for every modulation depth.
                If UBound(gUpperAmpL) < UBound(gMD) Or UBound(gUpperAmpR) < UBound(gMD) Then
                    szError = "Each amplitude list needs one value per Modulation Depth" & vbCrLf
                    GoTo Out
                End If


                ' Validates every row already in the list before it is cleared and rebuilt below;
                ' the first row whose flags fail stops the method, and an empty list skips the
                ' loop.
                For i1 = 0 To myItemList.ItemCount - 1
                    szError = CheckItemListFlags(i1)
                    If Len(szError) Then
                        GoTo Out
                    End If
                Next i1


                ' Only the three electrical output modes get electrode and amplitude checks;
                ' vocoder output is rejected, and every other output mode goes straight to
                ' building the rows.
                If gStimOutput = STIM.GENMODE.genElectricalNIC Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB2 Then

                    ' Check electrodes
                    If glElectrodeL < 1 Or glElectrodeR < 1 Then
                        szError = szError & "No Electrodes/Acoust. Channel specified" & vbCrLf
                    End If

                    ' For electrode 5 the left parameter array needs an upper bound of at least 4.
                    ' The jump after these checks means the THR and MCL lookups below run only
                    ' when both electrodes have an entry.
                    If GetUbound(gfreqParL) < (glElectrodeL - 1) Then
                        szError = szError & "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
                    End If

                    If GetUbound(gfreqParR) < (glElectrodeR - 1) Then
                        szError = szError & "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
                    End If

                    If Len(szError) Then
                        GoTo Out
                    End If


                    ' Entries equal to -1 are skipped; every other left amplitude must satisfy THR
                    ' <= amplitude <= MCL. With THR 100 and MCL 500, 600 fails the MCL test, 50
                    ' fails the THR test, and 100 and 500 both pass. Every entry is checked,
                    ' including any beyond the last MD index.
                    For i3 = 0 To UBound(gUpperAmpL)
                        sUpperAmpL = gUpperAmpL(i3)
                        If sUpperAmpL <> -1 Then
                            If gfreqParL(glElectrodeL - 1).sMCL < sUpperAmpL Then
                                szError = szError & "Amplitude Left (=" & TStr(sUpperAmpL) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParL(glElectrodeL - 1).sTHR > sUpperAmpL Then
                                szError = szError & "Amplitude Left (=" & TStr(sUpperAmpL) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i3

                    ' Same rule for the right channel, measured against the right electrode's THR
                    ' and MCL.
                    For i4 = 0 To UBound(gUpperAmpR)
                        sUpperAmpR = gUpperAmpR(i4)
                        If sUpperAmpR <> -1 Then
                            If gfreqParR(glElectrodeR - 1).sMCL < sUpperAmpR Then
                                szError = szError & "Amplitude Right (=" & TStr(sUpperAmpR) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParR(glElectrodeR - 1).sTHR > sUpperAmpR Then
                                szError = szError & "Amplitude Right (=" & TStr(sUpperAmpR) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i4

                    ' All out-of-range amplitudes are collected first, so the message lists each
                    ' offending value on both sides.
                    If Len(szError) Then
                        GoTo Out
                    End If
                    ' Not genNIC but genVocoder
                ElseIf gStimOutput = STIM.GENMODE.genVocoder Then
                    szError = "Vocoder not implemented (yet)!"
                    GoTo Out
                End If

                ' Finally define modulation
                myItemList.Clear()
                i = 0

                ' Only the base arrays enter the product; for example 2 pulse periods, 5 depths, 2
                ' phases, 2 periods, 1 factor and 2 orders give 2*5*2*2*1*2 = 80 rows. Width,
                ' lower phase and lower period are read at the index of their base partner and add
                ' no rows.
                myItemList.ItemCount = myItemList.ItemCount + (UBound(gBasePP) + 1) * _
                (UBound(gBaseSipiPhase) + 1) * _
                (UBound(gMD) + 1) * _
                (UBound(gBasePeriod) + 1) * _
                (UBound(gBaseSipiFactor) + 1) * _
                (UBound(gOrder) + 1)

                ' Order is the innermost loop and pulse period the outermost, so rows 1 and 2
                ' differ only in Order, and the pulse period changes only after every other
                ' combination has been written.
                For i1 = 0 To UBound(gBasePP)
                    For i4 = 0 To UBound(gMD)
                        For i5 = 0 To UBound(gBaseSipiPhase)
                            For i6 = 0 To UBound(gBasePeriod)
                                For i8 = 0 To UBound(gBaseSipiFactor)
                                    For i9 = 0 To UBound(gOrder)
                                        ' INDEX is 1-based: row 0 holds "1".
                                        myItemList.Item(i, "INDEX") = TStr(i + 1)
                                        ' Val reads each entry as a number, so a non-numeric entry
                                        ' becomes 0, and TStr writes the number back as the cell
                                        ' text.
                                        myItemList.Item(i, "PULSE PERIOD") = TStr(Val(gBasePP(i1)))
                                        ' The width is taken at the phase index i5, so width,
                                        ' upper phase and lower phase pair by position.
                                        myItemList.Item(i, "SIPI WIDTH") = TStr(Val(gSipiWidth(i5)))
                                        myItemList.Item(i, "MD") = TStr(Val(gMD(i4)))
                                        myItemList.Item(i, "UPPER SIPI PHASE") = TStr(Val(gBaseSipiPhase(i5)))
                                        myItemList.Item(i, "LOWER SIPI PHASE") = TStr(Val(gTargetSipiPhase(i5)))
                                        myItemList.Item(i, "UPPER PERIOD") = TStr(Val(gBasePeriod(i6)))
                                        ' The lower period uses the upper period's index i6, so
                                        ' the two period lists pair by position.
                                        myItemList.Item(i, "LOWER PERIOD") = TStr(Val(gTargetPeriod(i6)))
                                        myItemList.Item(i, "SIPI FACTOR") = TStr(Val(gBaseSipiFactor(i8)))
                                        myItemList.Item(i, "AMP L") = TStr(Val(gUpperAmpL(i4)))
                                        myItemList.Item(i, "AMP R") = TStr(Val(gUpperAmpR(i4)))
                                        myItemList.Item(i, "ORDER") = TStr(Val(gOrder(i9)))
                                        i = i + 1
                                    Next i9
                                Next i8
                            Next i6
                        Next i5
                    Next i4
                Next i1

            ' Type 1 also requires lower pulse periods and lower SIPI factors, and writes upper
            ' and lower values of both to separate columns.
            Case 1
                ' Errorcheck
                If IsNothing(gBasePP) Then
                    szError = szError & "No Upper Pulse Period specified" & vbCrLf
                End If

                If IsNothing(gTargetPP) Then
                    szError = szError & "No Lower Pulse Period specified" & vbCrLf
                End If

                If IsNothing(gSipiWidth) Then
                    szError = szError & "No SIPI Width specified" & vbCrLf
                End If

                If IsNothing(gMD) Then
                    szError = szError & "No Modulation Depth specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiPhase) Then
                    szError = szError & "No Upper SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gTargetSipiPhase) Then
                    szError = szError & "No Lower SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gBasePeriod) Then
                    szError = szError & "No Upper Period specified" & vbCrLf
                End If

                If IsNothing(gTargetPeriod) Then
                    szError = szError & "No Lower Period specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiFactor) Then
                    szError = szError & "No Upper SIPI Factor specified" & vbCrLf
                End If

                If IsNothing(gTargetSipiFactor) Then
                    szError = szError & "No Lower SIPI Factor specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpL) Then
                    szError = szError & "No Amplitude Left specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpR) Then
                    szError = szError & "No Amplitude Right specified" & vbCrLf
                End If

                If IsNothing(gOrder) Then
                    szError = szError & "No Order specified" & vbCrLf
                End If

                If Len(szError) Then
                    GoTo Out
                End If

                ' The amplitudes are read at the MD index, so each amplitude list needs a value
                ' for every modulation depth.
                If UBound(gUpperAmpL) < UBound(gMD) Or UBound(gUpperAmpR) < UBound(gMD) Then
                    szError = "Each amplitude list needs one value per Modulation Depth" & vbCrLf
                    GoTo Out
                End If


                ' Same pre-rebuild validation of the existing rows as in type 0.
                For i1 = 0 To myItemList.ItemCount - 1
                    szError = CheckItemListFlags(i1)

                    If Len(szError) Then
                        GoTo Out
                    End If
                Next i1


                ' Electrode and amplitude checks match type 0; only the upper amplitude lists are
                ' checked for this type.
                If gStimOutput = STIM.GENMODE.genElectricalNIC Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB2 Then

                    ' Check electrodes
                    If glElectrodeL < 1 Or glElectrodeR < 1 Then
                        szError = szError & "No Electrodes/Acoust. Channel specified" & vbCrLf
                    End If

                    If GetUbound(gfreqParL) < (glElectrodeL - 1) Then
                        szError = szError & "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
                    End If

                    If GetUbound(gfreqParR) < (glElectrodeR - 1) Then
                        szError = szError & "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
                    End If

                    If Len(szError) Then
                        GoTo Out
                    End If


                    For i3 = 0 To UBound(gUpperAmpL)
                        sUpperAmpL = gUpperAmpL(i3)
                        If sUpperAmpL <> -1 Then
                            If gfreqParL(glElectrodeL - 1).sMCL < sUpperAmpL Then
                                szError = szError & "Amplitude Left (=" & TStr(sUpperAmpL) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParL(glElectrodeL - 1).sTHR > sUpperAmpL Then
                                szError = szError & "Amplitude Left (=" & TStr(sUpperAmpL) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i3

                    For i4 = 0 To UBound(gUpperAmpR)
                        sUpperAmpR = gUpperAmpR(i4)
                        If sUpperAmpR <> -1 Then
                            If gfreqParR(glElectrodeR - 1).sMCL < sUpperAmpR Then
                                szError = szError & "Amplitude Right (=" & TStr(sUpperAmpR) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParR(glElectrodeR - 1).sTHR > sUpperAmpR Then
                                szError = szError & "Amplitude Right (=" & TStr(sUpperAmpR) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If

                    Next i4

                    If Len(szError) Then
                        GoTo Out
                    End If
                    ' Not genNIC but genVocoder
                ElseIf gStimOutput = STIM.GENMODE.genVocoder Then
                    szError = "Vocoder not implemented (yet)!"
                    GoTo Out
                End If

                ' Finally define modulation
                myItemList.Clear()

                i = 0

                ' The lower pulse periods and lower factors add no rows, so the count is the same
                ' product as in type 0.
                myItemList.ItemCount = myItemList.ItemCount + (UBound(gBasePP) + 1) * _
                (UBound(gBaseSipiPhase) + 1) * _
                (UBound(gMD) + 1) * _
                (UBound(gBasePeriod) + 1) * _
                (UBound(gBaseSipiFactor) + 1) * _
                (UBound(gOrder) + 1)

                For i1 = 0 To UBound(gBasePP)
                    For i4 = 0 To UBound(gMD)
                        For i5 = 0 To UBound(gBaseSipiPhase)
                            For i6 = 0 To UBound(gBasePeriod)
                                For i8 = 0 To UBound(gBaseSipiFactor)
                                    For i9 = 0 To UBound(gOrder)
                                        myItemList.Item(i, "INDEX") = TStr(i + 1)
                                        myItemList.Item(i, "UPPER PULSE PERIOD") = TStr(Val(gBasePP(i1)))
                                        ' The lower pulse period uses the upper one's index i1, so
                                        ' these lists pair by position.
                                        myItemList.Item(i, "LOWER PULSE PERIOD") = TStr(Val(gTargetPP(i1)))
                                        myItemList.Item(i, "SIPI WIDTH") = TStr(Val(gSipiWidth(i5)))
                                        myItemList.Item(i, "MD") = TStr(Val(gMD(i4)))
                                        myItemList.Item(i, "UPPER SIPI PHASE") = TStr(Val(gBaseSipiPhase(i5)))
                                        myItemList.Item(i, "LOWER SIPI PHASE") = TStr(Val(gTargetSipiPhase(i5)))
                                        myItemList.Item(i, "UPPER PERIOD") = TStr(Val(gBasePeriod(i6)))
                                        myItemList.Item(i, "LOWER PERIOD") = TStr(Val(gTargetPeriod(i6)))
                                        myItemList.Item(i, "UPPER SIPI FACTOR") = TStr(Val(gBaseSipiFactor(i8)))
                                        ' The lower factor uses the upper factor's index i8.
                                        myItemList.Item(i, "LOWER SIPI FACTOR") = TStr(Val(gTargetSipiFactor(i8)))
                                        myItemList.Item(i, "AMP L") = TStr(Val(gUpperAmpL(i4)))
                                        myItemList.Item(i, "AMP R") = TStr(Val(gUpperAmpR(i4)))
                                        myItemList.Item(i, "ORDER") = TStr(Val(gOrder(i9)))
                                        i = i + 1
                                    Next i9
                                Next i8
                            Next i6
                        Next i5
                    Next i4
                Next i1
            ' Type 2 adds required lower amplitude lists for both channels, checks them against
            ' the depth count and the THR/MCL limits, and writes four amplitude columns per row.
            Case 2
                ' Errorcheck
                If IsNothing(gBasePP) Then
                    szError = szError & "No Upper Pulse Period specified" & vbCrLf
                End If

                If IsNothing(gTargetPP) Then
                    szError = szError & "No Lower Pulse Period specified" & vbCrLf
                End If

                If IsNothing(gSipiWidth) Then
                    szError = szError & "No SIPI Width specified" & vbCrLf
                End If

                If IsNothing(gMD) Then
                    szError = szError & "No Modulation Depth specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiPhase) Then
                    szError = szError & "No Upper SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gTargetSipiPhase) Then
                    szError = szError & "No Lower SIPI Phase specified" & vbCrLf
                End If

                If IsNothing(gBasePeriod) Then
                    szError = szError & "No Upper Period specified" & vbCrLf
                End If

                If IsNothing(gTargetPeriod) Then
                    szError = szError & "No Lower Period specified" & vbCrLf
                End If

                If IsNothing(gBaseSipiFactor) Then
                    szError = szError & "No Upper SIPI Factor specified" & vbCrLf
                End If

                If IsNothing(gTargetSipiFactor) Then
                    szError = szError & "No Lower SIPI Factor specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpL) Then
                    szError = szError & "No Upper Amplitude Left specified" & vbCrLf
                End If

                If IsNothing(gUpperAmpR) Then
                    szError = szError & "No Upper Amplitude Right specified" & vbCrLf
                End If

                If IsNothing(gLowerAmpL) Then
                    szError = szError & "No Lower Amplitude Left specified" & vbCrLf
                End If

                If IsNothing(gLowerAmpR) Then
                    szError = szError & "No Lower Amplitude Right specified" & vbCrLf
                End If

                If IsNothing(gOrder) Then
                    szError = szError & "No Order specified" & vbCrLf
                End If

                If Len(szError) Then
                    GoTo Out
                End If

                ' The amplitudes are read at the MD index, so each amplitude list needs a value
                ' for every modulation depth.
                If UBound(gUpperAmpL) < UBound(gMD) Or UBound(gUpperAmpR) < UBound(gMD) Or _
                    UBound(gLowerAmpL) < UBound(gMD) Or UBound(gLowerAmpR) < UBound(gMD) Then
                    szError = "Each amplitude list needs one value per Modulation Depth" & vbCrLf
                    GoTo Out
                End If


                For i1 = 0 To myItemList.ItemCount - 1
                    szError = CheckItemListFlags(i1)
                    If Len(szError) Then
                        GoTo Out
                    End If
                Next i1


                If gStimOutput = STIM.GENMODE.genElectricalNIC Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB Or _
                    gStimOutput = STIM.GENMODE.genElectricalRIB2 Then

                    ' Check electrodes
                    If glElectrodeL < 1 Or glElectrodeR < 1 Then
                        szError = szError & "No Electrodes/Acoust. Channel specified" & vbCrLf
                    End If

                    If GetUbound(gfreqParL) < (glElectrodeL - 1) Then
                        szError = szError & "Left Channel: Signal not specified for electrode " & TStr(glElectrodeL) & vbCrLf
                    End If

                    If GetUbound(gfreqParR) < (glElectrodeR - 1) Then
                        szError = szError & "Right Channel: Signal not specified for electrode " & TStr(glElectrodeR) & vbCrLf
                    End If

                    If Len(szError) Then
                        GoTo Out
                    End If


                    For i3 = 0 To UBound(gUpperAmpL)
                        sUpperAmpL = gUpperAmpL(i3)
                        If sUpperAmpL <> -1 Then
                            If gfreqParL(glElectrodeL - 1).sMCL < sUpperAmpL Then
                                szError = szError & "Upper Amplitude Left (=" & TStr(sUpperAmpL) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParL(glElectrodeL - 1).sTHR > sUpperAmpL Then
                                szError = szError & "Upper Amplitude Left (=" & TStr(sUpperAmpL) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i3

                    For i4 = 0 To UBound(gUpperAmpR)
                        sUpperAmpR = gUpperAmpR(i4)
                        If sUpperAmpR <> -1 Then
                            If gfreqParR(glElectrodeR - 1).sMCL < sUpperAmpR Then
                                szError = szError & "Upper Amplitude Right (=" & TStr(sUpperAmpR) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParR(glElectrodeR - 1).sTHR > sUpperAmpR Then
                                szError = szError & "Upper Amplitude Right (=" & TStr(sUpperAmpR) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If

                    Next i4

                    ' Lower amplitudes are checked against the same left electrode's THR and MCL
                    ' as the upper ones, with -1 again skipped.
                    For i5 = 0 To UBound(gLowerAmpL)
                        sLowerAmpL = gLowerAmpL(i5)
                        If sLowerAmpL <> -1 Then
                            If gfreqParL(glElectrodeL - 1).sMCL < sLowerAmpL Then
                                szError = szError & "Lower Amplitude Left (=" & TStr(sLowerAmpL) & ") must not exceed MCL (=" & TStr(gfreqParL(glElectrodeL - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParL(glElectrodeL - 1).sTHR > sLowerAmpL Then
                                szError = szError & "Lower Amplitude Left (=" & TStr(sLowerAmpL) & ") must be at least at THR (=" & TStr(gfreqParL(glElectrodeL - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i5

                    ' Likewise for the lower right amplitudes against the right electrode.
                    For i6 = 0 To UBound(gLowerAmpR)
                        sLowerAmpR = gLowerAmpR(i6)
                        If sLowerAmpR <> -1 Then
                            If gfreqParR(glElectrodeR - 1).sMCL < sLowerAmpR Then
                                szError = szError & "Lower Amplitude Right (=" & TStr(sLowerAmpR) & ") must not exceed MCL (=" & TStr(gfreqParR(glElectrodeR - 1).sMCL) & ")." & vbCrLf
                            End If
                            If gfreqParR(glElectrodeR - 1).sTHR > sLowerAmpR Then
                                szError = szError & "Lower Amplitude Right (=" & TStr(sLowerAmpR) & ") must be at least at THR (=" & TStr(gfreqParR(glElectrodeR - 1).sTHR) & ")." & vbCrLf
                            End If
                        End If
                    Next i6

                    If Len(szError) Then
                        GoTo Out
                    End If
                    ' Not genNIC but genVocoder
                ElseIf gStimOutput = STIM.GENMODE.genVocoder Then
                    szError = "Vocoder not implemented (yet)!"
                    GoTo Out
                End If

                ' Finally define modulation
                myItemList.Clear()

                i = 0

                ' Again only the base arrays form the product, so the extra lower amplitude lists
                ' add no rows.
                myItemList.ItemCount = myItemList.ItemCount + (UBound(gBasePP) + 1) * _
                (UBound(gBaseSipiPhase) + 1) * _
                (UBound(gMD) + 1) * _
                (UBound(gBasePeriod) + 1) * _
                (UBound(gBaseSipiFactor) + 1) * _
                (UBound(gOrder) + 1)

                For i1 = 0 To UBound(gBasePP)
                    For i4 = 0 To UBound(gMD)
                        For i5 = 0 To UBound(gBaseSipiPhase)
                            For i6 = 0 To UBound(gBasePeriod)
                                For i8 = 0 To UBound(gBaseSipiFactor)
                                    For i9 = 0 To UBound(gOrder)
                                        myItemList.Item(i, "INDEX") = TStr(i + 1)
                                        myItemList.Item(i, "UPPER PULSE PERIOD") = TStr(Val(gBasePP(i1)))
                                        myItemList.Item(i, "LOWER PULSE PERIOD") = TStr(Val(gTargetPP(i1)))
                                        myItemList.Item(i, "SIPI WIDTH") = TStr(Val(gSipiWidth(i5)))
                                        myItemList.Item(i, "MD") = TStr(Val(gMD(i4)))
                                        myItemList.Item(i, "UPPER SIPI PHASE") = TStr(Val(gBaseSipiPhase(i5)))
                                        myItemList.Item(i, "LOWER SIPI PHASE") = TStr(Val(gTargetSipiPhase(i5)))
                                        myItemList.Item(i, "UPPER PERIOD") = TStr(Val(gBasePeriod(i6)))
                                        myItemList.Item(i, "LOWER PERIOD") = TStr(Val(gTargetPeriod(i6)))
                                        myItemList.Item(i, "UPPER SIPI FACTOR") = TStr(Val(gBaseSipiFactor(i8)))
                                        myItemList.Item(i, "LOWER SIPI FACTOR") = TStr(Val(gTargetSipiFactor(i8)))
                                        ' All four amplitudes come from the depth index i4, so one
                                        ' depth yields one matched set of upper and lower levels.
                                        myItemList.Item(i, "UPPER AMP L") = TStr(Val(gUpperAmpL(i4)))
                                        myItemList.Item(i, "UPPER AMP R") = TStr(Val(gUpperAmpR(i4)))
                                        myItemList.Item(i, "LOWER AMP L") = TStr(Val(gLowerAmpL(i4)))
                                        myItemList.Item(i, "LOWER AMP R") = TStr(Val(gLowerAmpR(i4)))
                                        myItemList.Item(i, "ORDER") = TStr(Val(gOrder(i9)))
                                        i = i + 1
                                    Next i9
                                Next i8
                            Next i6
                        Next i5
                    Next i4
                Next i1
        End Select

        ' Success returns 0 and skips the error block below.
        OnCreateItemList = 0
        Exit Function

Out:
        ' Guards against an empty message: the count is shown instead of a blank box.
        If Len(szError) = 0 Then
            szError = TStr(iErrors)
        End If
        MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")

        ' Forces a nonzero return, so callers see a failure from any jump to Out even when the
        ' count stayed 0.
        If iErrors = 0 Then
            iErrors = 1
        End If
        OnCreateItemList = iErrors

        myItemList = Nothing
    End Function


    ''' <summary>
    ''' Plays the row lRow as two parts, target and reference, like one experiment trial but with no
    ''' screens and no response. szLeft and szRight are ByRef, so the caller receives the target
    ''' file names. Returns "" on success and on cancel or stop, and "Stimulate Selected Item: "
    ''' plus the text on error.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        ' Creates the stimulus sequence for the selected item (lRow) and presents
        ' both parts of it in the order given by the item list.
        ' 'lTO' returns the required timeout in millisecs for the stimulation.
        Dim szError As String
        Dim lDelay As Long
        Dim lOrder As Integer
        Dim szRefL As String = ""
        Dim szRefR As String = ""

        szError = ""

        ' check item list flags
        szError = CheckItemListFlags(lRow)

        If Len(szError) Then
            GoTo Out
        End If

        ' Set Volume to prevent clipping
        Send("/DAC/SetVol/*", 100)

        Dim lItemList As clsItemList = ItemList()
        WaitHP(lDelay, 0)

        Select Case glExpType
            Case 0, 1, 2
                ' Val turns an empty or non-numeric ORDER cell into 0, which plays the target
                ' first; for other types lOrder stays 0.
                lOrder = CInt(Val(lItemList.Item(lRow, "ORDER")))
        End Select

        ' Now create the stimulation files
        szError = CreateStimSequence(lRow, szLeft, szRight, szRefL, szRefR, -1, -200, -200)

        If Len(szError) Then
            GoTo Out
        End If


        ' Determine the timeout for the stimulation
        Select Case glExpType
            Case 0, 1, 2
                ' The same trapezoid formula as the Trapezoid Length description. With length 600,
                ' interval 80, 3 trapezoids and glOffsetL 0: ((600 + 80 * 2) * 1000 + 0) / 1000 =
                ' 760, and WaitForReady below is given 1520. The division result is converted to
                ' Integer on assignment.
                lTO = ((glTrapLength + gsTrapInterval * (glTrapNumber - 1)) * 1000 + glOffsetL) / 1000
        End Select

        ' Order 0 plays the target files (szLeft/szRight) first and the reference files
        ' (szRefL/szRefR) second. Order 1 swaps them. The second load further down must always use
        ' the other pair.
        If lOrder = 0 Then
            ' Load target stimulus first
            szError = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
            frmMain.SetStatus("Ltar: " & szLeft)
            frmMain.SetStatus("Rtar: " & szRight)

        Else
            ' Load reference stimulus first
            szError = Output.LoadStimulationFile(szRefL, szRefR, 0, 0)
            frmMain.SetStatus("Lref: " & szRefL)
            frmMain.SetStatus("Rref: " & szRefR)

        End If

        If Len(szError) Then
            GoTo Out
        End If

        ' Display Output status
        frmMain.SetOutputStatus(0, 3)
        frmMain.SetOutputStatus(1, 3)

        ' Wait for the pre-stim break to expire
        If WaitHP(lDelay, glPreStimBreak) Then
            GoTo StoppedCase
        End If


        ' Cancel is checked after the pre-stimulus break, before the hardware starts, so a cancel
        ' during the break plays nothing.
        If gblnCancel Then
            ' Stimulation canceled
            frmMain.SetStatus("Stimulation canceled")
            GoTo OutOK
        End If

        ' Start the first part of the stimulation
        szError = StartStimulation()

        If Len(szError) Then
            GoTo Out
        End If

        frmMain.SetStatus("Stimulation in process - Please wait...")

        ' Each part is given twice its computed length to report ready before it counts as an
        ' error.
        szError = WaitForReady(2 * lTO, 0)

        If Len(szError) Then
            GoTo Out
        End If

        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo OutOK
        End If

        ' Load second stimulus
        WaitHP(lDelay, 0)
        If lOrder = 1 Then
            szError = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
            frmMain.SetStatus("Ltar: " & szLeft)
            frmMain.SetStatus("Rtar: " & szRight)

        Else
            szError = Output.LoadStimulationFile(szRefL, szRefR, 0, 0)
            frmMain.SetStatus("Lref: " & szRefL)
            frmMain.SetStatus("Rref: " & szRefR)

        End If

        ' Cancel is checked before the load error, so when both occur the method returns "" rather
        ' than the load error.
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo OutOK
        End If


        If Len(szError) Then
            GoTo Out
        End If

        frmMain.SetOutputStatus(0, 3)
        frmMain.SetOutputStatus(1, 3)
        ' Without any screen changes here, the pre-visual, inter-stimulus and post-visual delays
        ' are waited out as one sum before the second part starts.
        If WaitHP(lDelay, glPreStimVisu + glInterStimBreak + glPostStimVisu) Then GoTo StoppedCase

        szError = StartStimulation()

        If Len(szError) Then
            GoTo Out
        End If

        frmMain.SetStatus("Stimulation in process - Please wait...")

        szError = WaitForReady(2 * lTO, 0)

        If Len(szError) Then
            GoTo Out
        End If

' Both labels return "", so a stop or a cancel is not reported as an error; OnStimulateAll relies
' on gblnCancel to notice a cancel.
StoppedCase:
OutOK:
        OnStimulateSelected = ""
        Exit Function

Out:
        ' Errors keep their original text behind the prefix, so the caller sees which step failed.
        OnStimulateSelected = "Stimulate Selected Item: " & szError
    End Function

    ''' <summary>
    ''' Writes the stimulus files for every row in two passes: first all rows are validated, then
    ''' each row's files are created in turn with a progress bar, stopping at the first error or on
    ''' cancel.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        ' Create all stimuli before starting the experiment
        Dim i As Integer
        Dim szError As String = ""
        Dim szTarL As String = ""
        Dim szTarR As String = ""
        Dim szRefL As String = ""
        Dim szRefR As String = ""
        szError = ""
        Dim myItemList As clsItemList
        myItemList = ItemList()

        ' Validating every row first means no file is written when any row would fail.
        For i = 0 To myItemList.ItemCount - 1
            szError = CheckItemListFlags(i)
            If Len(szError) Then
                GoTo Out
            End If
        Next i


        For i = 0 To myItemList.ItemCount - 1
            ' Moving ItemIndex makes each row the current item while its files are created.
            myItemList.ItemIndex = i

            ' Create the stimulation files of the item
            szError = CreateStimSequence(i, szTarL, szTarR, szRefL, szRefR, -1, -200, -200)

            If Len(szError) > 0 Then
                GoTo Out
            End If

            ' DoEvents lets the window process input, which is how a cancel can set gblnCancel
            ' during this loop.
            Application.DoEvents()
            If gblnCancel Then
                szError = "Creating canceled"
                GoTo Out
            Else
                ' Percent of rows done: with 80 rows, finishing row index 19 shows 20 / 80 * 100 =
                ' 25.
                frmMain.SetProgressbar((i + 1) / myItemList.ItemCount * 100)
            End If
        Next i
        frmMain.SetStatus("All stimuli created.")

' Reached on success too; a message box appears only when szError holds text, including "Creating
' canceled".
Out:


        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")
        End If

    End Sub

    ''' <summary>
    ''' Plays every row in turn through OnStimulateSelected, updating the progress bar, and stops at
    ''' the first error or on cancel.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim i As Integer
        Dim iTO As Integer
        Dim szError As String
        Dim szTarL As String = ""
        Dim szTarR As String = ""
        Dim myItemList As clsItemList
        myItemList = ItemList()

        For i = 0 To myItemList.ItemCount - 1
            myItemList.ItemIndex = i

            ' Create and stimulate the item
            szError = OnStimulateSelected(i, iTO, szTarL, szTarR)
            If Len(szError) > 0 Then
                GoTo Out
            End If

            Application.DoEvents()
            If gblnCancel Then
                ' After a cancel the last result is "", so only this message is shown, not a
                ' second box from Out.
                MsgBox("Stimulation canceled", MsgBoxStyle.Critical)
                GoTo Out
            Else
                frmMain.SetProgressbar((i + 1) / myItemList.ItemCount * 100)
            End If
        Next i
        frmMain.SetStatus("All items stimulated.")

Out:
        ' With an empty list szError is never assigned; Len of a Nothing string is 0, so no box
        ' appears.
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")
        End If
    End Sub

    ''' <summary>
    ''' Runs trials from the current item until NextItem reports the end. Each trial waits for a
    ''' start press, creates and plays both parts with visual cues and breaks, then records the
    ''' answer and its correctness. Returns "" when finished, "Experiment Canceled" on cancel or
    ''' stop, and "Experiment Error: " plus the text on failure.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
        ' STARTS the experiment at the currently displayed item.
        ' For each item: wait until the subject starts the trial, present both stimulus parts
        ' in the order given by the item list, then record the response and whether it was correct.
        Dim iTO, iOrder, iResponse, iModeEnabled As Integer
        Dim lDelay As Long
        Dim szError As String = ""
        Dim szRefL As String = ""
        Dim szRefR As String = ""
        Dim szTarL As String = ""
        Dim szTarR As String = ""
        Dim blnStarted As Boolean
        szError = ""

        blnStarted = False

        ' Reset progress
        frmMain.SetProgressbar(0)
        frmExp.SetProgress(0, "")

        ' Show the request text, show blank screen
        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Empty)
        ' The experiment window is blanked, responses are locked, and the start screen is shown
        ' before anything else so the subject cannot answer early.
        frmExp.ShowBlankScreen(gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()
        OnStartExperiment = ""

        ' Send 100% Output Volume
        Send("/DAC/SetVol/*", 100)

        Dim lItemList As clsItemList = ItemList()

        ' Only the starting row is validated here; later rows are not checked before they are
        ' played.
        szError = CheckItemListFlags(lRow)

        If Len(szError) Then
            GoTo Out
        End If

        frmMain.SetStatus("Experiment started.")

        ' One pass per item; the loop ends when NextItem(-1) returns True.
        Do

            ' Cancel if necessary
            If gblnCancel Then
                GoTo StoppedCase
            End If

            ' An item that is Fresh or left Processing by an earlier run has its old answer
            ' blanked; an item in any other status keeps its previous entries until this trial
            ' overwrites them.
            If lItemList.ItemStatus(lItemList.ItemIndex, "") = clsItemList.Status.Fresh Or lItemList.ItemStatus(lItemList.ItemIndex, "") = clsItemList.Status.Processing Then
                lItemList.Item(lItemList.ItemIndex, "RESPONSE") = ""
                lItemList.Item(lItemList.ItemIndex, "CORRECT") = ""
            End If
            ' Marked Processing before waiting, so a stop during this trial leaves the item in
            ' that status.
            lItemList.ItemStatus(lItemList.ItemIndex, "") = clsItemList.Status.Processing

            frmMain.SetStatus("Waiting for subject...")

            ' Wait until the subject starts the trial
            Do

                frmExp.EnableResponse(False)

                iResponse = -1
                ' Polls with DoEvents, so the window can deliver key and button presses and a
                ' cancel can set gblnCancel.
                Do
                    Application.DoEvents()
                    frmExp.GetResponse(iResponse, Date.MinValue)
                Loop Until iResponse = 256 Or _
                iResponse = 258 Or _
                iResponse = 257 Or _
                gblnCancel

                frmExp.DisableResponse()

                If gblnCancel Then
                    ' Escaped responding
                    GoTo StoppedCase
                End If

                If iResponse = 258 Then
                    ' Stop the presentation
                    GoTo StoppedCase
                End If

                ' After the first trial any start press proceeds at once; the mode check below
                ' runs only before the first trial.
                If blnStarted Then
                    Exit Do
                End If

                ' The gamepad mode must be disabled before the first trial
                iModeEnabled = HUI.IsModeEnabled(szError)
                If iModeEnabled <> 1 Then
                    Exit Do
                End If
                PlayWaveOnError()
                frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")

            Loop

            blnStarted = True

            frmExp.ShowStimScreen(256, 0)
            WaitHP(lDelay, 0)

            ' Read before the files are built, so the load order below follows this row's ORDER
            ' cell; an empty cell reads as 0.
            iOrder = CInt(Val(lItemList.Item(lItemList.ItemIndex, "ORDER")))

            ' Create the stimulation files of the item
            szError = CreateStimSequence(lItemList.ItemIndex, szTarL, szTarR, szRefL, szRefR, -1, -200, -200)

            If Len(szError) Then
                GoTo Out
            End If

            ' Same timeout as in OnStimulateSelected, e.g. 760 for 3 trapezoids of 600 ms spaced
            ' 80 ms apart with glOffsetL 0.
            iTO = ((glTrapLength + gsTrapInterval * (glTrapNumber - 1)) * 1000 + glOffsetL) / 1000

            ' Load the first stimulus
            If iOrder = 0 Then
                ' Order 0 loads the target files first, and the second load uses the opposite pair.
                szError = Output.LoadStimulationFile(szTarL, szTarR, 0, 0)
            Else
                ' Order 1 plays the reference pair first.
                szError = Output.LoadStimulationFile(szRefL, szRefR, 0, 0)
            End If

            If Len(szError) Then
                GoTo Out
            End If

            ' Display Output status
            frmMain.SetOutputStatus(0, 3)
            frmMain.SetOutputStatus(1, 3)

            ' Wait for the pre-stim break to expire
            If WaitHP(lDelay, glPreStimBreak) Then
                GoTo StoppedCase
            End If

            ' ShowStimScreen gets 0 before the first part and 1 before the second, and 256 between
            ' and after them.
            frmExp.ShowStimScreen(0, 0)

            If WaitHP(lDelay, glPreStimVisu) Then
                GoTo StoppedCase
            End If

            frmMain.SetStatus("Starting stimulation 1")
            ' Start the first stimulation part
            szError = StartStimulation()
            If Len(szError) Then
                GoTo Out
            End If

            ' As in OnStimulateSelected, twice the part length is allowed before WaitForReady
            ' reports an error.
            szError = WaitForReady(2 * iTO, 0)

            If Len(szError) Then
                GoTo Out
            End If

            If WaitHP(lDelay, 0) Then
                GoTo StoppedCase
            End If

            If WaitHP(lDelay, glPostStimVisu) Then
                GoTo StoppedCase
            End If

            frmExp.ShowStimScreen(256, 0)

            ' Load the second stimulus
            If iOrder = 1 Then
                szError = Output.LoadStimulationFile(szTarL, szTarR, 0, 0)
            Else
                szError = Output.LoadStimulationFile(szRefL, szRefR, 0, 0)
            End If

            If Len(szError) Then
                GoTo Out
            End If

            ' Display Output status
            frmMain.SetOutputStatus(0, 3)
            frmMain.SetOutputStatus(1, 3)

            ' Break between the two stimuli
            If WaitHP(lDelay, glInterStimBreak) Then
                GoTo StoppedCase
            End If

            frmExp.ShowStimScreen(1, 0)

            If WaitHP(lDelay, glPreStimVisu) Then
                GoTo StoppedCase
            End If

            frmMain.SetStatus("Starting stimulation 2")
            ' Start the second stimulation part
            szError = StartStimulation()
            If Len(szError) Then
                GoTo Out
            End If

            szError = WaitForReady(2 * iTO, 0)

            If Len(szError) Then
                GoTo Out
            End If

            WaitHP(lDelay, 0)

            If WaitHP(lDelay, glPostStimVisu) Then
                GoTo StoppedCase
            End If

            frmExp.ShowStimScreen(256, 0)

            ' Wait for the subject response
            frmMain.SetStatus("Waiting for subject response...")
            ' Responses are locked during playback and enabled only now, so answers given during
            ' the stimuli are not accepted.
            frmExp.EnableResponse(False)

            iResponse = -1
            ' Accepts codes 0 to glExpAFC - 1, with AFC 2 that is 0 or 1, plus 258 and cancel;
            ' start codes 256 and 257 keep the loop waiting.
            Do
                Application.DoEvents()
                frmExp.GetResponse(iResponse, Date.MinValue)
            Loop Until (iResponse >= 0 And _
                                    iResponse < glExpAFC(glExpType)) Or _
                                    iResponse = 258 Or _
                                    gblnCancel

            frmExp.DisableResponse()

            If gblnCancel Then
                ' Escaped responding
                GoTo StoppedCase
            End If

            If iResponse = 258 Then
                ' Stop the presentation
                GoTo StoppedCase
            End If

            ' Record the response
            lItemList.Item(lItemList.ItemIndex, "RESPONSE") = TStr(iResponse)
            iOrder = CInt(Val(lItemList.Item(lItemList.ItemIndex, "ORDER")))
            ' Correct when the answer index equals the order: order 1 with response 1 stores "1"
            ' and shows green, order 1 with response 0 stores "0" and shows red.
            If iOrder = iResponse Then
                ' Answer is correct
                lItemList.Item(lItemList.ItemIndex, "CORRECT") = "1"
                frmExp.ShowNextScreen("Richtig", Color.DarkGreen)

            Else
                ' Answer is wrong
                lItemList.Item(lItemList.ItemIndex, "CORRECT") = "0"
                frmExp.ShowNextScreen("Nicht Richtig", Color.Red)

            End If

            ' FinishedOK is set only after an answer was recorded; a stop or error earlier leaves
            ' another status.
            lItemList.ItemStatus(lItemList.ItemIndex, "") = clsItemList.Status.FinishedOK

        Loop Until lItemList.NextItem(-1)

        frmMain.SetStatus("Experiment finished.")
        OnStartExperiment = ""
        Exit Function

' A stop leaves the current item in Processing status, so the next run clears its answer before
' replaying it.
StoppedCase:
        OnStartExperiment = "Experiment Canceled"
        Exit Function

Out:
        ' Errors mark the current item FinishedError, reached again through ItemList() rather than
        ' the local reference.
        ItemList.ItemStatus(ItemList.ItemIndex, "") = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & szError
    End Function


    Public Sub OnSnapshot()
    End Sub

    Public Sub OnConnect()
        ' Both sides are marked connected without any further check.
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Public Sub OnDisconnect()
    End Sub

    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)

    End Sub

End Module
