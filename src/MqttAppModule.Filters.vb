' Loads filter lists from the INI file into fixed-length global arrays, and cleans up user-entered
' settings. InitFilters and InitHistoryFilters fill each array slot from a numbered key in the
' General section, with double quotes stripped. The remaining routines apply minimums to the queue
' settings and replace malformed time or history-date strings with defaults.
Imports HomeSeerAPI

Partial Module MqttAppModule

    Sub InitFilters()
        Dim sTemp As String
        Dim i As Integer, l As Integer

        For i = 1 To gFilter.Length
            ' INI keys are numbered from 1 while array slots start at 0, so key i fills slot i-1;
            ' a missing key leaves an empty string.
            sTemp = Replace(hs.GetINISetting("General", SEGMENTFILTER & i, "", MQTT_INI_FILE), """", "")
            gFilter(i - 1) = sTemp
        Next

        For l = 1 To gDeviceFilter.Length
            sTemp = Replace(hs.GetINISetting("General", DEVICEFILTER & l, "", MQTT_INI_FILE), """", "")
            gDeviceFilter(l - 1) = sTemp
        Next

    End Sub

    Sub InitHistoryFilters()
        Dim sTemp As String
        Dim i As Integer

        For i = 1 To gHistoryFilter.Length
            sTemp = Replace(hs.GetINISetting("General", HISTORYFILTER & i, "", MQTT_INI_FILE), """", "")
            gHistoryFilter(i - 1) = sTemp
        Next
    End Sub

    Sub DepthInput(s As String)
        If IsNumeric(s) Then
            ' Non-numeric input keeps the previous depth, and the floor below is still applied.
            gReceiveQueueDepth = s
        End If
        If gReceiveQueueDepth < "2" Then gReceiveQueueDepth = "2"
    End Sub

    Sub IntervalInput(s As String)
        If IsNumeric(s) Then
            gReceiveQueueInterval = s
        End If
        ' The interval never ends below 10.
        If gReceiveQueueInterval < 10 Then gReceiveQueueInterval = 10
    End Sub

    Function GoodTimes(ByVal sTime As String) As String
        Dim bValid As Boolean
        Dim sArr As String()
        ' "07:30" has two numeric parts and is returned unchanged, while "7" or "ab:30" becomes
        ' "00:00"; ranges are not checked, so "99:99" passes.
        sArr = Split(sTime, ":")
        If sArr.Length = 2 Then
            bValid = IsNumeric(sArr(0)) AndAlso IsNumeric(sArr(1))
            If bValid Then
                Return (sTime)
            End If
        End If
        Return ("00:00")
    End Function

    Function GoodHistoryDates(ByVal sValue As String) As String
        Dim sDateArr As String()
        Dim dDate1 As DateTime

        ' Empty input passes through unchanged rather than being given a default range.
        If sValue = "" Then
            Return (sValue)
        End If

        sDateArr = Split(sValue, ",")
        If sDateArr.Length = 1 Then
            If IsDate(sValue) Then
                Return (sValue)
            Else
                ' A single value that is not a date becomes a range from gDaysOfHistory days
                ' before now up to today.
                dDate1 = DateAdd(DateInterval.Day, -gDaysOfHistory, Now)
                Return (dDate1.ToShortDateString & "," & Now.ToShortDateString)
            End If
        Else 'sDateArr.Length greater than 1
            ' Only the first two comma-separated parts are checked, and any extra parts are kept
            ' in the returned value.
            If IsDate(sDateArr(0)) Then
                If IsDate(sDateArr(1)) Then
                    Return (sValue)
                Else
                    ' A valid start with an invalid end keeps the start and replaces the end with
                    ' today.
                    Return (sDateArr(0) & "," & Now.ToShortDateString)
                End If
            Else
                dDate1 = DateAdd(DateInterval.Day, -gDaysOfHistory, Now)
                Return (dDate1.ToShortDateString & "," & Now.ToShortDateString)
            End If
        End If
    End Function

End Module
