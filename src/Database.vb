Imports System.Text
Imports Mono.Data.Sqlite
Imports System.Text.RegularExpressions
Imports System.IO
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' Keeps the plugin's settings and history in two SQLite files under gDataPath. The main file holds
''' MQTT_MESSAGE, MQTT_VGP and tblTransform, and the history file holds MQTT_HISTORY and tblRef.
''' Every statement opens its own connection, and all SQL text is built by concatenation. Text
''' values have single and double quotes swapped for "^1" and "^2" before embedding (Pattern and
''' Replace use "~1" and "~2"), and the readers swap them back. CreateDatabaseEnvironment has to run
''' first because it sets the connection strings and schema lists that the other members read.
''' </summary>
Module Database
    ''' <summary>
    ''' These type tags are used only as markers. In this module only adDate, adVarWChar, adInteger
    ''' and adBoolean are compared, by MakeTable and AddField, which turn them into TEXT, VARCHAR
    ''' (255), INT and INT columns.
    ''' </summary>
    Public Const adStateClosed As Short = 0
    Public Const adStateConnecting As Short = 2
    Public Const adStateExecuting As Short = 4
    Public Const adStateFetching As Short = 8
    Public Const adStateOpen As Short = 1
    Public Const adOpenDynamic As Short = 2
    Public Const adLockOptimistic As Short = 3
    Public Const adCmdTable As Short = 2
    Public Const adCmdText As Short = 1
    Public Const adInteger As Short = 3
    Public Const adDate As Short = 7
    Public Const adLongVarWChar As Short = 203
    Public Const adVarWChar As Short = 202
    Public Const adKeyPrimary As Short = 1
    Public Const adColNullable As Short = 2
    Public Const adBoolean As Short = 11
    Public Const adUseClient As Short = 3
    Public Const adUseServer As Short = 2
    Private Const gUseSQL As Boolean = False
    ''' <summary>
    ''' Prefix of every connection string; the file path follows it directly, with no separator.
    ''' </summary>
    Private Const DBProvider As String = "Data Source="
    ''' <summary>
    ''' Delimiter of SQL string literals. Every embedded text value has this character replaced
    ''' first so it cannot end the literal early.
    ''' </summary>
    Private Const Quote As String = "'"
    ''' <summary>
    ''' Main file path and its connection string, assigned by CreateDatabaseEnvironment and by
    ''' FixDatabase. ExecuteCommand and ExecuteScalar read the connection string, so they only reach
    ''' the file after one of those has run.
    ''' </summary>
    Private sDatabase, sConnectionString As String
    ''' <summary>
    ''' Cache of the main file's table names plus "table~column" entries. TableExists and
    ''' ColumnExists consult it for MQTT_MESSAGE, and MakeTable and AddField extend it as they
    ''' create tables and columns.
    ''' </summary>
    Private SchemaList As List(Of String)
    ''' <summary>
    ''' Caches for the Ref, VGP and Transform tables. GetSchema fills the Ref list from the history
    ''' file and the VGP and Transform lists from the main file, so each holds every table of its
    ''' file, not only its own.
    ''' </summary>
    Private SchemaListRef As List(Of String)
    Private SchemaListVGP As List(Of String)
    Private SchemaListTransform As List(Of String)
    ''' <summary>
    ''' History file path and connection string, used by HistoryExecuteCommand, HistoryExecuteScalar
    ''' and the history and chart readers.
    ''' </summary>
    Private sDatabaseHistory, sConnectionStringHistory As String
    ''' <summary>
    ''' Schema cache of the history file, consulted for MQTT_HISTORY by HistoryTableExists and
    ''' HistoryColumnExists.
    ''' </summary>
    Private SchemaListHistory As List(Of String)
    ''' <summary>
    ''' Highest Sequence written to MQTT_HISTORY. It is seeded from the table's maximum at startup
    ''' and pre-incremented by SaveHistory, so after a maximum of 41 the next row gets 42.
    ''' </summary>
    Private iSequence As Long = 0
    ''' <summary>
    ''' Column names of MQTT_MESSAGE, paired by index with arrKeyType: position b of one gives the
    ''' tag of position b of the other. CreateMqttTable and FixDatabase both depend on the two
    ''' staying aligned; for example, index 6 is LastDate with adDate, which becomes a TEXT column.
    ''' </summary>
    Private arrField() As String = {"Source", "Topic", "Payload", "Pattern", "Replace", "Match", "LastDate", "Reject", "Accept",
                                    "Subscribe", "QOS", "Ref", "RetainFlag", "PluginDevice", "StatusType", "History", "Template",
                                    "MISC", "Chart", "ChangeType", "Express"}
    ''' <summary>
    ''' adBoolean and adInteger both end up as INT columns. PluginDevice is tagged adBoolean here,
    ''' yet its column still holds whatever integer UpdateRecord and AddRecord write from the
    ''' report's PluginDevice.
    ''' </summary>
    Private arrKeyType() As Short = {Database.adVarWChar, Database.adVarWChar, Database.adVarWChar, Database.adVarWChar,
                                     Database.adVarWChar, Database.adVarWChar, Database.adDate, Database.adBoolean, Database.adBoolean,
                                     Database.adBoolean, Database.adInteger, Database.adInteger, Database.adBoolean, Database.adBoolean,
                                     Database.adInteger, Database.adBoolean, Database.adVarWChar, Database.adInteger, Database.adBoolean,
                                     Database.adInteger, Database.adBoolean, Database.adInteger}
    ''' <summary>
    ''' MQTT_VGP columns: one row per source and item, whose Value is the integer that ReadVGP
    ''' returns for that item.
    ''' </summary>
    Private arrVGPField() As String = {"Source", "Item", "Value"}
    Private arrVGPKeyType() As Short = {Database.adVarWChar, Database.adVarWChar, Database.adInteger}
    ''' <summary>
    ''' tblTransform columns. RateSensitivity, AccumMidnight, Expression and FilterSensitivity are
    ''' text columns, so SaveTransform writes them quoted and ReadTransform converts them back with
    ''' DoubleNotNull or StringNotNull.
    ''' </summary>
    Private arrTransformField() As String = {"Source", "RateDevice", "RateSensitivity", "RateInterval", "AccumDevice", "AccumReset", "AccumMidnight", "Expression", "FilterSensitivity"}
    Private arrTransformKeyType() As Short = {Database.adVarWChar, Database.adInteger, Database.adVarWChar, Database.adInteger, Database.adInteger, Database.adInteger, Database.adVarWChar, Database.adVarWChar, Database.adVarWChar}
    ''' <summary>
    ''' tblRef columns in the history file. SaveRef writes one row per call with the current time,
    ''' and PruneRef and PopulateRefChartFile select on LastDate.
    ''' </summary>
    Private arrRefField() As String = {"LastDate", "Ref", "Value"}
    Private arrRefKeyType() As Short = {Database.adDate, Database.adInteger, Database.adVarWChar}
    ''' <summary>
    ''' True when CreateDatabaseEnvironment has just created the history file; GetLastHistoryRecord
    ''' then skips logging the failure caused by an empty MQTT_HISTORY.
    ''' </summary>
    Private bNewHistoryDatabase As Boolean = False

    ''' <summary>
    ''' Rebuilds the main file. It renames the file to a "~" backup, creates an empty file with
    ''' fresh MQTT_MESSAGE and MQTT_VGP tables, then copies each message row from the backup while
    ''' coercing every column to its tag. Only MQTT_MESSAGE rows are copied. If anything throws, the
    ''' new file is deleted and the backup is renamed back.
    ''' </summary>
    Public Sub FixDatabase()
        sDatabase = gDataPath & "zalreVex.db"
        sConnectionString = DBProvider & gDataPath & "zalreVex.db;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
        Dim sOldDatabase As String = sDatabase & "~"
        Dim sOldConnectionString As String = DBProvider & gDataPath & "zalreVex.db~;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
        galriria.hsCommon.hsWritelog("zalreVex Debug", "FixDatabase " & sDatabase)
        Try
            ' Empty lists make TableExists and VGPTableExists report false, so the Create calls
            ' below issue CREATE TABLE on the new file instead of checking columns.
            SchemaList = New List(Of String)
            SchemaListVGP = New List(Of String)
            ' File.Move throws when the target exists, so any earlier backup is removed first.
            If System.IO.File.Exists(sOldDatabase) Then
                System.IO.File.Delete(sOldDatabase)
            End If
            ' If the main file is absent, Move throws before a new file exists, and the catch
            ' block finds nothing to delete or restore.
            System.IO.File.Move(sDatabase, sOldDatabase)
            ' The new file must exist before MakeTable runs its CREATE TABLE through
            ' ExecuteCommand, which uses sConnectionString and so reaches the new file.
            Mono.Data.Sqlite.SqliteConnection.CreateFile(sDatabase)
            CreateMqttTable()
            CreateVGPTable()
            Dim sSQL, sTemp As String
            sSQL = "SELECT * FROM " & "MQTT_MESSAGE"
            Dim arrFieldValues(arrField.Length - 1) As String
            sTemp = ""
            ' sTemp keeps the fixed "INSERT INTO MQTT_MESSAGE (Source,Topic,...,Express) Values ("
            ' prefix. The builder is cleared and reseeded from it for each row, so only the values
            ' are appended per row.
            Dim sbTemplate As New StringBuilder
            With sbTemplate
                .Append("INSERT INTO ")
                .Append("MQTT_MESSAGE")
                .Append(" (")
                For b As Integer = 0 To arrField.Length - 1
                    If b <> 0 Then
                        .Append(",")
                    End If
                    .Append(arrField(b))
                Next
                .Append(") Values (")
                sTemp = .ToString
            End With
            ' The reader uses the backup's connection string while ExecuteCommand writes to the
            ' new file, so reading and inserting run against different files at the same time.
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sOldConnectionString
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    Dim sValue, sDate As String
                    Dim iPublish As Integer
                    While rs.Read
                        ' iPublish is 1 unless LastDate holds exactly "1900-01-01 00:00:00"; a
                        ' null LastDate also counts as 1. A row with that 1900 value gets
                        ' PluginDevice 0 and an empty Source, and any other row gets PluginDevice
                        ' 1.
                        If IsDBNull(rs("LastDate")) Then
                            iPublish = 1
                        ElseIf StringNotNull(rs, "LastDate") <> "1900-01-01 00:00:00" Then
                            iPublish = 1
                        Else
                            iPublish = 0
                        End If
                        With sbTemplate
                            .Clear()
                            .Append(sTemp)
                            For b As Integer = 0 To arrField.Length - 1
                                If b <> 0 Then
                                    .Append(",")
                                End If
                                ' Boolean columns: PluginDevice follows iPublish, and RetainFlag
                                ' and History are reset to 0. The rest keep 1 only when the stored
                                ' value converts to the text "1"; null, 0 or any other value
                                ' becomes 0.
                                If arrKeyType(b) = adBoolean Then
                                    If arrField(b) = "PluginDevice" Then
                                        If iPublish = 0 Then
                                            sValue = "0"
                                        Else
                                            sValue = "1"
                                        End If
                                    ElseIf arrField(b) = "RetainFlag" Then
                                        sValue = "0"
                                    ElseIf arrField(b) = "StatusType" Then
                                        sValue = "0"
                                    ElseIf arrField(b) = "History" Then
                                        sValue = "0"
                                    Else
                                        If IsDBNull(rs(arrField(b))) Then
                                            sValue = "0"
                                        Else
                                            sValue = rs(arrField(b))
                                            If sValue <> "1" Then
                                                sValue = "0"
                                            End If
                                        End If
                                    End If
                                    .Append(sValue)
                                ElseIf arrKeyType(b) = adDate Then
                                    If IsDBNull(rs(arrField(b))) Then
                                        sDate = "2000-01-01 00:00:00"
                                    Else
                                        sDate = rs(arrField(b))
                                        If Not IsDate(sDate) Then
                                            sDate = "2000-01-01 00:00:00"
                                        End If
                                    End If
                                    .Append(Quote)
                                    .Append(sDate)
                                    .Append(Quote)
                                ElseIf arrKeyType(b) = adInteger Then
                                    If arrField(b) = "StatusType" Then
                                        sValue = "0"
                                    ElseIf arrField(b) = "MISC" Then
                                        sValue = DEFAULTMISC
                                    Else
                                        If IsDBNull(rs(arrField(b))) Then
                                            sValue = "0"
                                        Else
                                            sValue = rs(arrField(b))
                                            If Not IsNumeric(sValue) Then
                                                sValue = "0"
                                            End If
                                        End If
                                    End If
                                    .Append(sValue)
                                ElseIf arrField(b) = "Template" Then
                                    sValue = ""
                                    .Append(Quote)
                                    .Append(sValue)
                                    .Append(Quote)
                                Else
                                    ' Remaining text columns are copied with quotes re-encoded,
                                    ' and Source is blanked for rows whose LastDate held the 1900
                                    ' value. Values already stored in "^1"/"^2" form contain no
                                    ' quotes and pass through unchanged.
                                    If IsDBNull(rs(arrField(b))) OrElse (iPublish = 0 AndAlso arrField(b) = "Source") Then
                                        sValue = ""
                                    Else
                                        sValue = rs(arrField(b))
                                    End If
                                    .Append(Quote)
                                    .Append(Replace(Replace(sValue, Quote, "^1"), """", "^2"))
                                    .Append(Quote)
                                End If
                            Next
                            .Append(")")
                            ' Each row is inserted by its own ExecuteCommand call. That call logs
                            ' and returns 0 on failure instead of throwing, so a rejected row is
                            ' skipped and does not reach the restore below.
                            ExecuteCommand(.ToString)
                        End With
                    End While
                End Using
            End Using
            galriria.hsCommon.hsWritelog("zalreVex Debug", "FixDatabase Completed")
        Catch ex As Exception
            ' The partly built file is removed and the backup moved back. When the new file was
            ' never created, neither file is touched.
            If System.IO.File.Exists(sDatabase) Then
                System.IO.File.Delete(sDatabase)
                System.IO.File.Move(sOldDatabase, sDatabase)
            End If
            'Continue on......
        End Try
    End Sub

    ''' <summary>
    ''' Sets the file paths, creates either file when absent, and optionally backs up the main file
    ''' and prunes old backups. It then loads the schema caches for an existing main file, creates
    ''' or extends all five tables, purges MQTT_MESSAGE rows with an empty Ref, and seeds iSequence.
    ''' An error outside the backup step is logged and ends the method at that point.
    ''' </summary>
    Public Sub CreateDatabaseEnvironment()
        Try
            sDatabase = gDataPath & "zalreVex.db"
            sConnectionString = DBProvider & gDataPath & "zalreVex.db;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
            SchemaList = New List(Of String)
            SchemaListVGP = New List(Of String)
            SchemaListTransform = New List(Of String)
            sDatabaseHistory = gDataPath & "zalreVexhistory.db"
            sConnectionStringHistory = DBProvider & gDataPath & "zalreVexhistory.db;Version=3;Pooling=True;Max Pool Size=100;Synchronous=Full"
            SchemaListHistory = New List(Of String)
            SchemaListRef = New List(Of String)
            ' A newly created history file is flagged, so GetLastHistoryRecord stays quiet about
            ' the empty MQTT_HISTORY it finds.
            If Not (System.IO.File.Exists(sDatabaseHistory)) Then
                Mono.Data.Sqlite.SqliteConnection.CreateFile(sDatabaseHistory)
                bNewHistoryDatabase = True
            End If
            ' When the main file is created here, every schema list stays empty and MakeTable
            ' creates all tables from scratch. GetSchema runs only in the Else branch, for the
            ' history file as well.
            If Not (System.IO.File.Exists(sDatabase)) Then
                Mono.Data.Sqlite.SqliteConnection.CreateFile(sDatabase)
            Else
                Try
                    If gBackupDatabase Then
                        ' The backup name is "zalreVex.db~" followed by Now.ToString, with spaces,
                        ' slashes and colons turned into underscores, which gives each startup its
                        ' own suffix free of those characters.
                        System.IO.File.Copy(sDatabase, sDatabase & "~" & Replace(Replace(Replace(Now.ToString, " ", "_"), "/", "_"), ":", "_"))
                        ' gDataPath is expected to end with one separator character, which is
                        ' dropped to get the directory path.
                        Dim dinfo As New IO.DirectoryInfo(gDataPath.Substring(0, gDataPath.Length - 1))
                        ' The prefix length is "zalreVex.db".Length + 1 = 12, the length of
                        ' "zalreVex.db~". The ">" test below skips the bare "zalreVex.db~" left by
                        ' FixDatabase, so only suffixed backups qualify.
                        Dim iMessageLength As Integer = "zalreVex.db".Length + 1
                        ' The cutoff is six months before now; matching files are collected during
                        ' the scan and deleted only after it.
                        Dim dStart As Date = DateAdd(DateInterval.Month, -6, Now)
                        Dim OldFiles As New List(Of String)
                        Dim files As IO.FileInfo() = dinfo.GetFiles("*.*")
                        Dim file As IO.FileInfo
                        For Each file In files
                            If file.Name.Length > iMessageLength AndAlso file.Name.Substring(0, iMessageLength) = "zalreVex.db~" Then
                                ' CreationTime is compared, so the copy made moments ago is never
                                ' among the deleted files.
                                If file.CreationTime < dStart Then
                                    OldFiles.Add(file.FullName)
                                End If
                            End If
                        Next
                        For Each sFileName As String In OldFiles
                            System.IO.File.Delete(sFileName)
                        Next
                        OldFiles = Nothing
                        dinfo = Nothing
                        file = Nothing
                        files = Nothing
                    End If
                Catch ex As Exception
                    If gDebugLog Then
                        galriria.hsCommon.hsWritelogEx("zalreVex Debug", "CreateDatabaseEnvironment Backup", ex.Message)
                    End If
                End Try
                ' Each call appends the whole schema of one file. The main file feeds SchemaList,
                ' SchemaListVGP and SchemaListTransform; the history file feeds SchemaListHistory
                ' and SchemaListRef.
                GetSchema(sConnectionString, SchemaList)
                GetSchema(sConnectionStringHistory, SchemaListHistory)
                GetSchema(sConnectionStringHistory, SchemaListRef)
                GetSchema(sConnectionString, SchemaListVGP)
                GetSchema(sConnectionString, SchemaListTransform)
            End If
            ' MakeTable either creates each table or adds the columns its field array has but the
            ' cache lacks, so older files gain new columns here. The History and Ref tables are
            ' built in the history file.
            CreateMqttTable()
            CreateVGPTable()
            CreateTransformTable()
            CreateHistoryTable()
            CreateRefTable()
            ' Rows whose Ref equals empty text are deleted on every start.
            ExecuteCommand("delete from MQTT_MESSAGE where ref =''")
            ' This runs after CreateHistoryTable so that MQTT_HISTORY exists; an empty table
            ' yields 0.
            iSequence = GetLastHistoryRecord()
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "CreateDatabaseEnvironment Main", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces all MQTT_VGP rows of a source: it deletes them, then inserts one row per dictionary
    ''' entry, with the key as Item and the integer as Value. An empty dictionary leaves the source
    ''' with no rows. Source and keys are quote-encoded the same way ReadVGP decodes them.
    ''' </summary>
    Public Sub SaveVGP(ByVal sSource As String, ByVal VGPList As Dictionary(Of String, Integer))
        Const TableName As String = "MQTT_VGP"
        Dim Cmd As String = "DELETE FROM " & TableName & " WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
        Try
            ExecuteCommand(Cmd)
            Dim VGP As KeyValuePair(Of String, Integer)
            Dim sbTemplate As New StringBuilder
            For Each VGP In VGPList
                With sbTemplate
                    .Clear()
                    .Append("INSERT INTO ")
                    .Append(TableName)
                    .Append(" (Source, Item, Value)")
                    .Append(" Values ('")
                    .Append(Replace(Replace(sSource, Quote, "^1"), """", "^2"))
                    .Append("','")
                    .Append(Replace(Replace(VGP.Key, Quote, "^1"), """", "^2"))
                    .Append("',")
                    .Append(VGP.Value)
                    .Append(")")
                    ExecuteCommand(.ToString)
                End With
            Next
            sbTemplate = Nothing
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex Debug", "SaveVGP " & sSource, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' -1 stands for "no Ref" in this module, so nothing is deleted for it.
    ''' </summary>
    Public Sub DeleteRefRecord(ByVal iRef As Integer)
        If iRef <> -1 Then
            Dim sSQL As String = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Ref=" & iRef.ToString
            Try
                If gDebugLog Then
                    galriria.hsCommon.hsWritelog("zalreVex Debug", "DeleteRefRecord " & sSQL)
                End If
                ExecuteCommand(sSQL)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' An empty source is ignored, so no statement runs.
    ''' </summary>
    Public Sub DeleteSourceRecord(ByVal sSource As String)
        If sSource <> "" Then
            Dim sSQL As String = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
            Try
                If gDebugLog Then
                    galriria.hsCommon.hsWritelog("zalreVex Debug", "DeleteSourceRecord " & sSQL)
                End If
                ExecuteCommand(sSQL)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes everything kept for a source from MQTT_MESSAGE, tblTransform and MQTT_VGP, then,
    ''' when iRef is not -1, the MQTT_MESSAGE row with that Ref. Each delete sits in its own Try so
    ''' one failing table does not stop the others; ExecuteCommand itself already logs and swallows
    ''' errors.
    ''' </summary>
    Public Sub DeleteFromDatabase(ByVal iRef As Integer, ByVal sSource As String)
        If sSource <> "" Then
            Dim sSQL, sBase As String
            ' The WHERE clause is built once and reused for every table, since all of them key
            ' rows by the encoded Source.
            sBase = " WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
            sSQL = "DELETE FROM " & "MQTT_MESSAGE" & sBase
            Try
                ExecuteCommand(sSQL)
            Catch
            End Try
            Try
                sSQL = "DELETE FROM " & "tblTransform" & sBase
                ExecuteCommand(sSQL)
            Catch
            End Try
            Try
                sSQL = "DELETE FROM " & "MQTT_VGP" & sBase
                ExecuteCommand(sSQL)
            Catch
            End Try
            Try
                sSQL = "DELETE FROM " & "MQTT_MESSAGE" & sBase
                ExecuteCommand(sSQL)
            Catch
            End Try
        End If
        If iRef <> -1 Then
            Dim sSQL As String = "DELETE FROM " & "MQTT_MESSAGE" & " WHERE Ref=" & iRef.ToString
            Try
                ExecuteCommand(sSQL)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores one tblTransform row per source by deleting the old row and inserting the new one.
    ''' Numeric fields are written from ToString (RateInterval through CInt), and the text-typed
    ''' columns are quoted.
    ''' </summary>
    Public Sub SaveTransform(ByVal sSource As String, ByVal oTransform As Transform)
        Const TableName As String = "tblTransform"
        Dim Cmd As String = "DELETE FROM " & TableName & " WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
        Try
            ExecuteCommand(Cmd)
            Dim sbTemplate As New StringBuilder
            sbTemplate.Append("INSERT INTO ")
            sbTemplate.Append(TableName)
            sbTemplate.Append(" (")
            sbTemplate.Append("Source")
            sbTemplate.Append(",")
            sbTemplate.Append("RateDevice")
            sbTemplate.Append(",")
            sbTemplate.Append("RateSensitivity")
            sbTemplate.Append(",")
            sbTemplate.Append("RateInterval")
            sbTemplate.Append(",")
            sbTemplate.Append("AccumDevice")
            sbTemplate.Append(",")
            sbTemplate.Append("AccumReset")
            sbTemplate.Append(",")
            sbTemplate.Append("AccumMidnight")
            sbTemplate.Append(",")
            sbTemplate.Append("Expression")
            sbTemplate.Append(",")
            sbTemplate.Append("FilterSensitivity")
            sbTemplate.Append(") Values ('")
            sbTemplate.Append(Replace(Replace(sSource, Quote, "^1"), """", "^2"))
            sbTemplate.Append("',")
            sbTemplate.Append(oTransform.RateDevice.ToString)
            sbTemplate.Append(",'")
            sbTemplate.Append(oTransform.RateSensitivity.ToString)
            sbTemplate.Append("',")
            sbTemplate.Append(CInt(oTransform.RateInterval).ToString)
            sbTemplate.Append(",")
            sbTemplate.Append(oTransform.AccumDevice.ToString)
            sbTemplate.Append(",")
            sbTemplate.Append(oTransform.AccumReset.ToString)
            sbTemplate.Append(",'")
            sbTemplate.Append(oTransform.AccumMidnight.ToString)
            sbTemplate.Append("','")
            ' Expression is escaped by doubling single quotes rather than with "^1", so the stored
            ' text equals the original and ReadTransform reads it back without decoding. Double
            ' quotes are left as they are.
            sbTemplate.Append(Replace(oTransform.Expression, Quote, "''"))
            sbTemplate.Append("','")
            sbTemplate.Append(oTransform.FilterSensitivity.ToString)
            sbTemplate.Append("')")
            ExecuteCommand(sbTemplate.ToString)
            sbTemplate = Nothing
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex Debug", "SaveTransform " & sSource, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Upsert keyed by Source: an existing row with the same encoded Source is updated, otherwise a
    ''' new row is inserted. VGP rows are rewritten only when the report marks them dirty, and the
    ''' flag is cleared afterwards so the next save skips them.
    ''' </summary>
    Public Sub SaveReceive(ByVal oMQTT As MqttReport)
        If MessageSourceExists(oMQTT.Source) Then
            UpdateRecord(oMQTT, "Source")
        Else
            AddRecord(oMQTT)
        End If
        If oMQTT.VGPIsDirty Then
            SaveVGP(oMQTT.Source, oMQTT.GetVGP)
            oMQTT.VGPIsDirty = False
        End If
    End Sub

    ''' <summary>
    ''' Upsert keyed by Ref. MessageRefExists counts rows carrying this Ref, so a report whose Ref
    ''' is -1 updates or inserts the row holding -1.
    ''' </summary>
    Public Sub SaveSend(ByVal oMQTT As MqttReport)
        If MessageRefExists(oMQTT.Ref.ToString) Then
            UpdateRecord(oMQTT, "Ref")
        Else
            AddRecord(oMQTT)
        End If
    End Sub

    ''' <summary>
    ''' Updates every MQTT_MESSAGE column from the report. Rows are matched by Ref when sKey is
    ''' "Ref" and by encoded Source for any other sKey text. Failures are logged together with the
    ''' SQL built so far.
    ''' </summary>
    Private Sub UpdateRecord(ByVal oMQTT As MqttReport, ByVal sKey As String)
        Const TableName As String = "MQTT_MESSAGE"
        Dim sSQL As String = ""
        Try
            Dim sbTemplate As New StringBuilder
            With sbTemplate
                .Append("UPDATE ")
                .Append(TableName)
                .Append(" SET ")
                .Append("Source='")
                .Append(Replace(Replace(oMQTT.Source, Quote, "^1"), """", "^2"))
                .Append("',Topic='")
                .Append(Replace(Replace(oMQTT.Topic, Quote, "^1"), """", "^2"))
                .Append("',Payload='")
                .Append(Replace(Replace(oMQTT.Payload, Quote, "^1"), """", "^2"))
                .Append("',Template='")
                .Append(Replace(Replace(oMQTT.Template, Quote, "^1"), """", "^2"))
                ' Pattern and Replace use "~1"/"~2" instead of "^1"/"^2".
                ' PopulateMqttReceiveDictionary decodes these two columns with the same tokens, so
                ' the two sides must change together.
                .Append("',Pattern='")
                .Append(Replace(Replace(oMQTT.Regex(0), Quote, "~1"), """", "~2"))
                .Append("',Replace='")
                .Append(Replace(Replace(oMQTT.Regex(1), Quote, "~1"), """", "~2"))
                .Append("',Match='")
                .Append(Replace(Replace(oMQTT.Regex(2), Quote, "^1"), """", "^2"))
                .Append("',LastDate=")
                .Append(Quote)
                .Append(hsCommon.StdTime(oMQTT.LastDate))
                .Append(Quote)
                .Append(",Reject=")
                .Append(SQLBoolean(oMQTT.Reject))
                .Append(",Express=")
                .Append(SQLBoolean(oMQTT.Express))
                .Append(",Accept=")
                .Append(SQLBoolean(oMQTT.Accept))
                .Append(",RetainFlag=")
                .Append(SQLBoolean(oMQTT.Retain))
                .Append(",PluginDevice=")
                .Append(oMQTT.PluginDevice.ToString)
                .Append(",Subscribe=")
                .Append(SQLBoolean(oMQTT.Subscribe))
                .Append(",Chart=")
                .Append(SQLBoolean(oMQTT.Chart))
                .Append(",History=")
                .Append(SQLBoolean(oMQTT.History))
                .Append(",Ref=")
                .Append(oMQTT.Ref.ToString)
                .Append(",ChangeType=")
                .Append(oMQTT.ChangeType.ToString)
                .Append(",Misc=")
                .Append(oMQTT.Misc)
                .Append(",QOS=")
                .Append(oMQTT.QOS.ToString)
                .Append(",StatusType=")
                .Append(oMQTT.StatusType.ToString)
                .Append(" WHERE ")
                .Append("(")
                If sKey = "Ref" Then
                    .Append("Ref")
                    .Append("=")
                    .Append(oMQTT.Ref.ToString)
                    .Append(")")
                Else
                    .Append("Source")
                    .Append("='")
                    .Append(Replace(Replace(oMQTT.Source, Quote, "^1"), """", "^2"))
                    .Append("')")
                End If
                sSQL = .ToString
                ' result is the number of rows changed. 0 means either that no row matched or that
                ' the statement failed, which ExecuteCommand reports only in its own log entry.
                Dim result As Integer = ExecuteCommand(sSQL)
                If gDebugLog Then
                    galriria.hsCommon.hsWritelog("zalreVex Debug", "UpdateRecord " & sSQL & ", result=" & result.ToString & ", Key=" & sKey)
                End If
            End With
        Catch ex As Exception
            galriria.hsCommon.hsWritelog("zalreVex", "UpdateRecord " & ex.ToString & " | SQL=" & sSQL)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new MQTT_MESSAGE row. The values follow the column list spelled out in this
    ''' statement, not the order of arrField, so a new column has to be added to both the list and
    ''' the values at the same position.
    ''' </summary>
    Private Sub AddRecord(ByVal oMQTT As MqttReport)
        Const TableName As String = "MQTT_MESSAGE"
        Try
            Dim sbInsert As New StringBuilder
            With sbInsert
                .Append("INSERT INTO ")
                .Append(TableName)
                ' 21 columns, the same set as arrField, in a different order.
                .Append(" (Source, Topic, Payload, Template, Pattern, Replace, Match, LastDate, Reject, Express, Accept, RetainFlag, PluginDevice, Subscribe, History, Ref, Misc, QOS, StatusType, Chart, ChangeType)")
                .Append(" Values ('")
                .Append(Replace(Replace(oMQTT.Source, Quote, "^1"), """", "^2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Topic, Quote, "^1"), """", "^2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Payload, Quote, "^1"), """", "^2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Template, Quote, "^1"), """", "^2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Regex(0), Quote, "~1"), """", "~2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Regex(1), Quote, "~1"), """", "~2"))
                .Append("','")
                .Append(Replace(Replace(oMQTT.Regex(2), Quote, "^1"), """", "^2"))
                .Append("',")
                .Append("'")
                ' LastDate is written in hsCommon.StdTime form, the same form SQLDate uses, so the
                ' julianday conditions from SQLDateWhereGE and SQLDateWhereLT compare like with
                ' like.
                .Append(hsCommon.StdTime(oMQTT.LastDate))
                .Append("'")
                .Append(",")
                .Append(SQLBoolean(oMQTT.Reject))
                .Append(",")
                .Append(SQLBoolean(oMQTT.Express))
                .Append(",")
                .Append(SQLBoolean(oMQTT.Accept))
                .Append(",")
                .Append(SQLBoolean(oMQTT.Retain))
                .Append(",")
                .Append(oMQTT.PluginDevice.ToString)
                .Append(",")
                .Append(SQLBoolean(oMQTT.Subscribe))
                .Append(",")
                .Append(SQLBoolean(oMQTT.History))
                .Append(",")
                .Append(oMQTT.Ref.ToString)
                .Append(",")
                .Append(oMQTT.Misc.ToString)
                .Append(",")
                .Append(oMQTT.QOS.ToString)
                .Append(",")
                .Append(oMQTT.StatusType.ToString)
                .Append(",")
                .Append(SQLBoolean(oMQTT.Chart))
                .Append(",")
                .Append(oMQTT.ChangeType.ToString)
                .Append(")")
                Dim result As Integer = ExecuteCommand(.ToString)
                If gDebugLog Then
                    galriria.hsCommon.hsWritelog("zalreVex Debug", "AddRecord " & .ToString & ", result=" & result.ToString)
                End If
            End With
        Catch ex As Exception
            galriria.hsCommon.hsWritelog("zalreVex", "AddRecord " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored transform of a source, starting from defaults: no rate or accumulator
    ''' device, sensitivity 0.75, a per-hour interval, filter sensitivity 1 and an empty expression.
    ''' Callers therefore get a usable value when no row exists or reading fails. Only the first
    ''' matching row is used.
    ''' </summary>
    Public Function ReadTransform(ByVal sSource As String) As Transform
        Dim sSQL As String = "SELECT * FROM tblTransform WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
        ' Fields are assigned without New, so Transform is a value type and each caller receives
        ' its own copy.
        Dim Transform As Transform
        Transform.AccumReset = AccumTypes.ResetDelta
        Transform.AccumDevice = -1
        Transform.AccumMidnight = 0
        Transform.RateDevice = -1
        Transform.RateSensitivity = 0.75
        Transform.RateInterval = RateIntervals.PerHour
        Transform.FilterSensitivity = 1
        Transform.Expression = ""
        Try
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sConnectionString
                MyConnection.Open()
                Using rsTransform As SqliteDataReader = MyCommand.ExecuteReader
                    Do While rsTransform.Read
                        ' Once a row exists, null columns fall back to the reader helpers'
                        ' defaults rather than the ones set above. A null RateDevice becomes 0
                        ' instead of -1, and a null RateInterval becomes 0.
                        Transform.RateDevice = IntegerNotNull(rsTransform, "RateDevice")
                        Transform.RateSensitivity = DoubleNotNull(rsTransform, "RateSensitivity", 0.75)
                        Transform.RateInterval = IntegerNotNull(rsTransform, "RateInterval")
                        Transform.AccumDevice = IntegerNotNull(rsTransform, "AccumDevice")
                        Transform.AccumReset = IntegerNotNull(rsTransform, "AccumReset")
                        ' Negative AccumReset values fall back to ResetDelta.
                        If Transform.AccumReset < 0 Then
                            Transform.AccumReset = AccumTypes.ResetDelta
                        End If
                        Transform.AccumMidnight = DoubleNotNull(rsTransform, "AccumMidnight")
                        ' Sources whose accumulator resets are recorded in the shared
                        ' AccumResetList; reading the same source again does not add it twice.
                        If Transform.AccumReset <> AccumTypes.NoReset Then
                            If Not (AccumResetList.Contains(sSource)) Then
                                AccumResetList.Add(sSource)
                            End If
                        End If
                        Transform.Expression = StringNotNull(rsTransform, "Expression")
                        Transform.FilterSensitivity = DoubleNotNull(rsTransform, "FilterSensitivity", 1)
                        ' Returning inside the loop stops after the first row.
                        Return Transform
                    Loop
                End Using
            End Using
            Return Transform
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex Debug", "ReadTransform " & sSource, ex.Message)
            ' On an exception, fields read before the failure keep their values and the rest stay
            ' at their defaults.
            Return Transform
        End Try
    End Function

    ''' <summary>
    ''' Loads the VGP items of a source as an array, growing it by one element per row with ReDim
    ''' Preserve, and decodes each Item back into its topic text. It returns Nothing rather than an
    ''' empty array when there are no rows or the query fails, so callers test for Nothing.
    ''' </summary>
    Public Function ReadVGP(ByVal sSource As String) As VGPItem()
        Try
            Dim sSQL As String = "SELECT * FROM " & "MQTT_VGP" & " WHERE Source='" & Replace(Replace(sSource, Quote, "^1"), """", "^2") & "'"
            Dim VGPItems() As VGPItem = Nothing
            Dim iCount As Integer = -1
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sConnectionString
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    Dim VGP As VGPItem
                    While rs.Read
                        ' Resetting VGP clears the previous row's values before the structure is
                        ' reused.
                        VGP = Nothing
                        VGP.Topic = Replace(Replace(StringNotNull(rs, "Item"), "^1", Quote), "^2", """")
                        VGP.Value = IntegerNotNull(rs, "Value")
                        iCount += 1
                        ReDim Preserve VGPItems(iCount)
                        VGPItems(iCount) = VGP
                    End While
                End Using
            End Using
            ' iCount starts at -1, so it is still -1 only when no row was read. With three rows it
            ' ends at 2, and the array has three elements.
            If iCount = -1 Then
                Return Nothing
            Else
                Return VGPItems
            End If
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex Debug", "ReadVGP " & sSource, ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs one non-query statement on the main file through a new connection, relying on the
    ''' pooling set in the connection string, and returns the affected row count. Errors are logged
    ''' with the statement and turned into 0, so callers cannot tell a failure from a statement that
    ''' matched nothing.
    ''' </summary>
    Public Function ExecuteCommand(ByVal sCommand As String) As Integer
        Try
            Using MyConnection As New SqliteConnection
                MyConnection.ConnectionString = sConnectionString
                MyConnection.Open()
                Using MyCommand As New SqliteCommand(sCommand, MyConnection)
                    Return MyCommand.ExecuteNonQuery
                End Using
            End Using
        Catch e As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "ExecuteCommand " & sCommand, e.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same as ExecuteCommand, but against the history file, for MQTT_HISTORY and tblRef
    ''' statements.
    ''' </summary>
    Private Function HistoryExecuteCommand(ByVal sCommand As String) As Integer
        Try
            Using MyConnection As New SqliteConnection
                MyConnection.ConnectionString = sConnectionStringHistory
                MyConnection.Open()
                Using MyCommand As New SqliteCommand(sCommand, MyConnection)
                    Return MyCommand.ExecuteNonQuery
                End Using
            End Using
        Catch e As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "HistoryExecuteCommand " & sCommand, e.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' This and the similar lookups below check one schema cache. The Catch turns a list that is
    ''' still Nothing, before CreateDatabaseEnvironment or FixDatabase has run, into a False result.
    ''' </summary>
    Private Function TableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaList.Contains(sTable)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "TableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    Private Function VGPTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListVGP.Contains(sTable)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "VGPTableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    Private Function TransformTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListTransform.Contains(sTable)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "TransformTableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    Private Function RefTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListRef.Contains(sTable)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "HistoryTableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    Private Function HistoryTableExists(ByVal sTable As String) As Boolean
        Try
            Return SchemaListHistory.Contains(sTable)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "HistoryTableExists " & sTable, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends to the given list every table name in the file behind sConnectionString, each
    ''' followed by one "table~column" entry per column, for example "MQTT_VGP", "MQTT_VGP~Source",
    ''' "MQTT_VGP~Item", "MQTT_VGP~Value". The parameters shadow the module fields of the same
    ''' names, so the caller chooses both the list and the file. The list is never cleared, so a
    ''' second call adds duplicates, which Contains ignores.
    ''' </summary>
    Private Sub GetSchema(ByVal sConnectionString As String, ByVal SchemaList As List(Of String))
        Dim dt As DataTable = Nothing
        ' Index 2 of the restrictions selects the table in the "Columns" schema query; the other
        ' slots stay Nothing and so apply no filter.
        Dim restrictions(3) As String
        restrictions(0) = Nothing
        restrictions(1) = Nothing
        restrictions(2) = Nothing
        restrictions(3) = Nothing
        Try
            Using conn As New SqliteConnection
                conn.ConnectionString = sConnectionString
                conn.Open()
                dt = conn.GetSchema("Tables")
                For Each r As DataRow In dt.Rows
                    Dim tablename As String = r("TABLE_NAME").ToString
                    restrictions(2) = tablename
                    Dim dt1 As DataTable = conn.GetSchema("Columns", restrictions)
                    SchemaList.Add(tablename)
                    For Each r2 As DataRow In dt1.Rows
                        Dim dc As DataColumn = dt1.Columns("COLUMN_NAME")
                        SchemaList.Add(tablename & "~" & r2(dc).ToString)
                    Next
                Next
                dt.Dispose()
                dt = Nothing
            End Using
        Catch ex As Exception
            ' On failure the list keeps whatever was added before the error.
            galriria.hsCommon.hsWritelogEx("zalreVex", "GetSchema", ex.Message)
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Column keys use the same "table~column" form that GetSchema, MakeTable and AddField store.
    ''' For example, ColumnExists("MQTT_MESSAGE", "Chart") looks up "MQTT_MESSAGE~Chart".
    ''' </summary>
    Private Function ColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaList.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "ColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    Private Function VGPColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListVGP.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "VGPColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    Private Function TransformColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListTransform.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "TransformColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    Private Function HistoryColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListHistory.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "HistoryColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    Private Function RefColumnExists(ByVal sTable As String, ByVal sColumn As String) As Boolean
        Try
            Return SchemaListRef.Contains(sTable & "~" & sColumn)
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "RefColumnExists " & sTable & " " & sColumn, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts MQTT_MESSAGE rows with the encoded source. The source has to be encoded exactly as
    ''' UpdateRecord and AddRecord store it, or an existing row is not found and SaveReceive inserts
    ''' a second one.
    ''' </summary>
    Private Function MessageSourceExists(ByVal sSource As String) As Boolean
        Dim iAnswer As Integer = 0
        Dim sSource2 As String = Replace(Replace(sSource, Quote, "^1"), """", "^2")
        Dim sSQL As String = "SELECT count(Source) as extant FROM " & "MQTT_MESSAGE" & " WHERE (Source='" & sSource2 & "')"
        Try
            ' ExecuteScalar returns the count as an object. After a failure it returns Nothing,
            ' which converts to 0, so the caller goes on to insert.
            iAnswer = ExecuteScalar(sSQL)
            If gDebugLog Then galriria.hsCommon.hsWritelog("zalreVex Debug", "MessageSourceExists " & sSQL & "=" & iAnswer.ToString)
            Return iAnswer > 0
        Catch ex As Exception
            galriria.hsCommon.hsWritelog("zalreVex", "MessageSourceExists " & sSQL & " " & ex.ToString)
            Return iAnswer > 0
        End Try
    End Function

    ''' <summary>
    ''' sRef is spliced in unquoted, so it must be numeric text such as "123".
    ''' </summary>
    Private Function MessageRefExists(ByVal sRef As String) As Boolean
        Dim iAnswer As Integer
        Dim sSQL As String = "SELECT count(Ref) as extant FROM " & "MQTT_MESSAGE" & " WHERE (Ref=" & sRef & ")"
        Try
            iAnswer = ExecuteScalar(sSQL)
            If gDebugLog Then galriria.hsCommon.hsWritelog("zalreVex Debug", "MessageRefExists " & sSQL & "=" & iAnswer.ToString)
            Return iAnswer > 0
        Catch ex As Exception
            galriria.hsCommon.hsWritelog("zalreVex", "MessageRefExists " & sSQL & " " & ex.ToString)
            Return iAnswer > 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing after logging when the statement
    ''' fails.
    ''' </summary>
    Private Function ExecuteScalar(ByVal sCommand As String) As Object
        Try
            Using MyConnection As New SqliteConnection
                MyConnection.ConnectionString = sConnectionString
                MyConnection.Open()
                Using MyCommand As New SqliteCommand(sCommand, MyConnection)
                    Return MyCommand.ExecuteScalar
                End Using
            End Using
        Catch e As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "ExecuteScalar " & sCommand, e.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' History-file counterpart of ExecuteScalar, used for MAX(Sequence) and for the row count in
    ''' PopulateHistoryTable.
    ''' </summary>
    Private Function HistoryExecuteScalar(ByVal sCommand As String) As Object
        Try
            Using MyConnection As New SqliteConnection
                MyConnection.ConnectionString = sConnectionStringHistory
                MyConnection.Open()
                Using MyCommand As New SqliteCommand(sCommand, MyConnection)
                    Return MyCommand.ExecuteScalar
                End Using
            End Using
        Catch e As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "HistoryExecuteScalar " & sCommand, e.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps True to "1" and False to "0"; SQLBoolean and BooleanToIntegerString give the same
    ''' mapping.
    ''' </summary>
    Private Function BooleanValue(ByVal b As Boolean) As String
        If b Then Return "1" Else Return "0"
    End Function

    ''' <summary>
    ''' Each Create method passes a table id, a table name and its field and type arrays to
    ''' MakeTable, which picks the file and the schema list from the id.
    ''' </summary>
    Public Sub CreateVGPTable()
        MakeTable(Database.TableID.VGP, "MQTT_VGP", arrVGPField, arrVGPKeyType)
    End Sub

    Public Sub CreateRefTable()
        MakeTable(Database.TableID.Ref, "tblRef", arrRefField, arrRefKeyType)
    End Sub

    Public Sub CreateTransformTable()
        MakeTable(Database.TableID.Transform, "tblTransform", arrTransformField, arrTransformKeyType)
    End Sub

    Public Sub CreateMqttTable()
        MakeTable(Database.TableID.Message, "MQTT_MESSAGE", arrField, arrKeyType)
    End Sub

    Public Sub CreateHistoryTable()
        ' MQTT_HISTORY fields are defined locally. Sequence is the counter SaveHistory maintains,
        ' and PopulateHistoryTable tests Publish against 1.
        Dim arrHistoryField() As String = {"Sequence", "Publish", "LastDate", "Topic", "Payload"}
        Dim KeyType() As Short = {Database.adInteger, Database.adBoolean, Database.adDate, Database.adVarWChar, Database.adVarWChar}
        MakeTable(Database.TableID.History, "MQTT_HISTORY", arrHistoryField, KeyType)
    End Sub

    ''' <summary>
    ''' Makes a table match its field array. If the schema cache for the table id lacks the table,
    ''' the table name and all its columns are recorded and a CREATE TABLE statement is built.
    ''' Otherwise each field absent from the cache is added through AddField. History and Ref tables
    ''' are built in the history file and the rest in the main file.
    ''' </summary>
    Public Sub MakeTable(iTableID As Integer, sTable As String, ByVal arrField() As String, ByVal KeyType() As Short)
        Try
            Dim bExists As Boolean
            If iTableID = Database.TableID.History Then
                bExists = HistoryTableExists(sTable)
            ElseIf iTableID = Database.TableID.Message Then
                bExists = TableExists(sTable)
            ElseIf iTableID = Database.TableID.Ref Then
                bExists = RefTableExists(sTable)
            ElseIf iTableID = Database.TableID.VGP Then
                bExists = VGPTableExists(sTable)
            Else
                bExists = TransformTableExists(sTable)
            End If
            If Not (bExists) Then
                If iTableID = Database.TableID.History Then
                    SchemaListHistory.Add(sTable)
                ElseIf iTableID = Database.TableID.Ref Then
                    SchemaListRef.Add(sTable)
                ElseIf iTableID = Database.TableID.Message Then
                    SchemaList.Add(sTable)
                ElseIf iTableID = Database.TableID.Transform Then
                    SchemaListTransform.Add(sTable)
                Else
                    SchemaListVGP.Add(sTable)
                End If
                Dim sSQL As New StringBuilder
                With sSQL
                    .Append("CREATE TABLE ")
                    .Append(sTable)
                    .Append(" (")
                    For iFieldIndex As Integer = 0 To UBound(arrField)
                        ' Empty field names are skipped. A comma is written before every non-first
                        ' index, so the first name must not be empty.
                        If arrField(iFieldIndex) <> "" Then
                            If iFieldIndex <> 0 Then
                                .Append(",")
                            End If
                            .Append(" ")
                            .Append(arrField(iFieldIndex))
                            .Append(" ")
                            ' For MQTT_VGP this produces "CREATE TABLE MQTT_VGP ( Source  VARCHAR
                            ' (255) NULL , Item  VARCHAR (255) NULL , Value  INT NULL )"; boolean
                            ' fields become INT columns holding 0 or 1.
                            If KeyType(iFieldIndex) = adDate Then
                                .Append("TEXT")
                                .Append(" NULL ")
                            ElseIf KeyType(iFieldIndex) = adVarWChar Then
                                .Append(" VARCHAR (255) NULL ")
                            ElseIf KeyType(iFieldIndex) = adInteger Then
                                .Append(" INT NULL ")
                            ElseIf KeyType(iFieldIndex) = adBoolean Then
                                .Append(" INT NULL ")
                            End If
                            If iTableID = Database.TableID.History Then
                                SchemaListHistory.Add(sTable & "~" & arrField(iFieldIndex))
                            ElseIf iTableID = Database.TableID.Ref Then
                                SchemaListRef.Add(sTable & "~" & arrField(iFieldIndex))
                            ElseIf iTableID = Database.TableID.Transform Then
                                SchemaListTransform.Add(sTable & "~" & arrField(iFieldIndex))
                            ElseIf iTableID = Database.TableID.Message Then
                                SchemaList.Add(sTable & "~" & arrField(iFieldIndex))
                            Else
                                SchemaListVGP.Add(sTable & "~" & arrField(iFieldIndex))
                            End If
                        End If
                    Next
                    .Append(")")
                    Dim sCmd As String = .ToString
                    galriria.hsCommon.hsWritelog("zalreVex Debug", "MakeTable " & sCmd)
                    ' History and Ref both go through HistoryExecuteCommand; every other id runs
                    ' on the main file.
                    Select Case iTableID
                        Case Database.TableID.History, Database.TableID.Ref
                            HistoryExecuteCommand(sCmd)
                        Case Database.TableID.Message
                            ExecuteCommand(sCmd)
                        Case Else
                            ExecuteCommand(sCmd)
                    End Select
                End With
            Else
                Dim sField As String
                ' Existing tables only gain columns. Columns already present are never altered, so
                ' changing a tag in a field array has no effect on an existing file.
                For I As Integer = 0 To UBound(arrField)
                    sField = arrField(I)
                    If iTableID = Database.TableID.History Then
                        If Not (HistoryColumnExists(sTable, sField)) Then
                            AddField(iTableID, sTable, sField, KeyType(I))
                        End If
                    ElseIf iTableID = Database.TableID.Ref Then
                        If Not (RefColumnExists(sTable, sField)) Then
                            AddField(iTableID, sTable, sField, KeyType(I))
                        End If
                    ElseIf iTableID = Database.TableID.Message Then
                        If Not (ColumnExists(sTable, sField)) Then
                            galriria.hsCommon.hsWritelog("zalreVex Debug", "MakeTableField " & sField)
                            AddField(iTableID, sTable, sField, KeyType(I))
                        End If
                    ElseIf iTableID = Database.TableID.VGP Then
                        If Not (VGPColumnExists(sTable, sField)) Then
                            AddField(iTableID, sTable, sField, KeyType(I))
                        End If
                    Else
                        If Not (TransformColumnExists(sTable, sField)) Then
                            AddField(iTableID, sTable, sField, KeyType(I))
                        End If
                    End If
                Next
            End If
        Catch
            galriria.hsCommon.hsWritelog("zalreVex", "MakeTable")
        End Try
    End Sub

    ''' <summary>
    ''' Adds one nullable column with ALTER TABLE, using the same type mapping as MakeTable, and
    ''' runs it on the file that belongs to the table id. It then records "table~column" in that
    ''' id's cache so later checks skip the column.
    ''' </summary>
    Private Sub AddField(ByVal iTableID As Integer, ByVal sTable As String, ByVal sField As String, ByVal iType As Short)
        Try
            Dim sbTemplate As New StringBuilder
            sbTemplate.Append("ALTER TABLE ")
            sbTemplate.Append(sTable)
            sbTemplate.Append(" ADD ")
            sbTemplate.Append(sField)
            If iType = adDate Then
                sbTemplate.Append(" TEXT")
                sbTemplate.Append(" NULL ")
            ElseIf iType = adVarWChar Then
                sbTemplate.Append(" VARCHAR (255) NULL ")
            ElseIf iType = adInteger Then
                sbTemplate.Append(" INT NULL ")
            ElseIf iType = adBoolean Then
                sbTemplate.Append(" INT NULL ")
            End If
            If iTableID = Database.TableID.History Then
                HistoryExecuteCommand(sbTemplate.ToString)
                SchemaListHistory.Add(sTable & "~" & sField)
            ElseIf iTableID = Database.TableID.Ref Then
                HistoryExecuteCommand(sbTemplate.ToString)
                SchemaListRef.Add(sTable & "~" & sField)
            ElseIf iTableID = Database.TableID.Transform Then
                ExecuteCommand(sbTemplate.ToString)
                SchemaListTransform.Add(sTable & "~" & sField)
            ElseIf iTableID = Database.TableID.VGP Then
                ExecuteCommand(sbTemplate.ToString)
                SchemaListVGP.Add(sTable & "~" & sField)
            Else
                ExecuteCommand(sbTemplate.ToString)
                SchemaList.Add(sTable & "~" & sField)
            End If
            sbTemplate = Nothing
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "AddField " & sTable & "," & sField, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same "1"/"0" mapping as BooleanValue, used for the boolean columns in UpdateRecord and
    ''' AddRecord.
    ''' </summary>
    Private Function SQLBoolean(ByVal b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Returns MAX(Sequence) from MQTT_HISTORY. On an empty table the query yields DBNull, whose
    ''' conversion to Long throws; the catch returns 0, so the next history row gets Sequence 1.
    ''' </summary>
    Private Function GetLastHistoryRecord() As Long
        Try
            Return HistoryExecuteScalar("SELECT MAX(Sequence) FROM " & "MQTT_HISTORY")
        Catch ex As Exception
            If Not (bNewHistoryDatabase) Then
                ' The conversion failure from an empty table is expected. Only other messages are
                ' logged, and only when the history file was not just created.
                If ex.Message <> "Line 0 Conversion from type 'DBNull' to type 'Long' is not valid" Then
                    galriria.hsCommon.hsWritelogEx("zalreVex", "GetLastHistoryRecord", ex.Message)
                End If
                bNewHistoryDatabase = False
            End If
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Appends one tblRef row to the history file, with the current local time as "yyyy-MM-dd
    ''' HH:mm:ss" and the value as quoted text from ToString. Rows are never updated, so each call
    ''' adds one data point for PopulateRefChartFile.
    ''' </summary>
    Public Sub SaveRef(ByVal iRef As Integer, ByVal nValue As Double)
        Try
            Dim sbTemplate As New StringBuilder
            With sbTemplate
                .Append("INSERT INTO ")
                .Append("tblRef")
                .Append(" (")
                .Append("Ref")
                .Append(",")
                .Append("LastDate")
                .Append(",")
                .Append("Value")
                .Append(")")
                .Append(" Values (")
                .Append(iRef.ToString)
                .Append(",'")
                .Append(Now.ToString("yyyy-MM-dd HH:mm:ss"))
                .Append("','")
                .Append(nValue.ToString)
                .Append("')")
                Dim sCommand As String = .ToString
                sbTemplate = Nothing
                HistoryExecuteCommand(sCommand)
            End With
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "SaveRef" & iRef.ToString & ", Value=" & nValue.ToString, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one MQTT_HISTORY row with the next sequence number, the current time in StdTime
    ''' form, and the encoded topic and payload. sPublish is spliced in unquoted, so it must be
    ''' numeric text; PopulateHistoryTable shows rows with Publish 1 as "P" and the others as "S".
    ''' </summary>
    Public Sub SaveHistory(ByVal sPublish As String, ByVal sTopic As String, ByVal sPayload As String)
        Try
            ' The counter is incremented before the insert and is not reverted, so a failed insert
            ' leaves a gap in Sequence.
            iSequence += 1
            Dim sbTemplate As New StringBuilder
            With sbTemplate
                .Append("INSERT INTO ")
                .Append("MQTT_HISTORY")
                .Append(" (")
                .Append("Sequence")
                .Append(",")
                .Append("Publish")
                .Append(",")
                .Append("LastDate")
                .Append(",")
                .Append("Topic")
                .Append(",")
                .Append("Payload")
                .Append(")")
                .Append(" Values (")
                .Append(iSequence)
                .Append(",")
                .Append(sPublish)
                .Append(",'")
                .Append(hsCommon.StdTime(DateAndTime.Now))
                .Append("','")
                .Append(Replace(Replace(sTopic, Quote, "^1"), """", "^2"))
                .Append("','")
                .Append(Replace(Replace(sPayload, Quote, "^1"), """", "^2"))
                .Append("')")
                HistoryExecuteCommand(.ToString)
            End With
            sbTemplate = Nothing
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "SaveHistory Topic " & sTopic, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills arrHistoryTable with one HTML table row per record of sSQL: index, P or S, LastDate,
    ''' Topic and Payload cells, with quotes decoded. The array is sized from sSQLCount first, so
    ''' both queries have to select the same rows. With a count of 0 the result is a single element
    ''' left Nothing.
    ''' </summary>
    Public Sub PopulateHistoryTable(ByVal sSQL As String, ByVal sSQLCount As String, ByRef arrHistoryTable() As String)
        Dim sb As New StringBuilder
        Dim sPublish, sColour As String
        Try
            ' HistoryExecuteScalar returns Nothing after a failure, which converts to 0 and also
            ' yields the single empty element.
            Dim iCount As Integer = HistoryExecuteScalar(sSQLCount)
            If iCount = 0 Then
                ReDim arrHistoryTable(0)
            Else
                ReDim arrHistoryTable(iCount - 1)
                Dim I As Integer = 0
                With sb
                    Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                        MyConnection.ConnectionString = sConnectionStringHistory
                        MyConnection.Open()
                        Using rs As SqliteDataReader = MyCommand.ExecuteReader
                            While rs.Read
                                .Append("<tr>")
                                ' Publish 1 rows use the non-plugin styles and the other rows the
                                ' plugin styles. I Mod 2 alternates between the two entries of
                                ' each style array, so rows 0, 2 and 4 share one colour and rows
                                ' 1, 3 and 5 the other.
                                If rs("Publish") = 1 Then
                                    sPublish = "P"
                                    sColour = arrNonPluginStyle(I Mod 2)
                                Else
                                    sPublish = "S"
                                    sColour = arrPluginStyle(I Mod 2)
                                End If
                                .Append(galriria.hsCommon.FormatCell(I.ToString, sColour, "1", "Center"))
                                .Append(galriria.hsCommon.FormatCell(sPublish, sColour, "1", "Center"))
                                .Append(galriria.hsCommon.FormatCell(CStr(rs("LastDate")), sColour, "1", "Left"))
                                .Append(galriria.hsCommon.FormatCell(Replace(Replace(CStr(rs("Topic")), "^1", Quote), "^2", """"), sColour, "1", "Left"))
                                .Append(galriria.hsCommon.FormatCell(Replace(Replace(CStr(rs("Payload")), "^1", Quote), "^2", """"), sColour, "1", "Left"))
                                .Append("</tr>")
                                ' The builder holds one row at a time and is cleared after each
                                ' copy into the array.
                                arrHistoryTable(I) = .ToString
                                .Clear()
                                I += 1
                            End While
                        End Using
                    End Using
                End With
            End If
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "PopulateHistoryTable " & sSQL, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes tblRef rows dated before dDate. LastDate is stored as text and compared through
    ''' julianday, so it has to be in a form julianday accepts, as SaveRef's "yyyy-MM-dd HH:mm:ss"
    ''' is.
    ''' </summary>
    Public Sub PruneRef(ByVal dDate As Date)
        HistoryExecuteCommand("DELETE FROM tblRef WHERE " & SQLDateWhereLT(dDate))
    End Sub

    ''' <summary>
    ''' Same cutoff rule applied to MQTT_HISTORY, whose LastDate comes from hsCommon.StdTime.
    ''' </summary>
    Public Sub PruneHistory(ByVal dDate As Date)
        HistoryExecuteCommand("DELETE FROM MQTT_HISTORY WHERE " & SQLDateWhereLT(dDate))
    End Sub

    ''' <summary>
    ''' Adds a series named sLine to oChart and fills it from the history-file rows of sSQL, which
    ''' must return LastDate and Value columns. Rows with an unparseable date or a non-numeric Value
    ''' are skipped. It returns the point count, the first and last dates, and the minimum and
    ''' maximum values; VSP is always Nothing and Topic is empty.
    ''' </summary>
    Public Function PopulateRefChartFile(ByVal sSQL As String, ByVal oChart As System.Web.UI.DataVisualization.Charting.Chart, ByVal sLine As String,
                                Optional ByVal bBubble As Boolean = False) As DataInfo
        Dim tempDataInfo As DataInfo
        Dim iDataPoints As Integer = 0
        Dim bFirstRecord As Boolean = True
        ' With no rows, LastDate stays at Now.ToString, Count is 0, MaxValue stays Double.MinValue
        ' and MinValue stays Double.MaxValue, so callers can check Count before using the range.
        Dim sDate As String = Now.ToString
        Dim VSP As Dictionary(Of String, Integer) = Nothing
        Dim nMax As Double = Double.MinValue
        Dim nMin As Double = Double.MaxValue
        Dim bFirstValue As Boolean = True
        ' The series is added before the Try, so it stays in the chart, with no points, even when
        ' the query fails.
        Dim chartseries As System.Web.UI.DataVisualization.Charting.Series = oChart.Series.Add(sLine)
        Try
            Dim nValue, nX, nY As Double
            Dim sDelta As String
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sConnectionStringHistory
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    While rs.Read
                        ' sDate is set before the IsDate check, so the returned LastDate is from
                        ' the last row read, even if that row was skipped.
                        sDate = CStr(rs("LastDate"))
                        If IsDate(sDate) Then
                            If bFirstRecord Then
                                tempDataInfo.FirstDate = sDate
                                bFirstRecord = False
                            End If
                            sDelta = CStr(rs("Value"))
                            If IsNumeric(sDelta) Then
                                ' In bubble mode both X and Y come from Value, read twice from the
                                ' same row, and each point has size 1. Otherwise X is the date as
                                ' an OLE Automation number and Y is the value.
                                If bBubble Then
                                    nX = CDbl(sDelta)
                                    sDelta = CStr(rs("Value"))
                                    If IsNumeric(sDelta) Then
                                        nY = CDbl(sDelta)
                                        chartseries.Points.AddXY(nX, {nY, 1})
                                    End If
                                Else
                                    chartseries.Points.AddXY(CDate(sDate).ToOADate, CDbl(sDelta))
                                End If
                                iDataPoints += 1
                                ' Minimum and maximum track Value in both modes.
                                nValue = CDbl(sDelta)
                                If nValue < nMin Then
                                    nMin = nValue
                                End If
                                If nValue > nMax Then
                                    nMax = nValue
                                End If
                            End If
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "PopulateRefChartFile " & sSQL & ",File=" & sLine, ex.Message)
        End Try
        chartseries = Nothing
        ' DataInfo fields are assigned without New, so it is a value type. FirstDate keeps its
        ' default when no row had a valid date.
        tempDataInfo.Count = iDataPoints
        tempDataInfo.LastDate = sDate
        tempDataInfo.VSP = VSP
        tempDataInfo.Topic = ""
        tempDataInfo.MaxValue = nMax
        tempDataInfo.MinValue = nMin
        Return tempDataInfo
    End Function

    ''' <summary>
    ''' Reads the first column of each sSQL row from the history file as text. It takes the number
    ''' after "BeaconX" up to the next comma, and the number after the following colon up to the
    ''' next comma, and adds them as a bubble point of size 1 to the existing "Beacon" series. A row
    ''' is skipped when either part is absent or not numeric, or when X is not greater than 0.
    ''' </summary>
    Public Sub PopulateBeaconFile(ByVal sSQL As String, ByVal oChart As System.Web.UI.DataVisualization.Charting.Chart)
        'Values been placed in tblRef, LastDate and reference MQTT_MESSAGE(Ref)
        'Each beacon record has BeaconX, BeaconY
        'We need to convert the Topic into BeaconX:-4.00 comma, BeaconY:-0.81
        Dim sTopic As String
        Dim chartseries As System.Web.UI.DataVisualization.Charting.Series = oChart.Series("Beacon")
        Try
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sConnectionStringHistory
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    Dim X, Y, iX As Integer
                    Dim sValue As String
                    Dim nX As Double
                    While rs.Read
                        sTopic = CStr(rs(0))
                        X = InStr(sTopic, "BeaconX")
                        If X > 0 Then
                            ' X moves 9 characters past the 1-based start of "BeaconX" before the
                            ' comma search, while Substring below takes 0-based offsets.
                            X += 9
                            iX = InStr(X, sTopic, ",")
                            If iX > 0 Then
                                sValue = sTopic.Substring(X, iX - X - 1)
                                If IsNumeric(sValue) Then
                                    nX = CDbl(sValue)
                                    If nX > 0 Then
                                        'Search for BeaconY
                                        Y = InStr(iX + 1, sTopic, ":")
                                        If Y > 0 Then
                                            Y += 1
                                            iX = InStr(Y, sTopic, ",")
                                            If iX > 0 Then
                                                sValue = sTopic.Substring(Y - 1, iX - Y)
                                                If IsNumeric(sValue) Then
                                                    chartseries.Points.AddXY(nX, {CDbl(sValue), 1})
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "PopulateBeaconFile ", ex.Message)
        End Try
        chartseries = Nothing
    End Sub

    ''' <summary>
    ''' Adds a series named sLine and plots each history row of sSQL against its LastDate, with
    ''' column 1 of each row as the payload. A topic containing ":" names a key path inside a
    ''' JSON-style payload, and only the first match per row is plotted. Text values are mapped to
    ''' small integers through VSP so they can be charted. The receive entry stored under sTopic
    ''' supplies the value map, regex and expression.
    ''' </summary>
    Public Function PopulateChartFile(ByVal sSQL As String, ByVal oChart As System.Web.UI.DataVisualization.Charting.Chart, _
                                      ByVal sLine As String, ByVal sTopic As String) As DataInfo
        Dim tempDataInfo As DataInfo
        Dim bRegexExpand As Boolean = (InStr(sTopic, ":") > 0)
        Dim iDataPoints As Integer = 0
        Dim bFirstRecord As Boolean = True
        Dim sDate As String = Now.ToString
        Dim VSP As Dictionary(Of String, Integer) = Nothing
        Dim nMax As Double = Double.MinValue
        Dim nMin As Double = Double.MaxValue
        Dim bFirstValue As Boolean = True
        Dim arrRegex() As String = Nothing
        Dim sExpression As String = ""
        Dim bStringTemplate As Boolean = False
        Dim bRegexCheck As Boolean = False
        ' Settings come from the receive entry keyed by the full sTopic. Without one, a fresh
        ' empty map is used and no regex or expression applies.
        If MQTTReceiveDictionary.ContainsKey(sTopic) Then
            Dim oReceive As MqttReport = MQTTReceiveDictionary(sTopic)
            With oReceive
                VSP = .GetVGP
                Dim oTransform As Transform = .Transform
                sExpression = oTransform.Expression
                arrRegex = .Regex()
                ' The expression is applied only for entries whose StatusType is Text and whose
                ' expression is not empty.
                bStringTemplate = (.StatusType = StatusTypes.Text)
                bRegexCheck = (arrRegex(0) <> "")
            End With
        Else
            VSP = New Dictionary(Of String, Integer)
        End If
        ' As in PopulateRefChartFile, the series is added before the Try, so it remains even when
        ' reading fails.
        Dim chartseries As System.Web.UI.DataVisualization.Charting.Series = oChart.Series.Add(sLine)
        Try
            Dim nValue As Double
            Dim sDelta, sCell As String
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand(sSQL, MyConnection)
                MyConnection.ConnectionString = sConnectionStringHistory
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    While rs.Read
                        sDate = CStr(rs("LastDate"))
                        If bFirstRecord Then
                            tempDataInfo.FirstDate = sDate
                            bFirstRecord = False
                        End If
                        sDelta = Replace(Replace(CStr(rs(1)), "^1", Quote), "^2", """")
                        ' Example: sTopic "sensor:temp" splits into "sensor" and "temp" and yields
                        ' the pattern .+temp"*:([^,}]+), so the payload {"temp":21.5,"hum":40}
                        ' gives 21.5; "dev:a:b" gives .+a"*:.+b"*:([^,}]+). The first part only
                        ' names the entry and never enters the pattern.
                        If bRegexExpand Then
                            Dim arrRegexExpand() As String = Split(sTopic, ":")
                            Dim sbRegex As New StringBuilder
                            sbRegex.Append(".+")
                            For i As Integer = 2 To arrRegexExpand.Length
                                sbRegex.Append(arrRegexExpand(i - 1) & """*:")
                                If i < arrRegexExpand.Length Then sbRegex.Append(".+")
                            Next
                            sbRegex.Append("([^,}]+)")
                            Dim sRegex As String = sbRegex.ToString
                            sbRegex = Nothing
                            Dim re As New Regex(sRegex)
                            For Each Match As Match In re.Matches(sDelta)
                                sCell = Match.Groups(1).Value
                                ' The stored pattern, when it is not empty, is applied to the
                                ' extracted text before the numeric test.
                                If bRegexCheck Then
                                    sCell = ApplyRegEx(arrRegex, sCell)
                                End If
                                ' Text values get indexes in order of first appearance, so "ON",
                                ' "OFF", "ON" plot as 0, 1, 0. When the map already holds entries
                                ' from the receive entry, new text gets the next free index after
                                ' them.
                                If Not (IsNumeric(sCell)) Then
                                    bFirstValue = False
                                    sCell = Replace(sCell, """", "")
                                    If VSP.ContainsKey(sCell) Then
                                        Dim I As Integer = VSP.Item(sCell)
                                        sCell = I.ToString
                                    Else
                                        Dim sItem As String = sCell
                                        Dim I As Integer = VSP.Count
                                        sCell = I.ToString
                                        'Note:  If 40 keys are defined then the last key index is 39, but the next key index is 40
                                        VSP.Add(sItem, VSP.Count)
                                    End If
                                    nValue = CDbl(sCell)
                                Else
                                    If bStringTemplate AndAlso sExpression <> "" Then
                                        ' The expression is uppercased and "$$PAYLOAD:" is
                                        ' replaced with the value. For example, "$$payload:*2"
                                        ' with 21.5 becomes "21.5*2" before ApplyExpression
                                        ' evaluates it.
                                        Dim sCalculation As String = Replace(sExpression.ToUpper, "$$PAYLOAD:", sCell)
                                        nValue = CDbl(ApplyExpression(sCalculation))
                                    Else
                                        nValue = CDbl(sCell)
                                    End If
                                End If
                                ' CDate throws on a LastDate it cannot parse, which ends the whole
                                ' read in the Catch and keeps the points added so far.
                                chartseries.Points.AddXY(CDate(sDate).ToOADate, nValue)
                                iDataPoints += 1
                                If nValue < nMin Then
                                    nMin = nValue
                                End If
                                If nValue > nMax Then
                                    nMax = nValue
                                End If
                                ' Exit For keeps only the first match in the row.
                                Exit For
                            Next
                        Else
                            ' Without a key path the whole decoded payload is the value, with the
                            ' same text-to-index mapping; no regex or expression is applied on
                            ' this path.
                            sCell = sDelta
                            If Not (IsNumeric(sCell)) Then
                                bFirstValue = False
                                sCell = Replace(sCell, """", "")
                                If VSP.ContainsKey(sCell) Then
                                    Dim I As Integer = VSP.Item(sCell)
                                    sCell = I.ToString
                                Else
                                    Dim sItem As String = sCell
                                    Dim I As Integer = VSP.Count
                                    sCell = I.ToString
                                    'Note:  If 40 keys are defined then the last key index is 39, but the next key index is 40
                                    VSP.Add(sItem, VSP.Count)
                                End If
                            End If
                            chartseries.Points.AddXY(CDate(sDate).ToOADate, CDbl(sCell))
                            iDataPoints += 1
                            nValue = CDbl(sCell)
                            If nValue < nMin Then
                                nMin = nValue
                            End If
                            If nValue > nMax Then
                                nMax = nValue
                            End If
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "PopulateChartFile " & sSQL & ",File=" & sLine, ex.Message)
        End Try
        chartseries = Nothing
        ' The map is returned only when at least one text value was seen and the map has entries;
        ' purely numeric series return Nothing.
        If (bFirstValue OrElse VSP.Count = 0) Then
            VSP = Nothing
        End If
        tempDataInfo.Count = iDataPoints
        tempDataInfo.LastDate = sDate
        tempDataInfo.VSP = VSP
        tempDataInfo.MaxValue = nMax
        tempDataInfo.MinValue = nMin
        tempDataInfo.Topic = sTopic
        Return tempDataInfo
    End Function

    ''' <summary>
    ''' Writes the string as UTF-8 without a byte order mark at the stream's current position.
    ''' </summary>
    Private Sub AddText(ByVal fs As FileStream, ByVal value As String)
        Dim info As Byte() = New UTF8Encoding(False).GetBytes(value)
        fs.Write(info, 0, info.Length)
    End Sub

    ''' <summary>
    ''' Builds a WHERE condition that compares LastDate to dStart through julianday, so the stored
    ''' text dates compare as points in time rather than in string order.
    ''' </summary>
    Public Function SQLDateWhereGE(ByVal dStart As Date) As String
        Return "(julianday(LastDate) >= julianday(" & SQLDate(dStart) & "))"
    End Function

    Public Function SQLDateWhereLT(ByVal dStart As Date) As String
        Return "(julianday(LastDate) < julianday(" & SQLDate(dStart) & "))"
    End Function

    ''' <summary>
    ''' Wraps the StdTime text in DateTime('...'), and the two Where builders place the result
    ''' inside julianday().
    ''' </summary>
    Private Function SQLDate(ByVal dStart As Date) As String
        'Access SQL Date = #yyyy-mm-dd hh:nn:ss#
        'SQL Lite datetime('yyyy-mm-dd tt:nn:ss')
        Return "DateTime('" & hsCommon.StdTime(dStart) & "')"
    End Function

    ''' <summary>
    ''' Loads MQTT_MESSAGE rows, or only rows with Accept set when bDoOnlyAccepted, into
    ''' MQTTReceiveDictionary keyed by decoded Source. Empty sources and sources already present are
    ''' skipped. Each entry gets its VGP items and transform from the database, and during accepted
    ''' loads entries with a Ref are also indexed by Ref. An exception on one row, such as an
    ''' unparseable LastDate, ends the load for the rows after it.
    ''' </summary>
    Public Sub PopulateMqttReceiveDictionary(ByVal bDoOnlyAccepted As Boolean)
        Dim iBeaconLength As Integer
        If gBeaconTopic <> "" Then
            iBeaconLength = gBeaconTopic.Length
        Else
            iBeaconLength = 0
        End If
        Dim oMqtt As New MqttReport
        Dim sSource As String = ""
        Try
            Using MyConnection As New SqliteConnection
                Dim sSQL As String
                If bDoOnlyAccepted Then
                    ' "WHERE Accept" keeps rows whose Accept value is non-zero; null and 0 are
                    ' excluded.
                    sSQL = "Select * FROM " & "MQTT_MESSAGE" & " WHERE Accept"
                Else
                    sSQL = "Select * FROM " & "MQTT_MESSAGE"
                End If
                Using MyCommand As New SqliteCommand(sSQL, MyConnection)
                    MyConnection.ConnectionString = sConnectionString
                    MyConnection.Open()
                    Using rs As SqliteDataReader = MyCommand.ExecuteReader
                        Dim sValue As String
                        Dim iPluginDevice, iRef As Integer
                        Dim arrVGP() As VGPItem
                        While rs.Read
                            iPluginDevice = IntegerNotNull(rs, "PluginDevice")
                            sSource = Replace(Replace(StringNotNull(rs, "Source"), "^1", "'"), "^2", """")
                            iRef = IntegerNotNull(rs, "Ref")
                            If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "PopulateReceiveDict " & sSource & ", PluginDevice=" & iPluginDevice.ToString & ", Ref=" & iRef)
                            If sSource <> "" Then
                                If Not (MQTTReceiveDictionary.ContainsKey(sSource)) Then
                                    oMqtt = New MqttReport
                                    With oMqtt
                                        .Reject = BooleanNotNull(rs, "Reject")
                                        .Express = BooleanNotNull(rs, "Express")
                                        .Accept = BooleanNotNull(rs, "Accept")
                                        .Ref = iRef
                                        Dim sDevice As String = sSource
                                        ' The device key is the source up to its first colon, so
                                        ' "room/sensor:temp" gives "room/sensor"; a source without
                                        ' a colon is used whole.
                                        Dim I2 As Integer = InStr(sSource, ":")
                                        If I2 > 0 Then
                                            sDevice = sSource.Substring(0, I2 - 1)
                                        End If
                                        .PluginDevice = IntegerNotNull(rs, "PluginDevice")
                                        .Misc = IntegerNotNull(rs, "MISC", DEFAULTMISC)
                                        .StatusType = IntegerNotNull(rs, "StatusType")
                                        ' Ref -1 marks an entry without a device. During accepted
                                        ' loads, only entries with a Ref enter
                                        ' MQTTReceiveRefDictionary, replacing any older mapping of
                                        ' that Ref to another source.
                                        If .Ref <> -1 Then
                                            If bDoOnlyAccepted Then
                                                If MQTTReceiveRefDictionary.ContainsKey(.Ref) Then
                                                    MQTTReceiveRefDictionary.Remove(.Ref)
                                                End If
                                                MQTTReceiveRefDictionary.Add(.Ref, sSource)
                                                If .Express AndAlso Not (ExpressDictionary.ContainsKey(sDevice)) Then
                                                    ExpressDictionary.Add(sDevice, {.Ref, .PluginDevice})
                                                End If
                                                ' The hs call below runs only during accepted loads,
                                                ' for plugin entries whose StatusType is not Number.
                                                If .StatusType <> StatusTypes.Number AndAlso .PluginDevice <> 0 Then
                                                    hs.SetDeviceString(.Ref, "", False)
                                                End If
                                            End If
                                        Else
                                            ' Express devices are registered once per device key,
                                            ' with their Ref and PluginDevice, whether or not a
                                            ' Ref is set.
                                            If .Express AndAlso Not (ExpressDictionary.ContainsKey(sDevice)) Then
                                                ExpressDictionary.Add(sDevice, {.Ref, .PluginDevice})
                                            End If
                                        End If
                                        .QOS = IntegerNotNull(rs, "QOS")
                                        .Retain = BooleanNotNull(rs, "RetainFlag")
                                        .Payload = Replace(Replace(StringNotNull(rs, "Payload"), "^1", "'"), "^2", """")
                                        .Topic = Replace(Replace(StringNotNull(rs, "Topic"), "^1", "'"), "^2", """")
                                        .Source = sSource
                                        .LastDate = CDate(StringNotNull(rs, "LastDate"))
                                        .Subscribe = BooleanNotNull(rs, "Subscribe")
                                        .History = BooleanNotNull(rs, "History")
                                        .Chart = BooleanNotNull(rs, "Chart")
                                        .Template = Replace(Replace(StringNotNull(rs, "Template"), "^1", "'"), "^2", """")
                                        Dim arrRegex(2) As String
                                        arrRegex(0) = Replace(Replace(StringNotNull(rs, "Pattern"), "~1", "'"), "~2", """")
                                        arrRegex(1) = Replace(Replace(StringNotNull(rs, "Replace"), "~1", "'"), "~2", """")
                                        ' Match is normalised: only the stored text "1" stays "1",
                                        ' and anything else becomes "0".
                                        sValue = StringNotNull(rs, "Match")
                                        If sValue = "1" Then
                                            arrRegex(2) = "1"
                                        Else
                                            arrRegex(2) = "0"
                                        End If
                                        .Regex = arrRegex
                                        arrVGP = ReadVGP(sSource)
                                        ' VGPIsDirty is cleared after the stored items are loaded,
                                        ' so the AddVGP calls do not make SaveReceive rewrite the
                                        ' same rows.
                                        If arrVGP IsNot Nothing Then
                                            For Each VGP As VGPItem In arrVGP
                                                oMqtt.AddVGP(VGP)
                                            Next
                                            .VGPIsDirty = False
                                        End If
                                        .Transform = ReadTransform(sSource)

                                        Dim bDebugged As Boolean = False
                                        Dim iCount As Integer = 0
                                        gDictionaryChangedBy = "PopulateMQTTReceiveDictionary"
                                        ' While MQTTReceiveDictionary_Busy is above 0, this waits
                                        ' up to 10 rounds of 10 ms (about 100 ms), then adds the
                                        ' entry whether or not the counter dropped.
                                        If MQTTReceiveDictionary_Busy > 0 Then
                                            bDebugged = True
                                            hsCommon.hsWritelog("zalreVex Debug", "PopulateMQTTReceive Wait")
                                            Do While MQTTReceiveDictionary_Busy > 0 AndAlso iCount < 10
                                                iCount += 1
                                                System.Threading.Thread.Sleep(10)
                                            Loop
                                        End If
                                        MQTTReceiveDictionary.Add(.Source, oMqtt)
                                        If bDebugged Then
                                            hsCommon.hsWritelog("zalreVex Debug", "PopulateMQTTReceive Resume " & iCount.ToString)
                                        End If
                                        ' Every added entry sets gSegmentRebuildNeeded and passes
                                        ' its source and payload to CollectBeaconInfo.
                                        gSegmentRebuildNeeded = True
                                        CollectBeaconInfo(sSource, .Payload)
                                    End With
                                End If
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            galriria.hsCommon.hsWritelog("zalreVex Debug", "PopulateMqttReceiveDictionary " & ex.ToString)
        End Try
    End Sub

    Public Sub GetMQTTSend()
        'Populate MQTTSendDictionary with all from MQTT_MESSAGE with PluginDevice=0
        Dim sKey As String = ""
        ' For each row not yet present, this builds an MQTTSendDictionary entry keyed by Ref and
        ' ORs the row's ChangeType into the global value, string and log callback flags, so each
        ' flag ends up set if any row needs it. It also fills MQTTSendTopicList,
        ' LogDeviceDictionary and ExpressDictionary. The flags are never cleared here.
        Dim bStringTemplate, bLogCallback As Boolean
        bStringTemplate = False
        bLogCallback = False
        Try
            Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand("Select * FROM " & "MQTT_MESSAGE" & " WHERE PluginDevice=0", MyConnection)
                MyConnection.ConnectionString = sConnectionString
                MyConnection.Open()
                Using rs As SqliteDataReader = MyCommand.ExecuteReader
                    Dim oMqtt As MqttReport
                    While rs.Read
                        Dim iRef As Integer = IntegerNotNull(rs, "Ref")
                        If Not (MQTTSendDictionary.ContainsKey(iRef)) Then
                            oMqtt = New MqttReport
                            With oMqtt
                                .Ref = IntegerNotNull(rs, "Ref")
                                .Reject = BooleanNotNull(rs, "Reject")
                                .Express = BooleanNotNull(rs, "Express")
                                .Accept = BooleanNotNull(rs, "Accept")
                                .History = BooleanNotNull(rs, "History")
                                .Chart = BooleanNotNull(rs, "Chart")
                                .Source = Replace(Replace(StringNotNull(rs, "Source"), "^1", "'"), "^2", """")
                                .Topic = Replace(Replace(StringNotNull(rs, "Topic"), "^1", "'"), "^2", """")
                                .Template = Replace(Replace(StringNotNull(rs, "Template"), "^1", "'"), "^2", """")
                                .Payload = Replace(Replace(StringNotNull(rs, "Payload"), "^1", "'"), "^2", """")
                                .ChangeType = IntegerNotNull(rs, "ChangeType")
                                ' The value flag is set by any matching row, regardless of Accept,
                                ' while the string and log flags also need Accept. For example, an
                                ' accepted row with AnyChange sets all three.
                                If Not (gValueCallback) Then gValueCallback = (.ChangeType = EventChangeType.ValueChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.ValueAndLogChange)
                                bStringTemplate = .Accept AndAlso (.ChangeType = EventChangeType.StringChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.StringAndLogChange)
                                gStringCallback = gStringCallback OrElse bStringTemplate
                                bLogCallback = .Accept AndAlso (.ChangeType = EventChangeType.LogChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndLogChange OrElse .ChangeType = EventChangeType.StringAndLogChange)
                                gLogCallback = gLogCallback OrElse bLogCallback

                                If bLogCallback Then
                                    If hs.DeviceExistsRef(.Ref) Then
                                        Dim oDevice As DeviceClass = hs.GetDeviceByRef(.Ref)
                                        ' Log devices are keyed by the concatenated Location2,
                                        ' Location and Name text of the device, and the first Ref
                                        ' stored for a key is kept.
                                        Dim sDevice As String = oDevice.Location2(hs) & oDevice.Location(hs) & oDevice.Name(hs)
                                        If Not (LogDeviceDictionary.ContainsKey(sDevice)) Then LogDeviceDictionary.Add(sDevice, .Ref)
                                    End If
                                End If
                                If Not (MQTTSendTopicList.Contains(.Topic)) Then MQTTSendTopicList.Add(.Topic)
                                .QOS = ByteNotNull(rs, "QOS")
                                .Retain = BooleanNotNull(rs, "RetainFlag")
                                ' Every entry is marked NonPlugin, matching the PluginDevice=0
                                ' filter of the query.
                                .PluginDevice = RecordType.NonPlugin
                                If .Express AndAlso Not (ExpressDictionary.ContainsKey(.Source)) Then
                                    ExpressDictionary.Add(.Source, {.Ref, .PluginDevice})
                                End If
                                .LastDate = CDate(StringNotNull(rs, "LastDate"))
                            End With
                            Dim iCount As Integer = 0
                            If MQTTSendDictionary_Busy > 0 Then
                                hsCommon.hsWritelog("zalreVex Debug", "GetMQTTSend Wait")
                                ' Waits at most SYNCTIMEOUT rounds of 10 ms, then forces the busy
                                ' counter to 0 before adding, so loading continues even if the
                                ' counter never drops.
                                Do While MQTTSendDictionary_Busy > 0 AndAlso iCount < SYNCTIMEOUT
                                    iCount += 1
                                    System.Threading.Thread.Sleep(10)
                                Loop
                                hsCommon.hsWritelog("zalreVex Debug", "GetMQTTSend Resume " & iCount.ToString)
                            End If
                            MQTTSendDictionary_Busy = 0
                            MQTTSendDictionary.Add(iRef, oMqtt)
                            If gDebugLog Then hsCommon.hsWritelog("zalreVex Debug", "GetMQTTSend " & oMqtt.Ref.ToString & ", StringTemplate=" & bStringTemplate.ToString)
                        End If
                    End While
                End Using
            End Using
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "GetMQTTSend Key=" & sKey, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' For a device of another interface that is not yet in MQTTSendDictionary, loads its
    ''' MQTT_MESSAGE row by Ref into a new send entry. It updates the global callback flags, log
    ''' devices and topic list the same way GetMQTTSend does. An unaccepted row can be taken over by
    ''' the wildcard defaults or registered in gWildcardTopicList. When no row exists, a row with
    ''' only the Ref set is saved, and the entry is added to the dictionary in every case.
    ''' </summary>
    Public Sub AddToMQTTSend(ByVal oDevice As DeviceClass)
        Dim bStringTemplate, bLogCallback As Boolean
        Dim sKey As String = ""
        Dim bWildcardTemplate As Boolean = (gWildcardTemplate <> "")
        Dim bDefaultTopic As Boolean = (gDefaultTopicTemplate <> "")
        ' Wildcard handling needs both the default topic template and the wildcard template to be
        ' non-empty.
        Dim bWildcard As Boolean = bDefaultTopic And bWildcardTemplate
        Try
            Dim bOtherInterface As Boolean = (oDevice.Interface(hs) <> "zalreVex")
            If bOtherInterface Then
                Dim iRef As Integer = oDevice.Ref(hs)
                If Not (MQTTSendDictionary.ContainsKey(iRef)) Then
                    Dim oMqtt As New MqttReport
                    oMqtt.Ref = iRef
                    Using MyConnection As New SqliteConnection, MyCommand As New SqliteCommand("Select * FROM " & "MQTT_MESSAGE" & " WHERE Ref=" & iRef.ToString, MyConnection)
                        MyConnection.ConnectionString = sConnectionString
                        MyConnection.Open()
                        Using rs As SqliteDataReader = MyCommand.ExecuteReader
                            If rs.Read Then
                                With oMqtt
                                    .Reject = BooleanNotNull(rs, "Reject")
                                    .Express = BooleanNotNull(rs, "Express")
                                    .Accept = BooleanNotNull(rs, "Accept")
                                    .History = BooleanNotNull(rs, "History")
                                    .Chart = BooleanNotNull(rs, "Chart")
                                    .Source = Replace(Replace(StringNotNull(rs, "Source"), "^1", "'"), "^2", """")
                                    .Topic = Replace(Replace(StringNotNull(rs, "Topic"), "^1", "'"), "^2", """")
                                    .Template = Replace(Replace(StringNotNull(rs, "Template"), "^1", "'"), "^2", """")
                                    .Payload = Replace(Replace(StringNotNull(rs, "Payload"), "^1", "'"), "^2", """")
                                    .ChangeType = IntegerNotNull(rs, "ChangeType")
                                    If Not (gValueCallback) Then gValueCallback = (.ChangeType = EventChangeType.ValueChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.ValueAndLogChange)
                                    bLogCallback = .Accept AndAlso (.ChangeType = EventChangeType.LogChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndLogChange OrElse .ChangeType = EventChangeType.StringAndLogChange)
                                    gLogCallback = gLogCallback OrElse bLogCallback
                                    bStringTemplate = .Accept AndAlso (.ChangeType = EventChangeType.StringChange OrElse .ChangeType = EventChangeType.AnyChange OrElse .ChangeType = EventChangeType.ValueAndStringChange OrElse .ChangeType = EventChangeType.StringAndLogChange)
                                    gStringCallback = gStringCallback OrElse bStringTemplate
                                    If bLogCallback Then
                                        'Set Log Device Dictionary
                                        Dim sDevice As String = oDevice.Location2(hs) & oDevice.Location(hs) & oDevice.Name(hs)
                                        If Not (LogDeviceDictionary.ContainsKey(sDevice)) Then
                                            LogDeviceDictionary.Add(sDevice, .Ref)
                                        End If
                                    End If
                                    If Not (MQTTSendTopicList.Contains(.Topic)) Then
                                        MQTTSendTopicList.Add(.Topic)
                                    End If
                                    .QOS = ByteNotNull(rs, "QOS")
                                    .Retain = BooleanNotNull(rs, "RetainFlag")
                                    .PluginDevice = RecordType.NonPlugin
                                    .LastDate = CDate(StringNotNull(rs, "LastDate"))
                                    If gDebugLog Then
                                        'Write out the payload
                                        'When Accept is false then populate WildcardTopicList so that the mapping will be spotted when
                                        hsCommon.hsWritelog("zalreVex Debug", "AddToMQTTSend1 " & iRef.ToString & ", PayloadTemplate=" & .Payload)
                                    End If
                                    ' With gWildcardWhen set, the entry becomes an accepted
                                    ' status-only send that uses the default topic, QOS, retain
                                    ' and payload template, and value callbacks are forced on.
                                    ' Otherwise only the wildcard topic is mapped to the device
                                    ' Ref in gWildcardTopicList.
                                    If Not (.Accept) AndAlso bWildcard Then
                                        'the reflected status event is received.  This will not occur when the capture topic or value is wrong.
                                        If gWildcardWhen Then
                                            'The reflect link has not yet been created.  gWildcardTopicList cannot be populated because no
                                            'reflected mapping has been defined yet
                                            .Topic = gDefaultTopicTemplate
                                            .StatusType = StatusTypes.StatusOnly
                                            .QOS = gDefaultQOS
                                            .Retain = gDefaultRetain
                                            .Template = gDefaultPayloadTemplate
                                            .Accept = True
                                            gValueCallback = True   'Force callback
                                            ' Devices flagged NO_LOG get an empty Source. Others
                                            ' get their wildcard topic, and an existing receive
                                            ' entry under that topic is replaced by this report,
                                            ' so both dictionaries then share one object.
                                            If oDevice.MISC_Check(hs, Enums.dvMISC.NO_LOG) Then
                                                .Source = ""
                                            Else
                                                Dim sSource As String = GetWildcardTopic(oDevice)
                                                .Source = sSource
                                                If MQTTReceiveDictionary.ContainsKey(sSource) Then
                                                    MQTTReceiveDictionary.Remove(sSource)
                                                    MQTTReceiveDictionary.Add(sSource, oMqtt)
                                                End If
                                            End If
                                        Else
                                            Dim sSource As String = GetWildcardTopic(oDevice)
                                            If Not (gWildcardTopicList.ContainsKey(sSource)) Then
                                                gWildcardTopicList.Add(sSource, oDevice.Ref(hs))
                                            End If
                                        End If
                                    End If
                                End With
                            Else
                                'The Ref was deleted from the MQTT_MESSAGE file whilest the plugin was loading
                                SaveSend(oMqtt)
                            End If
                        End Using
                    End Using
                    Dim iCount As Integer = 0
                    If MQTTSendDictionary_Busy > 0 Then
                        hsCommon.hsWritelog("zalreVex Debug", "AddToMQTTSend Wait")
                        Do While MQTTSendDictionary_Busy > 0 AndAlso iCount < SYNCTIMEOUT
                            iCount += 1
                            System.Threading.Thread.Sleep(10)
                        Loop
                        hsCommon.hsWritelog("zalreVex Debug", "AddToMQTTSend Resume " & iCount.ToString)
                    End If
                    MQTTSendDictionary_Busy = 0
                    ' Add throws if the same Ref was inserted in the meantime; the Catch logs that
                    ' and the existing entry stays.
                    MQTTSendDictionary.Add(iRef, oMqtt)
                    If gDebugLog AndAlso bStringTemplate Then
                        hsCommon.hsWritelog("zalreVex Debug", "AddToMQTTSend String template for  " & iRef.ToString)
                    End If
                End If
            End If
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "AddToMQTTSend Key=" & sKey, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the in-memory reports back. Receive entries with a nonzero PluginDevice go through
    ''' SaveReceive, keyed by Source, and then every send entry goes through SaveSend, keyed by Ref.
    ''' Each loop has its own Try, so a failure in the first loop still lets the second run, but it
    ''' stops the rest of its own loop.
    ''' </summary>
    Public Sub SaveMessageDictionaries()
        Try
            For Each oMqtt As MqttReport In MQTTReceiveDictionary.Values
                If oMqtt.PluginDevice <> 0 Then
                    SaveReceive(oMqtt)
                End If
            Next
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "Not all subscribed topics have been saved to database", ex.Message)
        End Try
        Try
            For Each oMqtt As MqttReport In MQTTSendDictionary.Values
                SaveSend(oMqtt)
            Next
        Catch ex As Exception
            galriria.hsCommon.hsWritelogEx("zalreVex", "Not all non-plugin topics have been saved to database", ex.Message)
        End Try
    End Sub

    Public Function BooleanToIntegerString(ByVal b As Boolean) As String
        If b Then Return "1" Else Return "0"
    End Function

    ''' <summary>
    ''' Null reads as False; otherwise the stored value goes through CBool, so 0 is False and any
    ''' other number is True.
    ''' </summary>
    Public Function BooleanNotNull(ByVal rst As SqliteDataReader, ByVal sField As String) As Boolean
        If IsDBNull(rst(sField)) Then
            Return False
        Else
            Return CBool(rst(sField))
        End If
    End Function

    ''' <summary>
    ''' Nothing converts to 0 for Byte, so null reads as 0, and stored values outside 0 to 255 throw
    ''' on conversion.
    ''' </summary>
    Public Function ByteNotNull(ByVal rst As SqliteDataReader, ByVal sField As String) As Byte
        If IsDBNull(rst(sField)) Then
            Return Nothing
        Else
            Return rst(sField)
        End If
    End Function

    ''' <summary>
    ''' Null gives iDefault, which is 0 unless the caller passes another value;
    ''' PopulateMqttReceiveDictionary passes DEFAULTMISC for MISC.
    ''' </summary>
    Public Function IntegerNotNull(ByVal rst As SqliteDataReader, ByVal sField As String, Optional ByVal iDefault As Integer = 0) As Integer
        If IsDBNull(rst(sField)) Then
            Return iDefault
        Else
            Return rst(sField)
        End If
    End Function

    ''' <summary>
    ''' Also converts text columns such as RateSensitivity, which SaveTransform stores quoted, back
    ''' to numbers.
    ''' </summary>
    Public Function DoubleNotNull(ByVal rst As SqliteDataReader, ByVal sField As String, Optional ByVal nDefault As Double = 0) As Double
        If IsDBNull(rst(sField)) Then
            Return nDefault
        Else
            Return rst(sField)
        End If
    End Function

    ''' <summary>
    ''' Null reads as empty text, so callers need not test for DBNull before decoding or comparing.
    ''' </summary>
    Public Function StringNotNull(ByVal rst As SqliteDataReader, ByVal sField As String) As String
        If IsDBNull(rst(sField)) Then
            Return ""
        Else
            Return rst(sField)
        End If
    End Function

    ''' <summary>
    ''' Only "", "0" and "false" in any letter case read as False; any other text, such as "no" or
    ''' "off", reads as True.
    ''' </summary>
    Public Function StringToBoolean(s As String) As Boolean
        If s = "" Then
            Return False
        ElseIf s = "0" Then
            Return False
        ElseIf LCase(s) = "false" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Non-numeric text gives 0. Numeric text is converted with CByte, which rounds fractions and
    ''' throws outside 0 to 255.
    ''' </summary>
    Private Function StringToByte(s As String) As Byte
        If IsNumeric(s) Then
            Return CByte(s)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Selects the schema cache and the file that MakeTable and AddField use. History and Ref live
    ''' in the history file, and the other three tables in the main file.
    ''' </summary>
    Public Enum TableID
        Message = 0
        History = 1
        VGP = 2
        Transform = 3
        Ref = 4
    End Enum

End Module
