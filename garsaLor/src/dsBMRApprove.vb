' Approves batch manufacturing records (production orders) against stock. GetData lists orders
' still new in both issue and production, and Validate checks that their product and plant
' prefixes exist. BMRAllocation then does its work inside one transaction: it reserves material
' lots, gives each order a batch number and approval stamp, and calls UpdateWIPnStock to post
' recovered material and set the expiry date. A batch number comes from the row passed in, from a
' contractor number, from a configured routine, or from AssignBatchNo, which bumps the plant's
' SerialNumber and retries through Exists_BatchNo until the number is free. Methods that take a
' connection and transaction join the caller's unit of work; the other overloads open their own
' connection from DataBaseAccessSystem and close it before returning.
Imports System.Data.SqlClient

''' <summary>
''' Holds no fields. Every method builds its own commands and adapters, so an instance carries no
''' state from one call to the next, and a single instance can serve several calls in turn.
''' </summary>
Public Class dsBMRApprove
    ''' <summary>
    ''' Reads the BatchNoAuto setting inside the caller's transaction and returns True only when its
    ''' trimmed value is Y. If no row is found, strAuto stays Nothing, which trims to an empty
    ''' string and gives False. BMRAllocation calls this for every order it approves, so the command
    ''' must share the connection and transaction it is handed.
    ''' </summary>
    Public Function GetBatchNoAuto(ByVal objCon As SqlConnection, ByVal sqlTran As SqlTransaction) As Boolean
        Dim StrSQL As String
        Dim dtrPlant As SqlDataReader = Nothing
        Dim cmmd As New SqlCommand
        Dim ex As Exception = Nothing
        Dim strAuto As String
        Try
            StrSQL = "Select ParamValue From ComParameter Where ParamName = 'BatchNoAuto'"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = objCon
                ' A command on a connection that has an open transaction must carry that
                ' transaction, or ADO.NET refuses to execute it.
                .Transaction = sqlTran
                dtrPlant = .ExecuteReader(CommandBehavior.Default)
            End With
            ' If several rows share this parameter name, the value read last decides the result.
            Do While dtrPlant.Read
                strAuto = dtrPlant("ParamValue")
            Loop
            If Trim(strAuto) = "Y" Then
                GetBatchNoAuto = True
            Else
                GetBatchNoAuto = False
            End If
            ' The reader must be closed before the caller runs its next command on this same
            ' connection, because a connection without multiple active result sets accepts only
            ' one open reader.
            dtrPlant.Close()
            cmmd = Nothing
        Catch Exr As Exception
            dtrPlant.Close()
            cmmd = Nothing
            ' The exception is kept and raised after the Try block, so the cleanup steps run
            ' first.
            ex = Exr
        End Try
        If ex IsNot Nothing Then
            ' The wrapped message is the original text, a line break, then the class name, a colon
            ' and the name of the method where the original exception arose. Each method in this
            ' class raises failures in this same form.
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function


    ''' <summary>
    ''' Performs the same check as the overload above, but on a fresh connection from
    ''' DataBaseAccessSystem with no transaction, for callers working outside an approval. The
    ''' connection is closed whether or not the read succeeded.
    ''' </summary>
    Public Function GetBatchNoAuto() As Boolean
        Dim StrSQL As String
        Dim dtrPlant As SqlDataReader = Nothing
        Dim Cmmd As New SqlCommand
        Dim ex As Exception = Nothing
        Dim Obj As New DataBaseAccessSystem
        Dim ObjCon As SqlConnection = Obj.dbConnection()
        Dim strAuto As String
        Try
            StrSQL = "Select ParamValue From ComParameter Where ParamName = 'BatchNoAuto'"

            With Cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = ObjCon
                dtrPlant = .ExecuteReader(CommandBehavior.Default)
            End With
            Do While dtrPlant.Read
                strAuto = dtrPlant("ParamValue")
            Loop
            If Trim(strAuto) = "Y" Then
                GetBatchNoAuto = True
            Else
                GetBatchNoAuto = False
            End If
            dtrPlant.Close()
            Cmmd = Nothing
        Catch Exr As Exception
            dtrPlant.Close()
            Cmmd = Nothing
            ex = Exr
        End Try
        ' The connection is closed only if it is open, so one that never opened is left untouched.
        If ObjCon.State = ConnectionState.Open Then ObjCon.Close()
        ObjCon = Nothing
        Obj = Nothing
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Lists the production orders of one company and location whose StatusIssue and
    ''' StatusProduction are both NEW and whose document is dated on or before the login date. Rows
    ''' are sorted by document number, newest first, then by product name. They land in a DataSet
    ''' table named Production, with ID columns cast to varchar(50) and an IsSelect bit preset to
    ''' false for the screen to tick.
    ''' </summary>
    Public Function GetData(ByVal tag As String, ByVal StrComID As String, ByVal StrLocId As String, ByVal dtLogindate As Date) As DataSet
        Dim strSQL As String
        Dim ObjDa As SqlDataAdapter
        Dim ObjDs As New DataSet
        Dim ObjCmd As New SqlCommand
        Dim ObjdsMisc As New dsMiscelleanous
        Dim ex As Exception = Nothing
        Dim DsReturn As DataSet
        Dim Obj As New DataBaseAccessSystem
        Dim ObjCon As SqlConnection = Obj.dbConnection()

        ObjDa = New SqlDataAdapter

        Try
            strSQL = "Select Cast(HDR.ProductionOrderID as Varchar(50)) as ProductionOrderID,Cast(HDR.DocumentID as Varchar(50)) as DocumentID,Doc.DocumentDate,"
            strSQL = strSQL & "Cast(HDR.PlantID as Varchar(50)) as PlantID,Cast(HDR.SemiProductID as Varchar(50)) as SemiProductID,"
            strSQL = strSQL & "Cast(HDR.BOMID as Varchar(50)) as BOMID,PROD.CODE, PROD.Name,Code.Name As Unit, HDR.CapicityRate,"
            strSQL = strSQL & "Cast(DOC.CompanyID as Varchar(50)) as CompanyID,Cast(DOC.LocationID as Varchar(50)) as LocationID,"
            strSQL = strSQL & "ProductPlant.BatchSize,IsContractor as IsContractorBatchNo, HDR.batchqty As TotQty,HDR.BatchNo,DOC.DocumentNumber,HDR.ContractorBatchNo,cast(0 as bit)  as IsSelect"
            ' Plant is joined only to require that the order's plant exists. ProductPlant supplies
            ' BatchSize and must have a row for the same plant and semi product, or the order is
            ' left out of the list.
            strSQL = strSQL & " From PRODUCTIONORDER HDR, DOCUMENT DOC, PRODUCT PROD, ProductPlant, Plant, Code"
            strSQL = strSQL & " Where HDR.DOCUMENTID = DOC.DOCUMENTID AND HDR.SEMIPRODUCTID= PROD.PRODUCTID AND"
            strSQL = strSQL & " ProductPlant.PlantID = HDR.PlantID And ProductPlant.SemiProductID = HDR.SemiProductID And"
            strSQL = strSQL & " HDR.StatusIssue = 'NEW' AND HDR.StatusProduction = 'NEW' And Prod.UnitID = Code.CodeID And Plant.PlantID=HDR.PlantID and "
            strSQL = strSQL & "  DOC.COMPANYID = @CompanyID AND"
            ' Only blank versus non-blank matters here. A non-blank tag selects BPI documents and
            ' a blank one selects BMR; the tag's own text never enters the query.
            If Trim(tag) <> "" Then
                strSQL = strSQL & " DOC.DocumentType='BPI' And "
            Else
                strSQL = strSQL & " DOC.DocumentType='BMR' And "
            End If
            strSQL = strSQL & " DOC.LOCATIONID = @LocationID and doc.documentdate<= @DocumentDate Order By Doc.DocumentNumber Desc, PROD.Name "
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjCon
                ' Concatenating with an empty string turns Nothing into "" before the value is
                ' bound.
                .Parameters.AddWithValue("@CompanyID", "" & StrComID)
                .Parameters.AddWithValue("@LocationID", "" & StrLocId)
                ' The login date is bound as MM/dd/yyyy text, so the <= comparison depends on SQL
                ' Server reading that text month first.
                .Parameters.AddWithValue("@DocumentDate", dtLogindate.ToString("MM/dd/yyyy"))
            End With
            ' Fill opens and closes the connection itself when it finds it closed, and leaves an
            ' already open connection open.
            If IsNothing(ObjCmd.Connection) = False Then
                ObjDa.SelectCommand() = ObjCmd
                ObjDa.Fill(ObjDs, "Production")
            End If

            ' Only the local reference ObjDs is cleared below; DsReturn still holds the filled
            ' DataSet.
            DsReturn = ObjDs

            ObjDs = Nothing
            ObjCmd = Nothing
            ObjDa = Nothing
        Catch Exr As Exception
            ObjCmd = Nothing
            ObjDa = Nothing
            ex = Exr
        End Try

        If ObjCon.State = ConnectionState.Open Then ObjCon.Close()
        ObjCon = Nothing
        Obj = Nothing

        ' On failure the exception is raised, so a caller never receives a partly built DataSet.
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If

        ex = Nothing
        Return DsReturn
    End Function

    ''' <summary>
    ''' Builds the next batch number for the plant of a production order. It reads the plant's
    ''' prefix and SerialNumber, raises SerialNumber by one in the database, and formats the new
    ''' serial after the prefix. It runs in the caller's transaction, so the increment is undone if
    ''' the approval rolls back, and Exists_BatchNo sees numbers already written earlier in that
    ''' same transaction.
    ''' </summary>
    Public Function AssignBatchNo(ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal strProdOrderID As String, ByVal StrLocID As String) As String
        Dim strSQL As String
        Dim cmmd As New SqlCommand
        Dim dsPlant As New DataSet
        Dim StPlantID As String
        Dim strBatchNo As String
        Dim strPrefix As String
        Dim Strlen As String
        Dim bFound As Boolean
        Dim dbSerialNo As Double
        Dim objDa As New SqlDataAdapter
        Dim ex As Exception = Nothing

        Try
            strSQL = "Select Cast(Plant.PlantID as Varchar(50)) as PlantID,Plant.PlantCodePrefix,Plant.SerialNumber"
            strSQL = strSQL & " From Plant INNER JOIN ProductionOrder ON Plant.PlantID = ProductionOrder.PlantID"
            strSQL = strSQL & " Where ProductionOrder.ProductionOrderID = @ProductionOrderID"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = SqlTrans
                .Connection = ObjConn
                .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
            End With
            If IsNothing(cmmd.Connection) = False Then
                objDa.SelectCommand() = cmmd
                objDa.Fill(dsPlant, "BatchNo")
            End If
            ' With no matching order, the plant ID and prefix stay Nothing and the serial stays 0,
            ' so the update below is given an empty plant ID.
            If dsPlant.Tables("BatchNo").Rows.Count > 0 Then
                StPlantID = Trim(dsPlant.Tables("BatchNo").Rows(0).Item("PlantID"))
                ' A NULL prefix becomes an empty string, and the batch number is then the padded
                ' serial alone.
                If IsDBNull(dsPlant.Tables("BatchNo").Rows(0).Item("PlantCodePrefix")) = False Then
                    strPrefix = Trim(dsPlant.Tables("BatchNo").Rows(0).Item("PlantCodePrefix"))
                Else
                    strPrefix = ""
                End If
                If IsDBNull(dsPlant.Tables("BatchNo").Rows(0).Item("SerialNumber")) = False Then
                    ' A NULL serial counts as 0, which matches the isnull(SerialNumber,0) used in
                    ' the update below.
                    dbSerialNo = Trim(dsPlant.Tables("BatchNo").Rows(0).Item("SerialNumber"))
                Else
                    dbSerialNo = 0
                End If
            End If
            ' Stores the incremented serial so the next call starts one higher. LocationID must
            ' also match, so the same plant ID at another location is not changed.
            strSQL = "Update Plant Set SerialNumber=isnull(SerialNumber,0)+ 1 Where PlantID = @PlantID And LocationID = @LocationID "
            With cmmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Transaction = SqlTrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@PlantID", "" & StPlantID)
                .Parameters.AddWithValue("@LocationID", "" & StrLocID)
                .ExecuteNonQuery()
            End With
            ' The local value is the serial read before the update plus one, which is the same
            ' number the update has just stored.
            dbSerialNo = Val(dbSerialNo) + 1
            Strlen = Val(dbSerialNo)
            ' Serials of up to six digits are left-padded with zeros to seven. For example, a
            ' stored 41 becomes 42; Strlen "42" has length 2, LSet yields five zeros, and prefix
            ' PX gives PX0000042. A six-digit 123456 gets one zero, giving PX0123456. Seven digits
            ' or more are appended without padding.
            If Len(Trim(Strlen)) > 6 Then
                strBatchNo = Trim(strPrefix) & dbSerialNo
            Else
                strBatchNo = Trim(strPrefix) & LSet(Trim("0000000"), 7 - Len(Strlen)) & dbSerialNo
            End If
            ' If the number is already taken for this plant, the method calls itself. That call
            ' rereads the serial just incremented in this transaction and bumps it again, so the
            ' search moves up one number per collision until a free one is found.
            bFound = Exists_BatchNo(ObjConn, SqlTrans, StPlantID, strBatchNo)
            If bFound = True Then
                strBatchNo = AssignBatchNo(ObjConn, SqlTrans, strProdOrderID, StrLocID)
            End If
        Catch Exr As Exception
            dsPlant = Nothing
            cmmd = Nothing
            objDa = Nothing
            ex = Exr
        End Try
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
        ' BMRAllocation treats an empty result here as a failure and rolls the whole approval
        ' back.
        AssignBatchNo = strBatchNo
    End Function

    ''' <summary>
    ''' Returns True when a production order of the given plant already holds the batch number. Both
    ''' values are trimmed before binding, and only the first matching row is read. It runs on the
    ''' caller's connection and transaction, so it also sees batch numbers written earlier in that
    ''' transaction.
    ''' </summary>
    Public Function Exists_BatchNo(ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction, ByVal StrPlantID As String, ByVal StrBatchNo As String) As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Checks whether batchNo has been already assigned in
        ' ProductionOrder Table
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim cmmd As New SqlCommand
        Dim dtrDetails As SqlDataReader = Nothing
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim StrBatchNo1 As String

        Try
            StrSql = "Select BatchNo From ProductionOrder Where PlantID = @PlantID And BatchNo = @BatchNo"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                .Transaction = SqlTrans
                .Parameters.AddWithValue("@PlantID", Trim(StrPlantID))
                .Parameters.AddWithValue("@BatchNo", Trim(StrBatchNo))
            End With
            If IsNothing(cmmd.Connection) = False Then
                dtrDetails = cmmd.ExecuteReader()
            End If
            ' With no rows, StrBatchNo1 stays Nothing, which VB treats as equal to an empty
            ' string, so the result is False.
            If dtrDetails.HasRows = True Then
                dtrDetails.Read()
                StrBatchNo1 = dtrDetails("BatchNo")
            End If
            ' A matching row whose stored BatchNo is an empty string also counts as not found.
            If StrBatchNo1 <> "" Then
                Exists_BatchNo = True
            Else
                Exists_BatchNo = False
            End If
            ' The reader is closed before returning because the caller goes on issuing commands on
            ' the same connection.
            dtrDetails.Close()
            cmmd = Nothing
        Catch Exr As Exception
            dtrDetails.Close()
            cmmd = Nothing
            ex = Exr
        End Try
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Approves the BMR rows in DsDetails within one ReadCommitted transaction and returns a status
    ''' text. It expects four tables: Shortage (any positive Shortage blocks approval),
    ''' BMRAllocation (lots to reserve), BMR (orders to approve) and Doc, whose first row supplies
    ''' LoginDate and UserName. After a commit it returns "BMR Approve Sucessfully"; it can also
    ''' return the shortage message, or "ERROR:" when no batch number could be made. Any other
    ''' failure rolls back and is raised wrapped. Errmsg is passed on to the email step.
    ''' </summary>
    Public Function BMRAllocation(ByVal DsDetails As DataSet, ByVal Tag As String, ByVal StrLocID As String, ByVal dtLoginDate As Date, ByVal StrFilter As String, ByVal StrEmailID As String, ByRef Errmsg As String) As String
        Dim Str As String
        Dim StrBatchNo As String
        Dim cmmd As New SqlCommand
        Dim Obj As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = Obj.dbConnection()
        Dim ObjDr As New dsBMRReview
        Dim dbSerialNo As Double = 0
        Dim ObjDsMisc As New dsMiscelleanous
        Dim bolBatchNoChk As Boolean = False
        Dim ds As New DataSet
        Dim StrProdOrderID As String
        Dim StrDocumentID As String
        Dim StrDoc1 As String
        Dim StrAuthorise As String
        Dim ObjBmrPropose As dsBMRPropose
        Dim SampleInvoiceEmail As String
        Dim strProdID As String
        ' BeginTransaction needs an open connection, so dbConnection must hand back one that is
        ' already open. Every command issued below has to carry Trans.
        Dim Trans As SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ex As Exception = Nothing
        Dim ObjDa As New SqlDataAdapter

        Try
            ' Without a BMRAllocation table the method returns Nothing at once and writes nothing.
            If IsNothing(DsDetails.Tables("BMRAllocation")) = True Then Exit Function
            bolBatchNoChk = False
            ' When StrFilter is blank, the whole approval is skipped and the function returns
            ' Nothing.
            If Trim(StrFilter) <> "" Then
                If IsNothing(DsDetails) = False And IsNothing(DsDetails.Tables("Shortage")) = False Then
                    If DsDetails.Tables("Shortage").Rows.Count > 0 Then
                        For loop2 As Integer = 0 To DsDetails.Tables("Shortage").Rows.Count - 1
                            ' A single row with a positive shortage, such as 2.5, is enough to
                            ' block the approval; a value of 0 does not.
                            If Val(DsDetails.Tables("Shortage").Rows(loop2).Item("Shortage")) > 0 Then
                                bolBatchNoChk = True
                            End If
                        Next
                        If bolBatchNoChk = True Then
                            BMRAllocation = "Stock Not Available, BMR Cannot Be Approved..."
                            ' Under automatic numbering, each shortage row lowers its plant's
                            ' SerialNumber by one, never below 0, and only this change is
                            ' committed. For example, two shortage rows for one plant at serial 10
                            ' leave it at 8.
                            If GetBatchNoAuto(ObjConn, Trans) = True Then
                                For nLoop As Integer = 0 To DsDetails.Tables("Shortage").Rows.Count - 1
                                    Str = "Update Plant set SerialNumber = SerialNumber - 1 Where PlantID = @PlantID And SerialNumber >0 And LocationID = @LocationID "
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@PlantID", "" & DsDetails.Tables("Shortage").Rows(nLoop).Item("PlantID"))
                                        .Parameters.AddWithValue("@LocationID", "" & StrLocID)
                                        .ExecuteNonQuery()
                                    End With
                                Next
                                Trans.Commit()
                            End If
                            ' Exit Try skips both allocation and approval, so the caller receives
                            ' the shortage text set above.
                            Exit Try
                        End If
                        If IsNothing(DsDetails.Tables("BMRAllocation")) = False Then
                            If DsDetails.Tables("BMRAllocation").Rows.Count > 0 Then
                                For nLoop As Integer = 0 To DsDetails.Tables("BMRAllocation").Rows.Count - 1
                                    ' Each lot is checked again in the database. It must be
                                    ' Approved, not on hold, and still have a BalanceQty of at
                                    ' least the quantity being allocated, so stock that changed
                                    ' since the screen loaded stops the approval.
                                    Str = "Select * from Productar "
                                    Str = Str & " Where ProductArID = @ProductArID AND Status='Approved' AND Hold=0"
                                    Str = Str & " AND BalanceQty>=@AllocatedQty"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@ProductArID", "" & DsDetails.Tables("BMRAllocation").Rows(nLoop).Item("ProductArID"))
                                        .Parameters.AddWithValue("@AllocatedQty", Val(DsDetails.Tables("BMRAllocation").Rows(nLoop).Item("AllocatedQty")))
                                    End With
                                    ' Fill appends to an existing table, so the previous lot's
                                    ' rows are cleared first and the count below reflects only
                                    ' this lot. The lowercase lookup "productar" finds the same
                                    ' table because DataSet table-name lookup ignores case when
                                    ' just one table matches.
                                    If IsNothing(DsDetails.Tables("Productar")) = False Then DsDetails.Tables("Productar").Clear()
                                    If IsNothing(cmmd.Connection) = False Then
                                        ObjDa.SelectCommand() = cmmd
                                        ObjDa.Fill(DsDetails, "Productar")
                                    End If
                                    If DsDetails.Tables("productar").Rows.Count = 0 Then
                                        ' Throwing here sends control to the Catch block, which
                                        ' rolls back every allocation already made in this call.
                                        Throw New ApplicationException("Stock has been changed ")
                                    End If
                                    ' The key of the new allocation row comes from GetNewID,
                                    ' running inside the same transaction.
                                    strProdID = ObjDsMisc.GetNewID(ObjConn, Trans)
                                    ' Each allocation row starts with IssuedQty 0 and Status
                                    ' 'New'. The row's itemID column supplies ProductID.
                                    Str = "INSERT INTO [ProductionOrderAllocation] ([ProductionOrderAllocationID],"
                                    Str = Str & " [ProductionOrderID], [BomStageID], [ProductID], [StandardID], [ProductArID],"
                                    Str = Str & " [StoreID], [AllocatedQuantity], [IssuedQty], [Status]) Values ( "
                                    cmmd.Parameters.Clear()
                                    With DsDetails.Tables("BMRAllocation").Rows(nLoop)
                                        Str = Str & "@ProductionOrderAllocationID,@ProductionOrderID,"
                                        cmmd.Parameters.AddWithValue("@ProductionOrderAllocationID", "" & strProdID)
                                        cmmd.Parameters.AddWithValue("@ProductionOrderID", "" & .Item("ProductionOrderID"))
                                        Str = Str & "@BomStageID,@ProductID,"
                                        cmmd.Parameters.AddWithValue("@BomStageID", "" & .Item("BomStageID"))
                                        cmmd.Parameters.AddWithValue("@ProductID", "" & .Item("itemID"))
                                        Str = Str & " @StandardID"
                                        ' A DBNull StandardID is bound as DBNull, so the column
                                        ' gets NULL; any other value is sent as text.
                                        cmmd.Parameters.AddWithValue("@StandardID", IIf(IsDBNull(.Item("StandardID")) = True, DBNull.Value, "" & .Item("StandardID")))
                                        Str = Str & ",@ProductArID,@StoreID,"
                                        cmmd.Parameters.AddWithValue("@ProductArID", "" & .Item("ProductArID"))
                                        cmmd.Parameters.AddWithValue("@StoreID", "" & .Item("StoreID"))
                                        Str = Str & " @AllocatedQuantity"
                                        ' A DBNull AllocatedQty is stored as 0.
                                        cmmd.Parameters.AddWithValue("@AllocatedQuantity", IIf(IsDBNull(.Item("AllocatedQty")) = True, 0, .Item("AllocatedQty")))
                                        Str = Str & ",0,'New' )"
                                    End With
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .ExecuteNonQuery()
                                    End With
                                    ' Adds the allocated quantity to the lot's AllocatedQty.
                                    ' Because it runs in the same transaction as the insert, the
                                    ' two commit or roll back together.
                                    Str = "Update ProductAr Set AllocatedQty=AllocatedQty + @AllocatedQty"
                                    Str = Str & " Where ProductArID = @ProductArID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@AllocatedQty", Val(DsDetails.Tables("BMRAllocation").Rows(nLoop).Item("AllocatedQty")))
                                        .Parameters.AddWithValue("@ProductArID", "" & DsDetails.Tables("BMRAllocation").Rows(nLoop).Item("ProductArID"))
                                        .ExecuteNonQuery()
                                    End With
                                Next
                            End If
                        End If

                    End If
                End If

                ' Each BMR row is one production order. The path taken depends on BatchNoAuto,
                ' which is read again for each row inside the transaction.
                If IsNothing(DsDetails) = False And IsNothing(DsDetails.Tables("BMR")) = False Then
                    If DsDetails.Tables("BMR").Rows.Count > 0 Then
                        For loop1 As Integer = 0 To DsDetails.Tables("BMR").Rows.Count - 1
                            StrProdOrderID = DsDetails.Tables("BMR").Rows(loop1).Item("ProductionOrderID")
                            If GetBatchNoAuto(ObjConn, Trans) = False Then
                                ' Manual numbering: only rows with a batch number entered are
                                ' approved, and a row with an empty BatchNo is left unchanged.
                                If DsDetails.Tables("BMR").Rows(loop1).Item("BatchNo") <> "" Then
                                    ' Sets the batch number, marks StatusIssue Approved, and
                                    ' stamps ManufacturingDate with the login date from Doc as
                                    ' MM/dd/yyyy text.
                                    Str = "UPDATE ProductionOrder Set BatchNo = @BatchNo,"
                                    Str = Str & "  StatusIssue = 'Approved', ManufacturingDate= @ManufacturingDate"
                                    Str = Str & " Where ProductionOrderID = @ProductionOrderID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@BatchNo", "" & DsDetails.Tables("BMR").Rows(loop1).Item("BatchNo"))
                                        .Parameters.AddWithValue("@ManufacturingDate", CDate(DsDetails.Tables("Doc").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                        .ExecuteNonQuery()
                                    End With
                                    ' Stamps the approving user and date on the order's document
                                    ' through its join to ProductionOrder.
                                    Str = " Update Document Set ApprovedBy=@ApprovedBy, ApprovedDate = @ApprovedDate"
                                    Str = Str & " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                                    Str = Str & " Where productionorderid = @ProductionOrderID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@ApprovedBy", "" & DsDetails.Tables("Doc").Rows(0).Item("UserName"))
                                        .Parameters.AddWithValue("@ApprovedDate", CDate(DsDetails.Tables("Doc").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                        .ExecuteNonQuery()
                                    End With

                                    Str = "Select Document.Documentid "
                                    Str = Str & " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                                    Str = Str & " Where productionorderid = @ProductionOrderID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                    End With
                                    ' StrDoc1 collects document IDs separated by a comma and inner
                                    ' quotes. For example, IDs A then B give A' , 'B, which reads
                                    ' as a quoted list once wrapped in outer quotes.
                                    StrDocumentID = cmmd.ExecuteScalar.ToString
                                    If StrDoc1 = "" Then
                                        StrDoc1 = StrDocumentID
                                    Else
                                        StrDoc1 = StrDoc1 & "' , '" & StrDocumentID
                                    End If
                                    ' The parameters are cleared because UpdateDocumentTracking
                                    ' receives this same command object.
                                    cmmd.Parameters.Clear()
                                    UpdateDocumentTracking(StrDocumentID, "Approve", DsDetails.Tables("Doc").Rows(0).Item("LoginDate"), DsDetails.Tables("Doc").Rows(0).Item("UserName"), cmmd)
                                    ' Recovered material is posted and the expiry date set only
                                    ' after the order has been approved.
                                    UpdateWIPnStock(StrProdOrderID, StrLocID, ObjConn, Trans)
                                End If
                            Else
                                ' Automatic numbering with a contractor batch number: that number
                                ' becomes both BatchNo and ContractorBatchNo.
                                If Not IsDBNull(DsDetails.Tables("BMR").Rows(loop1).Item("Contbatchno")) Then
                                    StrBatchNo = DsDetails.Tables("BMR").Rows(loop1).Item("Contbatchno")
                                    Str = "UPDATE ProductionOrder Set BatchNo = @BatchNo,Contractorbatchno=@BatchNo, "
                                    Str = Str & "  StatusIssue = 'Approved', ManufacturingDate= @ManufacturingDate"
                                    Str = Str & " Where ProductionOrderID = @ProductionOrderID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@BatchNo", "" & StrBatchNo)
                                        .Parameters.AddWithValue("@ManufacturingDate", CDate(DsDetails.Tables("Doc").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                        .ExecuteNonQuery()
                                    End With

                                Else
                                    Dim bol As String
                                    Dim Strsql2 As String
                                    bol = ""
                                    ' GenerateBatchNoBmrFormSp holds the name of a routine that
                                    ' builds the batch number. If there is no row, ExecuteScalar
                                    ' gives Nothing, which equals "" in VB just as an empty value
                                    ' does, and AssignBatchNo is used instead.
                                    Strsql2 = "  Select ParamValue from comParameter where paramname ='GenerateBatchNoBmrFormSp'"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Strsql2
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                    End With
                                    bol = cmmd.ExecuteScalar
                                    If bol = "" Then
                                        StrBatchNo = AssignBatchNo(ObjConn, Trans, StrProdOrderID, StrLocID)
                                        ' An empty batch number rolls everything back and returns
                                        ' "ERROR:", and Exit Try then bypasses the commit.
                                        If StrBatchNo = "" Then
                                            BMRAllocation = "ERROR:"
                                            Trans.Rollback()
                                            Exit Try
                                        End If
                                    Else
                                        ' The configured text is run as a command followed by two
                                        ' parameters. For example, a value P runs "P
                                        ' @ProductionOrderID,@LoginDate", which SQL Server
                                        ' executes as a procedure call because it starts the
                                        ' batch. The first column of the first row returned is
                                        ' taken as the batch number, and the login date is sent as
                                        ' text.
                                        cmmd.CommandText = bol & " @ProductionOrderID,@LoginDate"
                                        cmmd.Parameters.Clear()
                                        cmmd.Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                        cmmd.Parameters.AddWithValue("@LoginDate", "" & DsDetails.Tables("Doc").Rows(0).Item("LoginDate"))
                                        StrBatchNo = cmmd.ExecuteScalar
                                    End If
                                    Str = "UPDATE ProductionOrder Set BatchNo = @BatchNo,"
                                    Str = Str & "  StatusIssue = 'Approved', ManufacturingDate= @ManufacturingDate"
                                    Str = Str & " Where ProductionOrderID = @ProductionOrderID"
                                    With cmmd
                                        .CommandType = CommandType.Text
                                        .CommandText = Str
                                        .Connection = ObjConn
                                        .Transaction = Trans
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@BatchNo", "" & StrBatchNo)
                                        .Parameters.AddWithValue("@ManufacturingDate", CDate(DsDetails.Tables("Doc").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                        .ExecuteNonQuery()
                                    End With
                                End If
                                ' In the automatic path, every order is stamped with approver and
                                ' date and has its stock updated, with or without a contractor
                                ' number. No document tracking call is made in this path.
                                Str = " Update Document Set ApprovedBy=@ApprovedBy, ApprovedDate = @ApprovedDate"
                                Str = Str & " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                                Str = Str & " Where productionorderid = @ProductionOrderID"
                                With cmmd
                                    .CommandType = CommandType.Text
                                    .CommandText = Str
                                    .Connection = ObjConn
                                    .Transaction = Trans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@ApprovedBy", "" & DsDetails.Tables("Doc").Rows(0).Item("UserName"))
                                    .Parameters.AddWithValue("@ApprovedDate", CDate(DsDetails.Tables("Doc").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                                    .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                    .ExecuteNonQuery()
                                End With
                                UpdateWIPnStock(StrProdOrderID, StrLocID, ObjConn, Trans)
                            End If
                            ' When the row has no contractor number, ContractorBatchNo is written
                            ' as the empty string that DBNull becomes when concatenated with "".
                            ' This runs in both numbering modes.
                            If IsDBNull(DsDetails.Tables("BMR").Rows(loop1).Item("ContBatchNo")) = True Then
                                Str = "UPDATE ProductionOrder Set ContractorBatchNo = @ContractorBatchNo"
                                Str = Str & " Where ProductionOrderID = @ProductionOrderID"
                                With cmmd
                                    .CommandType = CommandType.Text
                                    .CommandText = Str
                                    .Connection = ObjConn
                                    .Transaction = Trans
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@ContractorBatchNo", "" & DsDetails.Tables("BMR").Rows(loop1).Item("ContBatchNo"))
                                    .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                                    .ExecuteNonQuery()
                                End With
                            End If
                        Next
                    End If
                End If
                ' The command still carries Trans from the earlier steps, which the open
                ' transaction requires.
                Str = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
                With cmmd
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = Str
                End With
                SampleInvoiceEmail = cmmd.ExecuteScalar
                ' Gathers the document ID of every BMR row for the email, whichever numbering path
                ' was taken above.
                For loop2 As Integer = 0 To DsDetails.Tables("BMR").Rows.Count - 1
                    StrProdOrderID = DsDetails.Tables("BMR").Rows(loop2).Item("ProductionOrderID")

                    Str = "Select Document.Documentid "
                    Str = Str & " FROM Document INNER JOIN ProductionOrder ON Document.DocumentID = ProductionOrder.DocumentID"
                    Str = Str & " Where productionorderid = @ProductionOrderID"
                    With cmmd
                        .CommandType = CommandType.Text
                        .CommandText = Str
                        .Connection = ObjConn
                        .Transaction = Trans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ProductionOrderID", "" & StrProdOrderID)
                    End With
                    StrDocumentID = cmmd.ExecuteScalar.ToString
                    If StrDoc1 = "" Then
                        StrDoc1 = StrDocumentID
                    Else
                        StrDoc1 = StrDoc1 & "' , '" & StrDocumentID
                    End If
                Next
                ' Allocations, batch numbers and approval stamps all become permanent here. The
                ' email step below runs only after this commit.
                Trans.Commit()
                BMRAllocation = "BMR Approve Sucessfully"

                StrAuthorise = "Approve"
                ' The parameter text is converted to Boolean for this test, so "True" or a
                ' non-zero number sends the mail, while "False" or "0" does not.
                If SampleInvoiceEmail = True Then
                    ObjBmrPropose = New dsBMRPropose
                    ObjBmrPropose.Email(StrDoc1, StrEmailID, StrAuthorise, Errmsg)
                End If
            End If
        Catch Exr As Exception
            ' Any failure undoes all the work of this call. The status text set here is then
            ' superseded by the wrapped exception raised below.
            Trans.Rollback()
            BMRAllocation = Exr.Message
            ex = Exr
        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        Obj = Nothing
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Runs after an order is approved and works inside the caller's transaction. It posts the
    ''' material recovered against the order and sets the order's ExpiryDate. If the order has
    ''' ProductionDocument rows, recovery lines of PRR documents go out of Stock and into StockWip,
    ''' their ReuseQty is raised, and the expiry becomes the earliest recovery expiry. Otherwise the
    ''' expiry is derived from the order's shelf life.
    ''' </summary>
    Private Sub UpdateWIPnStock(ByVal strProdOrderID As String, ByVal StrLocId As String, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction)
        Dim ExpiryDate As Date
        Dim dsDocument As New DataSet
        Dim ex As Exception = Nothing
        Dim daData As SqlDataAdapter
        Dim cmmd As New SqlCommand
        Dim StrSQL As String

        daData = New SqlDataAdapter

        Try
            StrSQL = "SELECT Cast(Document.DocumentID as Varchar(50)) as DocumentID,Document.DocumentType,"
            StrSQL = StrSQL & "Cast(ProductionDocument.ProductionDocumentID as Varchar(50)) as ProductionDocumentID,"
            StrSQL = StrSQL & "Cast(ProductionDocument.PlantID as Varchar(50)) as PlantID,Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID,"
            StrSQL = StrSQL & "Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID FROM ProductionDocument INNER JOIN"
            StrSQL = StrSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID Where ProductionOrderID = @ProductionOrderID"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Transaction = SqlTrans
                .Connection = ObjConn
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
            End With
            If IsNothing(cmmd.Connection) = False Then
                daData.SelectCommand() = cmmd
                daData.Fill(dsDocument, "Document")
            End If
            ' The branch depends on whether any ProductionDocument row exists for the order, of
            ' any document type, not only PRR ones.
            If dsDocument.Tables("Document").Rows.Count > 0 Then

                ' Inserts one Stock row per recovery line, with OutQuantity equal to ReuseQty,
                ' source O, status UPDATED and IsPosted 1. The location ID fills AccountID.
                StrSQL = " INSERT INTO [Stock]([StockID], [DocumentID], [ProductID], [StandardID], "
                StrSQL = StrSQL & " [ProductArID], [Batch], [StoreID], [AccountID], [InQuantity], "
                StrSQL = StrSQL & " [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted])"
                StrSQL = StrSQL & " SELECT Newid(), Document.DocumentID, ProductionRecoveryData.ProductID, Null,"
                StrSQL = StrSQL & " NULL,   Null, ProductionRecoveryData.StoreID, @LocationID, 0, "
                StrSQL = StrSQL & " ProductionRecoveryData.ReuseQty, 'O', 0, NULL, 'UPDATED', 1"
                StrSQL = StrSQL & " FROM ProductionDocument INNER JOIN"
                StrSQL = StrSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionRecoveryData ON Document.DocumentID = ProductionRecoveryData.DocumentID"
                StrSQL = StrSQL & " WHERE(Document.DocumentType = 'PRR') and (ProductionDocument.ProductionOrderID = @ProductionOrderID)"
                With cmmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@LocationID", "" & StrLocId)
                    .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
                    .ExecuteNonQuery()
                End With

                ' The matching StockWip entry records the same ReuseQty as InQuantity, tagged with
                ' the order's plant.
                StrSQL = " INSERT INTO [StockWip]([StockWipID], [DocumentID], [PlantID], [ProductionOrderID],"
                StrSQL = StrSQL & " [BomStageID], [ProductID], [ProductArID], [Source], [InQuantity], [OutQuantity], [Status])"
                StrSQL = StrSQL & " SELECT Newid(), Document.DocumentID, ProductionOrder.PlantID, ProductionDocument.ProductionOrderID, "
                StrSQL = StrSQL & " NULL, ProductionRecoveryData.ProductID, NULL , 'O', "
                StrSQL = StrSQL & " ProductionRecoveryData.ReuseQty, 0, 'UPDATED'"
                StrSQL = StrSQL & " FROM ProductionDocument INNER JOIN"
                StrSQL = StrSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionRecoveryData ON Document.DocumentID = ProductionRecoveryData.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionOrder ON ProductionDocument.ProductionOrderID = ProductionOrder.ProductionOrderID"
                StrSQL = StrSQL & " WHERE(Document.DocumentType = 'PRR') and (ProductionDocument.ProductionOrderID = @ProductionOrderID)"
                With cmmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
                    .ExecuteNonQuery()
                End With

                ' The recovery lines are read again into the same DataSet, this time under table
                ' ProductionRecovery.
                StrSQL = "Select Cast(ProductionRecoveryData.ProductID as Varchar(50)) as ProductID,Cast(ProductionRecoveryData.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
                StrSQL = StrSQL & "ProductionRecoveryData.ReuseQty From ProductionDocument INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionRecoveryData ON Document.DocumentID = ProductionRecoveryData.DocumentID"
                StrSQL = StrSQL & " WHERE (Document.DocumentType = 'PRR')and (ProductionDocument.ProductionOrderID = @ProductionOrderID)"
                With cmmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Transaction = SqlTrans
                    .Connection = ObjConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
                End With
                If IsNothing(cmmd.Connection) = False Then
                    daData.SelectCommand() = cmmd
                    daData.Fill(dsDocument, "ProductionRecovery")
                End If
                If dsDocument.Tables("ProductionRecovery").Rows.Count > 0 Then
                    For nLoop As Integer = 0 To dsDocument.Tables("ProductionRecovery").Rows.Count - 1
                        ' Adds each line's ReuseQty to the stored value for the same product and
                        ' order, so a single line holding 5 ends at 10. These updates run after
                        ' the two inserts, which therefore used the values from before the
                        ' increase.
                        StrSQL = " Update ProductionRecoveryData Set ReuseQty = isnull(ReuseQty,0)+ "
                        StrSQL = StrSQL & " @ReuseQty"
                        StrSQL = StrSQL & " Where ProductionRecoveryData.ProductID = @ProductID"
                        StrSQL = StrSQL & " And ProductionRecoveryData.ProductionOrderId = @ProductionOrderID"
                        With cmmd
                            .CommandType = CommandType.Text
                            .CommandText = StrSQL
                            .Connection = ObjConn
                            .Transaction = SqlTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ReuseQty", dsDocument.Tables("ProductionRecovery").Rows(nLoop).Item("ReuseQty"))
                            .Parameters.AddWithValue("@ProductID", "" & dsDocument.Tables("ProductionRecovery").Rows(nLoop).Item("ProductID"))
                            .Parameters.AddWithValue("@ProductionOrderID", "" & dsDocument.Tables("ProductionRecovery").Rows(nLoop).Item("ProductionOrderId"))
                            .ExecuteNonQuery()
                        End With
                    Next
                End If
                ' With recovery lines, the expiry is bound as CStr text, which follows the current
                ' culture's date format.
                ExpiryDate = GetExpiry(True, strProdOrderID, ObjConn, SqlTrans)
                StrSQL = " Update ProductionOrder Set ExpiryDate = @ExpiryDate"
                StrSQL = StrSQL & " Where ProductionOrderId = @ProductionOrderID"
                With cmmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL

                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ExpiryDate", CStr(ExpiryDate))
                    .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
                    .ExecuteNonQuery()
                End With
            Else
                ' Without recovery lines, the expiry is bound as month/day/year text with no zero
                ' padding.
                ExpiryDate = GetExpiry(False, strProdOrderID, ObjConn, SqlTrans)
                StrSQL = " Update ProductionOrder Set ExpiryDate = @ExpiryDate"
                StrSQL = StrSQL & " Where ProductionOrderId = @ProductionOrderID"
                With cmmd
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL

                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ExpiryDate", ExpiryDate.Month.ToString() & "/" & ExpiryDate.Day.ToString() & "/" & ExpiryDate.Year.ToString())
                    .Parameters.AddWithValue("@ProductionOrderID", "" & strProdOrderID)
                    .ExecuteNonQuery()
                End With
            End If
        Catch Exr As Exception
            ex = Exr
        End Try

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Sub
    ''' <summary>
    ''' Returns the order's expiry date. With recovery, it is the earliest ExpiryDate among the
    ''' order's PRR recovery lines; without recovery, it is computed from the order's shelf life. If
    ''' the value is NULL or no row is returned, the function's default Date is the result.
    ''' </summary>
    Private Function GetExpiry(ByVal isRecoveryAdded As Boolean, ByVal sProductionOrderId As String, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction) As Date
        Dim cmmd As New SqlCommand
        Dim drResult As SqlDataReader = Nothing
        Dim ex As Exception = Nothing
        Dim StrSQL As String

        Try
            If isRecoveryAdded = True Then
                StrSQL = " SELECT MIN(ProductionRecoveryData.ExpiryDate) AS ExpiryDate"
                StrSQL = StrSQL & " FROM ProductionDocument INNER JOIN"
                StrSQL = StrSQL & " Document ON ProductionDocument.DocumentID = Document.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionRecoveryData ON Document.DocumentID = ProductionRecoveryData.DocumentID INNER JOIN"
                StrSQL = StrSQL & " ProductionOrder ON ProductionRecoveryData.ProductionOrderId = ProductionOrder.ProductionOrderID"
                StrSQL = StrSQL & " WHERE(Document.DocumentType = 'PRR')and (ProductionDocument.ProductionOrderID = @ProductionOrderID)"

            Else
                ' Counts from the server's current date, not the manufacturing date. For example,
                ' a ShelfLifeInMonths of 24 gives a date 23 months from now; Product is joined
                ' only to require that the semi product exists.
                StrSQL = " SELECT DATEADD(Month,ProductionOrder.ShelfLifeInMonths-1, GetDate()) as ExpiryDate"
                StrSQL = StrSQL & " FROM ProductionOrder INNER JOIN"
                StrSQL = StrSQL & " Product ON ProductionOrder.SemiProductID = Product.ProductID"
                StrSQL = StrSQL & " WHERE (ProductionOrderID = @ProductionOrderID)"
            End If
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Transaction = SqlTrans
                .Connection = ObjConn
                .Parameters.AddWithValue("@ProductionOrderID", "" & sProductionOrderId)
            End With
            If IsNothing(cmmd.Connection) = False Then
                drResult = cmmd.ExecuteReader()
            End If
            ' A NULL value ends the read immediately through Exit Try.
            Do While drResult.Read
                If IsDBNull(drResult("ExpiryDate")) = False Then
                    GetExpiry = drResult("ExpiryDate")
                Else
                    Exit Try
                End If
            Loop
            drResult.Close()
            drResult = Nothing
        Catch Exr As Exception
            drResult.Close()
            drResult = Nothing
            ex = Exr
        End Try
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Performs the same lookup as the transactional overload, but on its own connection with no
    ''' transaction, for checks made outside an approval. It closes that connection before returning
    ''' or raising.
    ''' </summary>
    Public Function Exists_BatchNo(ByVal StrPlantID As String, ByVal StrBatchNo As String) As Boolean
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Checks whether batchNo has been already assigned in
        ' ProductionOrder Table
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim cmmd As New SqlCommand
        Dim dtrDetails As SqlDataReader = Nothing
        Dim ex As Exception = Nothing
        Dim StrSql As String
        Dim StrBatchNo1 As String
        Dim Obj As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = Obj.dbConnection()

        Try
            StrSql = "Select BatchNo From ProductionOrder Where PlantID = @PlantID And BatchNo = @BatchNo"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = ObjConn
                .Parameters.AddWithValue("@PlantID", Trim(StrPlantID))
                .Parameters.AddWithValue("@BatchNo", Trim(StrBatchNo))
            End With
            If IsNothing(cmmd.Connection) = False Then
                dtrDetails = cmmd.ExecuteReader()
            End If
            If dtrDetails.HasRows = True Then
                dtrDetails.Read()
                StrBatchNo1 = dtrDetails("BatchNo")
            End If
            If StrBatchNo1 <> "" Then
                Exists_BatchNo = True
            Else
                Exists_BatchNo = False
            End If
            dtrDetails.Close()
            cmmd = Nothing
        Catch Exr As Exception
            dtrDetails.Close()
            cmmd = Nothing
            ex = Exr
        End Try

        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        Obj = Nothing

        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function

    ''' <summary>
    ''' Checks that every listed production order has a product BatchPrefix and a plant
    ''' PlantCodePrefix, and returns an empty string when all do. Each row can set a message, and a
    ''' later row's message replaces an earlier one. A row with both prefixes does not clear an
    ''' earlier message, so any problem found is still reported.
    ''' </summary>
    Public Function Validate(ByVal StrProductionorderID As String) As String
        Dim ObjDOC_HDR_APP_BRW As New DataSet
        Dim nCount As Integer
        Dim strSQL As String
        Dim daData As SqlDataAdapter
        Dim cmmd As New SqlCommand
        Dim ex As Exception = Nothing
        Dim dsVal As New DataSet
        Dim Obj As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection = Obj.dbConnection()
        daData = New SqlDataAdapter
        Dim dtRes As DataRow
        Try
            Validate = ""
            strSQL = " Select Product.BatchPrefix, plant.PlantCodePrefix from productionorder inner join Plant on ProductionOrder.PlantID=Plant.PlantID"
            strSQL = strSQL & "  inner join product on Product.ProductID= ProductionOrder.SemiProductID"
            ' The IDs arrive comma-separated and may be quoted, and each becomes its own
            ' parameter. For example, "'A' , 'B'" splits into "'A' " and " 'B'", which trim to 'A'
            ' and 'B', lose their outer quotes, and bind A to @ProductionOrderID0 and B to
            ' @ProductionOrderID1. An empty input still yields one empty parameter.
            Dim strIds() As String = Split("" & StrProductionorderID, ",")
            Dim strParams As String = ""
            For nIdx As Integer = 0 To UBound(strIds)
                Dim strId As String = Trim(strIds(nIdx))
                If strId.Length >= 2 AndAlso strId.StartsWith("'") AndAlso strId.EndsWith("'") Then
                    ' Doubled single quotes inside a quoted ID are turned back into one quote, and
                    ' the result is trimmed again.
                    strId = Trim(strId.Substring(1, strId.Length - 2).Replace("''", "'"))
                End If
                If strParams <> "" Then strParams = strParams & ","
                strParams = strParams & "@ProductionOrderID" & nIdx
                cmmd.Parameters.AddWithValue("@ProductionOrderID" & nIdx, strId)
            Next
            ' The IN list holds only parameter names, for example
            ' (@ProductionOrderID0,@ProductionOrderID1).
            strSQL = strSQL & "  where productionorder.productionorderId in (" & strParams & ")"
            With cmmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjConn
            End With
            If IsNothing(cmmd.Connection) = False Then
                daData.SelectCommand() = cmmd
                daData.Fill(dsVal, "Prefix")
            End If
            If dsVal.Tables("Prefix").Rows.Count > 0 Then
                For nCount = 0 To dsVal.Tables("Prefix").Rows.Count - 1
                    dtRes = dsVal.Tables("Prefix").Rows(nCount)
                    ' For a given row, a missing product prefix is reported ahead of a missing
                    ' plant prefix.
                    If IsDBNull(dtRes.Item("BatchPrefix")) = True Then
                        Validate = "Please Check Batch Code in Product Master"
                    Else
                        If IsDBNull(dtRes.Item("PlantCodePrefix")) = True Then
                            Validate = "Please Check Plant Code Prefix in Plant Master"
                        End If
                    End If
                    dtRes = Nothing
                Next
            End If
            cmmd = Nothing
            daData = Nothing
            dsVal = Nothing
        Catch Exr As Exception
            dsVal = Nothing
            cmmd = Nothing
            daData = Nothing
            ex = Exr
        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        Obj = Nothing
        If ex IsNot Nothing Then
            Throw New ApplicationException(ex.Message & vbCrLf & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
        Return Validate
    End Function


End Class
