Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports System.Security.Principal
Imports System.Windows.Forms
Imports System.Web
Imports System.Web.UI.DataVisualization.Charting
Imports HomeSeerAPI
Imports Scheduler


Partial Friend Class MQTTASP
    Inherits PageBuilderAndMenu.clsPageBuilder

    Dim arrIndex() As String

    Private disposed As [Boolean] = False
    Dim QueryThread As System.Threading.Thread

    Public SendRowDictionary As New Dictionary(Of Integer, String)
    Public ReceiveRowDictionary As New Dictionary(Of String, String)
    Private sSort As String
    Private pSort As String
    Private sDirection As String
    Private sHistSort As String
    Private pHistSort As String
    Private sHistDirection As String
    Private iEditRef As Integer = -1
    Private sEditTopic As String = ""
    Dim bInvalidEntry As Boolean = False
    Private NonPluginSubscriptionList As New List(Of Integer)
    Private bPageBuilt As Boolean = False
    Private MyPageId As String = "?"
    ''' <summary>
    ''' Set once when the page object is created, so PostbackDate returns that time.
    ''' </summary>
    Private dPostbackDate As Date = Now
    Private iAssocTableSize As Integer = -1
    Private bAssociationTableAvailable As Boolean = False
    Private oAssocTableThread As Threading.Thread
    Private arrAssociationTable() As String
    Private arrHistoryTable() As String
    Private iRowPerPage As Integer = 20
    Private iDisplayRow As Integer
    Private iHistDisplayRow As Integer
    Private sAssociationTableHeader As String
    Private sHistoryTableHeader As String
    Dim Line1info As MqttAppModule.DataInfo
    Dim Line2Info As MqttAppModule.DataInfo
    Private sEditSelect As String = ""
    Private bEditPopup As Boolean = False
    Private oSortedChartDictionary As SortedDictionary(Of String, String)
    Private sChartMax1 As String = ""
    Private sChartMax2 As String = ""
    Private sChartMin1 As String = ""
    Private sChartMin2 As String = ""
    Private sChartTitle As String = ""
    ''' <summary>
    ''' Stays Nothing until a list is assigned, so check for Nothing before indexing or taking its
    ''' length.
    ''' </summary>
    Private arrPubList() As String = Nothing
    ''' <summary>
    ''' The declared bound is the last index, so this holds four elements, indices 0 through 3.
    ''' </summary>
    Private arrPublistSubstitution(3) As String
    Private Chart1 As New Chart
    Private ObsoleteList As New List(Of String)
    Private Const MQTTSEND As String = "true"
    Private Const hexchars As String = "0123456789ABCDEF"
    Private Const DARK As Integer = 0
    Private Const LIGHT As Integer = 1
    Private Const LIGHT_STRING As String = "1"
    ''' <summary>
    ''' Ten slots, indices 0 to 9, start as empty strings rather than Nothing, so any slot can be
    ''' read before it is assigned.
    ''' </summary>
    Private arrScannerX() As String = {"", "", "", "", "", "", "", "", "", ""}
    Private arrScannerY() As String = {"", "", "", "", "", "", "", "", "", ""}


    ''' <summary>
    ''' With no name given, the page is registered as "MQTT Setup".
    ''' </summary>
    Public Sub New()
        MyBase.New("MQTT Setup")
    End Sub

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    Public ReadOnly Property PostbackDate() As System.DateTime
        Get
            Return dPostbackDate
        End Get
    End Property

    ''' <summary>
    ''' Write-only: the value goes into MyPageId, which starts as "?" until set.
    ''' </summary>
    Public WriteOnly Property PageId() As String
        Set(ByVal value As String)
            MyPageId = value
        End Set
    End Property

End Class
