' Stand-in for the ERP framework (RBControl): the SQL Server databases of the ERP are SQLite
' files here, one per root namespace, in the folder DataFolder names.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace DBs

    Public Class DataBaseManager

        Private Shared _dataFolder As String
        Private Shared ReadOnly preparedFiles As New HashSet(Of String)

        ''' <summary>
        ''' The folder that holds the database files; the current folder's "syncdata" unless set.
        ''' </summary>
        Public Shared Property DataFolder As String
            Get
                If String.IsNullOrEmpty(_dataFolder) Then _dataFolder = Path.Combine(Environment.CurrentDirectory, "syncdata")
                Return _dataFolder
            End Get
            Set(value As String)
                _dataFolder = Path.GetFullPath(value)
            End Set
        End Property

        ''' <summary>
        ''' Opens the database of the root namespace; its tables are created on first use.
        ''' </summary>
        Friend Shared Function getConnection(rootNameSpace As String) As SqliteConnection
            Directory.CreateDirectory(DataFolder)
            Dim file As String = Path.Combine(DataFolder, rootNameSpace & ".sqlite")
            Dim con As New SqliteConnection("Data Source=" & file)
            con.Open()
            SyncLock preparedFiles
                If preparedFiles.Add(file) Then
                    executeNonQuery(con, "CREATE TABLE IF NOT EXISTS SysOpt (name TEXT PRIMARY KEY, value TEXT)")
                    executeNonQuery(con, "CREATE TABLE IF NOT EXISTS ACL (operation TEXT, resource TEXT)")
                    BaseClassData.createTables(con)
                End If
            End SyncLock
            Return con
        End Function

        ''' <summary>
        ''' Builds a command whose values are the parameters @p0, @p1, ...
        ''' </summary>
        Friend Shared Function createCommand(con As SqliteConnection, sql As String, ParamArray values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Shared Function executeNonQuery(con As SqliteConnection, sql As String, ParamArray values() As Object) As Integer
            Using cmd = createCommand(con, sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function executeNonQuery(sql As String, rootNameSpace As String, ParamArray values() As Object) As Integer
            Using con = getConnection(rootNameSpace)
                Return executeNonQuery(con, sql, values)
            End Using
        End Function

        Public Shared Function getDataTable(sql As String, rootNameSpace As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable()
            Using con = getConnection(rootNameSpace), adapter As New SqliteDataAdapter(createCommand(con, sql, values))
                adapter.Fill(table)
            End Using
            Return table
        End Function

    End Class

    Public Class ExternalHubDB

        Public Enum TransferTokens
            edifact
            Hartmann
            Bergmann
        End Enum

        ''' <summary>
        ''' The tag that marks a record as brought in by a sync target, such as a mandate's
        ''' internal description.
        ''' </summary>
        Public Shared ReadOnly transferSyncTags As New Dictionary(Of TransferTokens, String) From {
            {TransferTokens.edifact, "EDIFACT-LR"},
            {TransferTokens.Hartmann, "HARTMANN"},
            {TransferTokens.Bergmann, "BERGMANN"}
        }

    End Class

End Namespace
