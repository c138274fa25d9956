Imports System.Data.SQLite
Imports TelvoTra.Utils

Friend NotInheritable Class SqliteDatabase
    Inherits Database

#Region "Fields"
    Private m_SQLite As SQLiteConnection
#End Region

#Region "Constructors"
    Friend Sub New()
        Me.ConString = String.Empty
    End Sub

    Friend Sub New(ByVal strConParam As String)
        Me.ConString = strConParam
    End Sub
#End Region

    ''' <summary>
    ''' An open connection is reused. A closed one is replaced by a new SQLiteConnection rather than
    ''' reopened. Blank ConString or a failed Open returns False without throwing.
    ''' </summary>
    Private Function connect() As Boolean
        Dim connected As Boolean
        connected = False
        If Not CObj(m_SQLite) Is Nothing Then
            If m_SQLite.State = ConnectionState.Closed Then
                If Not ConString.Trim.Length = 0 Then
                    Try
                        m_SQLite = New SQLiteConnection(ConString)
                        m_SQLite.Open()
                        DBType = CType(4, DbConnectionState)
                        connected = True
                    Catch
                        connected = False
                    End Try
                End If
            Else
                connected = True
            End If
        Else
            If Not ConString.Trim.Length = 0 Then
                Try
                    m_SQLite = New SQLiteConnection(ConString)
                    m_SQLite.Open()
                    DBType = CType(4, DbConnectionState)
                    connected = True
                Catch
                    connected = False
                End Try
            End If
        End If
        Return connected
    End Function

    Private Sub disconnect()
        If Not CObj(m_SQLite) Is Nothing Then
            If Not m_SQLite.State = ConnectionState.Closed Then
                m_SQLite.Close()
            End If
        End If
    End Sub

    Public Overrides Function ExecuteNonQuery(ByVal squery As String) As Integer
        Dim iReturnedRecords As Integer = 0
        If Me.connect Then
            Using m_insertSQL As SQLiteCommand = New SQLiteCommand(squery, m_SQLite)
                iReturnedRecords = m_insertSQL.ExecuteNonQuery()
            End Using
        Else
            ' -1 means no connection. Errors from the command itself propagate to the caller.
            iReturnedRecords = -1
        End If
        Return iReturnedRecords
    End Function

#Region "Properties"
    Public Overrides Function GetConnection() As IDbConnection
        ' m_SQLite is returned even if connect failed, so it may be Nothing or closed.
        Me.connect()
        Return m_SQLite
    End Function
#End Region

    Public Overrides Function GetDatabaseName() As String
        Dim dbName As String = String.Empty
        If Me.connect Then
            dbName = m_SQLite.Database
        End If
        Return dbName
    End Function

#Region "Instance Methods"

    Public Overrides Function CreateCommand(ByVal command As String) As IDbCommand
        Dim oReturnedCommand As SQLiteCommand = Nothing
        If Me.connect Then
            oReturnedCommand = New SQLiteCommand(command.ToString, m_SQLite)
        End If
        Return oReturnedCommand
    End Function

    Public Overrides Function ExecuteReader(ByVal squery As String) As IDataReader
        Dim oReader As IDataReader = Nothing
        ' Returns Nothing when not connected. The caller owns and must dispose the reader, and the
        ' connection stays open.
        If Me.connect Then
            Dim oAdpQuery As SQLiteCommand = New SQLiteCommand(squery, m_SQLite)
            oReader = oAdpQuery.ExecuteReader()
        End If
        Return oReader
    End Function

    Public Overrides Function GetDatabaseKind() As DbConnectionState
        ' you actually need to connect to retrieve the state!
        If Not Me.connect() Then
            DBType = CType(0, DbConnectionState)
        End If
        Return DBType
    End Function

    Public Overrides Sub LogConnectionState(ByVal log As TelvoTra.Utils.Log)
        Dim sLog As String = StringTable.GetString(1423679450)
        If Not CObj(m_SQLite) Is Nothing Then
            sLog = sLog & StringTable.GetString(1423679416) & m_SQLite.ConnectionString & StringTable.GetString(1423702024)
            sLog = sLog & StringTable.GetString(1423679392) & m_SQLite.State.ToString()
        Else
            sLog &= StringTable.GetString(1423679383)
        End If
        log.LogMessage(3, sLog)
    End Sub

    Public Overrides Sub Close()
        disconnect()
    End Sub

    Public Overrides Function TableExists(ByVal tableName As String) As Boolean
        If Not Me.connect() Then
            Return False
        End If
        Dim Rows As DataRow() = m_SQLite.GetSchema(StringTable.GetString(1423638672)).Select(StringTable.GetString(1423638669) & tableName & StringTable.GetString(1423638646))

        ' True only when the schema filter matched at least one row.
        If (Rows IsNot Nothing) AndAlso (Rows.Length > 0) Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

End Class
