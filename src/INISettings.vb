Option Explicit On

' Rules for the values of constants and variables, checked by frmSettings.
<Flags()> Public Enum VariableFlags
    ''' <summary>
    ''' Each value is its own bit, so the rules of one setting combine with Or; vfInteger Or vfMin,
    ''' for example, is 2 + 8 = 10, and CheckValue tests each bit with And.
    ''' </summary>
    vfNumeric = 1
    vfInteger = 2
    vfNotNull = 4
    vfMin = 8
    vfMax = 16
    vfMandatory = 32
    vfString = 64
    vfFileName = 128
    vfMultiple = 256
End Enum

' The settings file (ExpSuite.ini) and the experiment's constants and variables.
Module INISettings

    Public Structure CONSTANTPARAMETER
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim varDefault As String
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue As String ' current value
    End Structure

    ''' <summary>
    ''' Like a constant, but its value may hold several entries, which EventsSettings.GetEntries
    ''' splits at ";" and trims.
    ''' </summary>
    Public Structure VARIABLEPARAMETER
        Dim szName As String
        Dim szDescription As String
        Dim szUnit As String
        Dim Flags As VariableFlags
        Dim szDefault As String
        Dim dMin As Double
        Dim dMax As Double
        Dim szValue As String ' current entries, separated by ";"
    End Structure

    ''' <summary>
    ''' EventsSettings.OnSet reads both arrays by position, gconstExp(0) to (4) and gvarExp(0) to
    ''' (5), so the order in which they are defined matters.
    ''' </summary>
    Public gconstExp() As CONSTANTPARAMETER
    Public gvarExp() As VARIABLEPARAMETER

    ' the file's values by "section|key"
    Private ReadOnly gszINI As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set only once the file has been read; ReadExpValues puts it in front of relative file names.
    ''' </summary>
    Private gszINIFolder As String

    ' Reads the settings file and sets the framework's values. Returns "" or the error text.
    Public Function ReadINI(ByVal szFile As String) As String
        Dim szSection As String = ""
        Dim szLine As String
        Dim lPos As Integer
        gszINI.Clear()
        Try
            szFile = Path.GetFullPath(szFile)
            For Each szLine In File.ReadAllLines(szFile)
                szLine = Trim(szLine)
                lPos = InStr(szLine, "=")
                If Left(szLine, 1) = "[" Then
                    ' Drops the first and the last character, so "[Fitting Left]" becomes the
                    ' section "Fitting Left".
                    szSection = Mid(szLine, 2, Len(szLine) - 2)
                ElseIf lPos > 1 And Left(szLine, 1) <> ";" Then
                    ' Only lines whose "=" is not the first character and that don't start with
                    ' ";" count; a repeated key keeps its last value, and keys before any section
                    ' go under the section "".
                    gszINI(szSection & "|" & Trim(Left(szLine, lPos - 1))) = Trim(Mid(szLine, lPos + 1))
                End If
            Next
            gszINIFolder = Path.GetDirectoryName(szFile)
            glExpType = Val(GetINI("Framework", "ExperimentType"))
            ' Path.Combine with an empty folder name gives the settings file's own folder, and
            ' CreateDirectory does nothing for a folder that exists.
            gszStimFolder = Path.Combine(gszINIFolder, GetINI("Framework", "StimulusFolder"))
            Directory.CreateDirectory(gszStimFolder)
        Catch ex As Exception
            Return "Settings file " & szFile & ": " & ex.Message
        End Try
        ' These run only after the file was read; Val gives 0 for a missing key, and both outputs
        ' share one time base.
        gstLeft.sTimeBase = Val(GetINI("Framework", "TimeBase"))
        gstRight.sTimeBase = gstLeft.sTimeBase
        F4FL.PulsePeriod = Val(GetINI("Framework", "PulsePeriod"))
        glPreStimBreak = Val(GetINI("Framework", "PreStimBreak"))
        glPreStimVisu = Val(GetINI("Framework", "PreStimVisu"))
        glPostStimVisu = Val(GetINI("Framework", "PostStimVisu"))
        glInterStimBreak = Val(GetINI("Framework", "InterStimBreak"))
        glOffsetL = Val(GetINI("Framework", "OffsetL"))
        gl_ChannelL = Val(GetINI("Framework", "ChannelL"))
        ' Any nonzero number turns it on; a missing key or text such as "yes" gives 0 and so
        ' False.
        gblnShowStimulus = Val(GetINI("Framework", "ShowStimulus")) <> 0
        gblnExpOnTop = Val(GetINI("Framework", "ExpOnTop")) <> 0
        ' ByVal passes the array reference, so ReadFitting's changes land in the global arrays.
        ReadFitting("Fitting Left", gfreqParL)
        ReadFitting("Fitting Right", gfreqParR)
        ReadINI = ""
    End Function

    ' One line an electrode: range, phase duration [µs], THR, MCL.
    Private Sub ReadFitting(ByVal szSection As String, ByVal freqPar() As FREQPARAMETER)
        Dim szPar() As String
        Dim i As Integer
        For i = 0 To UBound(freqPar)
            ' Keys "1" to "12" give indices 0 to 11; the appended ",,," makes four fields, so a
            ' missing key yields four empty fields, each read by Val as 0.
            szPar = Split(GetINI(szSection, TStr(i + 1)) & ",,,", ",")
            freqPar(i).lRange = Val(szPar(0))
            freqPar(i).lPhDur = Val(szPar(1))
            freqPar(i).sTHR = Val(szPar(2))
            freqPar(i).sMCL = Val(szPar(3))
        Next
    End Sub

    ' Gives the constants and variables that Events.OnLoad defines their stored values, or the
    ' defaults where the file has none. A relative file name is taken from the file's folder.
    Public Sub ReadExpValues()
        Dim i As Integer
        For i = 0 To UBound(gconstExp)
            ' A key present but empty gives "", not the default, since GetINI falls back only when
            ' the key is absent.
            gconstExp(i).varValue = GetINI("Constants", gconstExp(i).szName, gconstExp(i).varDefault)
            ' Path.Combine returns an absolute name unchanged, so only relative names get the
            ' folder in front.
            If (gconstExp(i).Flags And VariableFlags.vfFileName) <> 0 And Len(gconstExp(i).varValue) > 0 Then
                gconstExp(i).varValue = Path.Combine(gszINIFolder, gconstExp(i).varValue)
            End If
        Next
        For i = 0 To UBound(gvarExp)
            gvarExp(i).szValue = GetINI("Variables", gvarExp(i).szName, gvarExp(i).szDefault)
        Next
    End Sub

    Private Function GetINI(ByVal szSection As String, ByVal szKey As String, Optional ByVal szDefault As String = "") As String
        Dim szValue As String = ""
        If Not gszINI.TryGetValue(szSection & "|" & szKey, szValue) Then szValue = szDefault
        GetINI = szValue
    End Function

    ' Checks one value against the rules of its flags; with vfMultiple every number of it.
    ' Returns "" or a message naming the setting and the rule.
    Public Function CheckValue(ByVal szName As String, ByVal szValue As String, ByVal lFlags As VariableFlags, ByVal dMin As Double, ByVal dMax As Double) As String
        Dim szNum As String
        Dim dValue As Double
        Dim szRule As String = ""
        szValue = Trim(szValue)
        ' An empty value passes unless vfMandatory is set; the numeric rules apply only to a
        ' non-empty value and only when one of their flags is set.
        If Len(szValue) = 0 Then
            If (lFlags And VariableFlags.vfMandatory) <> 0 Then szRule = "must not be empty"
        ElseIf (lFlags And (VariableFlags.vfNumeric Or VariableFlags.vfInteger Or VariableFlags.vfNotNull Or VariableFlags.vfMin Or VariableFlags.vfMax)) <> 0 Then
            ' With vfMultiple the value is split at single spaces, so "1 2 3" gives three numbers,
            ' and two spaces in a row give an empty piece that fails as "must be a number".
            For Each szNum In If((lFlags And VariableFlags.vfMultiple) <> 0, Split(szValue, " "), New String() {szValue})
                If Not Double.TryParse(szNum, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then
                    szRule = "must be a number"
                ElseIf (lFlags And VariableFlags.vfInteger) <> 0 And dValue <> Int(dValue) Then
                    szRule = "must be a whole number"
                ElseIf (lFlags And VariableFlags.vfNotNull) <> 0 And dValue = 0 Then
                    szRule = "must not be 0"
                ElseIf (lFlags And VariableFlags.vfMin) <> 0 And dValue < dMin Then
                    szRule = "must not be below " & TStr(dMin)
                ElseIf (lFlags And VariableFlags.vfMax) <> 0 And dValue > dMax Then
                    szRule = "must not be above " & TStr(dMax)
                End If
                If Len(szRule) Then Exit For
            Next
        End If
        ' For example "Level" with "abc" and vfNumeric gives: Level: "abc" must be a number.
        If Len(szRule) Then CheckValue = szName & ": """ & szValue & """ " & szRule & "." Else CheckValue = ""
    End Function

End Module
