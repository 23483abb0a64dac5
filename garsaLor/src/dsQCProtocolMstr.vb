Imports System.Data
Imports System.Data.SqlClient
Public Class dsQCProtocolMstr
    ''' <summary>
    ''' Returns a DataSet with four tables. "Protocol" holds the test lines of the active protocol
    ''' for the product and specification, or one all-NULL row when no protocol header exists.
    ''' "Inputs", "Formula" and "Test" are lookup lists. An empty StrSpecID means protocols whose
    ''' SpecificationID is NULL, and a Nothing StrProductID is sent as an empty string.
    ''' </summary>
    Public Function cmdView_click(ByVal StrProductID As String, ByVal StrSpecID As String) As DataSet

        Dim DstData As New DataSet
        Dim SException As Exception
        Dim CnQCProtocol As SqlConnection
        Dim DbaAdapter As SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbCommand As New SqlCommand

        DbaAdapter = New SqlDataAdapter
        CnQCProtocol = DbAccess.dbConnection
        SException = Nothing

        Try
            Dim StrSql As String
            ' The SQL text and the @SpecID parameter are chosen together because "= @SpecID" never
            ' matches a NULL column, so a blank specification needs the IS NULL form and no
            ' parameter.
            If StrSpecID <> "" Then
                StrSql = " Select Count(*) from QCProtocolmstr Where ProductID =@ProductID and SpecificationID=@SpecID"
            Else
                StrSql = " Select Count(*) from QCProtocolmstr Where ProductID =@ProductID and SpecificationID is NULL"
            End If
            DbCommand.Parameters.AddWithValue("@ProductID", If(StrProductID, ""))
            If StrSpecID <> "" Then
                DbCommand.Parameters.AddWithValue("@SpecID", StrSpecID)
            End If
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnQCProtocol
            End With
            ' This count does not filter on isActive, but the detail query below keeps only
            ' isActive=1 rows. A product whose headers are all inactive therefore gets an empty
            ' Protocol table rather than the blank row.
            If DbCommand.ExecuteScalar = 0 Then
                ' A SELECT with no FROM yields exactly one row. Here that row is all typed NULLs,
                ' in the same column order and types as the detail query, so the caller has one
                ' empty line to fill in.
                StrSql = " Select Cast(NULL as UniqueIdentifier) as TestingID, Cast(NULL as Varchar(50)) as  TestingName , CAST(NULL as Varchar(8000)) as Description,CAST(NULL as Varchar(800)) as Specification,"
                StrSql = StrSql & " Cast(NULL as UniqueIdentifier) as FormulaID, Cast(NULL as Varchar(50)) as  FormulaName, Cast(NULL as UniqueIdentifier) as OutputID,"
                StrSql = StrSql & " Cast(NULL as Varchar(50)) as  OutputName, Cast(NULL as decimal(18,2)) as  FromLimit, Cast(NULL as decimal(18,2)) as  toLimit,"
                StrSql = StrSql & " Cast(NULL as Bit) as  COAPrint, Cast(NULL as Bit) as  PrintARReport, Cast(NULL as Bit) as  PrintProtocol, cast(NULL as Decimal(18,0)) as SNO  "
            Else
                ' Joins each header to its detail lines and their tests, with TestName built as
                ' "Name (Code)". The left join keeps lines without a formula, giving a NULL
                ' FormulaName. OutputID and OutputName are NULL in every row.
                StrSql = " Select QCTestMstr.TestID as TestID, QCTestMstr.Name +' (' + QCTestMstr.Code + ')' as  TestName , QCProtocolDtls.Description as Description, QCProtocolDtls.Specification as Specification,"
                StrSql = StrSql & "  QCProtocolDtls.FormulaID as FormulaID, QCFormulaMstr.Name as  FormulaName, Cast(NULL as UniqueIdentifier) as OutputID,"
                StrSql = StrSql & "  Cast(NULL as Varchar(50)) as  OutputName, QCProtocolDtls.FromLimit as  FromLimit, QCProtocolDtls.ToLimit as  toLimit,"
                StrSql = StrSql & "  QCProtocolDtls.COAPrint as  COAPrint, QCProtocolDtls.ArPRint as  PrintARReport, QCProtocolDtls.ProtocolPrint as  PrintProtocol , QCProtocolDtls.Sno as SNO"
                StrSql = StrSql & "  from QcProtocolMstr "
                StrSql = StrSql & "  inner join QCProtocoldtls on QCProtocolDtls.ProtocolID=QcProtocolmstr.Protocolid"
                StrSql = StrSql & "  inner join QCTestMstr on QCTestMstr.TestID=QCProtocolDtls.TestID"
                StrSql = StrSql & "  Left Outer join QCFormulaMstr on QCProtocolDtls.FormulaID=QCFormulaMstr.FormulaID"
                StrSql = StrSql & "  Where QcProtocolMstr.isActive=1 and  ProductID =@ProductID "
                If StrSpecID <> "" Then
                    StrSql = StrSql & "   and SpecificationID=@SpecID"
                Else
                    StrSql = StrSql & " and SpecificationID is NULL "
                End If
            End If
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnQCProtocol
            End With

            ' The same DbCommand is reused for every query, so @ProductID and @SpecID stay
            ' attached to the later lookup queries that do not use them. Fill opens a closed
            ' connection itself and returns it to its prior state afterwards.
            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Protocol")
            End If


            ' Input choices are the Code rows of one fixed CodeTypeID, renamed to InputID and
            ' InputName.
            StrSql = " Select CodeID as InputID, Name as InputName from Code Where CodeTypeID='6B3A6B2D-0BD1-11D6-B36E-0050BA899FDD'"

            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnQCProtocol
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Inputs")
            End If

            StrSql = " Select FormulaID, Name from qcformulamstr "
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnQCProtocol
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Formula")
            End If
            StrSql = " Select TestID, Name +' (' + Code + ')' as Testname from QCTestMstr "
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = CnQCProtocol
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Test")
            End If

            ' Assigning to the function name sets the return value, and the cleanup after End Try
            ' still runs before the function returns.
            cmdView_click = DstData

        Catch ex As Exception
            ' The Catch only clears locals and keeps the exception. The connection is then closed
            ' below before the rethrow, so it is closed on both success and failure.
            DstData = Nothing
            cmdView_click = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
            SException = ex
        End Try
        If CnQCProtocol.State = ConnectionState.Open Then
            CnQCProtocol.Close()
        End If
        CnQCProtocol = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            ' The new exception carries the original message, then CR LF, then this class name and
            ' the name of the method where the exception arose, joined by a colon.
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing
    End Function

    ''' <summary>
    ''' Takes no input and returns the product list in "Product" and the specification codes in
    ''' "Spec", using the same open, fill, close and rethrow pattern as cmdView_click.
    ''' </summary>
    Public Function CmdCancel_Click() As DataSet

        Dim DstData As New DataSet
        Dim SException As Exception
        Dim CnQCProtocol As SqlConnection
        Dim DbaAdapter As SqlDataAdapter
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbCommand As New SqlCommand

        DbaAdapter = New SqlDataAdapter
        CnQCProtocol = DbAccess.dbConnection
        SException = Nothing

        Try

            Dim strsql As String

            strsql = " Select ProductID, Name as ProdName  from Product "

            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = CnQCProtocol
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Product")
            End If

            ' Specifications are the Code rows of another fixed CodeTypeID, renamed to SpecID and
            ' SpecName.
            strsql = " Select CodeID as SpecID, Name as SpecName from code Where CodeTypeID='C1DA23E5-0C94-11D6-B36F-0050BA899FDD' "

            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = CnQCProtocol
            End With

            If Not IsNothing(DbCommand.Connection) Then
                DbaAdapter.SelectCommand = DbCommand
                DbaAdapter.Fill(DstData, "Spec")
            End If
            CmdCancel_Click = DstData
        Catch ex As Exception
            DstData = Nothing
            CmdCancel_Click = Nothing
            DbCommand = Nothing
            DbaAdapter = Nothing
            SException = ex
        End Try
        If CnQCProtocol.State = ConnectionState.Open Then
            CnQCProtocol.Close()
        End If
        CnQCProtocol = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing
    End Function

    ''' <summary>
    ''' Expects a "mstr" table whose first row holds ProductID, SpecificationID and Remarks, and a
    ''' "Dtls" table of test lines. In one ReadCommitted transaction it deactivates the current
    ''' active header, inserts a new header and then one detail row per Dtls row. It commits and
    ''' returns "Sucess", or rolls back and throws ApplicationException.
    ''' </summary>
    Public Function CmdSave_Click(ByVal DstData As DataSet) As String

        Dim SException As Exception
        Dim CnQCProtocol As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        CnQCProtocol = DbAccess.dbConnection
        ' BeginTransaction runs before the Try, so a failure here does not reach the Catch or the
        ' cleanup below.
        Dim TrnScn As SqlTransaction = CnQCProtocol.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim DbaAdapter As New SqlDataAdapter
        Dim DbCommand As New SqlCommand
        SException = Nothing
        Try

            Dim Strsql As String
            With DstData.Tables("mstr").Rows(0)
                If .Item("SpecificationID").ToString <> "" Then
                    Strsql = " Select Count(*) from QCProtocolmstr Where isActive=1 and ProductID =@ProductID and SpecificationID=@SpecID"
                Else
                    Strsql = " Select Count(*) from QCProtocolmstr Where isActive=1 and ProductID =@ProductID and SpecificationID is NULL"
                End If
                DbCommand.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
                ' @SpecID is added even when the specification is blank, where the IS NULL text
                ' does not reference it.
                DbCommand.Parameters.AddWithValue("@SpecID", .Item("SpecificationID").ToString)
            End With
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = CnQCProtocol
                .Transaction = TrnScn
            End With
            ' Only when an active header exists is the text replaced by the UPDATE. Old headers
            ' are kept with isActive=0, and their detail rows are left untouched.
            If DbCommand.ExecuteScalar <> 0 Then
                With DstData.Tables("mstr").Rows(0)
                    If .Item("SpecificationID").ToString <> "" Then
                        Strsql = " Update QCProtocolmstr Set isActive=0 Where isActive=1 and  ProductID =@ProductID and SpecificationID=@SpecID"
                    Else
                        Strsql = " Update QCProtocolmstr Set isActive=0 Where isActive=1 and ProductID =@ProductID and SpecificationID is NULL"
                    End If
                End With
            End If
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Connection = CnQCProtocol
                .ExecuteNonQuery()
            End With
            Dim ID As String
            ' The new ID is obtained on the same connection and transaction. The same value
            ' becomes the header key and the @ID of every detail row.
            ID = ObjMisc.GetNewID(CnQCProtocol, TrnScn)
            With DstData.Tables("mstr").Rows(0)
                ' The INSERT has no column list, so the values must follow QcProtocolmstr's column
                ' order: ID, product, specification or NULL, the literal '1', then remarks.
                Strsql = "Insert into QcProtocolmstr "
                Strsql = Strsql & " Values(@ID,@ProductID,"
                If .Item("SpecificationID").ToString <> "" Then
                    Strsql = Strsql & "@SpecID,"
                Else
                    Strsql = Strsql & "NULL,"
                End If
                Strsql = Strsql & "'1',@Remarks)"
                DbCommand.Parameters.AddWithValue("@ID", ID)
                DbCommand.Parameters.AddWithValue("@Remarks", .Item("Remarks").ToString)
            End With
            With DbCommand
                .Connection = CnQCProtocol
                .CommandType = CommandType.Text
                .CommandText = Strsql
                .Transaction = TrnScn
                .ExecuteNonQuery()
            End With

            ' An empty Dtls table leaves a header with no lines. Parameters are cleared per row
            ' because @FormulaID, @FromLimit and @ToLimit are added only when present. Clearing
            ' also drops the header's @ProductID, @SpecID and @Remarks.
            For N = 0 To DstData.Tables("Dtls").Rows.Count - 1
                With DstData.Tables("Dtls").Rows(N)
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@ID", ID)
                    DbCommand.Parameters.AddWithValue("@TestID", .Item("TestID").ToString)
                    DbCommand.Parameters.AddWithValue("@Description", .Item("Description").ToString)
                    ' NewID() gives each detail row its own key. The positional values are key,
                    ' header ID, test, description, formula or NULL, an always-NULL column, the
                    ' two limits, COAPrint, SNo, Specification, ProtocolPrint and ARPrint.
                    Strsql = "Insert into QcProtocolDtls Values(NewID()" & ",@ID,@TestID,"
                    Strsql = Strsql & " @Description,"
                    If .Item("FormulaID").ToString <> "" Then
                        Strsql = Strsql & " @FormulaID, "
                        DbCommand.Parameters.AddWithValue("@FormulaID", .Item("FormulaID").ToString)
                    Else
                        Strsql = Strsql & " NULL ,"
                    End If
                    Strsql = Strsql & " NULL ,"
                    ' Blank limits are written as SQL NULL rather than as an empty string. For
                    ' example, FromLimit "" becomes NULL, while "2.5" is sent as the string "2.5"
                    ' for the server to convert to the column type.
                    If .Item("Fromlimit").ToString = "" Then
                        Strsql = Strsql & "NULL,"
                    Else
                        Strsql = Strsql & "@FromLimit,"
                        DbCommand.Parameters.AddWithValue("@FromLimit", .Item("Fromlimit").ToString)
                    End If
                    If .Item("ToLimit").ToString = "" Then
                        Strsql = Strsql & "NULL,"
                    Else
                        Strsql = Strsql & "@ToLimit,"
                        DbCommand.Parameters.AddWithValue("@ToLimit", .Item("ToLimit").ToString)
                    End If
                    Strsql = Strsql & "@COAPrint,@SNo,@Specification,@ProtocolPrint,@ARPrint ) "
                    ' Flag values are sent as text. A Boolean True becomes "True", which SQL
                    ' Server converts to bit 1.
                    DbCommand.Parameters.AddWithValue("@COAPrint", .Item("COAPrint").ToString)
                    ' Val reads the leading number of the text: "12" gives 12, "3a" gives 3, and
                    ' "" gives 0.
                    DbCommand.Parameters.AddWithValue("@SNo", Val(.Item("SNo").ToString))
                    DbCommand.Parameters.AddWithValue("@Specification", .Item("Specification").ToString)
                    DbCommand.Parameters.AddWithValue("@ProtocolPrint", .Item("ProtocolPrint").ToString)
                    DbCommand.Parameters.AddWithValue("@ARPrint", .Item("ARPrint").ToString)
                End With
                With DbCommand
                    .Connection = CnQCProtocol
                    .CommandType = CommandType.Text
                    .CommandText = Strsql
                    .Transaction = TrnScn
                    .ExecuteNonQuery()
                End With
            Next
            ' The return value is set before Commit. If Commit throws, the Catch replaces the
            ' result with an exception.
            CmdSave_Click = "Sucess"
            TrnScn.Commit()
        Catch ex As Exception
            ' Rollback undoes the deactivation and every insert together, so the previously active
            ' header stays active.
            TrnScn.Rollback()
            ObjMisc = Nothing
            TrnScn = Nothing
            DbaAdapter = Nothing
            DbCommand = Nothing
            SException = ex
        End Try
        If CnQCProtocol.State = ConnectionState.Open Then
            CnQCProtocol.Close()
        End If
        CnQCProtocol = Nothing
        DbAccess = Nothing
        If Not SException Is Nothing Then
            Throw New ApplicationException(SException.Message & Chr(13) & Chr(10) & TypeName(Me) & ":" & SException.TargetSite.Name)
        End If
        SException = Nothing
    End Function


End Class
