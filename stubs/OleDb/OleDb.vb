' Stand-in for the Jet / ACE OLE DB engine, which Mono does not have: the System.Data.OleDb
' classes that devSip uses, handing each call on to SQLite (Mono.Data.Sqlite). Compiled into
' devSip only off Windows. The connection string's "Data source=" names the file; the provider
' is not checked.
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Sqlite As New SqliteConnection
        ''' <summary>SQLite keeps the file open until the statements on it are freed.</summary>
        Friend ReadOnly Commands As New List(Of SqliteCommand)

        Public Sub New()
        End Sub

        Public Sub New(sConnectionString As String)
            ConnectionString = sConnectionString
        End Sub

        Public Property ConnectionString As String

        Public Sub Open()
            Dim sFile As String = Mid(ConnectionString, InStr(1, ConnectionString, "Data source=", CompareMethod.Text) + 12)
            Sqlite.ConnectionString = "Data Source=" & Split(sFile, ";")(0).Replace("\", "/")
            Sqlite.Open()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        ''' <summary>As the OLE DB provider: one open data reader at a time on a connection.</summary>
        Friend Reader As OleDbDataReader

        Friend Sub CheckNoReader()
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Throw New InvalidOperationException("There is already an open DataReader associated with this Connection which must be closed first.")
        End Sub

        Public Sub Close()
            Commands.ForEach(Sub(c) c.Dispose())
            Commands.Clear()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Command As SqliteCommand

        Friend Sub New(oCommand As SqliteCommand)
            Command = oCommand
        End Sub

        ''' <summary>"?" parameters bind by position, "@name" ones by name.</summary>
        Public Function AddWithValue(sName As String, vValue As Object) As SqliteParameter
            Dim p As New SqliteParameter With {.Value = vValue}
            If sName <> "?" Then p.ParameterName = sName
            Command.Parameters.Add(p)
            Return p
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly m_Command As SqliteCommand
        Private ReadOnly m_Connection As OleDbConnection
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(sSql As String, oConnection As OleDbConnection)
            m_Connection = oConnection
            m_Command = New SqliteCommand(sSql, oConnection.Sqlite)
            oConnection.Commands.Add(m_Command)
            Parameters = New OleDbParameterCollection(m_Command)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            m_Connection.CheckNoReader()
            m_Connection.Reader = New OleDbDataReader(m_Command.ExecuteReader())
            Return m_Connection.Reader
        End Function

        Public Function ExecuteNonQuery() As Integer
            m_Connection.CheckNoReader()
            Return m_Command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Connection.Commands.Remove(m_Command)
            m_Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly m_Reader As SqliteDataReader

        Friend Sub New(oReader As SqliteDataReader)
            m_Reader = oReader
        End Sub

        Public Function Read() As Boolean
            Return m_Reader.Read()
        End Function

        Public Sub Close()
            m_Reader.Close()
        End Sub

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return m_Reader.IsClosed
            End Get
        End Property

        Default Public ReadOnly Property Item(sName As String) As Object
            Get
                Return m_Reader(sName)
            End Get
        End Property
    End Class

End Namespace
