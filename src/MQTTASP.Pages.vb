' Builds the HTML for the MQTT setup pages: a tabbed main page, a popup edit page, and chart or
' payload views, chosen from the query string. GetPagePlugin hands every request to MqttPage,
' which picks a builder by searching the query string. The main page and the edit popup both reset
' the page builder, add a header, register an AJAX post handler and append body content before
' BuildPage returns the finished HTML. They also set the shared edit state (iEditRef, sEditTopic)
' that later handlers such as UpdateEditSub read. The main page clears that state, and the popup
' sets it from its Edit parameter.
Imports System.Text
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI
Imports System.Collections.Specialized

Partial Friend Class MQTTASP
   Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Globals"
#End Region

#Region "EditEntry"
   ''' <summary>
   ''' Queues replacement HTML for each edit-form field into divToUpdate, keyed by div id. The
   ''' values come from the MqttReport stored under the subscribe topic. Fields that need a device
   ''' are added only when the report's ref names an existing device.
   ''' </summary>
   Private Sub UpdateEditSub(sSource As String)

      'This sub handles updating entry fields on the edit form
      'The dataUpdateEdit value ni the query string is set to the name of the field.
      'The value in the query string contains the value to set the field to in the edit table

      Try
         ' sEditTopic is assigned before any check, so it holds the requested topic even when the
         ' early exits below are taken.
         sEditTopic = sSource

         ' VSPUpdateList is emptied on every call, including the empty-source and unknown-topic
         ' exits.
         VSPUpdateList.Clear()

         ' An empty source clears the sub table instead of filling fields.
         If (sSource = "") Then
            ClearSubTable()
            Exit Sub
         End If

         If (Not MQTTReceiveDictionary.ContainsKey(sEditTopic)) Then
            Exit Sub
         End If

         Dim MyReport As MqttReport = MQTTReceiveDictionary(sEditTopic)

         divToUpdate.Add("SubSourceEntry", SubSourceEntry(MyReport.Source))
         ' Regex is read at indexes 0, 1 and 2 as pattern, replace and extract, so it must hold at
         ' least three elements.
         divToUpdate.Add("SubPatternEntry", SubPatternEntry(MyReport.Regex(0)))
         divToUpdate.Add("SubReplaceEntry", SubReplaceEntry(MyReport.Regex(1)))
         divToUpdate.Add("SubExtractEntry", SubExtractEntry(MyReport.Regex(2)))

         Dim sRef As String = ""

         ' Without an existing device only the four text fields above are queued, and SubRefEntry
         ' below gets an empty ref.
         If hs.DeviceExistsRef(MyReport.Ref) Then
            ' iEditRef changes only here, so an unknown device leaves the previous ref in place.
            iEditRef = MyReport.Ref
            Dim MyDevice As Scheduler.Classes.DeviceClass = hs.GetDeviceByRef(MyReport.Ref)

            sRef = MyReport.Ref.ToString

            divToUpdate.Add("SubTopicEntry", SubTopicEntry(MyReport.Topic))
            divToUpdate.Add("SubTypeEntry", SubTypeEntry(MyReport.Ref, MyReport.Payload))
            divToUpdate.Add("SubMiscEntry", SubMiscEntry(MyReport.Misc))

            Dim iParent As Integer = 0
            Dim sParentRef As String = ""

            ' A parent ref is shown only for a child device with at least one association. The
            ' first associated device is then taken as the parent.
            If (MyDevice.AssociatedDevices_Count(hs) > 0) AndAlso (MyDevice.Relationship(hs) = Enums.eRelationship.Child) Then
               iParent = 1
            End If

            ' iParent is an Integer tested as a Boolean, so any nonzero value counts as True.
            If (iParent) Then
               Dim iAssociated() As Integer = MyDevice.AssociatedDevices(hs)
               sParentRef = iAssociated(0).ToString
            End If

            divToUpdate.Add("SubParentEntry", SubParentEntry(sParentRef))

            divToUpdate.Add("SubVGPEntry", SubVGPEntry())
            divToUpdate.Add("SubPayloadEntry", SubPayloadEntry(MyReport.Template))
            divToUpdate.Add("SubQOSEntry", SubQOSEntry(MyReport.QOS))
            divToUpdate.Add("SubRetainEntry", SubRetainEntry(MyReport.Retain))

            Dim MyTransform As Transform = MyReport.Transform
            divToUpdate.Add("SubLowPassEntry", SubLowPassEntry(MyTransform.FilterSensitivity.ToString))
            ' CInt rounds the interval to the nearest integer, with halves going to the even
            ' number, so 2.5 shows as 2 and 3.5 as 4.
            divToUpdate.Add("SubRateEntry", SubRateEntry(MyTransform.RateDevice.ToString, MyTransform.RateSensitivity.ToString, CInt(MyTransform.RateInterval).ToString))
            divToUpdate.Add("SubExpressionEntry", SubExpressionEntry(MyTransform.Expression))
            divToUpdate.Add("SubAccumEntry", SubAccumEntry(MyTransform.AccumDevice.ToString, MyTransform.AccumReset.ToString))
            MyTransform = Nothing

            ' The manual-entry fields are refreshed with the same ref and topic so both forms
            ' agree.
            divToUpdate.Add("ManRefEntry", ManRefEntry(sRef))
            divToUpdate.Add("ManSourceEntry", ManSourceEntry(sEditTopic))

         End If

         divToUpdate.Add("SubRefEntry", SubRefEntry(sRef))

         MyReport = Nothing

      Catch ex As Exception
         ' Errors are logged and not rethrown, so any divs already queued stay in divToUpdate.
         hsCommon.hsWritelogEx("zalreVex", "UpdateEditSub " & sSource, ex.Message)
      End Try

   End Sub
#End Region

#Region "Pages"

   ''' <summary>
   ''' The page name, user and rights are not used; only the query string decides what is built.
   ''' </summary>
   Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String
      Return MqttPage(queryString)
   End Function

   ''' <summary>
   ''' Checks run in order on plain substrings, so a query containing both "Edit" and "Chart" opens
   ''' the edit table, and "Chart=1&amp;Payload=1" builds a chart file.
   ''' </summary>
   Private Function MqttPage(ByVal sQueryString As String) As String

      Try
         ' bPageBuilt is set before dispatch, so it is true even if a builder then fails.
         bPageBuilt = True

         If InStr(sQueryString, "Edit") > 0 Then
            Return BuildEditTable(sQueryString)
         ElseIf InStr(sQueryString, "Chart") > 0 Then
            Return BuildChart(sQueryString, "Chart", ReturnTypes.Filename)
         ElseIf InStr(sQueryString, "Payload") > 0 Then
            Dim MySource As String = BuildChart(sQueryString, "Payload", ReturnTypes.HTML)
            ' The payload view is wrapped in a minimal HTML document around the HTML returned by
            ' BuildChart.
            Return "<HTML><body>" & MySource & "</body></HTML>"
         Else
            Return BuildMainPage()
         End If

      Catch ex As Exception
         hsCommon.hsWritelogEx("zalreVex", "MQTT_PAGE", ex.Message)
         ' On failure the caller receives the error text instead of a page.
         MqttPage = " Oops " & ex.Message
      End Try

   End Function

   ''' <summary>
   ''' Rebuilds the lookup dictionaries only when a flag asks for it. A segment or send flag
   ''' triggers a single BuildSegmentDictionaries call, and each flag is cleared before its rebuild
   ''' runs.
   ''' </summary>
   Private Sub CheckFilterRebuild()
      If gSegmentRebuildNeeded OrElse gSendRebuildNeeded Then
         gSegmentRebuildNeeded = False
         gSendRebuildNeeded = False
         BuildSegmentDictionaries()
      End If
      If gDeviceRebuildNeeded Then
         gDeviceRebuildNeeded = False
         BuildDeviceDictionary(Nothing)
      End If
   End Sub

   Private Function BuildMainPage() As String
      Try
         If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "Page Timing Start")

         ' The sort keys and directions are copied from the globals into page fields so the tables
         ' on this page sort the same way as before.
         sDirection = gMQTTSortDirection
         sSort = gMQTTSortKey
         pSort = gPriorSortKey
         sHistDirection = gMQTTHistSortDirection
         sHistSort = gMQTTHistSortKey
         pHistSort = gPriorHistSortKey
         ' The Pub List tab shows the stored substitutions; publishing uses the page's copy.
         gPublistSubstitution.CopyTo(arrPublistSubstitution, 0)

         ' A ref of -1 and an empty topic mean that no entry is selected on the main page.
         iEditRef = -1
         sEditTopic = ""

         reset()
         AddHeader(hs.GetPageHeader("MQTT Setup", "MQTT Setup", "", "", False, True, False, False, False))
         ' The main page refreshes every 2000 ms, slower than the 500 ms edit popup.
         RefreshIntervalMilliSeconds = 2000

         ' The rebuild runs before FormatScreen so the tabs render from current dictionaries.
         CheckFilterRebuild()

         Dim fsg As New System.Text.StringBuilder
         FormatScreen(fsg)

         Dim ReturnString As String = fsg.ToString
         fsg = Nothing
         AddBody(ReturnString)
         AddFooter(hs.GetPageFooter(False))
         ' The default footer is suppressed because the host footer was already added.
         suppressDefaultFooter = True

         If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "Page Timing End")
         Return BuildPage()

      Catch ex As Exception
         hsCommon.hsWritelogEx("zalreVex", "MQTTASP", ex.Message)
      End Try
      ' An empty string is returned when the page could not be built.
      Return ""
   End Function

#End Region

   ''' <summary>
   ''' Appends the popup scripts, the form helpers and the full tab set to fsg. One StringBuilder is
   ''' reused for every tab and cleared before each one. With no broker set, General comes first and
   ''' is the default tab; otherwise it follows Pub List and Associations is the default.
   ''' </summary>
   Private Sub FormatScreen(ByVal fsg As System.Text.StringBuilder)

      Try
         Dim Tabs As New clsJQuery.jqTabs(MyPageId & "tab1id", "MQTT Setup")
         With fsg
            ' Registers the AJAX post that sends updatecounts back to this page.
            .Append(AddAjaxHandlerPost(MyPageId & "updatecounts=", "MQTT Setup"))
            .Append(PluginPopup)
            .Append(NonPluginPopup)
            .Append(ChartPopup)
            .Append("<SCRIPT LANGUAGE=""JavaScript"">")
            .Append("function RefreshPage(){location.reload(true);}")
            .Append("function SubmitSort(){document.sort.submit();}")
            .Append("function SubmitCommand(){document.control.submit();}")
            .Append("function SubmitForm() {")
            .Append("  SubmitCommand();")
            ' SubmitForm submits the control form at once and the sort form 5000 ms later.
            .Append("  setTimeout(""SubmitSort()"",5000);}")
            ' ClearSubmit copies the clicked button's value and name into hidden fields before
            ' submitting, so the server can tell which button was pressed.
            .Append("function ClearSubmit(button) {")
            .Append("  document.control.clientvalue.value = button.value;")
            .Append("  document.control.clientinput.value = button.name;")
            .Append("  document.control.submit();}")
            .Append("</script>")
            .Append(vbCrLf)
            .Append("<form id='help' target = '_blank' action='zalreVex/zalreVex.pdf'></form>")

            Dim NewFsg As New StringBuilder

            ' No broker configured: the General tab is placed first so setup starts there.
            If (gMQTTBroker = "") Then
               Dim Tab2 As New clsJQuery.Tab
               Tab2.tabTitle = "General"
               GeneralSetup(NewFsg)
               Tab2.tabContent = NewFsg.ToString
               Tabs.tabs.Add(Tab2)
            End If

            Dim Tab1 As New clsJQuery.Tab
            Tab1.tabTitle = "Associations"
            NewFsg.Clear()
            AddAssociations(NewFsg)
            Tab1.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab1)

            Dim Tab4 As New clsJQuery.Tab
            Tab4.tabTitle = "Edit/Add"
            NewFsg.Clear()
            NewFsg.Append(DivStart("EditPage", ""))
            AddEditEntry(NewFsg, Nothing)
            NewFsg.Append(DivEnd)
            Tab4.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab4)

            Dim Tab3 As New clsJQuery.Tab
            Tab3.tabTitle = "Pub List"
            NewFsg.Clear()
            AddPubList(NewFsg)
            Tab3.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab3)

            ' A configured broker moves General after Pub List.
            If (gMQTTBroker <> "") Then
               Dim Tab2 As New clsJQuery.Tab
               Tab2.tabTitle = "General"
               NewFsg.Clear()
               GeneralSetup(NewFsg)
               Tab2.tabContent = NewFsg.ToString
               Tabs.tabs.Add(Tab2)
            End If

            Dim Tab5 As New clsJQuery.Tab
            Tab5.tabTitle = "Statistics"
            NewFsg.Clear()
            AddStatistics(NewFsg)
            Tab5.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab5)

            Dim Tab7 As New clsJQuery.Tab
            Tab7.tabTitle = "History"
            NewFsg.Clear()
            NewFsg.Append(DivStart("HistoryTab", ""))
            AddHistory(NewFsg)
            NewFsg.Append(DivEnd)
            Tab7.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab7)

            Dim Tab8 As New clsJQuery.Tab
            Tab8.tabTitle = "Chart"
            NewFsg.Clear()
            NewFsg.Append(DivStart("ChartTab", ""))
            AddChart(NewFsg)
            NewFsg.Append(DivEnd)
            Tab8.tabContent = NewFsg.ToString
            Tabs.tabs.Add(Tab8)

            If (gMQTTBroker = "") Then
               Tabs.defaultTab = "General"
            Else
               Tabs.defaultTab = "Associations"
            End If


            .Append(Tabs.Build())
            NewFsg = Nothing
         End With

      Catch ex As Exception
         hsCommon.hsWritelogEx("zalreVex", "FormatScreen", ex.Message)
      End Try
   End Sub

   ''' <summary>
   ''' Emits the ChartPopup script. Because the window is named "Payload", later calls load into the
   ''' same 740x540 window instead of opening new ones.
   ''' </summary>
   Function ChartPopup() As String
      Try
         Dim DivText As New StringBuilder
         With DivText
            .Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            .Append("function " & "ChartPopup(url){" & vbCrLf)
            .Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=740,height=540"";" & vbCrLf)
            .Append("  MyNewWindow=window.open(url,""Payload"",settings);}" & vbCrLf)
            .Append("</Script>")
            Dim Middle As String = DivText.ToString
            DivText = Nothing
            Return Middle
         End With
      Catch ex As Exception
         hsCommon.hsWritelog("zalreVex", "ChartPopup")
         Return ""
      End Try
   End Function

   ''' <summary>
   ''' Emits the NonPluginPopup script, which uses the "Edit1" window at 725x620.
   ''' </summary>
   Function NonPluginPopup() As String
      Try
         Dim DivText As New StringBuilder
         With DivText
            .Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            .Append("function " & "NonPluginPopup(url){" & vbCrLf)
            .Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=725,height=620"";" & vbCrLf)
            .Append("  MyNewWindow=window.open(url,""Edit1"",settings);}" & vbCrLf)
            .Append("</Script>")
            Dim Middle As String = DivText.ToString
            DivText = Nothing
            Return Middle
         End With
      Catch ex As Exception
         hsCommon.hsWritelog("zalreVex", "NonPluginPopup")
         Return ""
      End Try
   End Function

   ''' <summary>
   ''' Emits the PluginPopup script, which uses the taller "Edit2" window at 725x960.
   ''' </summary>
   Function PluginPopup() As String
      Try
         Dim DivText As New StringBuilder
         With DivText
            .Append("<SCRIPT LANGUAGE=""JavaScript"">" & vbCrLf)
            .Append("function " & "PluginPopup(url){" & vbCrLf)
            .Append("  settings=""toolbar=no,location=no,directories=no,status=no,menubar=no,scrollbars=yes,resizable=yes,width=725,height=960"";" & vbCrLf)
            .Append("  MyNewWindow=window.open(url,""Edit2"",settings);}" & vbCrLf)
            .Append("</Script>")
            Dim Middle As String = DivText.ToString
            DivText = Nothing
            Return Middle
         End With
      Catch ex As Exception
         hsCommon.hsWritelog("zalreVex", "PluginPopup")
         Return ""
      End Try
   End Function

   ''' <summary>
   ''' Builds the edit popup for the entry named by the Edit query parameter and sets the shared
   ''' edit state that the popup's handlers read.
   ''' </summary>
   Private Function BuildEditTable(ByVal sQueryString As String) As String
      Try

         Dim parts As System.Collections.Specialized.NameValueCollection
         parts = HttpUtility.ParseQueryString(sQueryString)

         ' A missing Edit parameter gives Nothing, which fails both checks below and leaves the
         ' edit state unchanged.
         sEditSelect = parts("Edit")
         ' The popup's handlers edit the entry it was opened for: a ref opens its send entry or
         ' its plug-in topic, any other text a subscribe topic.
         If IsNumeric(sEditSelect) Then
            ' For example, "Edit=12" gives ref 12. If neither dictionary holds 12, sEditTopic
            ' keeps whatever value it had before.
            iEditRef = CInt(sEditSelect)
            If MQTTSendDictionary.ContainsKey(iEditRef) Then
               sEditTopic = MQTTSendDictionary(iEditRef).Source
            ElseIf MQTTReceiveRefDictionary.ContainsKey(iEditRef) Then
               sEditTopic = MQTTReceiveRefDictionary(iEditRef)
            End If
         ElseIf sEditSelect <> "" AndAlso MQTTReceiveDictionary.ContainsKey(sEditSelect) Then
            sEditTopic = sEditSelect
            iEditRef = MQTTReceiveDictionary(sEditSelect).Ref
         End If
         ' bEditPopup marks that the page being served is the popup.
         bEditPopup = True

         reset()
         AddHeader(hs.GetPageHeader("MQTT Setup", "MQTT Setup", "", "", False, True, False, False, False))
         ' The popup refreshes every 500 ms.
         RefreshIntervalMilliSeconds = 500

         Dim Content As String = ""
         Dim ContentString As New StringBuilder

         ContentString.Append(DivStart("EditPage", ""))
         ' The popup posts editcounts, not the updatecounts used by the main page.
         ContentString.Append(AddAjaxHandlerPost(MyPageId & "editcounts=", "MQTT Setup"))

         AddEditEntry(ContentString, Nothing)
         Content = ContentString.ToString
         ContentString = Nothing
         AddBody(Content)
         suppressDefaultFooter = True

         ' No footer is added here, and the default footer is suppressed.
         Return BuildPage()

      Catch ex As Exception
         hsCommon.hsWritelogEx("zalreVex", "BuildEditTable", ex.Message)
         Return ""
      End Try
   End Function

End Class
