' Stand-in for HomeSeer (not the real library): how the HomeSeer stand-in keeps its INI files and
' its devices and event parts on disk.

Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HSCF.Serialization

    ''' <summary>INI files in one folder, read and written under one lock. Sections and keys
    ''' compare without case; a value in double quotes is given without them.</summary>
    Public Class IniFiles
        Private ReadOnly mFolder As String
        Private ReadOnly mLock As New Object
        Private Shared ReadOnly Utf8 As New UTF8Encoding(False)

        Public Sub New(folder As String)
            mFolder = folder
        End Sub

        Public Function GetSetting(section As String, key As String, defaultValue As String, fileName As String) As String
            SyncLock mLock
                Dim lines As List(Of String) = ReadLines(fileName)
                Dim i As Integer = FindKey(lines, section, key)
                If i < 0 Then Return defaultValue
                Dim v As String = ValueOf(lines(i))
                If v.Length >= 2 AndAlso v.StartsWith("""") AndAlso v.EndsWith("""") Then v = v.Substring(1, v.Length - 2)
                Return v
            End SyncLock
        End Function

        Public Sub SaveSetting(section As String, key As String, value As String, fileName As String)
            SyncLock mLock
                Dim lines As List(Of String) = ReadLines(fileName)
                Dim entry As String = key & "=" & If(value, "")
                Dim i As Integer = FindKey(lines, section, key)
                If i >= 0 Then
                    lines(i) = entry
                Else
                    Dim s As Integer = FindSection(lines, section)
                    If s < 0 Then
                        If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim <> "" Then lines.Add("")
                        lines.Add("[" & section & "]")
                        lines.Add(entry)
                    Else
                        ' After the section's last entry, before any blank lines that end it.
                        Dim last As Integer = s
                        For j As Integer = s + 1 To lines.Count - 1
                            If IsSection(lines(j)) Then Exit For
                            If lines(j).Trim <> "" Then last = j
                        Next
                        lines.Insert(last + 1, entry)
                    End If
                End If
                Directory.CreateDirectory(mFolder)
                File.WriteAllLines(PathOf(fileName), lines, Utf8)
            End SyncLock
        End Sub

        ''' <summary>The section's "key=value" entries as written, separated by vbNullChar.</summary>
        Public Function GetSection(section As String, fileName As String) As String
            SyncLock mLock
                Dim lines As List(Of String) = ReadLines(fileName)
                Dim entries As New List(Of String)
                Dim s As Integer = FindSection(lines, section)
                If s >= 0 Then
                    For j As Integer = s + 1 To lines.Count - 1
                        If IsSection(lines(j)) Then Exit For
                        If lines(j).Contains("=") AndAlso Not lines(j).TrimStart.StartsWith(";") Then
                            entries.Add(KeyOf(lines(j)) & "=" & ValueOf(lines(j)))
                        End If
                    Next
                End If
                Return String.Join(vbNullChar, entries)
            End SyncLock
        End Function

        Private Function PathOf(fileName As String) As String
            Return Path.Combine(mFolder, fileName)
        End Function

        Private Function ReadLines(fileName As String) As List(Of String)
            Dim p As String = PathOf(fileName)
            If Not File.Exists(p) Then Return New List(Of String)
            Return New List(Of String)(File.ReadAllLines(p, Utf8))
        End Function

        Private Shared Function IsSection(line As String) As Boolean
            Dim t As String = line.Trim
            Return t.StartsWith("[") AndAlso t.Contains("]")
        End Function

        Private Shared Function FindSection(lines As List(Of String), section As String) As Integer
            For i As Integer = 0 To lines.Count - 1
                If IsSection(lines(i)) Then
                    Dim t As String = lines(i).Trim
                    If String.Equals(t.Substring(1, t.IndexOf("]") - 1).Trim, section, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
            Next
            Return -1
        End Function

        Private Shared Function FindKey(lines As List(Of String), section As String, key As String) As Integer
            Dim s As Integer = FindSection(lines, section)
            If s < 0 Then Return -1
            For j As Integer = s + 1 To lines.Count - 1
                If IsSection(lines(j)) Then Exit For
                If lines(j).Contains("=") AndAlso String.Equals(KeyOf(lines(j)), key, StringComparison.OrdinalIgnoreCase) Then Return j
            Next
            Return -1
        End Function

        Private Shared Function KeyOf(line As String) As String
            Return line.Substring(0, line.IndexOf("="c)).Trim
        End Function

        Private Shared Function ValueOf(line As String) As String
            Return line.Substring(line.IndexOf("="c) + 1).Trim
        End Function
    End Class

    ''' <summary>A trigger or action of an event, with the plug-in it belongs to.</summary>
    <Serializable>
    Public Class PlugInTrigAct
        Public PlugInName As String
        Public Info As IPlugInAPI.strTrigActInfo
    End Class

    ''' <summary>What SaveEventsDevices keeps: the devices, the last ref given, and the triggers and
    ''' actions of the events.</summary>
    <Serializable>
    Public Class HostData
        Public LastRef As Integer
        Public Devices As New List(Of DeviceClass)
        Public Triggers As New List(Of PlugInTrigAct)
        Public Actions As New List(Of PlugInTrigAct)

        ''' <summary>Reads a file SaveTo wrote; Nothing when there is none.</summary>
        Public Shared Function LoadFrom(fileName As String) As HostData
            If Not File.Exists(fileName) Then Return Nothing
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Return DirectCast(New BinaryFormatter().Deserialize(fs), HostData)
            End Using
        End Function

        ''' <summary>Writes to a new file first and then replaces the old one.</summary>
        Public Sub SaveTo(fileName As String)
            Directory.CreateDirectory(Path.GetDirectoryName(fileName))
            Dim temp As String = fileName & ".new"
            Using fs As New FileStream(temp, FileMode.Create, FileAccess.Write)
                Call New BinaryFormatter().Serialize(fs, Me)
            End Using
            If File.Exists(fileName) Then File.Delete(fileName)
            File.Move(temp, fileName)
        End Sub
    End Class

End Namespace

Namespace HSCF.Scheduler

    ''' <summary>Runs queued work one item after another on a background thread, so whoever
    ''' queues it does not wait. A failing item is reported on the console.</summary>
    Public Class CallbackQueue
        Private ReadOnly mQueue As New System.Collections.Concurrent.BlockingCollection(Of Action)

        Public Sub New(name As String)
            Dim t As New System.Threading.Thread(AddressOf Run) With {.IsBackground = True, .Name = name}
            t.Start()
        End Sub

        Public Sub Enqueue(work As Action)
            mQueue.Add(work)
        End Sub

        Private Sub Run()
            For Each work As Action In mQueue.GetConsumingEnumerable()
                Try
                    work()
                Catch ex As Exception
                    Console.Error.WriteLine(System.Threading.Thread.CurrentThread.Name & ": " & ex.ToString)
                End Try
            Next
        End Sub
    End Class

End Namespace
