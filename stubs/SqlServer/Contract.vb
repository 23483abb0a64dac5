' Stand-in for Microsoft SQL Server: the contract between the TDS protocol layer (Tds*.vb,
' Program.vb) and the T-SQL engine (Engine*.vb) that keeps each catalog in SQLite.

''' <summary>A column of a result set, typed as SQL Server would type it.</summary>
Public Class SqlColumn
    Public Name As String
    ''' <summary>Lower-case T-SQL type name: int, bigint, smallint, tinyint, bit, decimal,
    ''' numeric, money, float, real, datetime, uniqueidentifier, varchar, nvarchar, char,
    ''' nchar, text, ntext, varbinary.</summary>
    Public SqlType As String
    Public Precision As Integer = 18
    Public Scale As Integer
    ''' <summary>Characters for the string types (-1 for max), bytes for varbinary.</summary>
    Public MaxLength As Integer = 4000
End Class

''' <summary>What one statement gave back, in batch order.</summary>
Public Class StatementResult
    ''' <summary>Nothing unless the statement returned rows.</summary>
    Public Columns As List(Of SqlColumn)
    ''' <summary>Values as .NET types (Integer, Long, Short, Byte, Boolean, Decimal, Double,
    ''' Single, DateTime, Guid, String, Byte()); DBNull.Value for NULL.</summary>
    Public Rows As List(Of Object())
    ''' <summary>Rows changed or returned; -1 where no count applies (DECLARE, SET...).</summary>
    Public RowCount As Integer = -1
End Class

''' <summary>A parameter of sp_executesql or of a procedure call.</summary>
Public Class SqlParameterValue
    ''' <summary>With its @.</summary>
    Public Name As String
    Public SqlType As String
    Public Precision As Integer
    Public Scale As Integer
    Public MaxLength As Integer
    Public Value As Object
    Public IsOutput As Boolean
End Class

''' <summary>A T-SQL error, sent to the client as an ERROR token.</summary>
Public Class SqlServerException
    Inherits Exception
    Public Number As Integer
    Public Severity As Integer = 16
    Public State As Integer = 1
    Public LineNumber As Integer = 1
    ''' <summary>The results of the statements that ran before the error.</summary>
    Public Results As New List(Of StatementResult)
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>What a procedure call gave back besides its results.</summary>
Public Class ProcedureOutcome
    Public Results As New List(Of StatementResult)
    Public ReturnStatus As Integer
    ''' <summary>The output parameters, with their final values.</summary>
    Public Outputs As New List(Of SqlParameterValue)
End Class

''' <summary>
''' One client connection's session on one catalog. The engine implements this class in
''' Engine*.vb (Partial Public Class Session); the protocol layer only calls these members.
''' </summary>
Partial Public Class Session
    ' Implemented by the engine:
    '   Public Sub New(dataFolder As String, catalog As String)
    '       Opens (creating if need be) dataFolder/catalog.db with its own SQLite connection.
    '   Public Function ExecuteBatch(sql As String, parameters As List(Of SqlParameterValue)) As List(Of StatementResult)
    '       Runs a batch (a SQL batch, or sp_executesql's statement with its parameters).
    '       On an error throws SqlServerException, carrying the results that came before it.
    '   Public Function ExecuteProcedure(name As String, parameters As List(Of SqlParameterValue)) As ProcedureOutcome
    '   Public Sub BeginTransaction()  / Commit() / Rollback() / SaveTransaction(name As String)
    '   Public ReadOnly Property InTransaction As Boolean
    '   Public Sub Reset()   ' pooled-connection reset: drops temp tables, variables, open transaction
    '   Public Shared Sub LoadScript(dataFolder As String, catalog As String, scriptPath As String)
    '       Makes a fresh catalog and runs the script, split into batches on GO lines.
    '   Public Sub Dispose()
End Class
