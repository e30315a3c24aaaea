Option Explicit On

Imports ExpSuite.My.MyProject

''' <summary>
''' Each test calls StartProgram first, so the item list, the messages and amps.csv start afresh.
''' </summary>
Public Class ItemListTests

    ''' <summary>
    ''' One value per row, in row order, read from column szCol; an empty list gives an empty array.
    ''' </summary>
    Private Function Column(ByVal szCol As String) As String()
        Return Enumerable.Range(0, FWintern.ItemList.ItemCount).Select(Function(i) FWintern.ItemList.Item(i, szCol)).ToArray()
    End Function

    ' As a user would: Create Item List builds the rows from the variables and the amplitude file.
    <Fact> Public Sub CreateItemListBuildsTheRows()
        StartProgram()
        ' The variables are given in order Channel, Direction, N Ref, A Ref, A Target, Roving; the
        ' N Ref entries "6;7" give two items.
        SetVariables("0", "0", "6;7", "0", "10", "0")
        Forms.frmMain.cmdCreateItemList.PerformClick()
        Assert.Empty(szMessages)
        Assert.Equal(New String() {"1", "2"}, Column("Index"))
        Assert.Equal(New String() {"6", "7"}, Column("N Ref"))
        ' WriteAmplitudes gives electrode i the amplitude 100 + 5i, and Amps lists them in
        ' Electrode Order 1 7 2 8…, so the second value is electrode 7: 135.
        Assert.Equal("105 135 110 140 115 145 120 150 125 155 130 160", FWintern.ItemList.Item(0, "Amps"))
        ' El Ref is the reference electrode's amplitude: electrode 6 gives 130 and electrode 7
        ' gives 135.
        Assert.Equal(New String() {"130", "135"}, Column("El Ref"))
        ' The left fitting's lines "2,30,20,200" supply THR 20 and MCL 200.
        Assert.Equal(New String() {"20", "20"}, Column("El THR"))
        Assert.Equal(New String() {"200", "200"}, Column("El MCL"))
        Assert.Equal(2, Forms.frmMain.grdItems.Rows.Count)
    End Sub

    ' Amplitude Discrimination takes every A Ref entry; the others set A Ref to 0. The right
    ' channel takes THR and MCL from the right fitting.
    <Fact> Public Sub ExperimentTypesAndChannels()
        StartProgram()
        SetVariables("1", "0", "6", "3;5", "10", "0;2")
        ' SetVariables sets only the variables, so the experiment type is set directly.
        glExpType = 1
        ExpSuite.Events.OnCreateItemList()
        ' Two A Ref entries times two Roving entries give four items, with A Ref varying slowest:
        ' 3/0, 3/2, 5/0, 5/2.
        Assert.Equal(New String() {"3", "3", "5", "5"}, Column("A Ref"))
        Assert.Equal(New String() {"0", "2", "0", "2"}, Column("Roving"))
        ' Channel 1 reads the right fitting, "3,40,10,150", so THR is 10 and MCL is 150.
        Assert.Equal(New String() {"10", "10", "10", "10"}, Column("El THR"))
        Assert.Equal(New String() {"150", "150", "150", "150"}, Column("El MCL"))
        glExpType = 2
        ExpSuite.Events.OnCreateItemList()
        ' With type 2 the A Ref entries are not used, so one A Ref of 0 times two rovings gives
        ' two rows.
        Assert.Equal(New String() {"0", "0"}, Column("A Ref"))
    End Sub

    <Fact> Public Sub AmplitudeFileWithoutHeaderAndWithAnElectrodeTwice()
        StartProgram()
        WriteAmplitudes()
        ' The file has no header row. The appended row has quoted fields with spaces around them
        ' and repeats electrode 6 with 99, and the later row wins: 99 appears in electrode 6's
        ' place and as El Ref.
        File.AppendAllText(szAmpFile, """6"", ""99"" ,1" & vbNewLine & vbNewLine)
        ExpSuite.Events.OnCreateItemList()
        Assert.Empty(szMessages)
        Assert.Equal("105 135 110 140 115 145 120 150 125 155 99 160", FWintern.ItemList.Item(0, "Amps"))
        Assert.Equal(New String() {"99", "135"}, Column("El Ref"))
    End Sub

    <Fact> Public Sub ErrorPathsShowTheirMessages()
        StartProgram()
        ' Each call adds one message, in order: two columns, a header only, an empty file, a short
        ' row, a missing file, no file name, and no N Ref.
        File.WriteAllText(szAmpFile, "1,100" & vbNewLine & "2,110" & vbNewLine)
        ExpSuite.Events.OnCreateItemList()
        File.WriteAllText(szAmpFile, "Electrode,Amplitude,StdDev" & vbNewLine)
        ExpSuite.Events.OnCreateItemList()
        File.WriteAllText(szAmpFile, "")
        ExpSuite.Events.OnCreateItemList()
        File.WriteAllText(szAmpFile, "1,100,1" & vbNewLine & "2,110" & vbNewLine)
        ExpSuite.Events.OnCreateItemList()
        File.Delete(szAmpFile)
        ExpSuite.Events.OnCreateItemList()
        ' After the failures the list is still empty.
        Assert.Equal(0, FWintern.ItemList.ItemCount)
        szAmpFile = ""
        ExpSuite.Events.OnCreateItemList()
        Assert.Equal(0, FWintern.ItemList.ItemCount)
        SetVariables("0", "0", "", "0", "10", "0")
        ExpSuite.Events.OnCreateItemList()
        Assert.Equal(7, szMessages.Count)
        Assert.StartsWith("Number of columns differs from the file format.", szMessages(0))
        Assert.Equal("No items found in the result file.", szMessages(1))
        Assert.Equal("No columns or no rows in the result file.", szMessages(2))
        Assert.Equal("Error parsing the result file:" & vbNewLine & "Row 2 has 2 fields, the first row 3.", szMessages(3))
        Assert.StartsWith("Error parsing the result file:" & vbNewLine, szMessages(4))
        Assert.Equal("0", szMessages(5))
        Assert.Equal("No reference electrode(s) specified.", szMessages(6))
    End Sub

    ' An item without a channel stops reading there; the items before it stay filled, the others
    ' are dropped.
    <Fact> Public Sub EmptyChannelStopsReading()
        StartProgram()
        SetVariables("0", "0", "6;7", "0", "10", "0")
        ExpSuite.Events.OnCreateItemList()
        ' Row 1 loses its channel, and both rows lose their amplitudes, so the reread that follows
        ' shows which rows get filled again.
        FWintern.ItemList.Item(1, "Channel") = ""
        FWintern.ItemList.Item(0, "Amps") = ""
        FWintern.ItemList.Item(1, "Amps") = ""
        ExpSuite.Events.ReadAmplitudes()
        ' The message counts from 1, so row 1 is "Index 2"; row 0 is refilled, and row 1 is
        ' dropped.
        Assert.Equal("No valid channel (Index 2)", szMessages.Single())
        Assert.Equal(New String() {"105 135 110 140 115 145 120 150 125 155 130 160"}, Column("Amps"))
    End Sub

End Class
