' Stand-in for the in-house framework Tortalix.Standard, which is not available.
' Only the members that src/ calls are declared here, written from their callers.
Option Strict On

Imports System.Configuration
Imports System.Data
Imports System.Windows.Forms
Imports MySqlConnector
Imports Tortalix.Standard.Data
Imports Tortalix.Standard.Logging

Namespace Tortalix.Standard.BaseClass.Batch

    ''' <summary>Base class of a batch: holds the command-line arguments and is started by Start.</summary>
    Public MustInherit Class ApplicationBatch

        ''' <summary>The command-line arguments, laid out as CommonFunctions.GetCommandLineParameter gives them.</summary>
        Protected _args As String()

        Public Sub New()
            _args = CommonFunctions.GetCommandLineParameter()
        End Sub

        ''' <summary>Runs the batch.</summary>
        Public Overridable Sub Start()
        End Sub

    End Class

End Namespace

Namespace Tortalix.Standard.BaseClass.Forms

    ''' <summary>Base form with a status bar.</summary>
    Public Class ApplicationForm
        Inherits Form

        Private ReadOnly _statusStrip As StatusStrip

        ''' <summary>Status-bar label for a support message.</summary>
        Protected WithEvents SupportMessageToolStripStatusLabel As ToolStripStatusLabel

        Public Sub New()
            SupportMessageToolStripStatusLabel = New ToolStripStatusLabel() With {.Name = "SupportMessageToolStripStatusLabel"}
            _statusStrip = New StatusStrip() With {.Name = "StatusStrip"}
            _statusStrip.Items.Add(SupportMessageToolStripStatusLabel)
            Controls.Add(_statusStrip)
        End Sub

    End Class

End Namespace

Namespace Tortalix.Standard.BaseClass.DataOperation

    ''' <summary>
    ''' Database access base class. It runs its four commands on MariaDB/MySQL through
    ''' MySqlConnector. The SQL text is sent as written: MySqlConnector binds a "?Name"
    ''' placeholder to the parameter named "@Name". Values are sent as they are held; the
    ''' declared DbDataType is not used to convert them.
    ''' </summary>
    Public Class DataOperator
        Implements IDisposable

        ''' <summary>The connection and its open transaction, shared by copies of an operator.</summary>
        Private NotInheritable Class ConnectionHolder
            Public Connection As MySqlConnection
            Public Transaction As MySqlTransaction
        End Class

        Private _holder As ConnectionHolder
        Private ReadOnly _ownsConnection As Boolean
        Private _disposed As Boolean

        Private ReadOnly _selectCommand As New DatabaseCommand
        Private ReadOnly _insertCommand As New DatabaseCommand
        Private ReadOnly _updateCommand As New DatabaseCommand
        Private ReadOnly _deleteCommand As New DatabaseCommand

        ''' <summary>An operator without a connection.</summary>
        Public Sub New()
        End Sub

        ''' <summary>An operator on the connection string of that name in the configuration file.</summary>
        Public Sub New(connectionName As String)
            Me.New(FindConnectionString(connectionName))
        End Sub

        ''' <summary>An operator on the given connection string. The connection opens on first use.</summary>
        Public Sub New(config As ConnectionStringSettings)
            If config Is Nothing Then Throw New ArgumentNullException(NameOf(config))
            _holder = New ConnectionHolder With {.Connection = New MySqlConnection(config.ConnectionString)}
            _ownsConnection = True
        End Sub

        ''' <summary>An operator sharing the source's connection and transaction. Only the source closes it.</summary>
        Public Sub New(source As DataOperator)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            _holder = source._holder
            _ownsConnection = False
            IsRecordToLog = source.IsRecordToLog
        End Sub

        Private Shared Function FindConnectionString(connectionName As String) As ConnectionStringSettings
            Dim settings As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(connectionName)
            If settings Is Nothing Then
                Throw New ConfigurationErrorsException("接続文字列 """ & connectionName & """ が構成ファイルにありません。")
            End If
            Return settings
        End Function

        ''' <summary>When True, each SQL text run is written to the information log.</summary>
        Protected Property IsRecordToLog As Boolean

        ''' <summary>Whether callers should clear a DataTable before Fill (Fill itself appends).</summary>
        Protected ReadOnly Property DataTableClear As Boolean
            Get
                Return True
            End Get
        End Property

        Protected ReadOnly Property SelectCommand As DatabaseCommand
            Get
                Return _selectCommand
            End Get
        End Property

        Protected ReadOnly Property InsertCommand As DatabaseCommand
            Get
                Return _insertCommand
            End Get
        End Property

        Protected ReadOnly Property UpdateCommand As DatabaseCommand
            Get
                Return _updateCommand
            End Get
        End Property

        Protected ReadOnly Property DeleteCommand As DatabaseCommand
            Get
                Return _deleteCommand
            End Get
        End Property

        ''' <summary>Runs SelectCommand and appends its rows to data; returns the number of rows added.</summary>
        Protected Function Fill(data As DataTable) As Integer
            Using command As MySqlCommand = CreateCommand(_selectCommand)
                Using adapter As New MySqlDataAdapter(command)
                    Return adapter.Fill(data)
                End Using
            End Using
        End Function

        ''' <summary>Runs InsertCommand; returns the rows affected.</summary>
        Protected Function InsertData() As Integer
            Return Execute(_insertCommand)
        End Function

        ''' <summary>Runs UpdateCommand; returns the rows affected.</summary>
        Protected Function UpdateData() As Integer
            Return Execute(_updateCommand)
        End Function

        ''' <summary>Runs DeleteCommand; returns the rows affected.</summary>
        Protected Function DeleteData() As Integer
            Return Execute(_deleteCommand)
        End Function

        ''' <summary>Starts a transaction, unless one is already open.</summary>
        Public Sub BeginTransaction()
            If OpenConnection() IsNot Nothing AndAlso _holder.Transaction Is Nothing Then
                _holder.Transaction = _holder.Connection.BeginTransaction()
            End If
        End Sub

        ''' <summary>Commits the open transaction; does nothing when none is open.</summary>
        Public Sub Commit()
            EndTransaction(True)
        End Sub

        ''' <summary>Rolls back the open transaction; does nothing when none is open.</summary>
        Public Sub Rollback()
            EndTransaction(False)
        End Sub

        Private Sub EndTransaction(commit As Boolean)
            If _holder Is Nothing OrElse _holder.Transaction Is Nothing Then Return
            Dim transaction As MySqlTransaction = _holder.Transaction
            _holder.Transaction = Nothing
            Try
                If commit Then transaction.Commit() Else transaction.Rollback()
            Finally
                transaction.Dispose()
            End Try
        End Sub

        ''' <summary>Rolls back an open transaction and closes the connection, if this operator owns it.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            If _ownsConnection AndAlso _holder IsNot Nothing Then
                Try
                    Rollback()
                Catch ex As Exception
                    Logger.WriteError(ex)
                End Try
                _holder.Connection.Dispose()
            End If
            _holder = Nothing
        End Sub

        Private Function Execute(source As DatabaseCommand) As Integer
            Using command As MySqlCommand = CreateCommand(source)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Private Function OpenConnection() As MySqlConnection
            If _holder Is Nothing Then
                Throw New InvalidOperationException("この DataOperator には接続がありません。")
            End If
            If _holder.Connection.State <> ConnectionState.Open Then
                _holder.Connection.Open()
            End If
            Return _holder.Connection
        End Function

        ''' <summary>A MySqlCommand with the text and parameters of source, in the open transaction.</summary>
        Private Function CreateCommand(source As DatabaseCommand) As MySqlCommand
            Dim command As New MySqlCommand(source.CommandText, OpenConnection(), _holder.Transaction)
            command.CommandType = source.CommandType
            For Each p As DatabaseParameter In source.Parameters
                Dim parameter As New MySqlParameter()
                parameter.ParameterName = p.ParameterName
                parameter.Value = If(p.Value, DBNull.Value)
                command.Parameters.Add(parameter)
            Next
            If IsRecordToLog Then
                Logger.WriteInformation(source.CommandText)
            End If
            Return command
        End Function

    End Class

End Namespace
