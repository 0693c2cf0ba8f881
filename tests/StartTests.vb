Imports System.IO
Imports Xunit

''' <summary>
''' Starts a new plug-in process with no ini text and checks what the start leaves behind: the
''' database and ini files, the three page names on the home page, the seven setup tabs, and a stop
''' that reports success.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FreshStartCreatesDatabaseAndIniAndRegistersThePages()
        Using p As New PluginProcess
            Assert.True(File.Exists(Path.Combine(p.AppPath, "Data", "zalreVex", "zalreVex.db")))
            ' A "Version=" entry is taken as proof that the start wrote the ini file.
            Assert.Contains("Version=", File.ReadAllText(Path.Combine(p.AppPath, "Config", "zalreVex.ini")))
            Dim sHome As String = p.Get("")
            For Each sPage As String In {"MQTT Setup", "BLE", "MQTT Doc"}
                Assert.Contains(sPage, sHome)
            Next
            Dim sSetup As String = p.Get("MQTT%20Setup")
            For Each sTab As String In {"General", "Associations", "Edit/Add", "Pub List", "Statistics", "History", "Chart"}
                Assert.Contains(sTab, sSetup)
            Next
            Assert.True(p.Stop())
        End Using
    End Sub
End Class
