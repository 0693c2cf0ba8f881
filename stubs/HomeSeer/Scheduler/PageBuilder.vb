' Stand-in for HomeSeer's Scheduler library (Scheduler.dll): the page builder the plug-in's pages
' inherit. It makes plain HTML; the inline script BuildPage adds posts each control's change as
' "<name>=<value>" to "/" + page name and applies the JSON answer of postBackProc
' ({"divs":{"<div id>":"<inner html>",...},"commands":[["popmessage","text"],...]}).
Imports System.Text

Namespace Scheduler.PageBuilderAndMenu

    ''' <summary>Div id to its new inner HTML; adding an id again replaces the earlier HTML.</summary>
    Public Class DivUpdates
        Inherits Dictionary(Of String, String)

        Public Overloads Sub Add(ByVal divId As String, ByVal html As String)
            Me(divId) = html
        End Sub
    End Class

    ''' <summary>Commands for the page's script, in order: "popmessage" shows the text,
    ''' "executefunction" runs the text as script.</summary>
    Public Class PageCommands
        Inherits List(Of KeyValuePair(Of String, String))

        Public Overloads Sub Add(ByVal command As String, ByVal value As String)
            MyBase.Add(New KeyValuePair(Of String, String)(command, value))
        End Sub
    End Class

    Public Class clsPageBuilder

        Private ReadOnly mHeader As New StringBuilder
        Private ReadOnly mBody As New StringBuilder
        Private ReadOnly mFooter As New StringBuilder

        Public PageName As String
        Public divToUpdate As New DivUpdates
        Public pageCommands As New PageCommands
        ''' <summary>When above 0, the page posts each AddAjaxHandlerPost string this often.</summary>
        Public RefreshIntervalMilliSeconds As Integer
        ''' <summary>When False, BuildPage ends the page with a line naming the page.</summary>
        Public suppressDefaultFooter As Boolean

        Public Sub New(ByVal pageName As String)
            Me.PageName = pageName
        End Sub

        Public Shared Function DivStart(ByVal id As String, ByVal style As String) As String
            Dim s As String = "<div id=""" & HtmlAttr(id) & """"
            If Not String.IsNullOrEmpty(style) Then s &= " style=""" & HtmlAttr(style) & """"
            Return s & ">"
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function

        Public Sub AddHeader(ByVal html As String)
            mHeader.Append(html)
        End Sub

        Public Sub AddBody(ByVal html As String)
            mBody.Append(html)
        End Sub

        Public Sub AddFooter(ByVal html As String)
            mFooter.Append(html)
        End Sub

        ''' <summary>Empties header, body and footer and the pending updates, for a new build.</summary>
        Public Sub reset()
            mHeader.Length = 0
            mBody.Length = 0
            mFooter.Length = 0
            SyncLock divToUpdate
                divToUpdate.Clear()
                pageCommands.Clear()
            End SyncLock
        End Sub

        ''' <summary>Returns a hidden marker; the page's script posts <paramref name="data"/>
        ''' (form-encoded text such as "xyzupdatecounts=") to the page every
        ''' RefreshIntervalMilliSeconds.</summary>
        Public Function AddAjaxHandlerPost(ByVal data As String, ByVal page As String) As String
            Return "<span style=""display:none"" data-ajaxpost=""" & HtmlAttr(data) & """ data-ajaxpage=""" & HtmlAttr(page) & """></span>"
        End Function

        ''' <summary>The whole page: header, body, footer, and the script that posts the
        ''' controls and applies the answers.</summary>
        Public Function BuildPage() As String
            Dim head As String = mHeader.ToString
            Dim rest As String = mBody.ToString & mFooter.ToString
            If Not suppressDefaultFooter Then
                rest &= "<div style=""font-size:small;color:gray"">" & System.Web.HttpUtility.HtmlEncode(PageName) & "</div>"
            End If
            Dim page As String = head & rest
            Dim wrap As Boolean = page.IndexOf("<body", StringComparison.OrdinalIgnoreCase) < 0
            If wrap Then
                page = "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" &
                    System.Web.HttpUtility.HtmlEncode(PageName) & "</title></head><body>" & page & "</body></html>"
            End If
            Dim script As String = PageScript(RefreshIntervalMilliSeconds)
            Dim bodyEnd As Integer = page.LastIndexOf("</body>", StringComparison.OrdinalIgnoreCase)
            If bodyEnd < 0 Then Return page & script
            Return page.Insert(bodyEnd, script)
        End Function

        ''' <summary>The base answer to a post: the pending div updates and page commands as
        ''' JSON, which are then cleared.</summary>
        Public Overridable Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
            Dim sb As New StringBuilder("{""divs"":{")
            SyncLock divToUpdate
                Dim first As Boolean = True
                For Each kv As KeyValuePair(Of String, String) In divToUpdate
                    If Not first Then sb.Append(",")
                    first = False
                    sb.Append(JsonString(kv.Key)).Append(":").Append(JsonString(kv.Value))
                Next
                sb.Append("},""commands"":[")
                first = True
                For Each kv As KeyValuePair(Of String, String) In pageCommands
                    If Not first Then sb.Append(",")
                    first = False
                    sb.Append("[").Append(JsonString(kv.Key)).Append(",").Append(JsonString(kv.Value)).Append("]")
                Next
                sb.Append("]}")
                divToUpdate.Clear()
                pageCommands.Clear()
            End SyncLock
            Return sb.ToString
        End Function

        Friend Shared Function HtmlAttr(ByVal s As String) As String
            Return System.Web.HttpUtility.HtmlEncode(If(s, ""))
        End Function

        Friend Shared Function JsonString(ByVal s As String) As String
            Dim sb As New StringBuilder("""")
            For Each c As Char In If(s, "")
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ChrW(10) : sb.Append("\n")
                    Case ChrW(13) : sb.Append("\r")
                    Case ChrW(9) : sb.Append("\t")
                    Case "<"c, ">"c, "&"c : sb.Append("\u").Append(AscW(c).ToString("x4"))
                    Case Else
                        If AscW(c) < 32 OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                            sb.Append("\u").Append(AscW(c).ToString("x4"))
                        Else
                            sb.Append(c)
                        End If
                End Select
            Next
            Return sb.Append("""").ToString
        End Function

        ''' <summary>The page's script. Listeners sit on document, so controls in replaced divs
        ''' keep working. A control is any element with a data-page attribute.</summary>
        Private Shared Function PageScript(ByVal refreshMs As Integer) As String
            Return "<script>
(function(){
if (window.pbPost) return;
function post(page, body, done){
  var x = new XMLHttpRequest();
  x.open('POST', '/' + encodeURIComponent(page), true);
  x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
  x.onreadystatechange = function(){
    if (x.readyState != 4) return;
    if (x.status == 200) apply(x.responseText);
    if (done) done();
  };
  x.send(body);
}
function apply(text){
  var r;
  try { r = JSON.parse(text); } catch (e) { return; }
  if (!r || typeof r != 'object') return;
  var divs = r.divs || {};
  for (var id in divs) { var el = document.getElementById(id); if (el) el.innerHTML = divs[id]; }
  var cmds = r.commands || [];
  for (var i = 0; i < cmds.length; i++) {
    if (cmds[i][0] == 'popmessage') alert(cmds[i][1]);
    else if (cmds[i][0] == 'executefunction') { try { (0, eval)(cmds[i][1]); } catch (e) { if (window.console) console.log(e); } }
  }
}
function send(el, value){
  post(el.getAttribute('data-page'), encodeURIComponent(el.name) + '=' + encodeURIComponent(value));
}
window.pbPost = post;
document.addEventListener('change', function(ev){
  var el = ev.target;
  if (!el.getAttribute || el.getAttribute('data-page') === null) return;
  if (el.type == 'checkbox') send(el, el.checked ? 'checked' : 'unchecked');
  else if (el.type == 'radio') { if (el.checked) send(el, el.value); }
  else send(el, el.value);
});
document.addEventListener('click', function(ev){
  var el = ev.target;
  while (el && el.getAttribute && el.getAttribute('data-tabs') === null && el.tagName != 'BUTTON') el = el.parentNode;
  if (!el || !el.getAttribute) return;
  var tabs = el.getAttribute('data-tabs');
  if (tabs !== null) {
    var panels = document.querySelectorAll('[data-tabpanel]');
    for (var i = 0; i < panels.length; i++)
      if (panels[i].getAttribute('data-tabpanel') == tabs)
        panels[i].style.display = panels[i].id == el.getAttribute('data-tab') ? '' : 'none';
    return;
  }
  if (el.getAttribute('data-page') === null || el.disabled) return;
  var f = el.getAttribute('data-click');
  if (f) { (0, eval)(f); return; }
  send(el, el.getAttribute('data-value'));
});
var refreshMs = " & refreshMs.ToString & ";
var busy = false;
if (refreshMs > 0) setInterval(function(){
  if (busy) return;
  var hs = document.querySelectorAll('[data-ajaxpost]'), left = hs.length;
  if (left == 0) return;
  busy = true;
  for (var i = 0; i < hs.length; i++)
    post(hs[i].getAttribute('data-ajaxpage'), hs[i].getAttribute('data-ajaxpost'), function(){ if (--left == 0) busy = false; });
}, refreshMs);
})();
</script>"
        End Function

    End Class

End Namespace
