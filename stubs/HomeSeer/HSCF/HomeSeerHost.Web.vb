' Stand-in for the HomeSeer server (not the real HomeSeer): its web server, on loopback. The port is
' WebPort in [Settings] of Config/HomeSeer.ini (default 8088). GET /<page>?<query> of a registered
' page gives the plug-in's GetPagePlugin, POST /<page> its PostBackProc; GET / is a plain home page
' (links, devices with their controls, forms to set a device's value or string and to add a device;
' its forms POST to /); any other path is a file under html/.

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HSCF.Communication.ScsServices.Service

    Partial Public Class HomeSeerHost

        ' The stand-in has no user accounts: every request comes from this user.
        Private Const WEB_USER As String = "admin"
        ''' <summary>
        ''' Every plug-in page call gets this rights value, whoever is at the browser, whereas
        ''' HomeSeer itself passes the rights of the user who logged in.
        ''' </summary>
        Private Const WEB_USER_RIGHTS As Integer = 0
        Private Shared ReadOnly Utf8 As New UTF8Encoding(False)

        Private mListener As HttpListener
        ' Page name to the name of the plug-in that registered it.
        Private ReadOnly mPages As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mLinks As New List(Of WebPageDesc)
        Private ReadOnly mConfigLinks As New List(Of WebPageDesc)

        Private Sub StartWeb(address As String)
            Dim port As Integer
            If Not Integer.TryParse(GetINISetting("Settings", "WebPort", "8088", "HomeSeer.ini"), port) Then port = 8088
            If String.IsNullOrEmpty(address) Then address = "127.0.0.1"
            Dim listener As New HttpListener()
            Dim hosts As New List(Of String) From {address}
            ' A browser may name loopback either way; both reach the same loopback socket.
            If address = "localhost" OrElse address.StartsWith("127.") Then
                If Not hosts.Contains("localhost") Then hosts.Add("localhost")
                If Not hosts.Contains("127.0.0.1") Then hosts.Add("127.0.0.1")
            End If
            For Each h As String In hosts
                listener.Prefixes.Add("http://" & h & ":" & port & "/")
            Next
            Try
                listener.Start()
            Catch ex As Exception
                WriteLog("HomeSeer", "Web server could not start on " & address & ":" & port & ": " & ex.Message)
                Return
            End Try
            mListener = listener
            Dim t As New Thread(AddressOf Listen) With {.IsBackground = True, .Name = "HomeSeer web"}
            t.Start()
            WriteLog("HomeSeer", "Web server at http://" & address & ":" & port & "/")
        End Sub

        Private Sub StopWeb()
            Try
                If mListener IsNot Nothing Then mListener.Close()
            Catch
            End Try
        End Sub

        Private Sub Listen()
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = mListener.GetContext()
                Catch
                    Return ' closed
                End Try
                ThreadPool.QueueUserWorkItem(Sub() Serve(ctx))
            Loop
        End Sub

        Private Sub Serve(ctx As HttpListenerContext)
            Try
                Dim name As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath.TrimStart("/"c))
                Dim plugin As IPlugInAPI = Nothing
                Dim owner As String = Nothing
                SyncLock mPages
                    If mPages.TryGetValue(name, owner) Then plugin = FindPlugin(owner)
                End SyncLock
                If name = "" Then
                    Dim done As String = ""
                    If ctx.Request.HttpMethod = "POST" Then
                        Using r As New StreamReader(ctx.Request.InputStream, Utf8)
                            done = HomeForm(System.Web.HttpUtility.ParseQueryString(r.ReadToEnd()))
                        End Using
                    End If
                    Reply(ctx, 200, "text/html; charset=utf-8", Utf8.GetBytes(HomePage(done)))
                ElseIf ServeEvents(ctx, name) Then
                ElseIf plugin IsNot Nothing AndAlso ctx.Request.HttpMethod = "POST" Then
                    Dim body As String
                    Using r As New StreamReader(ctx.Request.InputStream, Utf8)
                        body = r.ReadToEnd()
                    End Using
                    Dim answer As String = plugin.PostBackProc(name, body, WEB_USER, WEB_USER_RIGHTS)
                    Reply(ctx, 200, "text/plain; charset=utf-8", Utf8.GetBytes(If(answer, "")))
                ElseIf plugin IsNot Nothing Then
                    Dim html As String = plugin.GetPagePlugin(name, WEB_USER, WEB_USER_RIGHTS, ctx.Request.Url.Query.TrimStart("?"c))
                    Reply(ctx, 200, "text/html; charset=utf-8", Utf8.GetBytes(If(html, "")))
                Else
                    Dim root As String = Path.GetFullPath(Path.Combine(mAppPath, "html"))
                    Dim file As String = Path.GetFullPath(Path.Combine(root, name.Replace("\"c, "/"c)))
                    If file.StartsWith(root & Path.DirectorySeparatorChar) AndAlso IO.File.Exists(file) Then
                        Reply(ctx, 200, ContentType(file), IO.File.ReadAllBytes(file))
                    Else
                        Reply(ctx, 404, "text/plain; charset=utf-8", Utf8.GetBytes("Not found: /" & name))
                    End If
                End If
            Catch ex As Exception
                WriteLog("HomeSeer", "Web request " & ctx.Request.RawUrl & " failed: " & ex.Message)
                Try
                    Reply(ctx, 500, "text/plain; charset=utf-8", Utf8.GetBytes(ex.Message))
                Catch
                End Try
            End Try
        End Sub

        Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, type As String, body As Byte())
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = type
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        End Sub

        Private Shared Function ContentType(file As String) As String
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".png" : Return "image/png"
                Case ".gif" : Return "image/gif"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".svg" : Return "image/svg+xml"
                Case ".ico" : Return "image/x-icon"
                Case ".htm", ".html" : Return "text/html; charset=utf-8"
                Case ".css" : Return "text/css; charset=utf-8"
                Case ".js" : Return "application/javascript; charset=utf-8"
                Case ".txt" : Return "text/plain; charset=utf-8"
                Case ".pdf" : Return "application/pdf"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        Private Shared Function Html(s As String) As String
            Return WebUtility.HtmlEncode(If(s, ""))
        End Function

        ''' <summary>The home page's forms. "control" (an index into CAPIGetControl of "ref", with
        ''' "value" for a range control and "string", its ControlString, for a text or colour
        ''' control) goes to CAPIControlHandler; "setvalue"/"setstring" set the value or string of
        ''' "ref" (HSEvent to registered plug-ins); "add" makes a device named "name" in
        ''' "location". Returns what was done, for the page.</summary>
        Private Function HomeForm(f As Specialized.NameValueCollection) As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If f("add") IsNot Nothing Then
                If String.IsNullOrWhiteSpace(f("name")) Then Return "A new device needs a name"
                Dim newRef As Integer = NewDeviceRef(f("name").Trim())
                Device(newRef).mLocation = If(f("location"), "").Trim()
                Return "Device " & newRef & " added"
            End If
            Dim ref As Integer
            If Not Integer.TryParse(f("ref"), ref) OrElse Device(ref) Is Nothing Then Return "No device with ref " & f("ref")
            Dim value As Double
            Dim isNumber As Boolean = Double.TryParse(f("value"), Globalization.NumberStyles.Float, inv, value)
            If f("control") IsNot Nothing Then
                Dim controls As CAPI.CAPIControl() = CAPIGetControl(ref)
                Dim i As Integer
                If Not Integer.TryParse(f("control"), i) OrElse i < 0 OrElse i >= controls.Length Then Return "Device " & ref & " has no control " & f("control")
                Dim c As CAPI.CAPIControl = controls(i)
                If c.Range IsNot Nothing AndAlso isNumber Then
                    c.ControlValue = value
                    c.Label = DeviceVSP_GetStatus(ref, value, ePairStatusControl.Control)
                End If
                If f("string") IsNot Nothing Then c.ControlString = f("string")
                CAPIControlHandler(c)
                Return "Device " & ref & ": control """ & c.Label & """ (" & c.ControlValue.ToString(inv) & ") sent"
            ElseIf f("setvalue") IsNot Nothing Then
                If Not isNumber Then Return "Not a number: " & f("value")
                SetDeviceValueByRef(ref, value, True)
                Return "Device " & ref & " value set to " & value.ToString(inv)
            ElseIf f("setstring") IsNot Nothing Then
                SetDeviceString(ref, f("string"), True)
                Return "Device " & ref & " string set to """ & f("string") & """"
            End If
            Return ""
        End Function

        ''' <summary>A form posting to the home page: the hidden fields (name, value, name, value, ...)
        ''' and the given inner HTML.</summary>
        Private Shared Function HomeFormHtml(hidden As String(), inner As String) As String
            Dim sb As New StringBuilder("<form method=""post"" action=""/"" style=""display:inline"">")
            For i As Integer = 0 To hidden.Length - 2 Step 2
                sb.Append("<input type=""hidden"" name=""").Append(Html(hidden(i))).Append(""" value=""").Append(Html(hidden(i + 1))).Append(""">")
            Next
            Return sb.Append(inner).Append("</form> ").ToString
        End Function

        ''' <summary>The registered links, the devices with a form per control, and the forms to set a
        ''' device's value or string and to add a device; done is what the posted form did.</summary>
        Private Function HomePage(Optional done As String = "") As String
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim sb As New StringBuilder
            sb.Append(GetPageHeader("Home", "HomeSeer stand-in", "", "", False, True, False, False, False))
            sb.Append("<h1>HomeSeer stand-in</h1>")
            If done <> "" Then sb.Append("<p id=""done""><b>").Append(Html(done)).Append("</b></p>")
            sb.Append("<p><a href=""/Events"">Events</a> | <a href=""/PluginFunction"">PluginFunction</a></p><h2>Pages</h2><ul>")
            SyncLock mPages
                For Each l As WebPageDesc In mLinks.Concat(mConfigLinks)
                    sb.Append("<li><a href=""/").Append(Html(Uri.EscapeUriString(l.link))).Append(""">").Append(Html(If(String.IsNullOrEmpty(l.linktext), l.link, l.linktext))).Append("</a></li>")
                Next
            End SyncLock
            sb.Append("</ul><h2>Devices</h2><table border=""1"" cellpadding=""3""><tr><th>Ref</th><th>Name</th><th>Location</th><th>Value</th><th>String</th><th>Last change</th><th>Control</th></tr>")
            Dim options As New StringBuilder
            For Each dv As DeviceClass In AllDevices()
                sb.Append("<tr><td>").Append(dv.mRef).Append("</td><td>").Append(Html(dv.mName)).Append("</td><td>").Append(Html(Trim(dv.mLocation2 & " " & dv.mLocation))).
                   Append("</td><td>").Append(Html(dv.mValue.ToString(inv))).Append("</td><td>").Append(Html(dv.mString)).
                   Append("</td><td>").Append(dv.mLastChange.ToString("yyyy-MM-dd HH:mm:ss")).Append("</td><td>")
                Dim controls As CAPI.CAPIControl() = CAPIGetControl(dv.mRef)
                For i As Integer = 0 To controls.Length - 1
                    Dim c As CAPI.CAPIControl = controls(i)
                    Dim inner As String = "<button>" & Html(c.Label) & "</button>"
                    If c.ControlType = Enums.CAPIControlType.TextBox_String OrElse c.ControlType = Enums.CAPIControlType.Color_Picker Then
                        inner = "<input name=""string"" size=""12""><button>Send</button>"
                    ElseIf c.Range IsNot Nothing Then
                        inner = Html(c.Range.RangeStart.ToString(inv) & ".." & c.Range.RangeEnd.ToString(inv)) &
                            " <input name=""value"" size=""5"" value=""" & Html(c.ControlValue.ToString(inv)) & """><button>Set</button>"
                    End If
                    sb.Append(HomeFormHtml({"ref", dv.mRef.ToString, "control", i.ToString}, inner))
                Next
                sb.Append("</td></tr>")
                options.Append("<option value=""").Append(dv.mRef).Append(""">").Append(dv.mRef).Append(" ").Append(Html(dv.mName)).Append("</option>")
            Next
            sb.Append("</table><h2>Set a device's value or string</h2>")
            sb.Append(HomeFormHtml({}, "<select name=""ref"">" & options.ToString & "</select> value <input name=""value"" size=""8""><button name=""setvalue"" value=""1"">Set value</button>" &
                " string <input name=""string"" size=""20""><button name=""setstring"" value=""1"">Set string</button>"))
            sb.Append("<h2>Add a device</h2>")
            sb.Append(HomeFormHtml({}, "name <input name=""name"" size=""20""> location <input name=""location"" size=""12""><button name=""add"" value=""1"">Add</button>"))
            sb.Append(GetPageFooter(False))
            Return sb.ToString
        End Function

        Public Function RegisterPage(pageName As String, plugInName As String, instance As String) As String Implements IHSApplication.RegisterPage
            SyncLock mPages
                mPages(pageName) = plugInName
            End SyncLock
            Return ""
        End Function

        ''' <summary>Remembers the link for the home page (replacing one with the same link).</summary>
        Public Sub RegisterLink(page As WebPageDesc) Implements IAppCallbackAPI.RegisterLink
            AddLink(mLinks, page)
        End Sub

        Public Sub RegisterConfigLink(page As WebPageDesc) Implements IAppCallbackAPI.RegisterConfigLink
            AddLink(mConfigLinks, page)
        End Sub

        Private Sub AddLink(list As List(Of WebPageDesc), page As WebPageDesc)
            If page Is Nothing Then Return
            SyncLock mPages
                list.RemoveAll(Function(l) l.link = page.link)
                list.Add(page)
            End SyncLock
        End Sub

        ''' <summary>Starts the page: head with the title and headExtra, the body tag (unless noBodyTag)
        ''' with bodyExtra inside it, and unless noHeader a line linking home (with the title unless
        ''' hideTitle). hideMenu and noFooter are not used.</summary>
        Public Function GetPageHeader(pageName As String, title As String, headExtra As String, bodyExtra As String, hideMenu As Boolean, noHeader As Boolean, noFooter As Boolean, hideTitle As Boolean, noBodyTag As Boolean) As String Implements IHSApplication.GetPageHeader
            Dim sb As New StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>")
            sb.Append(Html(title)).Append("</title>").Append(headExtra).Append("</head>")
            If Not noBodyTag Then sb.Append("<body ").Append(bodyExtra).Append(">")
            If Not noHeader Then
                sb.Append("<div><a href=""/"">Home</a>")
                If Not hideTitle Then sb.Append(" | ").Append(Html(title))
                sb.Append("</div>")
            End If
            Return sb.ToString
        End Function

        ''' <summary>Ends the page: "&lt;/body&gt;&lt;/html&gt;", or "" when noEndTags.</summary>
        Public Function GetPageFooter(noEndTags As Boolean) As String Implements IHSApplication.GetPageFooter
            Return If(noEndTags, "", "</body></html>")
        End Function

    End Class

End Namespace
