' Sets up and runs an adaptive three-interval experiment on electrode stimulation levels. OnLoad
' declares the item list columns, the three experiment types and the settings. OnCreateItemList
' then builds one row per combination of the parameter lists, and ReadAmplitudes fills each row's
' per-electrode levels from a three-column result file. OnStimulateSelected and OnStimulateAll
' play a row's reference and target stimuli, while OnStartExperiment runs a staircase per row and
' writes turnarounds, average and standard deviation back into it. All of them share
' FWintern.ItemList, whose ItemIndex marks the row in use, and the electrode order string, whose
' positions pair with the space-separated levels in the Amps column.
Imports System.Math
Imports ExpSuite.Proc
Imports ExpSuite.Output
Imports ExpSuite.Create

Module Events
    Private Structure MEstItem
        Dim lEl As Integer
        Dim lCh As Integer
        Dim sSum As Double
        Dim lCnt As Integer
    End Structure

    ''' <summary>
    ''' Registers the item list columns, the experiment types, the result list and the setting
    ''' definitions. The column names given here are the keys that every later Item(row, name) call
    ''' in this module reads and writes. Renaming a column therefore means renaming it in each of
    ''' those lookups as well.
    ''' </summary>
    Public Sub OnLoad()
        Dim ItemList As clsItemList = FWintern.ItemList

        'Item list columns:
        ItemList.AddCol("Index", clsItemList.ItemListFlags.ifAscending Or clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifUnique, "", 1, 0)
        ' OnStartExperiment fills the result columns Ave, StDev, N Trials, Turnarounds and Exp Vec
        ' for each item. OnCreateItemList writes Channel, Direction, N Ref, A Ref, A Target and
        ' Roving. ReadAmplitudes writes Amps, El Ref, El THR and El MCL.
        ItemList.AddCol("Ave", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("StDev", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("N Trials", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Turnarounds", clsItemList.ItemListFlags.ifString, "", 0, 0)
        ItemList.AddCol("Channel", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Direction", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Roving", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ' N Ref is a string column because one value can hold several electrode numbers separated
        ' by spaces. Every reader splits it on spaces and treats a single element (UBound 0) as
        ' one reference electrode. Any other count takes the multiple-electrode branches.
        ItemList.AddCol("N Ref", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)
        ItemList.AddCol("A Ref", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("A Target", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ' Amps holds one level per entry of the electrode order, in that same order and separated
        ' by spaces. Position k of Amps therefore belongs to electrode k of gszElectrodeOrder, and
        ' every stimulus builder in this module relies on this pairing.
        ItemList.AddCol("Amps", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)
        ItemList.AddCol("El Ref", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)
        ItemList.AddCol("El THR", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)
        ItemList.AddCol("El MCL", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)
        ItemList.AddCol("Exp Vec", clsItemList.ItemListFlags.ifString Or clsItemList.ItemListFlags.ifZeroSorted, "", 0, 0)

        ItemList = Nothing

        'Experiment types:
        gszExpTypeNames(0) = "Amplitude Detection"
        ' All three types use three alternatives, three intervals and mode 0. OnExpShow sizes its
        ' button and key arrays from the AFC count. Within OnStartExperiment the types differ only
        ' through the glExpType tests.
        glExpAFC(0) = 3
        glExpIFC(0) = 3
        glExpMode(0) = 0
        ' OnExpShow splits this string at semicolons and passes one name per entry. Here three
        ' names meet the three alternatives set just above.
        gszExpResponseNames(0) = "Eins;Zwei;Drei"
        gszExpRequestText(0) = "Welcher Ton war anders?"

        gszExpTypeNames(1) = "Amplitude Discrimination"
        glExpAFC(1) = 3
        glExpIFC(1) = 3
        glExpMode(1) = 0
        gszExpResponseNames(1) = "Eins;Zwei;Drei"
        gszExpRequestText(1) = "Welcher Ton war anders?"

        gszExpTypeNames(2) = "Frequency Discrimination"
        glExpAFC(2) = 3
        glExpIFC(2) = 3
        glExpMode(2) = 0
        gszExpResponseNames(2) = "Eins;Zwei;Drei"
        gszExpRequestText(2) = "Welcher Ton war anders?"

        frmMain.SetResultList("Individual Statistics (relative);Group Statistics (relative);Plot Staircase;Individual Statistics (absolute);Group Statistics (absolute)")

        ' ReDim with bound 4 gives five entries, indices 0 to 4, one for each constant set below.
        ' Adding a constant needs a larger bound here first.
        ReDim INISettings.gconstExp(4)
        INISettings.gconstExp(0).szName = "Stimulus Length"
        INISettings.gconstExp(0).szDescription = "Sets the length of stimulus. Offset is not included."
        INISettings.gconstExp(0).szUnit = "ms"
        INISettings.gconstExp(0).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfNotNull Or VariableFlags.vfMin
        INISettings.gconstExp(0).varDefault = "300"
        INISettings.gconstExp(0).dMin = 1
        INISettings.gconstExp(1).szName = "Adaptation Step Size"
        INISettings.gconstExp(1).szDescription = "Size of adaptation step."
        INISettings.gconstExp(1).szUnit = "cu or electrodes"
        INISettings.gconstExp(1).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory
        INISettings.gconstExp(1).varDefault = "2"
        ' OnStartExperiment leaves out the first two downward and the first two upward
        ' turnarounds, then averages glNturnarounds minus 4 values. With the default 16 that is
        ' the third to eighth turnaround of each direction, 12 values in all.
        INISettings.gconstExp(2).szName = "Number Of Turnarounds"
        INISettings.gconstExp(2).szDescription = "Turnarounds for staircase (must be even; first 4 omitted)."
        INISettings.gconstExp(2).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory
        INISettings.gconstExp(2).varDefault = "16"
        ' Every stimulus builder splits this string on single spaces into RefCField, and
        ' ReadAmplitudes writes Amps in this same order. If the order changes after the item list
        ' is built, positions in the stored Amps no longer pair with the new electrode positions.
        INISettings.gconstExp(3).szName = "Electrode Order"
        INISettings.gconstExp(3).szDescription = "Electrode firing order (place space in between)."
        INISettings.gconstExp(3).Flags = VariableFlags.vfString
        INISettings.gconstExp(3).varDefault = "1 7 2 8 3 9 4 10 5 11 6 12"
        INISettings.gconstExp(4).szName = "Amplitude Input File"
        INISettings.gconstExp(4).szDescription = "Sets amplitudes for adaptive experiment."
        ' ReadAmplitudes reads the file named here while OnCreateItemList builds the list. If no
        ' file is named, OnCreateItemList clears the rows it has just made and returns 1.
        INISettings.gconstExp(4).Flags = VariableFlags.vfFileName
        INISettings.gconstExp(4).varDefault = ""
        ' ReDim with bound 5 gives six variables. Their names match the item list columns that
        ' OnCreateItemList fills from the parameter arrays.
        ReDim INISettings.gvarExp(5)
        INISettings.gvarExp(0).szName = "Channel"
        INISettings.gvarExp(0).szDescription = "Channel (0=Left, 1=Right)."
        INISettings.gvarExp(0).szUnit = ""
        INISettings.gvarExp(0).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory Or VariableFlags.vfMin Or VariableFlags.vfMax
        INISettings.gvarExp(0).dMin = 0
        INISettings.gvarExp(0).dMax = 1
        INISettings.gvarExp(0).szDefault = "0"
        INISettings.gvarExp(1).szName = "Direction"
        INISettings.gvarExp(1).szDescription = "Direction (0=from lower, 1=from higher)."
        INISettings.gvarExp(1).szUnit = ""
        INISettings.gvarExp(1).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory Or VariableFlags.vfMin Or VariableFlags.vfMax
        INISettings.gvarExp(1).dMin = 0
        INISettings.gvarExp(1).dMax = 1
        INISettings.gvarExp(1).szDefault = "0"
        INISettings.gvarExp(2).szName = "N Ref"
        INISettings.gvarExp(2).szDescription = "Sets the reference electrode for variation."
        ' vfMultiple allows several N Ref values. The 1 to 12 bounds match the electrode range
        ' within which OnStartExperiment keeps the type 2 target electrode.
        INISettings.gvarExp(2).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory Or VariableFlags.vfNotNull Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfMultiple
        INISettings.gvarExp(2).dMin = 1
        INISettings.gvarExp(2).dMax = 12
        INISettings.gvarExp(2).szDefault = "6;7;8;9;10;11;12"
        INISettings.gvarExp(3).szName = "A Ref"
        INISettings.gvarExp(3).szDescription = "Amplitude of reference channel."
        INISettings.gvarExp(3).szUnit = ""
        INISettings.gvarExp(3).Flags = VariableFlags.vfNumeric
        INISettings.gvarExp(3).szDefault = ""
        INISettings.gvarExp(4).szName = "A Target"
        INISettings.gvarExp(4).szDescription = "Amplitude of target channel."
        INISettings.gvarExp(4).szUnit = ""
        INISettings.gvarExp(4).Flags = VariableFlags.vfNumeric
        INISettings.gvarExp(4).szDefault = ""
        ' Roving cannot go below 0. OnStartExperiment draws random offsets only when the value is
        ' above 0, so 0 plays every interval at its unshifted level.
        INISettings.gvarExp(5).szName = "Roving"
        INISettings.gvarExp(5).szDescription = "Level Roving in +/- cus."
        INISettings.gvarExp(5).Flags = VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfMandatory Or VariableFlags.vfMin
        INISettings.gvarExp(5).szUnit = ""
        INISettings.gvarExp(5).dMin = 0
        INISettings.gvarExp(5).szDefault = "0"

        ' The matching handler OnCreateAllStimuli only shows an error message. Stimuli are built
        ' per stimulation or per trial instead.
        frmMain.cmdCreateAllStimuli.Visible = False

        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
    End Sub

    ''' <summary>
    ''' Prepares the response form for experiment type lType. Init returns error text or an empty
    ''' string; on error a message box appears and nothing else is set, so Show is not reached.
    ''' Otherwise names, button values and key values are passed as arrays indexed by alternative.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As Proc.RECT, Optional ByVal lFlags As Integer = 0)
        Dim szRet As String
        Dim szVals() As String
        Dim lBnVal() As Integer
        szRet = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szRet) Then
            MsgBox(szRet, MsgBoxStyle.Critical)
            Exit Sub
        End If

        szVals = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(szVals)

        ' The button array gets one slot per alternative, indices 0 to 2 for the three set in
        ' OnLoad. Modes 0 and 3 fill slots 0 and 1 only. Slot 2, and every slot in other modes,
        ' stays 0.
        ReDim lBnVal(glExpAFC(lType) - 1)
        Select Case glExpMode(lType)
            Case 0
                lBnVal(1) = 6
                lBnVal(0) = 7
            Case 3
                lBnVal(1) = 6
                lBnVal(0) = 7
        End Select
        frmExp.SetResponseButtons(lBnVal, 0, 0)

        ' ReDim without Preserve drops the button values, so the key array starts again at all
        ' zeros. Mode 1 sets only slot 0.
        ReDim lBnVal(glExpAFC(lType) - 1)
        Select Case glExpMode(lType)
            Case 0
                lBnVal(1) = 98
                lBnVal(0) = 99
            Case 3
                lBnVal(1) = 98
                lBnVal(0) = 99
            Case 1
                lBnVal(0) = 13
        End Select
        frmExp.SetResponseKeys(lBnVal, 107, 107)

        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Black)
        frmExp.Show()
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    ''' <summary>
    ''' Builds one item row per combination of parameter values. Returns 0 when rows were built and
    ''' an amplitude file was read, and 1 when a parameter list is empty or no amplitude file is
    ''' named. Types 0 and 2 leave A Ref out of the combinations and write A Ref 0; type 1 adds the
    ''' A Ref list as a further loop. Example: 1 channel, 2 directions, 7 reference electrodes, 1
    ''' target and 1 roving value give 14 rows for types 0 and 2, and 28 for type 1 with two A Ref
    ''' values.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim szErr As String
        Dim bCanceled As Boolean
        Dim lRet As Integer

        Dim intidx As Integer
        Dim intlcv1 As Integer
        Dim intlcv2 As Integer
        Dim intlcv3 As Integer
        Dim intlcv4 As Integer
        Dim intlcv5 As Integer
        Dim intlcv6 As Integer
        szErr = ""
        ' Only the first empty list found is reported. Any error skips the With block and goes
        ' straight to NoList with szErr set, which leaves the existing list untouched.
        If Proc.GetUbound(gChannel) = -1 Then
            szErr = "No channel specified."
        ElseIf Proc.GetUbound(gDirection) = -1 Then
            szErr = "No experimental direction specified."
        ElseIf Proc.GetUbound(gNRef) = -1 Then
            szErr = "No reference electrode(s) specified."
        ElseIf Proc.GetUbound(gARef) = -1 Then
            szErr = "No amplitude for reference electrode(s) specified."
        Else

            With FWintern.ItemList
                Select Case glExpType

                    Case 0
                        ' Clear runs first so rows from an earlier build do not remain. ItemCount
                        ' is then raised to intidx before each row is written, so intidx - 1 is
                        ' always the zero-based index of the new row, while INDEX holds the
                        ' one-based number.
                        .Clear()
                        intidx = 1
                        For intlcv1 = LBound(gChannel) To UBound(gChannel)
                            For intlcv2 = LBound(gDirection) To UBound(gDirection)
                                For intlcv3 = LBound(gNRef) To UBound(gNRef)
                                    For intlcv5 = LBound(gATarget) To UBound(gATarget)
                                        For intlcv6 = LBound(gRoving) To UBound(gRoving)
                                            .ItemCount = intidx
                                            .Item(intidx - 1, "INDEX") = intidx
                                            .Item(intidx - 1, "Channel") = gChannel(intlcv1)
                                            .Item(intidx - 1, "Direction") = gDirection(intlcv2)
                                            .Item(intidx - 1, "N Ref") = gNRef(intlcv3)
                                            ' 0 as A_Ref value
                                            .Item(intidx - 1, "A Ref") = "0"
                                            .Item(intidx - 1, "A Target") = gATarget(intlcv5)
                                            .Item(intidx - 1, "Roving") = gRoving(intlcv6)
                                            intidx = intidx + 1
                                        Next intlcv6
                                    Next intlcv5
                                Next intlcv3
                            Next intlcv2
                        Next intlcv1
                        If szAmpFile = "" Then
                            ' szAmpFile : file with amplitudes to be played
                            GoTo NoList
                        End If
                        ' ReadAmplitudes fills Amps, El Ref, El THR and El MCL for every row. On a
                        ' read error it shows its own message and cuts the list to the rows filled
                        ' so far. That failure does not reach this function, whose return value
                        ' stays 0.
                        ReadAmplitudes()

                    Case 1
                        '*************************
                        .Clear()
                        intidx = 1
                        For intlcv1 = LBound(gChannel) To UBound(gChannel)
                            For intlcv2 = LBound(gDirection) To UBound(gDirection)
                                For intlcv3 = LBound(gNRef) To UBound(gNRef)
                                    For intlcv4 = LBound(gARef) To UBound(gARef)
                                        For intlcv5 = LBound(gATarget) To UBound(gATarget)
                                            For intlcv6 = LBound(gRoving) To UBound(gRoving)
                                                .ItemCount = intidx
                                                .Item(intidx - 1, "INDEX") = intidx
                                                .Item(intidx - 1, "Channel") = gChannel(intlcv1)
                                                .Item(intidx - 1, "Direction") = gDirection(intlcv2)
                                                .Item(intidx - 1, "N Ref") = gNRef(intlcv3)
                                                .Item(intidx - 1, "A Ref") = gARef(intlcv4)
                                                .Item(intidx - 1, "A Target") = gATarget(intlcv5)
                                                .Item(intidx - 1, "Roving") = gRoving(intlcv6)
                                                intidx = intidx + 1
                                            Next intlcv6
                                        Next intlcv5
                                    Next intlcv4
                                Next intlcv3
                            Next intlcv2
                        Next intlcv1
                        If szAmpFile = "" Then
                            ' szAmpFile : file with amplitudes to be played
                            GoTo NoList
                        End If
                        ReadAmplitudes()

                    Case 2 'Frequency Discrimination
                        .Clear()
                        intidx = 1
                        For intlcv1 = LBound(gChannel) To UBound(gChannel)
                            For intlcv2 = LBound(gDirection) To UBound(gDirection)
                                For intlcv3 = LBound(gNRef) To UBound(gNRef)
                                    For intlcv5 = LBound(gATarget) To UBound(gATarget)
                                        For intlcv6 = LBound(gRoving) To UBound(gRoving)
                                            .ItemCount = intidx
                                            .Item(intidx - 1, "INDEX") = intidx
                                            .Item(intidx - 1, "Channel") = gChannel(intlcv1)
                                            .Item(intidx - 1, "Direction") = gDirection(intlcv2)
                                            .Item(intidx - 1, "N Ref") = gNRef(intlcv3)
                                            .Item(intidx - 1, "A Ref") = "0"
                                            .Item(intidx - 1, "A Target") = gATarget(intlcv5)
                                            .Item(intidx - 1, "Roving") = gRoving(intlcv6)
                                            intidx = intidx + 1
                                        Next intlcv6
                                    Next intlcv5
                                Next intlcv3
                            Next intlcv2
                        Next intlcv1
                        If szAmpFile = "" Then
                            ' szAmpFile : file with amplitudes to be played
                            GoTo NoList
                        End If
                        ReadAmplitudes()

                End Select

                If Len(szErr) > 0 Then
                    If bCanceled Then
                        MsgBox(szErr & vbNewLine & vbNewLine & "Item is not valid and will remain disabled!", MsgBoxStyle.Critical, "Error(s) creating item list:")
                        OnCreateItemList = 1
                        Exit Function
                    Else
                        MsgBox(szErr, MsgBoxStyle.Information, "Warning(s) creating item list:")
                    End If
                End If

            End With
            ' Reaching this point means the rows were built and an amplitude file was read. The
            ' function returns its default value 0.
            Exit Function
        End If
' NoList is reached either with szErr set by a failed check or with szErr empty when no amplitude
' file is named. Only the second case clears the list.
NoList:
        ' Without an amplitude file the rows just made have no Amps, so they are dropped.
        If Len(szErr) = 0 Then FWintern.ItemList.Clear()
        ' lRet stays 0 on every path into NoList, so the function returns 1 whichever way it got
        ' here.
        If Len(szErr) = 0 Then szErr = CStr(lRet)
        MsgBox(szErr, MsgBoxStyle.Critical, "Create Item List")
        If lRet = 0 Then lRet = 1
        OnCreateItemList = lRet
    End Function

    ''' <summary>
    ''' Plays the row at ItemList.ItemIndex as two stimuli in turn. The first uses the Amps levels
    ''' with A Ref added at the reference electrode or electrodes; the second uses the same levels
    ''' with A Target there instead. Every changed level is checked against the electrode limits
    ''' before any file is made. Returns an empty string on success or cancel, and otherwise
    ''' "Stimulate Selected Item: " followed by the error text.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String

        'Stimulate the current item.
        Dim lElecIFC As Integer
        ' reference electrode (single electrode)
        Dim lElecRefIFC As Integer
        Dim lAmp As Long
        Dim t0 As Long
        Dim i As Integer
        Dim CField() As String
        Dim szResult As String

        ' amplitude of the target electrode
        Dim lATarget As Integer
        ' amplitude of the reference electrode
        Dim lARef As Integer
        Dim lChannel As Integer

        Dim RefCField() As String

        szResult = ""
        Dim refarray() As String
        Dim szRefFileName As String
        Dim szFileName As String

        OnStimulateSelected = ""
        With FWintern.ItemList

            ' Splitting N Ref on spaces yields one element for a single reference electrode, so
            ' lElecIFC 0 selects the single-electrode branches. For "3 4" it is 1, and refarray
            ' holds both numbers as strings.
            lElecIFC = UBound(Split(.Item(.ItemIndex, "N Ref"), " "))
            lChannel = .Item(.ItemIndex, "Channel")
            If lElecIFC = 0 Then
                lElecRefIFC = .Item(.ItemIndex, "N Ref")
            Else
                refarray = Split(.Item(.ItemIndex, "N Ref"), " ")
            End If
            lATarget = .Item(.ItemIndex, "A Target")
            lARef = .Item(.ItemIndex, "A Ref")
            '
            RefCField = Split(gszElectrodeOrder, " ")
            ' RefCField and CField are parallel arrays: CField(k) is the level of electrode
            ' RefCField(k), the pairing ReadAmplitudes wrote into Amps.
            CField = Split(.Item(.ItemIndex, "Amps"), " ")
            '
            On Error GoTo ErrorHandler
            ' From this point runtime errors, such as a non-numeric level in CDbl, jump to
            ' ErrorHandler. There Err.Description is reported whenever szResult is still empty.
            WaitHP(t0, 0)
            For lAmp = 0 To UBound(CField)
                If lElecIFC = 0 Then
                    ' single IFC electrode
                    If CDbl(RefCField(lAmp)) = lElecRefIFC Then
                        CField(lAmp) = CDbl(CField(lAmp)) + lARef
                    End If
                    If gl_ChannelL = 0 Then
                        If CDbl(CField(lAmp)) > gfreqParL(lElecRefIFC - 1).sMCL Then
                            szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds MCL = " & TStr(gfreqParL(lElecRefIFC - 1).sMCL) & vbNewLine
                            ' A jump with szResult already set shows this limit message in place
                            ' of Err.Description.
                            GoTo ErrorHandler
                        End If
                        If CDbl(CField(lAmp)) < gfreqParL(lElecRefIFC - 1).sTHR Then
                            szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds THR = " & TStr(gfreqParL(lElecRefIFC - 1).sTHR) & vbNewLine
                            GoTo ErrorHandler
                        End If
                    Else
                        If CDbl(CField(lAmp)) > gfreqParR(lElecRefIFC - 1).sMCL Then
                            szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds MCL = " & TStr(gfreqParR(lElecRefIFC - 1).sMCL) & vbNewLine
                            GoTo ErrorHandler
                        End If
                        If CDbl(CField(lAmp)) < gfreqParR(lElecRefIFC - 1).sTHR Then
                            szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds THR = " & TStr(gfreqParR(lElecRefIFC - 1).sTHR) & vbNewLine
                            GoTo ErrorHandler
                        End If
                    End If
                Else
                    ' multiple electrodes
                    For i = 0 To lElecIFC
                        ' Multiple mode compares electrode strings exactly, so only positions
                        ' whose text equals a listed reference electrode change. Each changed
                        ' position is checked against its own electrode's limits, at index
                        ' electrode number minus 1. Positions that do not match are left
                        ' unchecked.
                        If RefCField(lAmp) = refarray(i) Then
                            CField(lAmp) = CDbl(CField(lAmp)) + lARef
                            If gl_ChannelL = 0 Then
                                If CDbl(CField(lAmp)) > gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds MCL = " & TStr(gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                                If CDbl(CField(lAmp)) < gfreqParL(CInt(RefCField(lAmp)) - 1).sTHR Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds THR = " & TStr(gfreqParL(CInt(RefCField(lAmp)) - 1).sTHR) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                            Else
                                If CDbl(CField(lAmp)) > gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds MCL = " & TStr(gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                                If CDbl(CField(lAmp)) < gfreqParR(CInt(RefCField(lAmp)) - 1).sTHR Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds THR = " & TStr(gfreqParR(CInt(RefCField(lAmp)) - 1).sTHR) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                            End If
                        End If
                    Next i
                End If
            Next lAmp
NoRove:
            szResult = CreateSilence(glStimLength)
            ' Each stimulus is loaded by its file name; a creation result other than that name is
            ' the error, and nothing is played. szResult is emptied for the target's level checks.
            szRefFileName = CreateMultStimFileName(RefCField, lChannel, CField, glStimLength)
            szResult = CreateMultStimulus(RefCField, lChannel, CField, szRefFileName)
            If szResult <> szRefFileName Then GoTo ErrorHandler Else szResult = ""

            ' second stimulus: target amplitude instead of reference amplitude
            For lAmp = 0 To UBound(CField)
                If lElecIFC = 0 Then
                    If CDbl(RefCField(lAmp)) = lElecRefIFC Then
                        ' CField still holds the first stimulus levels, so adding lATarget - lARef
                        ' leaves the matched electrode at Amps plus A Target. With Amps 150, A Ref
                        ' 0 and A Target 5 the two stimuli play 150 and then 155.
                        CField(lAmp) = CDbl(CField(lAmp)) + lATarget - lARef
                        If gl_ChannelL = 0 Then
                            If CDbl(CField(lAmp)) > gfreqParL(lElecRefIFC - 1).sMCL Then
                                szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds MCL = " & TStr(gfreqParL(lElecRefIFC - 1).sMCL) & vbNewLine
                                GoTo ErrorHandler
                            End If
                            If CDbl(CField(lAmp)) < gfreqParL(lElecRefIFC - 1).sTHR Then
                                szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds THR = " & TStr(gfreqParL(lElecRefIFC - 1).sTHR) & vbNewLine
                                GoTo ErrorHandler
                            End If
                        Else
                            If CDbl(CField(lAmp)) > gfreqParR(lElecRefIFC - 1).sMCL Then
                                szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds MCL = " & TStr(gfreqParR(lElecRefIFC - 1).sMCL) & vbNewLine
                                GoTo ErrorHandler
                            End If
                            If CDbl(CField(lAmp)) < gfreqParR(lElecRefIFC - 1).sTHR Then
                                szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds THR = " & TStr(gfreqParR(lElecRefIFC - 1).sTHR) & vbNewLine
                                GoTo ErrorHandler
                            End If
                        End If
                    End If
                Else
                    ' multiple electrodes
                    For i = 0 To lElecIFC
                        If RefCField(lAmp) = refarray(i) Then
                            CField(lAmp) = CDbl(CField(lAmp)) + lATarget - lARef
                            If gl_ChannelL = 0 Then
                                If CDbl(CField(lAmp)) > gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds MCL = " & TStr(gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                                If CDbl(CField(lAmp)) < gfreqParL(CInt(RefCField(lAmp)) - 1).sTHR Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Left exceeds THR = " & TStr(gfreqParL(CInt(RefCField(lAmp)) - 1).sTHR) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                            Else
                                If CDbl(CField(lAmp)) > gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds MCL = " & TStr(gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                                If CDbl(CField(lAmp)) < gfreqParR(CInt(RefCField(lAmp)) - 1).sTHR Then
                                    szResult = szResult & "Row #" & .ItemIndex & " error: Amplitude Right exceeds THR = " & TStr(gfreqParR(CInt(RefCField(lAmp)) - 1).sTHR) & vbNewLine
                                    GoTo ErrorHandler
                                End If
                            End If
                        End If
                    Next i
                End If
            Next lAmp
            ' The second file is named and created the same way as the first. Again, only a result
            ' equal to the name counts as success.
            szFileName = CreateMultStimFileName(RefCField, lChannel, CField, glStimLength)
            szResult = CreateMultStimulus(RefCField, lChannel, CField, szFileName)
            If szResult <> szFileName Then GoTo ErrorHandler

            ' With glStimLength 300 and glOffsetL 0, (300000 + 0) / 1000 gives 300. The division
            ' is floating point and the Integer assignment rounds it. WaitForReady then gets twice
            ' this value as its limit.
            lTO = (((glStimLength * 1000) + glOffsetL) / 1000) ' stimulus length in seconds
            ' Only the item's channel gets the stimulus file, and the other output gets the
            ' silence file. Any non-empty load result is treated as an error.
            If lChannel = LEFT_CHANNEL Then
                szResult = LoadStimulationFile(szRefFileName, SILENCERIGHT)
            End If
            If lChannel = RIGHT_CHANNEL Then
                szResult = LoadStimulationFile(SILENCELEFT, szRefFileName)
            End If
            If Len(szResult) Then GoTo ErrorHandler
            frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
            frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
            ' A True result from WaitHP ends at Canceled. When gblnCancel is set after the wait,
            ' only the status line changes and the function returns the empty string, so neither
            ' case passes error text to the caller.
            If WaitHP(t0, glPreStimBreak) Then GoTo Canceled
            If gblnCancel Then
                frmMain.SetStatus("Stimulation cancelled")
            Else
                ' first stimulus
                szResult = StartStimulation()
                If Len(szResult) Then GoTo ErrorHandler
                frmMain.SetStatus("Stimulation in process - Please wait...")
                ' The first stimulus must report ready before the second file is loaded. A
                ' non-empty WaitForReady result is an error.
                szResult = WaitForReady(2 * lTO)
                If Len(szResult) Then GoTo ErrorHandler
                WaitHP(t0, 0)
                ' second stimulus
                If lChannel = LEFT_CHANNEL Then
                    szResult = LoadStimulationFile(szFileName, SILENCERIGHT)
                End If
                If lChannel = RIGHT_CHANNEL Then
                    szResult = LoadStimulationFile(SILENCELEFT, szFileName)
                End If
                If Len(szResult) Then GoTo ErrorHandler
                frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
                frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
                ' After the first stimulus ends, the second starts once the post-visual,
                ' inter-stimulus and pre-visual times have passed together.
                If WaitHP(t0, glPostStimVisu + glInterStimBreak + glPreStimVisu) Then GoTo Canceled
                szResult = StartStimulation()
                If Len(szResult) Then GoTo ErrorHandler
                frmMain.SetStatus("Stimulation in process - Please wait...")
                szResult = WaitForReady(2 * lTO)
                If Len(szResult) Then GoTo ErrorHandler
            End If
            On Error GoTo 0
            Exit Function
        End With
' Reached by GoTo with szResult holding a limit message, a creation result that differs from its
' file name, or a load, start or wait error. A runtime error also lands here, with szResult empty,
' and then Err.Description fills it.
ErrorHandler:
        If Len(szResult) = 0 Then szResult = Err.Description
        MsgBox(szResult, MsgBoxStyle.Critical, "Stimulate Selected Item")
        On Error GoTo 0
        OnStimulateSelected = "Stimulate Selected Item: " & szResult
        Exit Function
' Cancellation shows its own message and returns the empty string set at the start. OnStimulateAll
' therefore stops on gblnCancel rather than on the returned text.
Canceled:
        MsgBox("Stimulation cancelled", MsgBoxStyle.Critical, "Stimulate Selected Item")
        On Error GoTo 0
        Exit Function

    End Function

    ''' <summary>
    ''' Always shows an error message and creates nothing. Stimuli are built in OnStimulateSelected
    ''' and, trial by trial, in OnStartExperiment.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim szRet As String

        ' create all stimuli for experiment based on mandatory parameter combinations
        With FWintern.ItemList

            szRet = "Staircase procedure cannot create all stimuli!"
            GoTo Err

            Exit Sub
Err:
            MsgBox(szRet, MsgBoxStyle.Critical, "Create All Stimuli")
        End With
    End Sub

    ''' <summary>
    ''' Walks the items in list order. Setting ItemIndex is what makes OnStimulateSelected play row
    ''' i. The loop stops at the first returned error, when gblnCancel is set after a row, or when
    ''' the break wait returns True; only a complete pass sets the finished status.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim t0 As Long
        Dim lTO As Integer
        Dim i As Integer
        Dim szRet As String
        Dim szLeft As String
        Dim szRight As String
        szLeft = ""
        szRight = ""

        With FWintern.ItemList
            For i = 0 To .ItemCount - 1
                .ItemIndex = i
                szRet = OnStimulateSelected(i, lTO, szLeft, szRight)
                If Len(szRet) > 0 Then GoTo Exit_Sub
                ' DoEvents processes pending window messages before gblnCancel is read.
                Application.DoEvents()
                If gblnCancel Then
                    MsgBox("Stimulation cancelled")
                    GoTo Exit_Sub
                End If
                ' With 5 items, row 2 gives 2 / 4 * 100 = 50, and the last row gives 100.
                frmMain.SetProgressbar((i / (.ItemCount - 1)) * 100)
                frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
                frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
                WaitHP(t0, 0)
                If WaitHP(t0, glInterStimBreak) Then GoTo Exit_Sub
            Next i
            frmMain.SetStatus("All items stimulated.")
        End With
Exit_Sub:
    End Sub

    ''' <summary>
    ''' Runs each item from the current one on until NextItem returns True. For each item it waits
    ''' for a start response, derives starting offsets, then runs trials of three intervals.
    ''' Interval A always plays a reference, and the target falls at random in B or C, with a fresh
    ''' roving offset per interval. Answers drive a staircase that records turnarounds; after
    ''' glNturnarounds of them, Ave and StDev are written relative to the reference level. Returns
    ''' "", "Experiment cancelled." or "Experiment Error: " plus the error text.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
        ' maximum number of turnarounds
        Const MAXUPDOWN As Integer = 20

        ' random order of the intervals
        Dim lC2 As Integer
        ' wait time for a stimulus
        Dim lC1 As Integer
        Dim szResult As String
        Dim CField() As String
        Dim lAmp As Long
        Dim RefCField() As String
        ' original amplitudes of the item
        Dim EOCField() As String
        ' reference electrodes of the item
        Dim refarray() As String
        ' reference electrode (single electrode)
        Dim lIFC_Num As Integer
        ' lIFC_Index is the first reference electrode. The target electrode is lIFC_Index +
        ' lElectrodeIFC, and the single-electrode range checks read limits at lIFC_Index - 1.
        Dim lIFC_Index As Integer
        ' lNewRef is the first electrode of a multiple N Ref. Only its shifted target sets the
        ' recorded level lTargetAmpInt.
        Dim lNewRef As Integer
        ' Signed starting offsets for target and reference. Their sign is forced by the direction
        ' for each item.
        Dim lTargetAmp0 As Integer
        Dim lRefAmp0 As Integer
        Dim lChannel As Integer
        Dim lDirection As Integer
        ' offset of the target electrode
        Dim lElectrodeIFC As Integer
        ' adaptation offset of the target amplitude
        Dim lCY_Temp As Integer
        ' number of turnarounds going down
        Dim lNDowns As Integer
        ' number of turnarounds going up
        Dim lNUps As Integer
        ' lTurnaround is 1 after one correct answer and is reset to 0 by the second correct answer
        ' in a row or by any wrong answer.
        Dim lTurnaround As Integer
        Dim t0 As Long
        Dim lResponse As Integer
        ' Downs plus ups. The trial loop ends when this equals glNturnarounds, so a value that is
        ' never hit exactly keeps the loop running.
        Dim lReversals As Integer
        Dim sAve As Double
        Dim sStdDev As Double
        ' Text of the form B(trial)=level for downward and T(trial)=level for upward turnarounds,
        ' shown in the Turnarounds column.
        Dim szResult_Turnarounds As String
        Dim szResult_Adapt As String
        ' The value recorded per trial: the target level without roving for types 0 and 1, and the
        ' target electrode number for type 2.
        Dim lTargetAmpInt As Integer
        ' level roving in cu
        Dim lRoving As Integer
        ' lMethod counts type 2 range corrections of the target electrode over all trials of one
        ' item. It is reset only when an item starts.
        Dim lMethod As Integer
        Dim lLen As Integer
        ' random roving offset
        Dim lRovingOffset As Integer
        ' previous answer of the subject (0 = correct, 1 = wrong)
        Dim lOK_prev As Integer
        Dim lNTrials As Integer
        ' lElecRefIFC is the reference value subtracted from every turnaround in the statistics.
        Dim lElecRefIFC As Integer
        Dim i As Integer
        ' file names of the three stimuli
        Dim szFirstRefFileName As String
        Dim szSecondRefFileName As String
        Dim szTargetFileName As String
        ' turnarounds going down
        Dim lTurnaround_Down_Arr(MAXUPDOWN) As Integer
        ' turnarounds going up
        Dim lTurnaround_Up_Arr(MAXUPDOWN) As Integer

        ' The experiment form starts with a blank screen, disabled responses and the start screen.
        ' Responses are enabled only while the code waits for one.
        frmExp.SetProgress(0)
        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Black)
        frmExp.ShowBlankScreen(gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()
        'Start the experiment with first item in the item list.
        With FWintern.ItemList
            ' Randomize seeds Rnd from the system timer, so roving offsets and target positions
            ' differ between runs.
            Randomize()
            szResult = CreateSilence(glStimLength)

            ' item change loop
            Do
                ' The item is marked as processing before the subject starts it.
                .ItemStatus(.ItemIndex) = clsItemList.Status.Processing
                frmMain.SetStatus("Waiting for subject...")
                frmExp.EnableResponse(False)
                lResponse = -1
                ' Only responses 256, 257 or 258, or a cancel, end this wait. 258 and cancel end
                ' the whole experiment, while 256 and 257 both start the item.
                Do
                    Application.DoEvents()
                    frmExp.GetResponse(lResponse)
                Loop Until lResponse = 256 Or lResponse = 258 Or lResponse = 257 Or gblnCancel
                frmExp.DisableResponse()
                If gblnCancel Then GoTo Canceled
                If lResponse = 258 Then GoTo Canceled
                ' lLen is the UBound of the split N Ref, 0 for one electrode. The
                ' multiple-electrode branches loop i from 0 to lLen.
                lLen = UBound(Split(.Item(.ItemIndex, "N Ref"), " "))
                lChannel = .Item(.ItemIndex, "Channel")
                lDirection = .Item(.ItemIndex, "Direction")
                lRoving = .Item(.ItemIndex, "Roving")
                ' With one electrode, lIFC_Num holds the number compared with RefCField. With
                ' several, refarray(0) becomes both lNewRef and lIFC_Index.
                If lLen = 0 Then
                    lIFC_Index = .Item(.ItemIndex, "N Ref")
                    lIFC_Num = .Item(.ItemIndex, "N Ref")
                Else
                    refarray = Split(.Item(.ItemIndex, "N Ref"), " ")
                    lNewRef = refarray(0)
                    lIFC_Index = lNewRef
                End If
                If glExpType = 0 Or glExpType = 1 Or glExpType = 2 Then
                    ' initialize adaptation variables
                    If lDirection = 0 Then
                        ' adaptation from lower to higher
                        lTargetAmp0 = .Item(.ItemIndex, "A Target")
                        ' Direction 0 forces both starting offsets to 0 or below, and direction 1
                        ' forces them to 0 or above. For A Target 10, direction 0 gives
                        ' lTargetAmp0 = -10, and an entered -10 stays -10.
                        If lTargetAmp0 > 0 Then lTargetAmp0 = -lTargetAmp0
                        lRefAmp0 = .Item(.ItemIndex, "A Ref")
                        If lRefAmp0 > 0 Then lRefAmp0 = -lRefAmp0
                    ElseIf lDirection = 1 Then
                        ' adaptation from higher to lower
                        lTargetAmp0 = .Item(.ItemIndex, "A Target")
                        If lTargetAmp0 < 0 Then lTargetAmp0 = -lTargetAmp0
                        lRefAmp0 = .Item(.ItemIndex, "A Ref")
                        If lRefAmp0 < 0 Then lRefAmp0 = -lRefAmp0
                    End If

                    ' Type 2 starts the target three electrodes from the reference: below it for
                    ' direction 0, above it for direction 1. The loop then moves it inward one
                    ' electrode at a time until it lies in 1 to 12. For reference 2 and direction
                    ' 0, -3 becomes -2 and then -1, which gives target electrode 1.
                    If lDirection = 0 Then
                        lElectrodeIFC = -3
                    End If
                    If lDirection = 1 Then
                        lElectrodeIFC = 3
                    End If
                    lMethod = 0
                    ' keep the target electrode within the electrode array
                    Do
                        If lIFC_Index + lElectrodeIFC < 1 Then
                            lElectrodeIFC = lElectrodeIFC + 1
                        End If
                        If lIFC_Index + lElectrodeIFC > 12 Then
                            lElectrodeIFC = lElectrodeIFC - 1
                        End If
                        If lIFC_Index + lElectrodeIFC > 0 And lIFC_Index + lElectrodeIFC < 13 Then Exit Do
                    Loop
                End If
                ' RefCField is rebuilt from the electrode order for each item, so it pairs
                ' position by position with the item's Amps.
                RefCField = Split(gszElectrodeOrder, " ")
                '
                CField = Split(.Item(.ItemIndex, "Amps"), " ")
                ' EOCField keeps the item's untouched levels. Each interval rebuilds every CField
                ' position from it, so offsets left in CField by an earlier interval never reach
                ' the next file.
                EOCField = Split(.Item(.ItemIndex, "Amps"), " ")

                ' Staircase state, counters and texts start fresh for each item. Ave and StDev are
                ' emptied, so a skipped item shows no stale result.
                lNDowns = 0
                lNUps = 0
                lTurnaround = 0
                lOK_prev = 0
                ' Types 0 and 1 zero the electrode offset here, and only type 2 branches change it
                ' later, so their target plays on the reference electrode and differs in level
                ' alone. In type 2, lCY_Temp stays 0 because every change to it sits in a type 0
                ' or 1 branch, so that target differs by place.
                If glExpType = 0 Or glExpType = 1 Then lElectrodeIFC = 0
                lCY_Temp = 0
                lRovingOffset = 0
                lNTrials = 0
                szResult_Turnarounds = ""
                szResult_Adapt = ""
                .Item(.ItemIndex, "Ave") = ""
                .Item(.ItemIndex, "StDev") = ""
                ' staircase loop - one trial per pass
                Do
                    ' Roving draws a fresh offset for each interval, rounded to a whole number
                    ' between -lRoving and +lRoving (for example -2 to 2 for a roving of 2). This
                    ' way loudness alone does not point to the target. With roving 0 no new offset
                    ' is drawn.
                    WaitHP(t0, 0)
                    ' random roving amplitude
                    If lRoving > 0 Then lRovingOffset = CInt(2 * lRoving * Rnd() - lRoving)
                    '*****************
                    ' 1. stimulus: reference
                    '*****************
                    For lAmp = 0 To UBound(CField)
                        ' Every position gets the roving offset, so the whole pattern shifts
                        ' together. The reference electrode also gets lRefAmp0, and in type 2
                        ' lTargetAmp0 as well. Type 2 rows carry A Ref 0, so their reference and
                        ' target both sit at lTargetAmp0.
                        CField(lAmp) = CDbl(EOCField(lAmp)) + lRovingOffset
                        If lLen = 0 Then
                            ' single IFC electrode
                            If CDbl(RefCField(lAmp)) = lIFC_Num Then
                                CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                If glExpType = 2 Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                End If
                            End If
                            ' In single mode every position is compared with the reference
                            ' electrode's MCL and with 1. Any level above the MCL or below 1
                            ' abandons the whole item through SkipItem. Example: Amps 178 at the
                            ' reference, roving +2 and MCL 179 give 180, and the item is skipped.
                            If lChannel = LEFT_CHANNEL Then
                                If CDbl(CField(lAmp)) > gfreqParL(lIFC_Index - 1).sMCL Then
                                    GoTo SkipItem
                                End If
                                If CDbl(CField(lAmp)) < 1 Then
                                    GoTo SkipItem
                                End If
                            Else
                                If CDbl(CField(lAmp)) > gfreqParR(lIFC_Index - 1).sMCL Then
                                    GoTo SkipItem
                                End If
                                If CDbl(CField(lAmp)) < 1 Then
                                    GoTo SkipItem
                                End If
                            End If
                        ElseIf lChannel = LEFT_CHANNEL Then
                            ' multiple electrodes
                            For i = 0 To lLen
                                ' In multiple mode only positions matching a listed reference
                                ' electrode change. Each of them is checked against its own
                                ' electrode's MCL and against 1.
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                    If glExpType = 2 Then
                                        CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                    End If
                                    If CDbl(CField(lAmp)) > gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                End If
                            Next i
                        Else
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                    If glExpType = 2 Then
                                        CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                    End If
                                    If CDbl(CField(lAmp)) > gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                End If
                            Next i
                        End If
                    Next lAmp
                    ' generate first stimulus file
                    szFirstRefFileName = CreateMultStimFileName(RefCField, lChannel, CField, glStimLength)
                    CreateMultStimulus(RefCField, lChannel, CField, szFirstRefFileName)
                    ' reset amplitudes
                    For lAmp = 0 To UBound(CField)
                        CField(lAmp) = CDbl(CField(lAmp)) - lRovingOffset
                        If lLen = 0 Then
                            ' single IFC electrode
                            If CDbl(RefCField(lAmp)) = lIFC_Num Then
                                CField(lAmp) = CDbl(CField(lAmp)) - lRefAmp0
                            End If
                        Else
                            ' multiple electrodes
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) - lRefAmp0
                                End If
                            Next i
                        End If
                    Next lAmp
                    ' A fresh offset is drawn here, so the two references can differ in level from
                    ' each other just as they can from the target.
                    If lRoving > 0 Then lRovingOffset = CInt(2 * lRoving * Rnd() - lRoving)
                    '*****************
                    ' 2. stimulus: reference
                    '*****************
                    For lAmp = 0 To UBound(CField)
                        ' The second reference is built exactly like the first, apart from its own
                        ' roving offset.
                        CField(lAmp) = CDbl(EOCField(lAmp)) + lRovingOffset
                        If lLen = 0 Then
                            ' single IFC electrode
                            If CDbl(RefCField(lAmp)) = lIFC_Num Then
                                CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                If glExpType = 2 Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                End If
                            End If
                            If lChannel = LEFT_CHANNEL Then
                                If CDbl(CField(lAmp)) > gfreqParL(lIFC_Index - 1).sMCL Then
                                    GoTo SkipItem
                                End If
                                If CDbl(CField(lAmp)) < 1 Then
                                    GoTo SkipItem
                                End If
                            Else
                                If CDbl(CField(lAmp)) > gfreqParR(lIFC_Index - 1).sMCL Then
                                    GoTo SkipItem
                                End If
                                If CDbl(CField(lAmp)) < 1 Then
                                    GoTo SkipItem
                                End If
                            End If
                        ElseIf lChannel = LEFT_CHANNEL Then
                            ' multiple electrodes
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                    If glExpType = 2 Then
                                        CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                    End If
                                    If CDbl(CField(lAmp)) > gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                End If
                            Next i
                        Else
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lRefAmp0
                                    If glExpType = 2 Then
                                        CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0
                                    End If
                                    If CDbl(CField(lAmp)) > gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                End If
                            Next i
                        End If
                    Next lAmp
                    szSecondRefFileName = CreateMultStimFileName(RefCField, lChannel, CField, glStimLength)
                    CreateMultStimulus(RefCField, lChannel, CField, szSecondRefFileName)
                    ' reset amplitudes
                    For lAmp = 0 To UBound(CField)
                        CField(lAmp) = CDbl(CField(lAmp)) - lRovingOffset
                        If lLen = 0 Then
                            ' single IFC electrode
                            If CDbl(RefCField(lAmp)) = lIFC_Num Then
                                CField(lAmp) = CDbl(CField(lAmp)) - lRefAmp0
                            End If
                        Else
                            ' multiple electrodes
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) - lRefAmp0
                                End If
                            Next i
                        End If
                    Next lAmp

                    '********************************************************************
                    ' 3. stimulus: target electrode with adapted amplitude
                    '********************************************************************
                    If lRoving > 0 Then lRovingOffset = CInt(2 * lRoving * Rnd() - lRoving)
                    For lAmp = 0 To UBound(CField)
                        CField(lAmp) = CDbl(EOCField(lAmp)) + lRovingOffset
                        If lLen = 0 Then
                            ' single IFC electrode
                            If CDbl(RefCField(lAmp)) = (lIFC_Index + lElectrodeIFC) Then
                                ' In single mode only the position of electrode lIFC_Index +
                                ' lElectrodeIFC changes, gaining lTargetAmp0 + lCY_Temp. For types
                                ' 0 and 1, lTargetAmpInt removes the roving again, so the recorded
                                ' level follows only the staircase. Example: Amps 150, lTargetAmp0
                                ' -10, lCY_Temp 4 and roving 2 give 146 played and 144 recorded.
                                CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0 + lCY_Temp
                                If (glExpType = 0 Or glExpType = 1) Then
                                    lTargetAmpInt = CInt(CField(lAmp)) - lRovingOffset
                                ElseIf glExpType = 2 Then
                                    ' In type 2 the recorded value is the target electrode's
                                    ' number, so turnarounds and statistics are counted in
                                    ' electrodes.
                                    lTargetAmpInt = (lIFC_Index + lElectrodeIFC)
                                End If
                                If lChannel = LEFT_CHANNEL Then
                                    If CDbl(CField(lAmp)) > gfreqParL(lIFC_Index - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                Else
                                    If CDbl(CField(lAmp)) > gfreqParR(lIFC_Index - 1).sMCL Then
                                        GoTo SkipItem
                                    End If
                                    If CDbl(CField(lAmp)) < 1 Then
                                        GoTo SkipItem
                                    End If
                                End If
                            End If
                        Else
                            ' multiple electrodes
                            For i = 0 To lLen
                                ' In multiple mode each reference electrode shifted by
                                ' lElectrodeIFC receives the target offset, compared numerically
                                ' here. Each changed position is checked against its own limits.
                                If CDbl(RefCField(lAmp)) = CDbl(refarray(i)) + lElectrodeIFC Then
                                    CField(lAmp) = CDbl(CField(lAmp)) + lTargetAmp0 + lCY_Temp
                                    If lChannel = LEFT_CHANNEL Then
                                        If CDbl(CField(lAmp)) > gfreqParL(CInt(RefCField(lAmp)) - 1).sMCL Then
                                            GoTo SkipItem
                                        End If
                                        If CDbl(CField(lAmp)) < 1 Then
                                            GoTo SkipItem
                                        End If
                                    Else
                                        If CDbl(CField(lAmp)) > gfreqParR(CInt(RefCField(lAmp)) - 1).sMCL Then
                                            GoTo SkipItem
                                        End If
                                        If CDbl(CField(lAmp)) < 1 Then
                                            GoTo SkipItem
                                        End If
                                    End If
                                    ' target amplitude used for adaptation
                                    If CDbl(refarray(i)) = lNewRef Then
                                        ' Only the target derived from lNewRef, the first listed
                                        ' electrode, sets lTargetAmpInt. The other electrodes of
                                        ' the group do not change the recorded value.
                                        If (glExpType = 0 Or glExpType = 1) Then
                                            lTargetAmpInt = CInt(CField(lAmp)) - lRovingOffset
                                        ElseIf glExpType = 2 Then
                                            lTargetAmpInt = (lIFC_Index + lElectrodeIFC)
                                        End If
                                    End If
                                End If
                            Next i
                        End If
                    Next lAmp
                    szTargetFileName = CreateMultStimFileName(RefCField, lChannel, CField, glStimLength)
                    CreateMultStimulus(RefCField, lChannel, CField, szTargetFileName)
                    ' reset amplitudes
                    For lAmp = 0 To UBound(CField)
                        CField(lAmp) = CDbl(CField(lAmp)) - lRovingOffset
                        If lLen = 0 Then
                            ' single electrode
                            If CDbl(RefCField(lAmp)) = (lIFC_Index + lElectrodeIFC) Then
                                CField(lAmp) = CDbl(CField(lAmp)) - lTargetAmp0 - lCY_Temp
                            End If
                        Else
                            ' multiple electrodes
                            For i = 0 To lLen
                                If RefCField(lAmp) = refarray(i) Then
                                    CField(lAmp) = CDbl(CField(lAmp)) - lTargetAmp0 - lCY_Temp
                                End If
                            Next i
                        End If
                    Next lAmp
                    ' randomly select the interval of the target stimulus
                    lC2 = Int(2 * Rnd())
                    ' lC2 places the target: for 0 it plays as C, for 1 as B. Interval A
                    ' always plays the reference from szFirstRefFileName. lC1, the limit passed to
                    ' WaitForReady, is stimulus length plus offset over 1000, times ten; 300 with
                    ' offset 0 gives 3000.
                    lC1 = (((glStimLength * 1000) + glOffsetL) / 1000) * 10
                    ' play first stimulus
                    frmMain.SetStatus("Loading stimulus A")
                    ' Interval A always plays the first reference file on the item's channel, with
                    ' silence on the other. The form shows stimulus screen 0 for A, 1 for B and 2
                    ' for C, and screen 256 after each interval.
                    If lChannel = LEFT_CHANNEL Then
                        szResult = LoadStimulationFile(szFirstRefFileName, SILENCERIGHT)
                    End If
                    If lChannel = RIGHT_CHANNEL Then
                        szResult = LoadStimulationFile(SILENCELEFT, szFirstRefFileName)
                    End If

                    If Len(szResult) Then GoTo Exit_Error

                    frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
                    frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
                    If WaitHP(t0, glPreStimBreak) Then GoTo Canceled
                    frmExp.ShowStimScreen(0)
                    If WaitHP(t0, glPreStimVisu) Then GoTo Canceled
                    frmMain.SetStatus("Starting stimulation A")
                    szResult = StartStimulation()
                    If Len(szResult) Then GoTo Exit_Error
                    szResult = WaitForReady(lC1)
                    If Len(szResult) Then GoTo Exit_Error
                    ' When the post-visual time is shorter than the inter-stimulus break, screen
                    ' 256 appears before the next file is loaded. Otherwise it appears after
                    ' loading, in the branch that follows the load.
                    If glPostStimVisu < glInterStimBreak Then
                        If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                        frmExp.ShowStimScreen(256)
                    End If
                    ' play second stimulus
                    If lC2 = 0 Then
                        ' lC2 0 puts the second reference into B, and lC2 1 puts the target there.
                        ' The status line marks the target interval with ***.
                        frmMain.SetStatus("Loading stimulus B")
                        If lChannel = LEFT_CHANNEL Then
                            szResult = LoadStimulationFile(szSecondRefFileName, SILENCERIGHT)
                        End If
                        If lChannel = RIGHT_CHANNEL Then
                            szResult = LoadStimulationFile(SILENCELEFT, szSecondRefFileName)
                        End If
                    Else
                        frmMain.SetStatus("Loading stimulus B ***")
                        If lChannel = LEFT_CHANNEL Then
                            szResult = LoadStimulationFile(szTargetFileName, SILENCERIGHT)
                        End If
                        If lChannel = RIGHT_CHANNEL Then
                            szResult = LoadStimulationFile(SILENCELEFT, szTargetFileName)
                        End If
                    End If
                    If Len(szResult) Then GoTo Exit_Error
                    If glPostStimVisu >= glInterStimBreak Then
                        If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                        frmExp.ShowStimScreen(256)
                    End If
                    frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
                    frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
                    If WaitHP(t0, glInterStimBreak) Then GoTo Canceled
                    frmExp.ShowStimScreen(1)
                    If WaitHP(t0, glPreStimVisu) Then GoTo Canceled
                    frmMain.SetStatus("Starting stimulation B")
                    szResult = StartStimulation()
                    If Len(szResult) Then GoTo Exit_Error
                    szResult = WaitForReady(lC1)
                    If Len(szResult) Then GoTo Exit_Error
                    If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                    ' play third stimulus
                    If glPostStimVisu < glInterStimBreak Then
                        If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                        frmExp.ShowStimScreen(256)
                    End If
                    ' Interval C gets whichever of the second reference and the target was not
                    ' played in B.
                    If lC2 = 0 Then
                        frmMain.SetStatus("Loading stimulus C ***")
                        If lChannel = LEFT_CHANNEL Then
                            szResult = LoadStimulationFile(szTargetFileName, SILENCERIGHT)
                        End If
                        If lChannel = RIGHT_CHANNEL Then
                            szResult = LoadStimulationFile(SILENCELEFT, szTargetFileName)
                        End If
                    Else
                        frmMain.SetStatus("Loading stimulus C")
                        If lChannel = LEFT_CHANNEL Then
                            szResult = LoadStimulationFile(szSecondRefFileName, SILENCERIGHT)
                        End If
                        If lChannel = RIGHT_CHANNEL Then
                            szResult = LoadStimulationFile(SILENCELEFT, szSecondRefFileName)
                        End If
                    End If
                    If Len(szResult) Then GoTo Exit_Error
                    If glPostStimVisu >= glInterStimBreak Then
                        If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                        frmExp.ShowStimScreen(256)
                    End If
                    frmMain.SetOutputStatus(LEFT_CHANNEL, 3)
                    frmMain.SetOutputStatus(RIGHT_CHANNEL, 3)
                    If WaitHP(t0, glInterStimBreak) Then GoTo Canceled
                    frmExp.ShowStimScreen(2)
                    If WaitHP(t0, glPreStimVisu) Then GoTo Canceled
                    frmMain.SetStatus("Starting stimulation C")
                    szResult = StartStimulation()
                    If Len(szResult) Then GoTo Exit_Error
                    szResult = WaitForReady(lC1)
                    If Len(szResult) Then GoTo Exit_Error
                    If WaitHP(t0, glPostStimVisu) Then GoTo Canceled
                    frmExp.ShowStimScreen(256)
                    ' Only 0, 1 or 258, or a cancel, end this wait. 0 and 1 are the answers judged
                    ' below, and 258 ends the experiment like a cancel.
                    frmExp.EnableResponse(False)
                    frmMain.SetStatus("Waiting for subject response...")
                    lResponse = -1
                    Do
                        Application.DoEvents()
                        frmExp.GetResponse(lResponse)
                    Loop Until lResponse = 0 Or lResponse = 1 Or lResponse = 258 Or gblnCancel
                    frmExp.DisableResponse()
                    If gblnCancel Then GoTo Canceled

                    If lResponse = 258 Then GoTo Canceled
                    ' lNTrials is the trial number shown in the B(...) and T(...) labels and in
                    ' N Trials.
                    lNTrials = lNTrials + 1
                    .Item(.ItemIndex, "N Trials") = TStr(lNTrials)
                    '*******************************
                    ' adaptation
                    '*******************************
                    If lOK_prev = 0 Then
                        ' An answer counts as correct when it equals lC2. Before the first down,
                        ' types 0 and 1 move two steps toward the reference on every correct
                        ' answer. lTurnaround is zeroed first, so the block below only sets it to
                        ' 1 and never adds the single step. Type 2 skips this phase and uses the
                        ' pairwise rule from the start.
                        If lNDowns = 0 And Not glExpType = 2 Then
                            If lResponse = 0 And lC2 = 0 Then
                                lTurnaround = 0
                                If lDirection = 0 Then
                                    lCY_Temp = lCY_Temp + (2 * glAdaptationSize)
                                ElseIf lDirection = 1 Then
                                    lCY_Temp = lCY_Temp - (2 * glAdaptationSize)
                                End If
                            ElseIf lResponse = 1 And lC2 = 1 Then
                                lTurnaround = 0
                                If lDirection = 0 Then
                                    lCY_Temp = lCY_Temp + (2 * glAdaptationSize)
                                ElseIf lDirection = 1 Then
                                    lCY_Temp = lCY_Temp - (2 * glAdaptationSize)
                                End If
                            End If
                            frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                        End If
                        ' Outside that start phase a first correct answer only sets lTurnaround. A
                        ' second correct answer in a row resets it and moves one glAdaptationSize
                        ' toward the reference. In types 0 and 1, lCY_Temp rises for direction 0
                        ' and falls for direction 1; in type 2, lElectrodeIFC moves the same way.
                        If lResponse = 0 And lC2 = 0 Then
                            If lTurnaround = 0 Then
                                lTurnaround = 1
                            ElseIf lTurnaround = 1 Then
                                lTurnaround = 0
                                If glExpType = 0 Or glExpType = 1 Then
                                    If lDirection = 0 Then
                                        lCY_Temp = lCY_Temp + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lCY_Temp = lCY_Temp - glAdaptationSize
                                    End If
                                ElseIf glExpType = 2 Then
                                    If lDirection = 0 Then
                                        lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                    End If
                                End If
                            End If
                            frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                            lOK_prev = 0
                        ElseIf lResponse = 1 And lC2 = 1 Then
                            If lTurnaround = 0 Then
                                lTurnaround = 1

                            ElseIf lTurnaround = 1 Then
                                lTurnaround = 0
                                If glExpType = 0 Or glExpType = 1 Then
                                    If lDirection = 0 Then
                                        lCY_Temp = lCY_Temp + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lCY_Temp = lCY_Temp - glAdaptationSize
                                    End If
                                ElseIf glExpType = 2 Then
                                    If lDirection = 0 Then
                                        lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                    End If
                                End If

                            End If
                            frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                            lOK_prev = 0
                        Else
                            ' wrong answer: turnaround going down
                            lTurnaround = 0
                            ' This trial's lTargetAmpInt is stored at index lNDowns before the
                            ' count rises. The step then moves away from the reference, which
                            ' makes the difference easier to hear. lOK_prev 1 means the next
                            ' turnaround can only be an up.
                            lTurnaround_Down_Arr(lNDowns) = lTargetAmpInt
                            lNDowns = lNDowns + 1
                            ' record the turnaround
                            szResult_Turnarounds = szResult_Turnarounds + "B(" + TStr(lNTrials) + ")=" + TStr(lTargetAmpInt) + " "
                            .Item(.ItemIndex, "Turnarounds") = szResult_Turnarounds
                            If glExpType = 0 Or glExpType = 1 Then
                                If lDirection = 0 Then
                                    lCY_Temp = lCY_Temp - glAdaptationSize
                                ElseIf lDirection = 1 Then
                                    lCY_Temp = lCY_Temp + glAdaptationSize
                                End If
                            ElseIf glExpType = 2 Then
                                If lDirection = 0 Then
                                    lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                ElseIf lDirection = 1 Then
                                    lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                End If
                            End If

                            frmExp.ShowNextScreen("Nicht Richtig", Color.Red)
                            lOK_prev = 1
                        End If
                    ElseIf lOK_prev = 1 Then
                        ' After a wrong answer, one correct answer only sets lTurnaround and keeps
                        ' lOK_prev at 1. The second correct answer in a row records an upward
                        ' turnaround at index lNUps, steps toward the reference and returns to
                        ' lOK_prev 0. Downs and ups therefore alternate, and a down always comes
                        ' first.
                        If lResponse = 0 And lC2 = 0 Then
                            If lTurnaround = 0 Then
                                lTurnaround = 1
                            ElseIf lTurnaround = 1 Then
                                lTurnaround = 0
                                ' turnaround going up
                                lTurnaround_Up_Arr(lNUps) = lTargetAmpInt
                                ' The turnaround arrays were declared with bound MAXUPDOWN, giving
                                ' indices 0 to 20 per direction. Because downs and ups alternate,
                                ' the default of 16 turnarounds uses indices 0 to 7 in each.
                                lNUps = lNUps + 1
                                szResult_Turnarounds = szResult_Turnarounds + "T(" + TStr(lNTrials) + ")=" + TStr(lTargetAmpInt) + " "
                                .Item(.ItemIndex, "Turnarounds") = szResult_Turnarounds
                                If glExpType = 0 Or glExpType = 1 Then
                                    If lDirection = 0 Then
                                        lCY_Temp = lCY_Temp + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lCY_Temp = lCY_Temp - glAdaptationSize
                                    End If
                                ElseIf glExpType = 2 Then
                                    If lDirection = 0 Then
                                        lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                    End If
                                End If
                                lOK_prev = 0
                            End If

                            frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                        ElseIf lResponse = 1 And lC2 = 1 Then
                            If lTurnaround = 0 Then
                                lTurnaround = 1
                            ElseIf lTurnaround = 1 Then
                                lTurnaround = 0
                                ' turnaround going up
                                lTurnaround_Up_Arr(lNUps) = lTargetAmpInt
                                lNUps = lNUps + 1

                                szResult_Turnarounds = szResult_Turnarounds + "T(" + TStr(lNTrials) + ")=" + TStr(lTargetAmpInt) + " "
                                .Item(.ItemIndex, "Turnarounds") = szResult_Turnarounds
                                If glExpType = 0 Or glExpType = 1 Then
                                    If lDirection = 0 Then
                                        lCY_Temp = lCY_Temp + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lCY_Temp = lCY_Temp - glAdaptationSize
                                    End If
                                ElseIf glExpType = 2 Then
                                    If lDirection = 0 Then
                                        lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                    ElseIf lDirection = 1 Then
                                        lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                    End If
                                End If
                                lOK_prev = 0
                            End If

                            frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                        Else
                            ' wrong answer again
                            lTurnaround = 0
                            ' A wrong answer while lOK_prev is already 1 steps away from the
                            ' reference without recording anything, so each run of wrong answers
                            ' yields one down only.
                            If glExpType = 0 Or glExpType = 1 Then
                                If lDirection = 0 Then
                                    lCY_Temp = lCY_Temp - glAdaptationSize
                                ElseIf lDirection = 1 Then
                                    lCY_Temp = lCY_Temp + glAdaptationSize
                                End If

                            ElseIf glExpType = 2 Then
                                If lDirection = 0 Then
                                    lElectrodeIFC = lElectrodeIFC - glAdaptationSize
                                ElseIf lDirection = 1 Then
                                    lElectrodeIFC = lElectrodeIFC + glAdaptationSize
                                End If
                            End If

                            frmExp.ShowNextScreen("Nicht Richtig", Color.Red)
                            lOK_prev = 1
                        End If
                    End If
                    '*******************************************************************
                    ' limit the adaptation
                    If glExpType < 2 Then
                        ' lCY_Temp is pulled back one unit at a time until lTargetAmp0 - lRefAmp0
                        ' + lCY_Temp is at most 0 for direction 0, or at least 0 for direction 1,
                        ' so the target never crosses the reference offset. Example: -10 - 0 + 12
                        ' = 2, and lCY_Temp drops to 10.
                        Do
                            If lDirection = 0 Then
                                If (lTargetAmp0 - lRefAmp0 + lCY_Temp) > 0 Then
                                    lCY_Temp = lCY_Temp - 1
                                End If
                                If (lTargetAmp0 - lRefAmp0 + lCY_Temp) <= 0 Then
                                    Exit Do
                                End If
                            ElseIf lDirection = 1 Then
                                If (lTargetAmp0 - lRefAmp0 + lCY_Temp) < 0 Then
                                    lCY_Temp = lCY_Temp + 1
                                End If
                                If (lTargetAmp0 - lRefAmp0 + lCY_Temp) >= 0 Then
                                    Exit Do
                                End If
                            End If
                        Loop
                    ElseIf glExpType = 2 Then
                        ' keep the target electrode within the electrode array
                        Do
                            ' Each correction moves the offset back by one electrode and adds one
                            ' to lMethod. The upper bound shrinks by lLen for a multiple N Ref.
                            ' Example: reference 3, direction 0, offset -4 is corrected to -3 and
                            ' then -2, giving electrode 1 after two corrections.
                            If lIFC_Index + lElectrodeIFC < 1 Then
                                lElectrodeIFC = lElectrodeIFC + 1
                                lMethod = lMethod + 1
                            End If
                            If lIFC_Index + lElectrodeIFC > 12 - lLen Then
                                lElectrodeIFC = lElectrodeIFC - 1
                                lMethod = lMethod + 1
                            End If
                            ' More than 4 corrections over the item's trials abandon the item
                            ' without statistics.
                            If lMethod > 4 Then
                                GoTo SkipItem
                            End If
                            If lDirection = 0 Then
                                If lElectrodeIFC > 0 Then
                                    lElectrodeIFC = 0
                                End If
                            ElseIf lDirection = 1 Then
                                If lElectrodeIFC < 0 Then
                                    lElectrodeIFC = 0
                                End If
                            End If
                            If lIFC_Index + lElectrodeIFC > 0 And lIFC_Index + lElectrodeIFC < 13 Then
                                Exit Do
                            End If
                        Loop
                    End If
                    '
                    lReversals = lNDowns + lNUps
                    ' store experiment vector
                    szResult_Adapt = szResult_Adapt + TStr(lTargetAmpInt) + " "
                    ' Exp Vec gathers every trial's lTargetAmpInt, separated by spaces, and is
                    ' rewritten after each trial. A cancelled run therefore keeps the trials done
                    ' so far.
                    .Item(.ItemIndex, "Exp Vec") = szResult_Adapt
                    ' reference level for the statistics
                    If Val(.Item(.ItemIndex, "A Ref")) = 0 Then
                        ' lElecRefIFC is the level at which the reference played before roving. It
                        ' is El Ref when A Ref is 0; otherwise A Ref is subtracted for direction 0
                        ' and added for direction 1. Example: El Ref 150, A Ref 5, direction 0
                        ' gives 145. Type 2 uses the reference electrode number instead, to match
                        ' its recorded values.
                        lElecRefIFC = .Item(.ItemIndex, "El Ref")
                    ElseIf lDirection = 0 Then
                        lElecRefIFC = Val(.Item(.ItemIndex, "El Ref")) - Val(.Item(.ItemIndex, "A Ref"))
                    Else
                        lElecRefIFC = Val(.Item(.ItemIndex, "El Ref")) + Val(.Item(.ItemIndex, "A Ref"))
                    End If
                    If glExpType = 2 Then
                        lElecRefIFC = lIFC_Index
                    End If
                Loop Until lReversals = glNturnarounds
                ' end of adaptation loop
                ' calculate average and standard deviation, the first turnarounds are omitted
                sAve = 0
                ' With glNturnarounds 16, CInt(16 / 2) - 1 is 7, so indices 2 to 7 of both arrays
                ' give 12 values, and dividing by 16 - 4 averages them. Subtracting 2 *
                ' lElecRefIFC per index makes each of the two values relative to the reference.
                ' The loop reuses lC2, which is no longer needed as the interval choice.
                For lC2 = 2 To CInt(glNturnarounds / 2) - 1
                    sAve = sAve + lTurnaround_Down_Arr(lC2) + lTurnaround_Up_Arr(lC2) - 2 * lElecRefIFC
                Next
                sAve = sAve / (glNturnarounds - 4)
                .Item(.ItemIndex, "Ave") = TStr(Round(sAve, 1))

                ' calculate standard deviation
                sStdDev = 0
                ' Squared deviations of the same 12 relative values around sAve are summed and
                ' divided by 16 - 4 - 1 = 11, giving the sample standard deviation. Both results
                ' are written rounded to one decimal.
                For lC2 = 2 To CInt(glNturnarounds / 2) - 1
                    sStdDev = sStdDev + (lTurnaround_Down_Arr(lC2) - sAve - lElecRefIFC) * (lTurnaround_Down_Arr(lC2) - sAve - lElecRefIFC) + ((lTurnaround_Up_Arr(lC2) - sAve - lElecRefIFC) * (lTurnaround_Up_Arr(lC2) - sAve - lElecRefIFC))
                Next
                sStdDev = Sqrt(sStdDev / (glNturnarounds - 4 - 1))
                .Item(.ItemIndex, "StDev") = TStr(Round(sStdDev, 1))
' SkipItem is reached after the statistics or directly from a range check, so a skipped item keeps
' empty Ave and StDev. The start prompt then shows, and NextItem decides whether another item
' follows.
SkipItem:
                frmExp.ShowNextScreen("Starten Sie den nächsten Test mit dem gelben Knopf", Color.Black)
            Loop Until .NextItem()
            frmMain.SetStatus("Experiment finished.")
            OnStartExperiment = "" 'OK
        End With
        Exit Function
' Canceled covers a cancel flag, response 258 or a True result from WaitHP at any wait.
Canceled:
        OnStartExperiment = "Experiment cancelled."
        Exit Function 'cancelled
' Exit_Error returns the failing load, start or wait result with a prefix.
Exit_Error: 'exit if error occured
        OnStartExperiment = "Experiment Error: " & szResult
    End Function

    Public Sub OnSnapshot()
    End Sub

    ''' <summary>
    ''' Marks both outputs as connected and does nothing else.
    ''' </summary>
    Public Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True
    End Sub

    Public Sub OnDisconnect()
    End Sub

    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
        'Called on receiving response strings for triggered track events with the track action command string
    End Sub

    ''' <summary>
    ''' Reads a result file with the electrode number in column 0 and the level in column 1; column
    ''' 2 must exist but is not read. For every item row it writes Amps in electrode order, El Ref
    ''' for the first N Ref electrode, and that electrode's THR and MCL. Any failure shows a message
    ''' and cuts the item list at the failing row.
    ''' </summary>
    Public Sub ReadAmplitudes()
        'Load electrode amplitudes from a result file
        Dim szRet As String
        Dim lC2 As Integer
        Dim asResults(,) As String
        Dim CField() As String
        Dim RefCField() As String
        Dim lRowTyp As Integer
        Dim lRowNum As Integer
        Dim lN As Integer
        Dim lTemp2 As Integer
        Dim lChannel As Integer
        Dim lLen As Integer
        Dim lNRef As Integer
        Dim intlcv As Integer
        Dim intlcv2 As Integer
        Dim parser As New CSVParser()
        ' ReadArr fills asResults as (row, column) and returns error text, which is empty on
        ' success.
        szRet = parser.ReadArr(szAmpFile, asResults, frmMain.pbStatus)
        If Len(szRet) > 0 Then
            szRet = "Error parsing the result file:" & vbNewLine & szRet
            parser = Nothing
            GoTo ErrorHandler
        End If
        parser = Nothing
        szRet = "No columns or no rows in the result file."
        On Error GoTo ErrorHandler
        ' UBound on an array that was never filled raises an error, which is caught and reported
        ' as "No columns or no rows". Exactly three columns are required.
        intlcv2 = UBound(asResults, 2) + 1
        If intlcv2 <> 3 Then
            szRet = "Number of columns differs from the file format." & vbNewLine & "The result list must contain 3 columns: N Test | Ave Level | Std Dev." & vbNewLine & "(see MLBauto Result)"
            GoTo ErrorHandler
        ElseIf UBound(asResults) < 0 Then
            GoTo ErrorHandler
        End If
        On Error GoTo 0
        szRet = ""
        intlcv = UBound(asResults) + 1 ' number of rows
        ' If any cell of the first row is not numeric, that row is taken as a header and reading
        ' starts at row 1. A file holding only a header line then fails the row check below.
        If IsNumeric(asResults(0, 0)) And IsNumeric(asResults(0, 1)) And IsNumeric(asResults(0, 2)) Then
            lC2 = 0 'no header
        Else
            lC2 = 1 'headers in first row
        End If
        If intlcv - lC2 < 1 Then
            szRet = "No items found in the result file."
            GoTo ErrorHandler
        End If
        szRet = ""
        Application.DoEvents()


        ' Every item is filled from the same file rows. Only its channel and first N Ref electrode
        ' differ between items.
        For lRowTyp = 0 To FWintern.ItemList.ItemCount - 1
            ' Every item needs a channel. An empty one stops reading at that item, and items
            ' before it stay filled; the others are dropped.
            If FWintern.ItemList.Item(lRowTyp, "Channel") = "" Then
                szRet = "No valid channel (Index " & TStr(lRowTyp + 1) & ")"
                GoTo ErrorHandler
            End If
            lChannel = FWintern.ItemList.Item(lRowTyp, "Channel")

            ' For a multiple N Ref only the first electrode is used, both for El Ref and for the
            ' THR and MCL lookup.
            lLen = UBound(Split(FWintern.ItemList.Item(lRowTyp, "N Ref"), " "))
            If lLen = 0 Then
                lNRef = FWintern.ItemList.Item(lRowTyp, "N Ref")
            Else
                Dim refarray() As String
                refarray = Split(FWintern.ItemList.Item(lRowTyp, "N Ref"), " ")
                lNRef = refarray(0)
            End If

            ' electrode order
            RefCField = Split(gszElectrodeOrder, " ")
            ' amplitudes in electrode order
            CField = Split(gszElectrodeOrder, " ")
            ' read electrode and amplitude from the file
            For lRowNum = lC2 To intlcv - 1
                ' Each file row whose electrode number matches a position in the order writes its
                ' level at that position. A later row for the same electrode overwrites an earlier
                ' one. Val is used on both sides, so the comparison is numeric.
                For lN = 0 To UBound(RefCField)
                    If Val(RefCField(lN)) = Val(asResults(lRowNum, 0)) Then
                        Dim temp As Short
                        ' Assigning Val's Double to a Short rounds to a whole number, so a level
                        ' of 152.6 is stored as 153.
                        temp = Val(asResults(lRowNum, 1))
                        CField(lN) = TStr(temp)
                        If CDbl(RefCField(lN)) = lNRef Then
                            FWintern.ItemList.Item(lRowTyp, "El Ref") = TStr(temp)
                        End If
                    End If
                Next lN
            Next lRowNum
            ' Amps is joined with single spaces, the separator every reader in this module splits
            ' on.
            FWintern.ItemList.Item(lRowTyp, "Amps") = Join(CField, " ")

            ' LEFT_CHANNEL reads the left parameter table and any other channel reads the right,
            ' both at index lNRef - 1.
            If lChannel = LEFT_CHANNEL Then
                FWintern.ItemList.Item(lRowTyp, "El THR") = TStr(gfreqParL(lNRef - 1).sTHR)
                FWintern.ItemList.Item(lRowTyp, "El MCL") = TStr(gfreqParL(lNRef - 1).sMCL)
            Else
                FWintern.ItemList.Item(lRowTyp, "El THR") = TStr(gfreqParR(lNRef - 1).sTHR)
                FWintern.ItemList.Item(lRowTyp, "El MCL") = TStr(gfreqParR(lNRef - 1).sMCL)
            End If
        Next lRowTyp
        Exit Sub


        ' exit in case of problems during reading; items without amplitudes are dropped
ErrorHandler:
        ' An error raised before the row loop leaves lRowTyp at 0, so the whole item list is
        ' emptied.
        FWintern.ItemList.ItemCount = lRowTyp
        If Len(szRet) = 0 Then szRet = CStr(lTemp2)
        MsgBox(szRet, MsgBoxStyle.Critical, "Read Amplitudes")
    End Sub

End Module
