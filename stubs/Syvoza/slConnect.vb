' Stand-in for the host's Syvoza.slConnect library: the database settings, handing a connection to a
' SQLite file that stands in for the host's SQL Server database.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace slConnect

    Public Module defs
        Public gDBConfigMgr As New DBConfigMgr
    End Module

    Public Class DBConfigMgr
        ''' <summary>The SQLite file, set by the host's start from its command line.</summary>
        Public Property DatabaseFile As String

        ''' <summary>A new, closed connection to the database, for a LINQ to SQL DataContext.</summary>
        Public ReadOnly Property cxString As IDbConnection
            Get
                Return New SqliteHostConnection(DatabaseFile)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lets LINQ to SQL, which writes T-SQL for SQL Server, run on SQLite: the file is attached as
    ''' schema dbo, "SELECT TOP (n) ..." becomes "SELECT ... LIMIT n", and commands and transactions
    ''' report this connection. The tables are created when the file is new.
    ''' </summary>
    Public Class SqliteHostConnection
        Inherits DbConnection

        Private Const Schema As String =
            "CREATE TABLE IF NOT EXISTS dbo.Caisse (id INT PRIMARY KEY, closed BIT NOT NULL, idMag INT NOT NULL, date DATETIME NOT NULL);" &
            "CREATE TABLE IF NOT EXISTS dbo.StatMag (idmag INT NOT NULL, date DATETIME NOT NULL, totVenteHT DECIMAL NOT NULL, montantTVA1 DECIMAL NOT NULL, especes DECIMAL NOT NULL, carte DECIMAL NOT NULL, cheque DECIMAL NOT NULL, PRIMARY KEY (idmag, date));" &
            "CREATE TABLE IF NOT EXISTS dbo.FournMag (id INT PRIMARY KEY, raison_sociale NVARCHAR(100) NOT NULL);" &
            "CREATE TABLE IF NOT EXISTS dbo.CaissePennylane (IdCaisse INT PRIMARY KEY, Status VARCHAR(50) NOT NULL, PennylaneEntryId VARCHAR(50) NOT NULL, UpdateDate DATETIME NOT NULL, ErrorMessage NVARCHAR NOT NULL);"

        Private ReadOnly _inner As New SqliteConnection("Data Source=:memory:")
        Private ReadOnly _file As String

        Public Sub New(file As String)
            _file = file
        End Sub

        ''' <summary>
        ''' The setter ignores its value in this stub, unlike SqlConnection, which stores it; the
        ''' getter always reports the file given to the constructor.
        ''' </summary>
        Public Overrides Property ConnectionString As String
            Get
                Return "Data Source=" & _file
            End Get
            Set(value As String)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return "dbo"
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return _file
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' A fixed string here, whereas SqlConnection reports the version of the server it
                ' is connected to.
                Return "10.00.0000"
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return _inner.State
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub, while SqlConnection switches to the named database.
        ''' </summary>
        Public Overrides Sub ChangeDatabase(databaseName As String)
        End Sub

        Public Overrides Sub Open()
            _inner.Open()
            Using cmd = _inner.CreateCommand()
                cmd.CommandText = "ATTACH DATABASE @file AS dbo"
                cmd.Parameters.Add(New SqliteParameter("@file", _file))
                cmd.ExecuteNonQuery()
                cmd.CommandText = Schema
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Overrides Sub Close()
            _inner.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return New SqliteHostTransaction(Me, _inner.BeginTransaction(isolationLevel))
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqliteHostCommand(Me, _inner.CreateCommand())
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqliteHostTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As SqliteHostConnection
        Friend ReadOnly Inner As SqliteTransaction

        Public Sub New(connection As SqliteHostConnection, inner As SqliteTransaction)
            _connection = connection
            Me.Inner = inner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqliteHostCommand
        Inherits DbCommand

        Private Shared ReadOnly SelectTop As New Regex("^SELECT TOP \((\d+)\) (.*)$", RegexOptions.Singleline)
        Private ReadOnly _connection As SqliteHostConnection
        Private ReadOnly _inner As SqliteCommand
        Private _transaction As SqliteHostTransaction

        Public Sub New(connection As SqliteHostConnection, inner As SqliteCommand)
            _connection = connection
            _inner = inner
        End Sub

        Public Overrides Property CommandText As String
            Get
                Return _inner.CommandText
            End Get
            Set(value As String)
                _inner.CommandText = SelectTop.Replace(value, "SELECT $2 LIMIT $1")
            End Set
        End Property

        Public Overrides Property CommandTimeout As Integer
            Get
                Return _inner.CommandTimeout
            End Get
            Set(value As Integer)
                _inner.CommandTimeout = value
            End Set
        End Property

        Public Overrides Property CommandType As CommandType
            Get
                Return _inner.CommandType
            End Get
            Set(value As CommandType)
                _inner.CommandType = value
            End Set
        End Property

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
            Get
                Return _inner.UpdatedRowSource
            End Get
            Set(value As UpdateRowSource)
                _inner.UpdatedRowSource = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning another connection is ignored in this stub, unlike SqlCommand, whose
        ''' Connection setter replaces the command's connection.
        ''' </summary>
        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(value As DbConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaction
            End Get
            Set(value As DbTransaction)
                _transaction = CType(value, SqliteHostTransaction)
                _inner.Transaction = _transaction?.Inner
            End Set
        End Property

        Public Overrides Sub Cancel()
            _inner.Cancel()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Return _inner.ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return _inner.ExecuteScalar()
        End Function

        Public Overrides Sub Prepare()
            _inner.Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return _inner.CreateParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return _inner.ExecuteReader(behavior)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
