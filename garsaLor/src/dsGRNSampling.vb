' Serves a goods-receipt sampling screen from SQL Server. It lists product types, lists received
' stock lines still awaiting first sampling or resampling, and lists testing standards. It records
' sampling by creating ProductAr rows with AR numbers and moving stock to 'Sampling' status. The
' read methods and the two update methods each get a connection from DataBaseAccessSystem.
' AssignNewARNo and Get_ARNumber run on the caller's connection and transaction, so a number drawn
' inside UpdateData commits or rolls back with the rows that use it. Numbering runs from
' UpdateData to AssignNewARNo, then to either a configured stored procedure or Get_ARNumber, which
' advances the Counters table. Each public method traps its exception, closes its own connection
' when still open and rethrows an ApplicationException tagged with the class and method name.
' Option Strict Off lets the code assign ExecuteScalar results and DataRow values to typed
' variables, and compare them, without explicit casts.
Option Strict Off

Imports System.Data.SqlClient
Imports System.IO

Public Class dsGRNSampling
    ''' <summary>
    ''' Returns a DataSet with one table, 'producttype', holding every product type's id and name
    ''' sorted by name.
    ''' </summary>
    Public Function FrmGRNSampling_Load() As DataSet

        Dim Ds As New DataSet
        Dim dadp As New SqlDataAdapter
        Dim Str As String
        Dim sqlCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim objCon As SqlConnection = DB.dbConnection
        ' Holds the exception caught below so cleanup can run after the Try block before it is
        ' rethrown; every public method here uses the same capture-then-rethrow pattern.
        Dim ex As Exception = Nothing

        Try


            ' The id is cast to varchar(50) so the column arrives as text, the form FillGrid takes
            ' for strProductTypeID.
            Str = "select cast(producttypeid as varchar(50)) as producttypeid,name from producttype order by name"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = objCon
            End With

            ' Fill runs only when a connection object was supplied; without one the DataSet comes
            ' back with no tables.
            If IsNothing(sqlCmd.Connection) = False Then
                With dadp
                    .SelectCommand = sqlCmd
                    .Fill(Ds, "producttype")
                End With
            End If


            FrmGRNSampling_Load = Ds

        Catch ExceptionObject As Exception
            ex = ExceptionObject
        End Try
        ' DataAdapter.Fill opens a closed connection and closes it again, so this close only
        ' matters when dbConnection handed back a connection that was already open. It runs after
        ' both success and failure, in place of a Finally block.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        DB = Nothing
        dadp = Nothing
        ' Clearing the local does not affect the result, because the function's return variable
        ' already holds its own reference to the DataSet.
        Ds = Nothing
        sqlCmd = Nothing
        If ex Is Nothing = False Then
            ' The original exception is not attached as an inner exception. Only its message
            ' survives, followed by the class name and the name of the method in which it was
            ' thrown, which may be a library method rather than one of these.
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns table 'FillGridData' with one row per received stock line matching the filters, plus
    ''' table 'Pharma' with the testing-standard codes. With blnResampling False it lists lines
    ''' still in 'Quarantine' and proposes a sample count. With True it lists lines already in
    ''' 'Sampling' whose ReSamplingQty is still 0, carrying their stored counts and AR data.
    ''' </summary>
    Public Function FillGrid(ByVal LocID As String, ByVal dtLoginDate As Date, ByVal strProductTypeID As String, _
                    ByVal strGrnNo As String, ByVal dtGrnDate As Date, ByVal blnResampling As Boolean, _
                    ByVal strtoberemove As String) As DataSet

        Dim Ds As New DataSet
        Dim dadp As New SqlDataAdapter()
        Dim Str As String
        Dim sqlCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim objCon As SqlConnection = DB.dbConnection
        Dim ex As Exception = Nothing
        Try

            ' TestingPharmaID and TestingPharma start as a NULL uniqueidentifier and an empty
            ' string in every row. UpdateData later reads TestingPharmaid from these rows and
            ' writes NULL when it is still unset.
            Str = "SELECT  producttypedefination,ProductMaterial.IsStandardRequired, Doc.UserDocumentNumber AS GRNNO," _
            & "  Doc.DOCUMENTDATE AS GRNDATE, Product.Code AS ProdCode, " _
            & " cast(Product.ProductID as varchar(50)) as ProductID,Product.Name AS ProdName, " _
            & " Stock.Batch, StoreUom.Name AS UOM,SecUom.Name AS SecUomName," _
            & " Code_1.Name AS SupplierPharmaGrp,Cast(NULL as UniqueIDentifier) as TestingPharmaID, '' as TestingPharma, SP.ReceivedQty, SP.SecReceivedQty, " _
            & " SP.Packages, ProductMaterial.SamplingQuantity, " _
            & " SP.ExpiryDate , cast(GRNData.AccountID as varchar(50)) as AccountID, " _
            & " cast(Stock.StoreID as varchar(50)) as StoreID, " _
            & " cast(Doc.DocumentID as varchar(50)) as DocumentID, " _
            & " cast(SP.StockID as varchar(50)) as StockID, " _
            & " cast(SP.ManufacturerID as varchar(50)) as ManufacturerID,SP.ManufacturingDate, SP.lotno as LotNumber, "

            ' Resampling reads counts already stored on StockPurchase and ProductAR. The ProductAR
            ' columns exist only because of the inner join added below for this mode, which also
            ' drops stock lines with no ProductARID.
            If blnResampling = True Then
                Str += " NoOFSamples as Sample, "
                Str += " ProductAR.samplingqty as SampleQty, SP.SecSamplingQty,"
                Str += " ProductAR.ProductARID, ProductAR.ArNumber"
            Else
                ' SecSamplingQty is fixed at 0 for a first sampling so that both modes return a
                ' column with that name.
                Str += " 0 as SecSamplingQty, "
                ' Sample count: with fewer than 5 packages every package is sampled, otherwise the
                ' count is round(sqrt(n)+1). For 3 packages this gives 3; for 10, sqrt 10 is about
                ' 3.16, plus 1 rounds to 4; for 16 it gives 5. SampleQty multiplies the count by
                ' the product's SamplingQuantity, so 4 samples of 2.5 give 10. When no
                ' ProductMaterial row joins, SamplingQuantity and therefore SampleQty are NULL.
                Str += " Case when SP.Packages < 5 then SP.Packages Else round(SQRT(SP.Packages)+1,0) end as Sample, "
                Str += " ((Case when SP.Packages < 5 then SP.Packages Else round(SQRT(SP.Packages)+1,0) end) * ProductMaterial.SamplingQuantity) as SampleQty"
            End If

            ' Seq turns from NULL into an empty string, and YN is a bit column set to 0 in every
            ' row. The inner joins drop any stock line whose document, GRNData row, product,
            ' product type or store unit code is missing. Supplier standard and product material
            ' are outer joins, so their columns may be NULL.
            Str += " ,ISnull(SP.Seq,'') as Seq, Cast(0 as Bit) as YN FROM " & _
            " StockPurchase SP INNER JOIN" & _
            " Stock ON SP.StockID = Stock.StockID INNER JOIN" & _
            " Document Doc ON Stock.DocumentID = Doc.DocumentID INNER JOIN" & _
            " GRNData ON Doc.DocumentID = GRNData.DocumentID INNER JOIN" & _
            " Product ON Stock.ProductID = Product.ProductID INNER JOIN" & _
            " ProductType ON ProductType.ProductTypeID = Product.ProductTypeID INNER JOIN" & _
            " Code StoreUom ON Product.StoreUom = StoreUom.CodeID LEFT OUTER JOIN" & _
            " Code Code_1 ON SP.SupplierStandardId = Code_1.CodeID LEFT OUTER JOIN" & _
            " ProductMaterial ON Product.ProductID = ProductMaterial.ProductID "

            ' The secondary unit is outer-joined, so products without a SecUnitID still appear,
            ' with SecUomName NULL.
            Str += " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"

            If blnResampling = True Then
                Str += " Inner Join ProductAR on ProductAR.ProductARID = Stock.ProductARID "
            End If

            ' The WHERE clause is a chain in which every optional condition ends with 'and', so
            ' the fixed login-date condition added last always closes it. Any new optional filter
            ' must keep that trailing 'and'.
            Str = Str & " where Doc.LocationID= @LocID and "

            If blnResampling = True Then
                ' ReSamplingQty=0 excludes lines for which UpdateResamplingQty has already stored
                ' a nonzero resampling quantity.
                Str += " SP.Status = 'Sampling' and SP.ReSamplingQty=0 and"
            Else
                ' UpdateData moves a line from 'Quarantine' to 'Sampling'. That takes it out of
                ' this list and makes it eligible for the resampling list.
                Str += " SP.Status = 'Quarantine' and"
            End If

            ' An empty product type, an empty GRN number and a GRN date equal to gConstMinimumDate
            ' each mean 'no filter' for that field.
            If strProductTypeID <> "" Then
                Str = Str & " Product.ProductTypeID = @ProductTypeID and"
            End If
            If strGrnNo <> "" Then
                Str = Str & " Doc.UserDocumentNumber = @GrnNo and"
            End If
            If dtGrnDate <> gConstMinimumDate Then
                Str = Str & " Doc.documentdate = @GrnDate and"
            End If
            ' Only open documents of type 'GRN' dated on or before the login date are listed,
            ' ordered by document number and then line sequence.
            Str = Str & " Doc.documentdate<= @LoginDate "
            Str += " and doc.Documenttype='GRN' and Doc.Status='Open' order by Doc.DocumentNumber,SP.Seq "

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = objCon
                ' All five parameters are sent even when their conditions were not added to the
                ' text; the server ignores the unused ones. Both dates are passed with .Date,
                ' dropping the time of day.
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocID", SqlText(LocID))
                .Parameters.AddWithValue("@ProductTypeID", SqlText(strProductTypeID))
                .Parameters.AddWithValue("@GrnNo", SqlText(strGrnNo))
                .Parameters.AddWithValue("@GrnDate", dtGrnDate.Date)
                .Parameters.AddWithValue("@LoginDate", dtLoginDate.Date)
            End With

            If IsNothing(sqlCmd.Connection) = False Then
                With dadp
                    .SelectCommand = sqlCmd
                    .Fill(Ds, "FillGridData")
                End With
            End If

            ' The same command and adapter are reused for a second query. Parameters is cleared
            ' because this query takes none, and the rows land in a separate 'Pharma' table of the
            ' same DataSet.
            Str = "Select CodeID as TestingPharmaID, Code, Name as TestingPharma from code where codetypeid='C1DA23E5-0C94-11D6-B36F-0050BA899FDD'"

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = objCon
                .Parameters.Clear()
            End With

            If IsNothing(sqlCmd.Connection) = False Then
                With dadp
                    .SelectCommand = sqlCmd
                    .Fill(Ds, "Pharma")
                End With
            End If

            FillGrid = Ds
            dadp = Nothing
            Ds = Nothing
            sqlCmd = Nothing
        Catch ExceptionObject As Exception
            dadp = Nothing
            Ds = Nothing
            sqlCmd = Nothing
            ex = ExceptionObject
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        DB = Nothing
        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the standards linked to one product through ProductStandard, sorted by name, with
    ''' the id cast to text. The table is named 'FillGridData', so callers read it under that name.
    ''' </summary>
    Public Function GetPharmaGroups(ByVal strProductID As String) As DataSet
        Dim Ds As New DataSet
        Dim dadp As New SqlDataAdapter()
        Dim Str As String
        Dim sqlCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim objCon As SqlConnection = DB.dbConnection
        Dim ex As Exception = Nothing
        Try
            Str = "SELECT cast(Code.CodeID as varchar(50)) as CodeID, Code.Name FROM ProductStandard INNER JOIN Code ON ProductStandard.StandardID = Code.CodeID"
            Str = Str & " WHERE ProductStandard.ProductID =@ProductID Order by Code.Name"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = objCon
                .Parameters.AddWithValue("@ProductID", SqlText(strProductID))
            End With

            If IsNothing(sqlCmd.Connection) = False Then
                With dadp
                    .SelectCommand = sqlCmd
                    .Fill(Ds, "FillGridData")
                End With
            End If

            GetPharmaGroups = Ds
            dadp = Nothing
            Ds = Nothing
            sqlCmd = Nothing
        Catch ExceptionObject As Exception
            dadp = Nothing
            Ds = Nothing
            sqlCmd = Nothing
            ex = ExceptionObject
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        DB = Nothing
        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Works only on the caller's open connection and transaction and never closes them, so its
    ''' lookups and any counter change commit or roll back with the caller's work. Returns the new
    ''' AR number, whether built from Counters or returned by the configured procedure.
    ''' </summary>
    Public Function AssignNewARNo(ByVal ObjConn As SqlConnection, _
                                  ByVal sqltrans As SqlTransaction, _
                                 ByVal strItemID As String, _
                                 ByVal strLocID As String, _
                                 ByVal dtLoginDate As Date, _
                                 ByVal strComPanyID As String, _
                                 ByVal strFinancialyearID As String, _
                                 ByVal StrArnospName As String) As String

        Dim Ds As New DataSet
        Dim dadp As New SqlDataAdapter
        Dim Str As String
        Dim ArNo As String
        Dim ex As Exception = Nothing
        Dim sqlCmd As New SqlCommand
        Dim obj As New dsMiscelleanous

        Try
            'get product type ID from item id
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = "Select  cast(ProductTypeID as varchar(50)) as ProductTypeID From Product Where ProductID = @ProductID"
                .Connection = ObjConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@ProductID", SqlText(strItemID))
                ' ExecuteScalar yields Nothing when no product has that id. Str then stays
                ' Nothing, and SqlText later turns it into an empty product type id.
                Str = .ExecuteScalar
            End With
            ' An empty procedure name selects the built-in counter scheme with document type 'AR'.
            ' So does Nothing, because VB compares Nothing equal to an empty string.
            If StrArnospName = "" Then
                '  get the AR No                     
                ArNo = Get_ARNumber(strComPanyID, strLocID, Str, "AR", dtLoginDate, strFinancialyearID, ObjConn, sqltrans)
            Else
                With sqlCmd
                    .CommandType = CommandType.Text
                    ' The procedure name is followed by its arguments in positional order. As the
                    ' only statement of a text batch, SQL Server runs it as a procedure call
                    ' without EXEC. The first column of the first row it returns becomes the AR
                    ' number.
                    .CommandText = StrArnospName & " @CompanyID , @LocID , @FinancialYearID , @LoginDate , @ProductTypeID  "
                    .Connection = ObjConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@CompanyID", SqlText(strComPanyID))
                    .Parameters.AddWithValue("@LocID", SqlText(strLocID))
                    .Parameters.AddWithValue("@FinancialYearID", SqlText(strFinancialyearID))
                    ' Unlike the other calls, this date goes as month/day/four-digit-year text
                    ' rather than as a date value.
                    .Parameters.AddWithValue("@LoginDate", dtLoginDate.ToString("MM/dd/yyyy"))
                    .Parameters.AddWithValue("@ProductTypeID", SqlText(Str))
                    ArNo = .ExecuteScalar
                End With
            End If
            dadp = Nothing
            sqlCmd = Nothing
            Ds = Nothing
        Catch ExceptionObject As Exception
            dadp = Nothing
            sqlCmd = Nothing
            Ds = Nothing
            ex = ExceptionObject
        End Try

        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
        ' Reached only when no exception occurred; ArNo then holds the number from whichever
        ' branch ran.
        Return ArNo
    End Function

    ''' <summary>
    ''' True when at least one ProductAr row at the location already uses the AR number.
    ''' </summary>
    Public Function CheckArNoExists(ByVal strArNumber As String, ByVal LocationID As String) As Boolean
        Dim Ds As New DataSet
        Dim dadp As New SqlDataAdapter()
        Dim sqlCmd As New SqlCommand
        Dim DB As New DataBaseAccessSystem
        Dim objCon As SqlConnection = DB.dbConnection
        Dim ex As Exception = Nothing

        Try
            CheckArNoExists = False

            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = "select count(*) from ProductAr where locationid=@LocationID and arnumber=@ArNumber "
                .Connection = objCon
                .Parameters.AddWithValue("@LocationID", SqlText(LocationID))
                .Parameters.AddWithValue("@ArNumber", SqlText(strArNumber))
            End With

            If IsNothing(sqlCmd.Connection) = False Then
                With dadp
                    .SelectCommand = sqlCmd
                    .Fill(Ds)
                End With
            End If
            ' count(*) always returns exactly one row, so the first cell is the count. With Option
            ' Strict Off, the boxed count is compared with 0 directly.
            If Ds.Tables(0).DefaultView(0)(0) = 0 Then
                CheckArNoExists = False
            Else
                CheckArNoExists = True
            End If

            Ds = Nothing
            dadp = Nothing
            sqlCmd = Nothing

        Catch ExceptionObject As Exception
            dadp = Nothing
            sqlCmd = Nothing
            Ds = Nothing
            ex = ExceptionObject
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        DB = Nothing
        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores resampling quantities for each row of dstForm.Tables(0), which must supply the
    ''' columns ReSamplingQty, SecReSamplingQty, stockID, DocumentID, LoginDate and UserID. All rows
    ''' share one ReadCommitted transaction that commits only after the last row, so a failure on
    ''' any row undoes every row. On failure the method throws rather than returning its 'ERROR :'
    ''' text.
    ''' </summary>
    Public Function UpdateResamplingQty(ByVal dstForm As DataSet, _
                                        ByVal dtLoginDate As Date, _
                                        ByVal UserId As String) As String

        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction
        Dim objCom As SqlCommand
        Dim ObjDb As New DataBaseAccessSystem
        objConn = ObjDb.dbConnection
        Dim obj As New dsMiscelleanous
        Dim ex As Exception = Nothing
        Dim StrQuery As String
        Dim ReturnValue As Integer
        Dim NoOfRows As Integer
        Dim dr As DataRow


        objCom = New SqlCommand
        ' BeginTransaction needs an open connection, so this depends on dbConnection returning
        ' one. It sits outside the Try, so a failure here reaches the caller unwrapped.
        objTrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try

            Dim dstTemp As New dsMiscelleanous

            StrQuery = ""

            For NoOfRows = 0 To dstForm.Tables(0).Rows.Count - 1
                dr = dstForm.Tables(0).Rows(NoOfRows)
                StrQuery = " UPDATE StockPurchase set ReSamplingQty=@ReSamplingQty, SecReSamplingQty=@SecReSamplingQty, " _
                                                & "Sampledby = @UserId where StockID = @StockID"
                With objCom
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = StrQuery
                    .Transaction = objTrans
                    .Parameters.Clear()
                    ' Values pass through SqlText and reach the server as text, with DBNull sent
                    ' as an empty string; the server converts them to the column types.
                    .Parameters.AddWithValue("@ReSamplingQty", SqlText(dr("ReSamplingQty")))
                    .Parameters.AddWithValue("@SecReSamplingQty", SqlText(dr("SecReSamplingQty")))
                    .Parameters.AddWithValue("@UserId", SqlText(UserId))
                    .Parameters.AddWithValue("@StockID", SqlText(dr("stockID")))
                    ReturnValue = .ExecuteNonQuery
                End With


                ' ProductAR is found through the stock line's ProductARID, and only the primary
                ' resampling quantity is copied there.
                StrQuery = " UPDATE ProductAR set ReSamplingQty=@ReSamplingQty" _
                                                & " where ProductArID = (select ProductARID from Stock Where StockID  = @StockID)"

                With objCom
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = StrQuery
                    .Transaction = objTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ReSamplingQty", SqlText(dr("ReSamplingQty")))
                    .Parameters.AddWithValue("@StockID", SqlText(dr("stockID")))
                    ReturnValue = .ExecuteNonQuery
                End With

                ' Parameters are cleared before the shared command goes to UpdateDocumentTracking,
                ' which receives it still carrying this connection and transaction.
                objCom.Parameters.Clear()
                ' The tracking date and user come from the row's LoginDate and UserID columns,
                ' while Sampledby above uses the UserId argument.
                Call UpdateDocumentTracking(dr("DocumentID"), "Resampling", dr("LoginDate"), dr("UserID"), objCom)

                dr = Nothing
            Next

            objTrans.Commit()
            UpdateResamplingQty = "Data Updated Sucessfully"

            objTrans = Nothing
            objCom = Nothing

        Catch excep As Exception
            ' The error text is set before the rollback, but the exception rethrown below means a
            ' caller sees the exception rather than this string.
            UpdateResamplingQty = "ERROR : " & excep.Message
            objTrans.Rollback()
            objTrans = Nothing
            objCom = Nothing
            ex = excep
        End Try
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        ObjDb = Nothing

        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + _
                                           TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If
    End Function

    ''' <summary>
    ''' Saves the first sampling of each row in flxGridData.Tables(0). For each row it picks an AR
    ''' number, inserts a ProductAr row in 'Sampling' status, links the Stock row to it and marks
    ''' the StockPurchase row 'Sampling'. All rows, including numbers drawn from Counters, run in
    ''' one ReadCommitted transaction that commits after the last row, so one failing row leaves no
    ''' row saved.
    ''' </summary>
    Public Function UpdateData(ByVal dblLastArNo As Integer, _
                                ByVal flxGridData As DataSet, _
                                ByVal LocationID As String, _
                                ByVal LocCode As String, _
                                ByVal HOFLocationID As String, _
                                ByVal Financialyear As String, _
                                ByVal dtLoginDate As Date, _
                                ByVal Seperator As String, ByVal UserId As String, ByVal ComPanyID As String, ByVal FinancialyearID As String) As String

        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction
        Dim objCom As SqlCommand
        Dim ObjDb As New DataBaseAccessSystem
        objConn = ObjDb.dbConnection
        Dim obj As New dsMiscelleanous
        Dim ex As Exception = Nothing
        Dim strQuery As String
        Dim NoOfRows As Integer
        Dim strYN As String
        Dim strArNo As String
        Dim dblSampleQty As Double
        Dim dblSecSamplingQty As Double

        objCom = New SqlCommand
        objTrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim StrArnospName As String
        Dim StockPurId As String
        Try

            Dim dstTemp As New dsMiscelleanous

            strQuery = ""

            With objCom
                .CommandType = CommandType.Text
                ' SameLOTARNumber is read once, before the loop. Only the exact text 'False' gives
                ' each row a new AR number. Any other value, or a missing parameter (Nothing,
                ' which compares equal to an empty string), reuses the row's LotNumber as its AR
                ' number.
                .CommandText = "select ParamValue from Comparameter where ParamName ='SameLOTARNumber'"
                .Connection = objConn
                .Transaction = objTrans
                strYN = objCom.ExecuteScalar
            End With

            For NoOfRows = 0 To flxGridData.Tables(0).Rows.Count - 1
                If strYN = "False" Then
                    With objCom
                        .CommandType = CommandType.Text
                        ' GenerateArNoSupplierGrn holds the procedure name passed to AssignNewARNo
                        ' and is read again for every row. An empty or missing value selects
                        ' Get_ARNumber.
                        .CommandText = "select ParamValue from Comparameter where ParamName ='GenerateArNoSupplierGrn'"
                        .Connection = objConn
                        .Transaction = objTrans
                        .Parameters.Clear()
                        StrArnospName = objCom.ExecuteScalar
                    End With
                    strArNo = AssignNewARNo(objConn, objTrans, flxGridData.Tables(0).Rows(NoOfRows).Item("ProductID"), LocationID, dtLoginDate, ComPanyID, FinancialyearID, StrArnospName)

                    ' An empty number throws, which rolls back every row saved so far in this
                    ' call.
                    If strArNo = "" Then Throw New ApplicationException("Could not create AR No")
                Else
                    ' Rows(NoOfRows) and DefaultView(NoOfRows) are both used for the same row.
                    ' That holds only while the table's default view is neither sorted nor
                    ' filtered.
                    strArNo = flxGridData.Tables(0).DefaultView(NoOfRows)("LotNumber").ToString

                End If
                ' The new id becomes the ProductArID of the insert and is reused to link the Stock
                ' row below.
                StockPurId = dstTemp.GetNewID(objConn, objTrans)

                ' With no secondary received quantity, SampleQty is the primary sampling quantity.
                ' Otherwise SampleQty is read as secondary units and converted by the received
                ' ratio: ReceivedQty 100, SecReceivedQty 20 and SampleQty 3 give SecSamplingQty 3
                ' and SampleQty 3 × 100 / 20 = 15. Testing for zero first keeps the division from
                ' running with a zero divisor.
                If flxGridData.Tables(0).DefaultView(NoOfRows)("SecReceivedQty") = 0 Then
                    dblSampleQty = flxGridData.Tables(0).DefaultView(NoOfRows)("SampleQty")
                    dblSecSamplingQty = 0
                Else
                    dblSecSamplingQty = flxGridData.Tables(0).DefaultView(NoOfRows)("SampleQty")
                    dblSampleQty = flxGridData.Tables(0).DefaultView(NoOfRows)("SampleQty") * (flxGridData.Tables(0).DefaultView(NoOfRows)("ReceivedQty") / flxGridData.Tables(0).DefaultView(NoOfRows)("SecReceivedQty"))
                End If

                ' An empty number can come only from the lot-number path, since the other path
                ' throws. Such a row is skipped with no insert or update.
                If strArNo <> "" Then

                    With flxGridData.Tables(0).DefaultView(NoOfRows)

                        ' The new AR row takes the login date as both its AR date and its approval
                        ' date, starts every balance column at 0 and has status 'Sampling'.
                        strQuery = "INSERT INTO ProductAr(ProductArID, LocationID,ProductID, " _
                            & " StandardID, StoreID, ArNumber,ArDate,ApprovedDate, LandedRate," _
                            & " ExpiryDate,SamplingQty,ApprovedQty,AllocatedQty,WIPQty,ReserveQty,Status,BatchNo,MfgDate,ManufacturerID,GRNDocumentID,SupplierID)" _
                            & " VALUES ( @ProductArID, @LocationID, @ProductID, @StandardID, @StoreID, @ArNumber, @LoginDate, @LoginDate, " _
                            & " 0, @ExpiryDate, @SamplingQty,0,0,0,0,'Sampling', @BatchNo, @MfgDate, @ManufacturerID, @GRNDocumentID, @SupplierID )"

                        objCom.Parameters.Clear()
                        objCom.Parameters.AddWithValue("@ProductArID", SqlText(StockPurId))
                        objCom.Parameters.AddWithValue("@LocationID", SqlText(LocationID))
                        objCom.Parameters.AddWithValue("@ProductID", SqlText(.Item("ProductID")))
                        ' Missing optional values become database NULLs instead of passing through
                        ' SqlText, which would send empty strings.
                        If IsDBNull(.Item("TestingPharmaid")) Then
                            objCom.Parameters.AddWithValue("@StandardID", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@StandardID", .Item("TestingPharmaid").ToString)
                        End If
                        objCom.Parameters.AddWithValue("@StoreID", SqlText(.Item("StoreID")))
                        objCom.Parameters.AddWithValue("@ArNumber", strArNo)
                        objCom.Parameters.AddWithValue("@LoginDate", dtLoginDate.Date)
                        If IsDBNull(.Item("ExpiryDate")) Then
                            objCom.Parameters.AddWithValue("@ExpiryDate", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@ExpiryDate", CDate(.Item("ExpiryDate")).Date)
                        End If
                        objCom.Parameters.AddWithValue("@SamplingQty", dblSampleQty)
                        ' A blank batch is stored as NULL, just like a missing one.
                        If IsDBNull(.Item("Batch")) OrElse .Item("Batch") = "" Then
                            objCom.Parameters.AddWithValue("@BatchNo", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@BatchNo", SqlText(.Item("Batch")))
                        End If
                        If IsDBNull(.Item("ManufacturingDate")) Then
                            objCom.Parameters.AddWithValue("@MfgDate", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@MfgDate", CDate(.Item("ManufacturingDate")).Date)
                        End If
                        If IsDBNull(.Item("ManufacturerID")) Then
                            objCom.Parameters.AddWithValue("@ManufacturerID", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@ManufacturerID", SqlText(.Item("ManufacturerID")))
                        End If

                        If IsDBNull(.Item("DocumentID")) Then
                            objCom.Parameters.AddWithValue("@GRNDocumentID", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@GRNDocumentID", .Item("DocumentID").ToString)
                        End If

                        ' Both tests run because Or does not short-circuit. This causes no error,
                        ' since DBNull.ToString returns an empty string.
                        If IsDBNull(.Item("ACCOUNTID")) Or .Item("ACCOUNTID").ToString = "" Then
                            objCom.Parameters.AddWithValue("@SupplierID", DBNull.Value)
                        Else
                            objCom.Parameters.AddWithValue("@SupplierID", .Item("ACCOUNTID").ToString)
                        End If

                        ' The parameters for the Stock and StockPurchase updates are added now,
                        ' together with the insert's. The list is cleared only after all three
                        ' statements, so the later statements depend on it staying intact.
                        objCom.Parameters.AddWithValue("@StockID", SqlText(.Item("stockID")))
                        objCom.Parameters.AddWithValue("@SecSamplingQty", dblSecSamplingQty)
                        objCom.Parameters.AddWithValue("@Sample", .Item("Sample"))
                        objCom.Parameters.AddWithValue("@UserId", SqlText(UserId))

                        ' Inside this nested With, a leading dot refers to objCom, not to the row
                        ' view.
                        With objCom
                            .Connection = objConn
                            .CommandType = CommandType.Text
                            .CommandText = strQuery
                            .Transaction = objTrans
                            .ExecuteNonQuery()
                        End With


                        ' Links the stock line to the new AR row and moves it to 'Sampling'.
                        strQuery = "UPDATE Stock SET Status = 'Sampling', ProductARID = @ProductArID, "

                        ' With no standard chosen, the column is set by a literal NULL, so
                        ' @StandardID is not referenced.
                        If IsDBNull(.Item("TestingPharmaid")) Then
                            strQuery = strQuery & "StandardID = Null "
                        Else
                            strQuery = strQuery & " StandardID = @StandardID"
                        End If

                        strQuery = strQuery & " where StockID = @StockID"

                        With objCom
                            .Connection = objConn
                            .CommandType = CommandType.Text
                            .CommandText = strQuery
                            .Transaction = objTrans
                            .ExecuteNonQuery()
                        End With

                        ' The sample count and the secondary sampling quantity are stored on the
                        ' purchase line. Its status change takes it out of FillGrid's
                        ' first-sampling list.
                        strQuery = " UPDATE StockPurchase set Status = 'Sampling',secSamplingQty=@SecSamplingQty,NoOfSamples= @Sample," _
                                   & "Sampledby = @UserId where StockID = @StockID"

                        With objCom
                            .Connection = objConn
                            .CommandType = CommandType.Text
                            .CommandText = strQuery
                            .Transaction = objTrans
                            .ExecuteNonQuery()
                        End With

                        objCom.Parameters.Clear()
                        ' Unlike UpdateResamplingQty, tracking here uses the method's login date
                        ' and user arguments.
                        Call UpdateDocumentTracking(.Item("DocumentID"), "Sampling", dtLoginDate, UserId, objCom)

                    End With

                End If

            Next

            ' Commit is reached only after every row has succeeded.
            objTrans.Commit()
            UpdateData = "Data Updated Sucessfully"

            objTrans = Nothing
            objCom = Nothing

        Catch excep As Exception
            UpdateData = "ERROR : " & excep.Message
            objTrans.Rollback()
            objTrans = Nothing
            objCom = Nothing
            ex = excep
        End Try
        If objConn.State = ConnectionState.Open Then objConn.Close()
        objConn = Nothing
        ObjDb = Nothing

        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + _
                                           TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds the next AR number from the Counters table inside the caller's transaction. It reads
    ''' the IsARNoSpecific switch, the location's ARNoPrefix, the product type's Prefix and a year
    ''' part. It then reads, creates or advances the matching counter row and formats the serial.
    ''' When the resulting number already exists at the location, a serial kept in a local XML file
    ''' may replace it.
    ''' </summary>
    Public Function Get_ARNumber(ByVal strCompanyID As String, _
                             ByVal strlocationID As String, _
                             ByVal strProductTypeID As String, _
                             ByVal strDocumentType As String, _
                             ByVal dtDocumentDate As Date, _
                             ByVal strYearID As String, _
                             ByRef objConn As SqlConnection, _
                             ByVal sqltrans As SqlTransaction, _
                             Optional ByVal strBookID As String = "") As String
        Dim Str_Sql As String
        Dim dat_Common As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim ds_LocationValues As New DataSet
        Dim ds_CounterItemTypeParam As New DataSet
        Dim ds_CounterYearValues As New DataSet
        Dim dsArno As New DataSet
        Dim Ds_Counters As New DataSet
        Dim dsArNoData As New DataSet
        Dim dsArNoData5 As New DataSet
        Dim strInputMask As String
        Dim strFinancialYear As String
        Dim strTemp As String
        Dim strItemTypePrefix As String
        Dim strArnoSp As String
        Dim dblSerialNo As Double
        Dim strArno As String
        Dim intArno As String
        Dim ex As Exception = Nothing
        Dim obj As New dsMiscelleanous

        Try

            With cmd
                .CommandType = CommandType.Text
                ' The IN list names one parameter. If no row comes back, dsArno is empty and none
                ' of the formatting branches below set a result, so the function returns Nothing
                ' and UpdateData throws 'Could not create AR No'.
                .CommandText = " Select ParamName,ParamValue From ComParameter Where ParamName in('IsARNoSpecific')"
                .Connection = objConn
                .Transaction = sqltrans
            End With

            If IsNothing(cmd.Connection) = False Then
                With dat_Common
                    .SelectCommand = cmd
                    .Fill(dsArno)
                End With
            End If

            With cmd
                .CommandType = CommandType.Text
                .CommandText = " Select * From comLocMstr Where LocationID = @LocationID"
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
            End With

            If IsNothing(cmd.Connection) = False Then
                With dat_Common
                    .SelectCommand = cmd
                    .Fill(ds_LocationValues)
                End With
            End If
            ' With IsARNoSpecific 'Y' no location prefix is used; otherwise the location's trimmed
            ' ARNoPrefix is used, or an empty one when it is NULL. If either lookup returns no
            ' row, strArnoSp stays Nothing, which the later tests treat like an empty string.
            If dsArno.Tables(0).DefaultView.Count > 0 Then
                If dsArno.Tables(0).DefaultView(0)("ParamValue") = "Y" Then
                    strArnoSp = ""
                Else
                    If ds_LocationValues.Tables(0).DefaultView.Count > 0 Then
                        If Not IsDBNull(ds_LocationValues.Tables(0).DefaultView(0)("ARNoPrefix")) Then
                            strArnoSp = Trim(ds_LocationValues.Tables(0).DefaultView(0)("ARNoPrefix"))
                        Else
                            strArnoSp = ""
                        End If
                    End If
                End If
            End If
            ds_LocationValues.Dispose()

            'get item type prefix from prouct type table
            With cmd
                .CommandType = CommandType.Text
                .CommandText = " Select Prefix From ProductType Where ProductTypeID = @ProductTypeID"
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@ProductTypeID", SqlText(strProductTypeID))
            End With

            If IsNothing(cmd.Connection) = False Then
                With dat_Common
                    .SelectCommand = cmd
                    .Fill(ds_CounterItemTypeParam)
                End With
            End If

            If ds_CounterItemTypeParam.Tables(0).DefaultView.Count > 0 Then
                ' A NULL prefix and an unknown product type both give an empty item-type prefix.
                strItemTypePrefix = IIf(IsDBNull(ds_CounterItemTypeParam.Tables(0).DefaultView(0)("Prefix")) = False, ds_CounterItemTypeParam.Tables(0).DefaultView(0)("Prefix"), "")
            Else
                strItemTypePrefix = ""
            End If

            ds_CounterItemTypeParam.Dispose()

            If dsArno.Tables(0).DefaultView.Count > 0 Then
                If dsArno.Tables(0).DefaultView(0)("ParamValue") = "Y" Then
                    ' Under 'Y', the year part is the last two digits of the document date's year:
                    ' Year gives 2015 as text, and Mid from position 3 gives '15'. Otherwise
                    ' FinYear is read from comYearMstr for the year id and location, and it stays
                    ' Nothing when no row exists.
                    strFinancialYear = Year(dtDocumentDate)
                    strFinancialYear = Mid(Trim(strFinancialYear), 3, 4)
                Else
                    With cmd
                        .CommandType = CommandType.Text
                        .CommandText = " Select * From comYearMstr Where YearPK = @YearID" _
                                & " And LocationID = @LocationID"
                        .Connection = objConn
                        .Transaction = sqltrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@YearID", SqlText(strYearID))
                        .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
                    End With

                    If IsNothing(cmd.Connection) = False Then
                        With dat_Common
                            .SelectCommand = cmd
                            .Fill(ds_CounterYearValues)
                        End With
                    End If
                    If ds_CounterYearValues.Tables(0).DefaultView.Count > 0 Then strFinancialYear = Trim(ds_CounterYearValues.Tables(0).DefaultView(0)("FinYear"))
                End If
            End If
            ' The counter row is keyed by company, location, document type, year id and product
            ' type. An empty item or location prefix must match a NULL column, and the book is
            ' compared only when one is given.
            Str_Sql = " SELECT * FROM Counters "

            Str_Sql = Str_Sql & " WHERE CompanyID = @CompanyID"
            Str_Sql = Str_Sql & " AND LocationID = @LocationID"
            Str_Sql = Str_Sql & " AND DocumentType = @DocumentType "
            Str_Sql = Str_Sql & " AND YearID = @YearID "
            Str_Sql = Str_Sql & " AND ProductTypeID = @ProductTypeID"

            If strItemTypePrefix = "" Then
                Str_Sql = Str_Sql & " AND ItemTypePrefix is null"
            Else
                Str_Sql = Str_Sql & " AND ItemTypePrefix = @ItemTypePrefix"
            End If

            If strArnoSp = "" Then
                Str_Sql = Str_Sql & " AND LocationPrefix is null"
            Else
                Str_Sql = Str_Sql & " AND LocationPrefix = @LocationPrefix"
            End If

            If Not Trim(strBookID) = "" Then Str_Sql = Str_Sql & " and BookID = @BookID"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", SqlText(strCompanyID))
                .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
                .Parameters.AddWithValue("@DocumentType", SqlText(strDocumentType))
                .Parameters.AddWithValue("@YearID", SqlText(strYearID))
                .Parameters.AddWithValue("@ProductTypeID", SqlText(strProductTypeID))
                ' All eight parameters are supplied even when the text omits some; the prefix and
                ' book parameters are referenced only when non-empty.
                .Parameters.AddWithValue("@ItemTypePrefix", SqlText(strItemTypePrefix))
                .Parameters.AddWithValue("@LocationPrefix", SqlText(strArnoSp))
                .Parameters.AddWithValue("@BookID", SqlText(strBookID))
            End With

            If IsNothing(cmd.Connection) = False Then
                With dat_Common
                    .SelectCommand = cmd
                    .Fill(Ds_Counters)
                End With
            End If

            ' if increment if document number
            ' otherwise create a new row in the 
            ' counter table and initialize to 1
            '-----------------------------------------------

            If Ds_Counters.Tables(0).DefaultView.Count <= 0 Then
                '-----------------------------------------------------
                ' This is used for the first document 
                ' Next to be created has to be 2
                ' So the serial number is intialised to 1
                '-----------------------------------------------------
                strTemp = ""
                strTemp = " insert into Counters "
                strTemp = strTemp & " ( CounterID, CompanyID, LocationID, DocumentType, BookID, YearID , SerialNumber, DocumentDate, ProductTypeID, ItemTypePrefix,LocationPrefix )"
                strTemp = strTemp & " values ( "

                strTemp = strTemp & " @CounterID, "
                strTemp = strTemp & " @CompanyID, "
                strTemp = strTemp & " @LocationID, "
                strTemp = strTemp & " @DocumentType, "
                strTemp = strTemp & "  @BookID, "
                strTemp = strTemp & " @YearID, "
                strTemp = strTemp & " 1 "
                strTemp = strTemp & " ,@DocumentDate ,"
                strTemp = strTemp & " @ProductTypeID ,"
                strTemp = strTemp & "  @ItemTypePrefix,"
                strTemp = strTemp & "  @LocationPrefix"

                strTemp = strTemp & ")"


                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = strTemp
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    ' CounterID comes from GetNewID on the same transaction. A blank book, item
                    ' prefix or location prefix is stored as NULL, which is what the 'is null'
                    ' tests of the lookup above match, so the next call finds this row.
                    .Parameters.AddWithValue("@CounterID", SqlText(obj.GetNewID(objConn, sqltrans)))
                    .Parameters.AddWithValue("@CompanyID", SqlText(strCompanyID))
                    .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
                    .Parameters.AddWithValue("@DocumentType", SqlText(strDocumentType))
                    .Parameters.AddWithValue("@BookID", IIf(Not Trim(strBookID) = "", Trim(strBookID), DBNull.Value))
                    .Parameters.AddWithValue("@YearID", SqlText(strYearID))
                    .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.Date)
                    .Parameters.AddWithValue("@ProductTypeID", SqlText(strProductTypeID))
                    .Parameters.AddWithValue("@ItemTypePrefix", IIf(Not Trim(strItemTypePrefix) = "", Trim(strItemTypePrefix), DBNull.Value))
                    .Parameters.AddWithValue("@LocationPrefix", IIf(Not Trim(strArnoSp) = "", Trim(strArnoSp), DBNull.Value))
                    .ExecuteNonQuery()
                End With

                dblSerialNo = 1
            Else
                ' An existing row is advanced by one, so a stored 41 gives 42. The two assignments
                ' to the in-memory row change only the DataSet; the Update below is what writes
                ' the new serial and date.
                dblSerialNo = Val(Ds_Counters.Tables(0).DefaultView(0)("SerialNumber")) + 1
                Ds_Counters.Tables(0).DefaultView(0)("SerialNumber") = Val(dblSerialNo)
                Ds_Counters.Tables(0).DefaultView(0)("DocumentDate") = dtDocumentDate
                ' Updating the serial number for the next computation
                Str_Sql = ""
                Str_Sql = "Update Counters set Serialnumber= @SerialNumber , "
                Str_Sql = Str_Sql & "  Documentdate= @DocumentDate"
                Str_Sql = Str_Sql & " WHERE CompanyID = @CompanyID"
                Str_Sql = Str_Sql & " AND LocationID = @LocationID"
                Str_Sql = Str_Sql & " AND DocumentType = @DocumentType"
                Str_Sql = Str_Sql & " AND YearID = @YearID "
                Str_Sql = Str_Sql & " AND ProductTypeID = @ProductTypeID"

                If Not Trim(strItemTypePrefix) = "" Then Str_Sql = Str_Sql & " AND ItemTypePrefix = @ItemTypePrefix"
                If Not Trim(strArnoSp) = "" Then Str_Sql = Str_Sql & " AND LocationPrefix = @LocationPrefix"
                If Not Trim(strBookID) = "" Then Str_Sql = Str_Sql & " AND BookID = @BookID"

                With cmd
                    .CommandType = CommandType.Text
                    .CommandText = Str_Sql
                    .Connection = objConn
                    .Transaction = sqltrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@SerialNumber", dblSerialNo)
                    .Parameters.AddWithValue("@DocumentDate", dtDocumentDate.Date)
                    .Parameters.AddWithValue("@CompanyID", SqlText(strCompanyID))
                    .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
                    .Parameters.AddWithValue("@DocumentType", SqlText(strDocumentType))
                    .Parameters.AddWithValue("@YearID", SqlText(strYearID))
                    .Parameters.AddWithValue("@ProductTypeID", SqlText(strProductTypeID))
                    .Parameters.AddWithValue("@ItemTypePrefix", SqlText(strItemTypePrefix))
                    .Parameters.AddWithValue("@LocationPrefix", SqlText(strArnoSp))
                    .Parameters.AddWithValue("@BookID", SqlText(strBookID))
                    .ExecuteNonQuery()
                End With

            End If

            ' strInputMask is the serial as text, and its length chooses between the padded and
            ' unpadded formats.
            strInputMask = dblSerialNo

            ' Serials of four or more digits are appended as they are. Under 'Y' the result is
            ' year part, item prefix, then serial, so '15', 'R' and 1234 give '15R1234'. Otherwise
            ' the location prefix comes first, so 'AB', '1516', 'R' and 1234 give 'AB1516R1234'.
            If Len(Trim(strInputMask)) > 3 Then
                ' In case where four digits are used for serial number
                If dsArno.Tables(0).DefaultView.Count > 0 Then
                    If dsArno.Tables(0).DefaultView(0)("ParamValue") = "Y" Then
                        Get_ARNumber = Trim(strFinancialYear) & Trim(strItemTypePrefix) & dblSerialNo
                    Else
                        Get_ARNumber = Trim(strArnoSp) & Trim(strFinancialYear) & Trim(strItemTypePrefix) & dblSerialNo
                    End If
                End If
            Else
                ' For serials of up to three digits under 'Y', the item prefix comes before the
                ' year and there is no padding, so 'R', '15' and 7 give 'R157'. Otherwise the
                ' serial is left-padded with zeros to four digits: Left("0000", 4 - 1) is '000',
                ' so 'AB', '1516', 'R' and 7 give 'AB1516R0007'.
                If dsArno.Tables(0).DefaultView.Count > 0 Then
                    If dsArno.Tables(0).DefaultView(0)("ParamValue") = "Y" Then
                        Get_ARNumber = Trim(strItemTypePrefix) & Trim(strFinancialYear) & dblSerialNo
                    Else
                        Get_ARNumber = Trim(strArnoSp) & Trim(strFinancialYear) & Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strInputMask)) & dblSerialNo
                    End If
                End If
            End If


            'To Check the Existence of ARNO on ResisterArno Database.
            dsArNoData = New DataSet
            ' strArno keeps the bare serial text for the formatting branches below.
            strArno = strInputMask


            With cmd

                .CommandType = CommandType.Text
                ' Checks whether the generated number is already used by a ProductAr row at this
                ' location.
                .CommandText = "Select * from ProductAr where locationid=@LocationID and ArNumber=@ArNumber"
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlText(strlocationID))
                .Parameters.AddWithValue("@ArNumber", SqlText(Get_ARNumber))
            End With

            If IsNothing(cmd.Connection) = False Then
                With dat_Common
                    .SelectCommand = cmd
                    .Fill(dsArNoData5)
                End With

            End If

            ' When the number is already taken and the XML file exists, the file's first
            ' SerialNumber plus one is used instead. That serial goes into a number carrying 'K'
            ' after the location prefix, and the new serial is saved back to the file. When the
            ' file does not exist, the number built from Counters is returned unchanged.
            If dsArNoData5.Tables(0).Rows.Count > 0 Then

                If File.Exists("C:\privolix\Purchase\Admin\Data\ArNOData.xml") Then

                    dsArNoData.ReadXml("C:\privolix\Purchase\Admin\Data\ArNOData.xml")
                    intArno = dsArNoData.Tables(0).DefaultView(0)("SerialNumber") + 1

                    If Len(Trim(intArno)) > 3 Then
                        Get_ARNumber = Trim(strArnoSp) + Trim("K") + Trim(strFinancialYear) + Trim(strItemTypePrefix) + intArno
                    Else
                        Get_ARNumber = Trim(strArnoSp) + Trim("K") + Trim(strFinancialYear) + Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strArno)) & intArno
                    End If

                    dsArNoData.Tables(0).Rows(0)("SerialNumber") = intArno
                    dsArNoData.WriteXml("C:\privolix\Purchase\Admin\Data\ArNOData.xml")
                End If

            ElseIf dsArNoData5.Tables(0).Rows.Count > 0 Then
                If Not IsNothing(dsArNoData5.Tables(0).Rows(0)("ArNumber")) Then
                    If dsArNoData5.Tables(0).Rows(0)("ArNumber") <> "" Then
                        strArno = (strArno) + 1
                        If Len(Trim(strArno)) > 3 Then
                            Get_ARNumber = Trim(strArnoSp) + Trim("K") + Trim(strFinancialYear) + Trim(strItemTypePrefix) + strArno
                        Else
                            Get_ARNumber = Trim(strArnoSp) + Trim("K") + Trim(strFinancialYear) + Trim(strItemTypePrefix) & Left(Trim("0000"), 4 - Len(strArno)) & strArno
                        End If
                        Ds_Counters.Tables(0).Rows(0)("SerialNumber") = Val(strArno)
                        Ds_Counters.WriteXml("C:\privolix\Purchase\Admin\Data\ArNOData.xml")


                    End If

                End If
            End If
            ' No connection is closed here, because the caller owns the connection and
            ' transaction.
            dsArNoData5 = Nothing
            ds_LocationValues = Nothing
            Ds_Counters = Nothing
            cmd = Nothing
            dat_Common = Nothing


        Catch ExceptionObject As Exception
            dsArNoData5 = Nothing
            ds_LocationValues = Nothing
            Ds_Counters = Nothing
            cmd = Nothing
            dat_Common = Nothing
            ex = ExceptionObject
        End Try

        ' On success the function name already holds the AR number, which is what the caller
        ' receives.
        If ex Is Nothing = False Then
            Throw New ApplicationException(ex.Message + ControlChars.NewLine + _
                                           TypeName(Me) + ":" + ex.TargetSite.Name)
        Else
            ex = Nothing
        End If

    End Function

    ''' <summary>
    ''' Turns Nothing and DBNull into an empty string and anything else into its ToString text, so
    ''' every parameter built with it is sent as a string. A Guid, for instance, goes as its text
    ''' form, and the server converts it back.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As Object) As Object
        If IsNothing(Value) OrElse IsDBNull(Value) Then Return ""
        Return Value.ToString
    End Function
End Class
