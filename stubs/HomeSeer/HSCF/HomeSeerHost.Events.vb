' Stand-in for the HomeSeer server (not the real HomeSeer): its events, and a form to call
' PluginFunction. An event has one plug-in trigger and one plug-in action: their strTrigActInfo
' (UID, evRef = the event's ref, TANumber, DataIn) are kept in HostData.Triggers and .Actions and
' saved with SaveEventsDevices after each change.
' GET /Events lists the events; /Events?new=1&trigger=T&action=A makes one and shows it;
' /Events?event=N shows the plug-in's TriggerBuildUI and ActionBuildUI (sUnique "_evN_t" and
' "_evN_a"), each in a form whose fields are all posted to page "Events" when one changes (the
' plug-in's ProcessPostUI reads all of a part's fields from one post). The post goes to
' TriggerProcessPostUI or ActionProcessPostUI, whose DataOut becomes the part's DataIn (an error
' in sResult is shown and nothing is kept). TriggerFire runs the actions of the event evRef names
' through HandleAction and logs it. GET /PluginFunction?name=X&args=a|b|c calls PluginFunction
' with the text arguments (a String array) and shows the answer.

Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports HSCF.Scheduler
Imports HSCF.Serialization
Imports Scheduler.PageBuilderAndMenu

Namespace HSCF.Communication.ScsServices.Service

    Partial Public Class HomeSeerHost

        Private ReadOnly mActionQueue As New CallbackQueue("HomeSeer event actions")

        ' A change in a trigger's or action's form posts all of that form's fields together, and
        ' the answer's divs and popmessages are applied.
        Private Const PART_SCRIPT As String = "<script>
document.addEventListener('change', function(ev){
  var f = ev.target.form;
  if (!f || !f.hasAttribute('data-part')) return;
  var x = new XMLHttpRequest();
  x.open('POST', '/Events', true);
  x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
  x.onload = function(){
    var r = JSON.parse(x.responseText);
    for (var id in r.divs) { var el = document.getElementById(id); if (el) el.innerHTML = r.divs[id]; }
    for (var i = 0; i < r.commands.length; i++) if (r.commands[i][0] == 'popmessage') alert(r.commands[i][1]);
  };
  x.send(new URLSearchParams(new FormData(f)).toString());
});
</script>"

        ''' <summary>Serves /Events and /PluginFunction; False for any other page.</summary>
        Private Function ServeEvents(ctx As HttpListenerContext, name As String) As Boolean
            Dim query As NameValueCollection = System.Web.HttpUtility.ParseQueryString(ctx.Request.Url.Query)
            If name = "Events" AndAlso ctx.Request.HttpMethod = "POST" Then
                Dim body As String
                Using r As New IO.StreamReader(ctx.Request.InputStream, Utf8)
                    body = r.ReadToEnd()
                End Using
                Reply(ctx, 200, "text/plain; charset=utf-8", Utf8.GetBytes(EventsPost(body)))
            ElseIf name = "Events" Then
                Reply(ctx, 200, "text/html; charset=utf-8", Utf8.GetBytes(EventsPage(query)))
            ElseIf name = "PluginFunction" Then
                Reply(ctx, 200, "text/html; charset=utf-8", Utf8.GetBytes(PluginFunctionPage(query)))
            Else
                Return False
            End If
            Return True
        End Function

        ''' <summary>The named plug-in, or the first one that connected when no name is given.</summary>
        Private Function PluginNamed(name As String) As IPlugInAPI
            If Not String.IsNullOrEmpty(name) Then Return FindPlugin(name)
            SyncLock mPlugLock
                For Each p As IPlugInAPI In mNamed.Values
                    Return p
                Next
            End SyncLock
            Return Nothing
        End Function

        Private Function PartOf(parts As List(Of PlugInTrigAct), evRef As Integer) As PlugInTrigAct
            SyncLock mDevLock
                Return parts.Find(Function(p) p.Info.evRef = evRef)
            End SyncLock
        End Function

        ''' <summary>Makes an event with the plug-in's trigger and action numbers; its ref is one
        ''' above the highest, and each part's UID one above the highest UID.</summary>
        Private Function NewEvent(plugin As IPlugInAPI, trigger As Integer, action As Integer) As Integer
            Dim evRef, uid As Integer
            SyncLock mDevLock
                For Each p As PlugInTrigAct In mData.Triggers.Concat(mData.Actions)
                    evRef = Math.Max(evRef, p.Info.evRef)
                    uid = Math.Max(uid, p.Info.UID)
                Next
                evRef += 1
                mData.Triggers.Add(New PlugInTrigAct With {.PlugInName = plugin.Name,
                    .Info = New IPlugInAPI.strTrigActInfo With {.UID = uid + 1, .evRef = evRef, .TANumber = trigger, .SubTANumber = -1}})
                mData.Actions.Add(New PlugInTrigAct With {.PlugInName = plugin.Name,
                    .Info = New IPlugInAPI.strTrigActInfo With {.UID = uid + 2, .evRef = evRef, .TANumber = action, .SubTANumber = -1}})
            End SyncLock
            SaveEventsDevices()
            WriteLog("Event", "Event " & evRef & " made: trigger " & trigger & " '" & plugin.TriggerName(trigger) & "', action " & action & " '" & plugin.ActionName(action) & "' of plug-in '" & plugin.Name & "'")
            Return evRef
        End Function

        ''' <summary>The event list and the form for a new event, or one event's trigger and action
        ''' UI (with the page script that posts the controls).</summary>
        Private Function EventsPage(query As NameValueCollection) As String
            Dim sb As New StringBuilder
            Dim plugin As IPlugInAPI = PluginNamed(query("plugin"))
            Dim evRef As Integer
            If plugin IsNot Nothing AndAlso query("new") <> "" Then
                Dim t, a As Integer
                If Integer.TryParse(query("trigger"), t) AndAlso Integer.TryParse(query("action"), a) AndAlso
                   t >= 1 AndAlso t <= plugin.TriggerCount AndAlso a >= 1 AndAlso a <= plugin.ActionCount Then
                    evRef = NewEvent(plugin, t, a)
                Else
                    sb.Append("<p>No such trigger or action number.</p>")
                End If
            Else
                Integer.TryParse(query("event"), evRef)
            End If
            Dim trig As PlugInTrigAct = PartOf(mData.Triggers, evRef)
            Dim act As PlugInTrigAct = PartOf(mData.Actions, evRef)
            If trig IsNot Nothing Then
                Dim tp As IPlugInAPI = FindPlugin(trig.PlugInName)
                Dim ap As IPlugInAPI = If(act Is Nothing, Nothing, FindPlugin(act.PlugInName))
                sb.Append("<h1>Event ").Append(evRef).Append("</h1><p><a href=""/Events"">All events</a></p>")
                If tp IsNot Nothing Then
                    sb.Append("<h2>Trigger: ").Append(Html(tp.TriggerName(trig.Info.TANumber))).Append("</h2><div id=""ev").Append(evRef).Append("_t"">").
                       Append(Html(tp.TriggerFormatUI(trig.Info))).Append("</div><form data-part onsubmit=""return false"">").Append(tp.TriggerBuildUI("_ev" & evRef & "_t", trig.Info)).Append("</form>")
                End If
                If ap IsNot Nothing Then
                    sb.Append("<h2>Action: ").Append(Html(ap.ActionName(act.Info.TANumber))).Append("</h2><div id=""ev").Append(evRef).Append("_a"">").
                       Append(Html(ap.ActionFormatUI(act.Info))).Append("</div><form data-part onsubmit=""return false"">").Append(ap.ActionBuildUI("_ev" & evRef & "_a", act.Info)).Append("</form>")
                End If
            Else
                sb.Append("<h1>Events</h1><table border=""1"" cellpadding=""3""><tr><th>Event</th><th>Trigger</th><th>Action</th></tr>")
                Dim trigs As List(Of PlugInTrigAct)
                SyncLock mDevLock
                    trigs = New List(Of PlugInTrigAct)(mData.Triggers)
                End SyncLock
                For Each t As PlugInTrigAct In trigs
                    Dim tp As IPlugInAPI = FindPlugin(t.PlugInName)
                    Dim a As PlugInTrigAct = PartOf(mData.Actions, t.Info.evRef)
                    Dim ap As IPlugInAPI = If(a Is Nothing, Nothing, FindPlugin(a.PlugInName))
                    sb.Append("<tr><td><a href=""/Events?event=").Append(t.Info.evRef).Append(""">").Append(t.Info.evRef).Append("</a></td><td>").
                       Append(If(tp Is Nothing, "", Html(tp.TriggerFormatUI(t.Info)))).Append("</td><td>").
                       Append(If(ap Is Nothing, "", Html(ap.ActionFormatUI(a.Info)))).Append("</td></tr>")
                Next
                sb.Append("</table>")
                If plugin IsNot Nothing Then
                    sb.Append("<h2>New event</h2><form action=""/Events"" method=""get""><input type=""hidden"" name=""new"" value=""1"">")
                    sb.Append("<input type=""hidden"" name=""plugin"" value=""").Append(Html(plugin.Name)).Append(""">Trigger <select name=""trigger"">")
                    For i As Integer = 1 To plugin.TriggerCount
                        sb.Append("<option value=""").Append(i).Append(""">").Append(Html(plugin.TriggerName(i))).Append("</option>")
                    Next
                    sb.Append("</select> Action <select name=""action"">")
                    For i As Integer = 1 To plugin.ActionCount
                        sb.Append("<option value=""").Append(i).Append(""">").Append(Html(plugin.ActionName(i))).Append("</option>")
                    Next
                    sb.Append("</select> <input type=""submit"" value=""Make event""></form>")
                End If
                sb.Append("<p><a href=""/PluginFunction"">Call PluginFunction</a></p>")
            End If
            Return GetPageHeader("Events", "Events", "", "", False, False, False, False, False) & sb.ToString & PART_SCRIPT & GetPageFooter(False)
        End Function

        ''' <summary>A post of the Events page: each control name ends in the sUnique of an event's
        ''' trigger ("_evN_t") or action ("_evN_a"); its fields go to that part's ProcessPostUI.
        ''' Answers with the part's new FormatUI text (div "evN_t"/"evN_a") or the error.</summary>
        Private Function EventsPost(body As String) As String
            Dim posted As NameValueCollection = System.Web.HttpUtility.ParseQueryString(body)
            Dim groups As New Dictionary(Of String, NameValueCollection)
            For Each key As String In posted.AllKeys
                If key Is Nothing Then Continue For
                Dim m As Match = Regex.Match(key, "_ev(\d+)_([ta])$")
                If Not m.Success Then Continue For
                Dim g As String = m.Groups(1).Value & "_" & m.Groups(2).Value
                If Not groups.ContainsKey(g) Then groups(g) = New NameValueCollection
                groups(g).Add(key, posted(key))
            Next
            Dim pb As New clsPageBuilder("Events")
            For Each kv As KeyValuePair(Of String, NameValueCollection) In groups
                Dim evRef As Integer = CInt(kv.Key.Split("_"c)(0))
                Dim isTrigger As Boolean = kv.Key.EndsWith("_t")
                Dim part As PlugInTrigAct = PartOf(If(isTrigger, mData.Triggers, mData.Actions), evRef)
                Dim plugin As IPlugInAPI = If(part Is Nothing, Nothing, FindPlugin(part.PlugInName))
                If plugin Is Nothing Then
                    pb.pageCommands.Add("popmessage", "No event " & evRef)
                    Continue For
                End If
                Dim ret As IPlugInAPI.strMultiReturn = If(isTrigger, plugin.TriggerProcessPostUI(kv.Value, part.Info), plugin.ActionProcessPostUI(kv.Value, part.Info))
                If Not String.IsNullOrEmpty(ret.sResult) Then
                    pb.pageCommands.Add("popmessage", ret.sResult)
                    WriteLog("Event", "Event " & evRef & ": the plug-in refused the post: " & ret.sResult)
                    Continue For
                End If
                SyncLock mDevLock
                    part.Info.DataIn = ret.DataOut
                End SyncLock
                SaveEventsDevices()
                Dim text As String = If(isTrigger, plugin.TriggerFormatUI(part.Info), plugin.ActionFormatUI(part.Info))
                pb.divToUpdate.Add("ev" & kv.Key, Html(text))
                WriteLog("Event", "Event " & evRef & If(isTrigger, " trigger: ", " action: ") & text)
            Next
            Return pb.postBackProc("Events", body, WEB_USER, WEB_USER_RIGHTS)
        End Function

        ''' <summary>Logs the fired trigger and runs the actions of the event info.evRef names through
        ''' HandleAction, one after another on a thread of their own.</summary>
        Public Sub TriggerFire(plugInName As String, info As IPlugInAPI.strTrigActInfo) Implements IAppCallbackAPI.TriggerFire
            Dim what As String = "Plug-in '" & plugInName & "' fired trigger " & info.TANumber & "." & info.SubTANumber & " (UID " & info.UID & ") of event " & info.evRef
            If PartOf(mData.Triggers, info.evRef) Is Nothing Then
                WriteLog("Event", what & ": there is no such event")
                Return
            End If
            WriteLog("Event", what)
            Dim act As PlugInTrigAct = PartOf(mData.Actions, info.evRef)
            Dim plugin As IPlugInAPI = If(act Is Nothing, Nothing, FindPlugin(act.PlugInName))
            If plugin Is Nothing Then Return
            Dim actInfo As IPlugInAPI.strTrigActInfo = act.Info
            mActionQueue.Enqueue(Sub()
                                     Dim ok As Boolean = plugin.HandleAction(actInfo)
                                     WriteLog("Event", "Event " & info.evRef & " ran action " & actInfo.TANumber & " (UID " & actInfo.UID & "): HandleAction returned " & ok.ToString)
                                 End Sub)
        End Sub

        ''' <summary>A form for PluginFunction; with name given, calls it with args split at "|"
        ''' (no args: an empty array) and shows the answer in span "answer".</summary>
        Private Function PluginFunctionPage(query As NameValueCollection) As String
            Dim plugin As IPlugInAPI = PluginNamed(query("plugin"))
            Dim name As String = If(query("name"), "")
            Dim args As String = If(query("args"), "")
            Dim sb As New StringBuilder(GetPageHeader("PluginFunction", "PluginFunction", "", "", False, False, False, False, False))
            sb.Append("<h1>PluginFunction</h1><form action=""/PluginFunction"" method=""get"">Function <input name=""name"" value=""").Append(Html(name)).
               Append(""" size=""30""> Arguments, separated by | <input name=""args"" value=""").Append(Html(args)).Append(""" size=""60""> <input type=""submit"" value=""Call""></form>")
            If plugin IsNot Nothing AndAlso name <> "" Then
                Dim parms As String() = If(args = "", New String() {}, args.Split("|"c))
                Dim answer As Object = plugin.PluginFunction(name, parms)
                Dim text As String
                If answer Is Nothing Then
                    text = "Nothing"
                ElseIf TypeOf answer Is Array AndAlso Not TypeOf answer Is String Then
                    Dim items As New List(Of String)
                    For Each o As Object In DirectCast(answer, Array)
                        items.Add(If(o Is Nothing, "Nothing", o.ToString))
                    Next
                    text = "{" & String.Join(", ", items) & "}"
                Else
                    text = answer.ToString
                End If
                WriteLog("PluginFunction", "'" & plugin.Name & "' " & name & "(" & args & ") returned " & text)
                sb.Append("<p>Answer: <span id=""answer"">").Append(Html(text)).Append("</span></p>")
            End If
            sb.Append(GetPageFooter(False))
            Return sb.ToString
        End Function

    End Class

End Namespace
