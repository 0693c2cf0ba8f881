' Stand-in for HomeSeer's Scheduler library (Scheduler.dll): the page controls. Each Build()
' returns plain HTML; an element carrying data-page is posted by the script of
' PageBuilderAndMenu.clsPageBuilder.BuildPage as "<name>=<value>" to "/" + data-page
' (a checkbox posts "checked" or "unchecked", a button its label).
Imports System.Text
Imports Scheduler.PageBuilderAndMenu

Namespace Scheduler

    ''' <summary>
    ''' Unlike the library, whose Build methods add jQuery script to bind each widget, these emit
    ''' markup only. The submit and autoPost flags the constructors take are stored, but no Build
    ''' reads them.
    ''' </summary>
    Public Class clsJQuery

        Private Shared Function A(ByVal s As String) As String
            Return clsPageBuilder.HtmlAttr(s)
        End Function

        ''' <summary>name, data-page and (when set) id and title attributes.</summary>
        Private Shared Function Common(ByVal name As String, ByVal page As String, ByVal id As String, ByVal toolTip As String) As String
            Dim s As String = " name=""" & A(name) & """ data-page=""" & A(page) & """"
            If Not String.IsNullOrEmpty(id) Then s &= " id=""" & A(id) & """"
            If Not String.IsNullOrEmpty(toolTip) Then s &= " title=""" & A(toolTip) & """"
            Return s
        End Function

        ''' <summary>Text input posted after its edit (change event).</summary>
        Public Class jqTextBox
            Public name, type, defaultText, page As String
            Public size As Integer
            Public submit As Boolean
            Public dialogCaption As String = ""
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal type As String, ByVal text As String, ByVal page As String, ByVal size As Integer, ByVal submit As Boolean)
                Me.name = name : Me.type = type : Me.defaultText = text : Me.page = page : Me.size = size : Me.submit = submit
            End Sub

            Public Function Build() As String
                Dim t As String = If(String.IsNullOrEmpty(type), "text", type)
                Dim tip As String = If(String.IsNullOrEmpty(toolTip), dialogCaption, toolTip)
                Dim s As String = "<input type=""" & A(t) & """" & Common(name, page, "", tip) & " value=""" & A(defaultText) & """"
                If size > 0 Then s &= " size=""" & size.ToString & """"
                Return s & ">"
            End Function
        End Class

        ''' <summary>Button posting name=label, or running functionToCallOnClick instead when
        ''' includeClickFunction is set.</summary>
        Public Class jqButton
            Public name, label, page As String
            Public submit As Boolean
            Public toolTip As String = ""
            Public enabled As Boolean = True
            Public functionToCallOnClick As String = ""
            Public includeClickFunction As Boolean

            Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submit As Boolean)
                Me.name = name : Me.label = label : Me.page = page : Me.submit = submit
            End Sub

            Public Function Build() As String
                Dim s As String = "<button type=""button""" & Common(name, page, "", toolTip) & " data-value=""" & A(label) & """"
                If includeClickFunction AndAlso Not String.IsNullOrEmpty(functionToCallOnClick) Then
                    s &= " data-click=""" & A(functionToCallOnClick) & """"
                End If
                If Not enabled Then s &= " disabled"
                Return s & ">" & label & "</button>"
            End Function
        End Class

        ''' <summary>Checkbox posting "checked" or "unchecked".</summary>
        Public Class jqCheckBox
            Public name, label, page As String
            Public autoPost, submit As Boolean
            Public [checked] As Boolean
            Public toolTip As String = ""
            Public id As String = ""
            Public enabled As Boolean = True

            Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal autoPost As Boolean, ByVal submit As Boolean)
                Me.name = name : Me.label = label : Me.page = page : Me.autoPost = autoPost : Me.submit = submit
            End Sub

            Public Function Build() As String
                Dim s As String = "<label"
                If Not String.IsNullOrEmpty(toolTip) Then s &= " title=""" & A(toolTip) & """"
                s &= "><input type=""checkbox""" & Common(name, page, id, "")
                If [checked] Then s &= " checked"
                If Not enabled Then s &= " disabled"
                Return s & ">" & label & "</label>"
            End Function
        End Class

        ''' <summary>Radio group posting the chosen value; values.Add(label, value) in display order.</summary>
        Public Class jqRadioButton
            Public name, page As String
            Public autoPost As Boolean
            ''' <summary>The value that is selected.</summary>
            Public [checked] As String = ""
            Public buttonset As Boolean
            Public values As New Dictionary(Of String, String)
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal page As String, ByVal autoPost As Boolean)
                Me.name = name : Me.page = page : Me.autoPost = autoPost
            End Sub

            ''' <summary>
            ''' Here buttonset only draws a bordered box around plain radio inputs. The library
            ''' draws the group as a jQuery UI button set.
            ''' </summary>
            Public Function Build() As String
                Dim sb As New StringBuilder("<span")
                If Not String.IsNullOrEmpty(toolTip) Then sb.Append(" title=""").Append(A(toolTip)).Append("""")
                If buttonset Then sb.Append(" style=""border:1px solid #ccc;padding:2px""")
                sb.Append(">")
                Dim i As Integer = 0
                For Each kv As KeyValuePair(Of String, String) In values
                    Dim itemId As String = name & "_" & i.ToString
                    sb.Append("<input type=""radio""").Append(Common(name, page, itemId, "")).Append(" value=""").Append(A(kv.Value)).Append("""")
                    If kv.Value = [checked] Then sb.Append(" checked")
                    sb.Append("><label for=""").Append(A(itemId)).Append(""">").Append(kv.Key).Append("</label>")
                    i += 1
                Next
                Return sb.Append("</span>").ToString
            End Function
        End Class

        ''' <summary>Drop list (select) posting the chosen item's value.</summary>
        Public Class jqDropList
            Public name, page As String
            Public submit As Boolean
            Public toolTip As String = ""
            Private ReadOnly items As New StringBuilder

            Public Sub New(ByVal name As String, ByVal page As String, ByVal submit As Boolean)
                Me.name = name : Me.page = page : Me.submit = submit
            End Sub

            Public Sub AddItem(ByVal text As String, ByVal value As String, ByVal selected As Boolean)
                items.Append("<option value=""").Append(A(value)).Append("""")
                If selected Then items.Append(" selected")
                items.Append(">").Append(System.Web.HttpUtility.HtmlEncode(text)).Append("</option>")
            End Sub

            Public Function Build() As String
                Return "<select" & Common(name, page, "", toolTip) & ">" & items.ToString & "</select>"
            End Function
        End Class

        ''' <summary>One tab of a jqTabs: its title and its HTML.</summary>
        Public Class Tab
            Public tabTitle As String = ""
            Public tabContent As String = ""
        End Class

        ''' <summary>Tab bar and panels; clicking a title shows its panel. defaultTab (a title,
        ''' or a 0-based index) is shown first, else the first tab.</summary>
        Public Class jqTabs
            Public name, page As String
            Public tabs As New List(Of Tab)
            Public defaultTab As String = ""

            Public Sub New(ByVal name As String, ByVal page As String)
                Me.name = name : Me.page = page
            End Sub

            Public Function Build() As String
                Dim shown As Integer = 0
                For i As Integer = 0 To tabs.Count - 1
                    If tabs(i).tabTitle = defaultTab OrElse i.ToString = defaultTab Then shown = i : Exit For
                Next
                Dim bar As New StringBuilder, panels As New StringBuilder
                For i As Integer = 0 To tabs.Count - 1
                    Dim t As Tab = tabs(i)
                    Dim pid As String = name & "_tab" & i.ToString
                    bar.Append("<button type=""button"" data-tabs=""").Append(A(name)).Append(""" data-tab=""").Append(A(pid)).Append(""">").Append(t.tabTitle).Append("</button>")
                    panels.Append("<div id=""").Append(A(pid)).Append(""" data-tabpanel=""").Append(A(name)).Append("""")
                    If i <> shown Then panels.Append(" style=""display:none""")
                    panels.Append(">").Append(t.tabContent).Append("</div>")
                Next
                Return "<div id=""" & A(name) & """><div>" & bar.ToString & "</div>" & panels.ToString & "</div>"
            End Function
        End Class

        ''' <summary>Date entry as a text input; with multipleDates the dates are written
        ''' separated by the separator.</summary>
        Public Class jqDatePicker
            Public name, label, page, separator As String
            Public submit As Boolean
            Public multipleDates, allowWildcards As Boolean
            Public defaultDate As String = ""
            Public size As Integer
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submit As Boolean, ByVal separator As String)
                Me.name = name : Me.label = label : Me.page = page : Me.submit = submit : Me.separator = separator
            End Sub

            ''' <summary>
            ''' No Build here reads multipleDates, allowWildcards or separator, so this is one plain
            ''' text input with no calendar. The library's date picker opens a jQuery UI calendar.
            ''' </summary>
            Public Function Build() As String
                Dim s As String = label & "<input type=""text""" & Common(name, page, "", toolTip) & " value=""" & A(defaultDate) & """"
                If size > 0 Then s &= " size=""" & size.ToString & """"
                Return s & ">"
            End Function
        End Class

        ''' <summary>Time entry as a text input.</summary>
        Public Class jqTimePicker
            Public name, label, page As String
            Public submit As Boolean
            Public defaultValue As String = ""
            Public toolTip As String = ""

            Public Sub New(ByVal name As String, ByVal label As String, ByVal page As String, ByVal submit As Boolean)
                Me.name = name : Me.label = label : Me.page = page : Me.submit = submit
            End Sub

            ''' <summary>
            ''' This is a plain text box eight characters wide, without the time-picking widget the
            ''' library's control gives.
            ''' </summary>
            Public Function Build() As String
                Return label & "<input type=""text""" & Common(name, page, "", toolTip) & " value=""" & A(defaultValue) & """ size=""8"">"
            End Function
        End Class

    End Class

End Namespace
