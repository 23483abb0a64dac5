Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Holds the database work for formulas: it lists the available inputs, saves a formula with its
''' inputs, finds formulas and loads the inputs of one formula. Each method gets its own connection
''' from DataBaseAccessSystem and closes it before it returns or rethrows.
''' </summary>
Public Class dsFormulamstr
    ''' <summary>
    ''' Returns every QcTestmstr row in table "Inputs". The columns are renamed InputID and
    ''' InputName, and InputID is the name CmdSave_Click reads from its own "Inputs" table.
    ''' </summary>
    Public Function Listinputs() As DataSet

        Dim DstData As New DataSet
        Dim SException As Exception
        Dim CnFormula As SqlConnection
        Dim DbaAdapter As SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbCommand As New SqlCommand

        DbaAdapter = New SqlDataAdapter
        CnFormula = DbAccess.dbConnection
        SException = Nothing

        Try
            Dim StrSql As String
            StrSql = "Select testID as InputID, name as InputName  from QcTestmstr"
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnFormula
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Inputs")
            End If
            ' The result is assigned before the locals are cleared, so setting DstData to Nothing
            ' only drops the local reference.
            Listinputs = DstData
            DstData = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
        Catch ex As Exception
            DstData = Nothing
            Listinputs = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
            SException = ex
        End Try
        ' This cleanup runs after the Try block on both paths, so the connection is closed before
        ' any error is rethrown.
        If CnFormula.State = ConnectionState.Open Then
            CnFormula.Close()
        End If
        CnFormula = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            ' The original message is kept, followed by a line break, the class name and the name
            ' of the method where the inner exception arose.
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing

    End Function
    ''' <summary>
    ''' Saves one formula header and its input rows in one ReadCommitted transaction and returns
    ''' "Sucess" after commit. On failure it rolls back and throws, so no other string is ever
    ''' returned.
    ''' </summary>
    Public Function CmdSave_Click(ByVal DstData As DataSet, ByVal StrMode As String) As String

        Dim SException As Exception
        Dim CnFormula As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        CnFormula = DbAccess.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one that is
        ' already open.
        Dim TrnScn As SqlTransaction = CnFormula.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DbaAdapter As New SqlDataAdapter
        Dim DbCommand As New SqlCommand
        SException = Nothing
        Try
            ' The new key is drawn on the same connection and transaction, and the header and
            ' every detail row all use it.
            Dim ID As String = ObjMisc.GetNewID(CnFormula, TrnScn)
            Dim Strsql As String
            ' Only the first FormulaMstr row is saved. An empty table makes Rows(0) throw, and
            ' nothing is written.
            With DstData.Tables("FormulaMstr").Rows(0)
                ' The values are given by position, so the four parameters must follow the column
                ' order of QCFormulaMstr.
                Strsql = "Insert into QCFormulaMstr Values(@ID,@Code,@Name,@Formula)"
                DbCommand.Parameters.AddWithValue("@ID", ID)
                DbCommand.Parameters.AddWithValue("@Code", .Item("Code").ToString)
                DbCommand.Parameters.AddWithValue("@Name", .Item("Name").ToString)
                DbCommand.Parameters.AddWithValue("@Formula", .Item("Formula").ToString)
            End With

            With DbCommand
                .Connection = CnFormula
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Transaction = TrnScn
                .ExecuteNonQuery()
            End With
            ' Example: one header row and three Inputs rows run four inserts, and all of them
            ' commit together or none do. With no Inputs rows, only the header is saved.
            For N = 0 To DstData.Tables("Inputs").Rows.Count - 1
                With DstData.Tables("Inputs").Rows(N)
                    ' Each detail row gets a server-generated key from NewID() and links the
                    ' header ID to one InputID.
                    Strsql = "Insert into QCFormuladtls Values(NewID()" & ",@ID,@InputID) "
                    ' The header's four parameters are still bound from the first insert. Clearing
                    ' them lets @ID be added again without a duplicate parameter name.
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@ID", ID)
                    DbCommand.Parameters.AddWithValue("@InputID", .Item("InputID").ToString)
                End With
                With DbCommand
                    .Connection = CnFormula
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    .Transaction = TrnScn
                    .ExecuteNonQuery()
                End With
            Next
            ' The return value is set before Commit, but a failed Commit goes to Catch, which
            ' rolls back and throws, so the caller never receives "Sucess" in that case.
            CmdSave_Click = "Sucess"
            TrnScn.Commit()
        Catch ex As Exception
            TrnScn.Rollback()
            ObjMisc = Nothing
            TrnScn = Nothing
            DbaAdapter = Nothing
            DbCommand = Nothing
            SException = ex
        End Try
        If CnFormula.State = ConnectionState.Open Then
            CnFormula.Close()
        End If
        CnFormula = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing
    End Function


    ''' <summary>
    ''' Lists QcFormulamstr rows in table "Formula", filtered by a condition the caller supplies.
    ''' </summary>
    Public Function cmdFind_Click(ByVal StrFilter As String) As DataSet

        Dim DstData As New DataSet
        Dim SException As Exception
        Dim CnFormula As SqlConnection
        Dim DbaAdapter As SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbCommand As New SqlCommand

        DbaAdapter = New SqlDataAdapter
        CnFormula = DbAccess.dbConnection
        SException = Nothing

        Try
            Dim StrSql As String
            StrSql = "Select FormulaID, Code , Name, Formula from QcFormulamstr "
            ' The filter is appended as SQL text after WHERE, so it must be a complete condition
            ' such as Code='F01'. An empty string returns every formula.
            If StrFilter <> "" Then
                StrSql = StrSql & " Where " & StrFilter
            End If
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnFormula
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Formula")
            End If
            cmdFind_Click = DstData
            DstData = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
        Catch ex As Exception
            DstData = Nothing
            cmdFind_Click = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
            SException = ex
        End Try
        If CnFormula.State = ConnectionState.Open Then
            CnFormula.Close()
        End If
        CnFormula = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing

    End Function

    ''' <summary>
    ''' Returns one formula's header columns repeated on each of its input rows, in table
    ''' "Formuladtls".
    ''' </summary>
    Public Function dgrdFind_Cellclick(ByVal StrFormulaID As String) As DataSet

        Dim DstData As New DataSet
        Dim SException As Exception
        Dim CnFormula As SqlConnection
        Dim DbaAdapter As SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbCommand As New SqlCommand

        DbaAdapter = New SqlDataAdapter
        CnFormula = DbAccess.dbConnection
        SException = Nothing

        Try
            Dim StrSql As String
            ' Because of the inner joins, a formula with no detail rows, or one whose InputID has
            ' no match in code, returns no rows at all. InputName comes from code.Name here, not
            ' from QcTestmstr as it does in Listinputs.
            StrSql = " Select MSTR.FormulaID, MSTR.Code, MSTR.Name,DTLS.InputID, code.Name as InputName  from QcFormulamstr as MSTR "
            StrSql = StrSql & " inner join qcformuladtls as DTLS on mstr.formulaID=DTLS.FormulaID"
            StrSql = StrSql & " inner join code on code.codeID=DTlS.InputID"
            StrSql = StrSql & " Where MSTR.FormulaID=@FormulaID"
            ' A Nothing ID is sent as an empty string instead of leaving the parameter without a
            ' value.
            DbCommand.Parameters.AddWithValue("@FormulaID", If(StrFormulaID, ""))
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnFormula
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                ' Fill opens and closes a closed connection by itself. If dbConnection returned an
                ' open connection, the check after the Try block closes it.
                DbaAdapter.Fill(DstData, "Formuladtls")
            End If
            dgrdFind_Cellclick = DstData
            DstData = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
        Catch ex As Exception
            DstData = Nothing
            dgrdFind_Cellclick = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
            SException = ex
        End Try
        If CnFormula.State = ConnectionState.Open Then
            CnFormula.Close()
        End If
        CnFormula = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing

    End Function

End Class
