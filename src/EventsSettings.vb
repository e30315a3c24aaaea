Option Explicit On

Module EventsSettings

    ' Registered by Events.OnLoad: sets Config's globals from the current constants and
    ' variables.
    Public Sub OnSet()
        glStimLength = Val(INISettings.gconstExp(0).varValue)
        glAdaptationSize = Val(INISettings.gconstExp(1).varValue)
        glNturnarounds = Val(INISettings.gconstExp(2).varValue)
        gszElectrodeOrder = INISettings.gconstExp(3).varValue
        szAmpFile = INISettings.gconstExp(4).varValue
        gChannel = GetEntries(INISettings.gvarExp(0).szValue)
        gDirection = GetEntries(INISettings.gvarExp(1).szValue)
        gNRef = GetEntries(INISettings.gvarExp(2).szValue)
        gARef = GetEntries(INISettings.gvarExp(3).szValue)
        gATarget = GetEntries(INISettings.gvarExp(4).szValue)
        gRoving = GetEntries(INISettings.gvarExp(5).szValue)
    End Sub

    ' A variable's entries, separated by ";"; an empty array when it is empty.
    Private Function GetEntries(ByVal szValue As String) As String()
        Dim szEntries() As String = New String() {}
        Dim i As Integer
        If Len(Trim(szValue)) Then szEntries = Split(szValue, ";")
        For i = 0 To UBound(szEntries)
            szEntries(i) = Trim(szEntries(i))
        Next
        GetEntries = szEntries
    End Function

End Module
