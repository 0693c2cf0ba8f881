' Builds the MQTT association table page section: one function renders the HTML header row and one
' routine prepares shared state before handing off to a direction-specific builder. The header
' reads the module-level sort key sSort, the direction flag sDirection and the two column-option
' flags, so their current values decide both the column count and which sort button appears
' highlighted. BuildAssociationTable resets the display counters and gathers the Refs of every
' send-dictionary entry with a non-empty Source into NonPluginSubscriptionList. It then calls
' BuildAssociationTableForward when sDirection is empty and BuildAssociationTableReverse
' otherwise.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler

Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    'tempory save of the size of the association table

    Private Function AssociationTableHeader() As String
        Dim stb As New StringBuilder
        Dim sSortBuild As String
        Dim kButton As clsJQuery.jqButton
        Dim iNumberColumns As Integer
        Try
            ' The column count must equal the number of cells appended below: one sort-indicator
            ' cell, five fixed sort buttons and LastDate make 7. History and Chart add 2 to make
            ' 9, and the two reject cells add 2 more, so both options give 11.
            iNumberColumns = 7
            If gHandDcheckboxes Then iNumberColumns = 9
            If gRandOcheckboxes Then iNumberColumns += 2
            stb.Append("<tr>" & hsCommon.FormatCell("Association Table for Auto Association of MQTT Topic and HS Device", "tableheader", iNumberColumns.ToString, "Center"))
            stb.Append("</tr><tr>") 'after the title, we are going to have the header data

            ' An empty sDirection is the same condition BuildAssociationTable uses to choose the
            ' forward builder, so "/\" marks forward order and "\/" marks reverse.
            If sDirection = "" Then
                sSortBuild = "/\"
            Else
                sSortBuild = "\/"
            End If

            'Have the sort characters appear for up and down on the first of the table header
            stb.Append(hsCommon.FormatCell(sSortBuild, "tableheader", "1", "Center"))

            'Depending on the setup for the assocition table there are two customizable colums that will appear after the first column
            If gRandOcheckboxes Then
                stb.Append(hsCommon.FormatCell(ObsoleteHeader, "tableheader", "1", "Center"))
                ' Each sort button shows its label in upper case only when sSort names that
                ' column, so exactly one button stands out. For example, sSort = "Topic" renders
                ' "TOPIC" while the others stay lower case.
                If sSort = "Reject" Then
                    sSortBuild = "R"
                Else
                    sSortBuild = "r"
                End If
                ' Every button id is MyPageId plus a "Sort" suffix, so the page's postback
                ' handling can tell which column was clicked.
                kButton = New clsJQuery.jqButton(MyPageId & "SortReject", sSortBuild, "MQTT Setup", False)
                kButton.toolTip = "Sort on Reject"
                stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            End If

            If sSort = "Express" Then
                sSortBuild = "E"
            Else
                sSortBuild = "e"
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortExpress", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Express"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            If sSort = "Accept" Then
                sSortBuild = "A"
            Else
                sSortBuild = "a"
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortAccept", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Associate"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            If sSort = "Ref" Then
                sSortBuild = "Ref".ToUpper
            Else
                sSortBuild = "Ref".ToLower
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortRef", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Device Reference"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            If sSort = "Topic" Then
                sSortBuild = "Topic".ToUpper
            Else
                sSortBuild = "Topic".ToLower
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortTopic", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Topic"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            If sSort = "Payload" Then
                sSortBuild = "Payload".ToUpper
            Else
                sSortBuild = "Payload".ToLower
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortPayload", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Payload"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            If gHandDcheckboxes Then
                If sSort = "History" Then
                    sSortBuild = "H"
                Else
                    sSortBuild = "h"
                End If
                kButton = New clsJQuery.jqButton(MyPageId & "SortHistory", sSortBuild, "MQTT Setup", False)
                kButton.toolTip = "Sort on History"
                stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
                ' The Chart button uses the letter D rather than C, but its id still ends in
                ' SortChart.
                If sSort = "Chart" Then
                    sSortBuild = "D"
                Else
                    sSortBuild = "d"
                End If
                kButton = New clsJQuery.jqButton(MyPageId & "SortChart", sSortBuild, "MQTT Setup", False)
                kButton.toolTip = "Sort on Chart"
                stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))
            End If
            If sSort = "LastDate" Then
                sSortBuild = "LastDate".ToUpper
            Else
                sSortBuild = "LastDate".ToLower
            End If
            kButton = New clsJQuery.jqButton(MyPageId & "SortLastDate", sSortBuild, "MQTT Setup", False)
            kButton.toolTip = "Sort on Last Date"
            stb.Append(hsCommon.FormatCell(kButton.Build, "tableheader", "1", "Center"))

            stb.Append("</tr>")
            sSortBuild = stb.ToString() 'reuse the variable
            stb = Nothing

        Catch ex As Exception
            ' On any error the header is replaced by an empty string, so the table is drawn
            ' without a header row rather than failing the page.
            hsCommon.hsWritelogEx("zalreVex Debug", "AssociationTableHeader", ex.Message)
            sSortBuild = ""
        End Try
        Return sSortBuild
    End Function

    Private Sub BuildAssociationTable()
        Dim iCount As Integer
        Dim MQTTMessage As MqttReport
        Try
            'reset some variable to the default 
            iDisplayRow = 0
            ' The availability flag and size are cleared before the rebuild, so any reader sees an
            ' empty table until the builder repopulates them.
            bAssociationTableAvailable = False
            iAssocTableSize = 0
            ' The busy counter is raised around the scan of MQTTSendDictionary and lowered
            ' afterwards; it is clamped so it never drops below zero.
            MQTTSendDictionary_Busy += 1
            ' The scan is tried up to 11 times (0 To 10). An exception during enumeration, such as
            ' the dictionary changing mid-loop, is logged and the loop starts over with a freshly
            ' cleared list. Exit For ends the retries after the first complete pass.
            For iCount = 0 To 10
                NonPluginSubscriptionList.Clear()
                Try
                    'We know that the plugin subscribes to all of its topics so let's remove all topics recieved from the plugin
                    For Each MQTTMessage In MQTTSendDictionary.Values
                        ' Only messages with a non-empty Source contribute a Ref. The Contains
                        ' check keeps each Ref once, even when several messages share it.
                        If MQTTMessage.Source <> "" Then
                            If NonPluginSubscriptionList.Contains(MQTTMessage.Ref) = False Then NonPluginSubscriptionList.Add(MQTTMessage.Ref)
                        End If
                    Next
                    Exit For
                Catch ex As Exception
                    hsCommon.hsWritelogEx("zalreVex Debug", "BuildAssociationTable Send1", ex.Message)
                End Try
            Next
            MQTTSendDictionary_Busy -= 1
            If MQTTSendDictionary_Busy < 0 Then MQTTSendDictionary_Busy = 0
            If sDirection = "" Then 'Start with the forward direction first
                BuildAssociationTableForward()
            Else
                BuildAssociationTableReverse()
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx("zalreVex Debug", "AssociationTable", ex.Message)
        End Try
    End Sub

End Class
