' Builds the material-requirement data for production orders at a location. The six-argument
' ExplodeBom loads each order's BOM input items into the "BOM" table of DsDetails and fills in
' missing expiry dates. It then calls CopyProductArToTemp, which loads available approved or open
' lots into "ProductAr" and calls BMRAllocation. The four-argument ExplodeBom and ExplodeBomPM
' each open their own connection and ReadCommitted transaction, run that chain, commit or roll
' back, and close the connection. ExplodeBomPM also subtracts quantities already issued from the
' "BMRAllocation" table and returns only rows still holding a positive allocated quantity.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class dsBPRApprove
    ''' <summary>
    ''' Works on the caller's connection and transaction, so nothing is committed here; the outer
    ''' overloads own commit and rollback. Any failure is rethrown as an ApplicationException that
    ''' names this class and the method where the error arose.
    ''' </summary>
    Public Function ExplodeBom(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String, ByVal ObjConn As SqlConnection, ByVal sqltran As SqlTransaction) As DataSet
        Dim ObjDataSet As New dsMiscelleanous
        Dim i As Integer
        Dim objCommand As SqlCommand = New SqlCommand
        Dim objDa As SqlDataAdapter = New SqlDataAdapter
        Dim objError As Exception = Nothing
        Try
            Dim strSql As String
            ' One row is returned per input component of each BOM stage of each production order
            ' product; IDs are cast to text so the DataSet columns hold strings that later row
            ' filters can compare as quoted values.
            strSql = " SELECT document.UserDocumentNumber as DocumentNumber,document.DocumentDate, CAST(ProductionOrder.ProductionOrderID AS Varchar(50)) AS ProductionOrderID, CAST(ProductionOrder.PlantID AS Varchar(50)) AS PlantID,"
            strSql += " CAST(ProductionOrderproduct.ProductID AS Varchar(50)) AS ProductID,ProductionorderProduct.planquantity  AS ProductBatchSize,Product.Name as ProductName,Code_STD.Name as PharmaGrp,Code_Item.Name as UnitName,"
            strSql += " Product.Code as ProductCode,Product.OldCode as ProductOldCode,ProductType.Name as ItemType, Item.Code as ItemCode, Item.OldCode as ItemOldCode, Item.Name as ItemName,ProductionOrder.ExpiryDate AS ProductExpiryDate, CAST(ProductionOrder.BomID AS Varchar(50)) AS BOMID,"
            strSql += " CAST(BomStageProduct.BomStageID AS Varchar(50)) AS BomStageID, BomStage.StageOrder AS StageOrder,"
            strSql += " BomStageProduct.MovementType AS MovementType, CAST(BomStageProduct.BomStageProductID AS Varchar(50)) AS BomStageProductID,"
            strSql += " CAST(BomStageProduct.ProductID AS Varchar(50)) AS ItemID,"
            strSql += " ProductionOrder.ShelfLifeInMonths as ShelfLifeInMonths, "
            strSql += " CAST(BomStageProduct.StandardID AS Varchar(50)) AS StandardID, "
            ' The requirement scales the stage's input quantity by the planned quantity over the
            ' stage's output quantity, e.g. input 2, plan 500, output 100 gives 2*500/100 = 10.
            strSql += " BomStageProduct.ExplosionOrder AS ExplosionOrder, (BomStageProduct.Quantity * ProductionOrderProduct.PlanQuantity)/BomStageProduct1.Quantity AS ReqQty, "
            strSql += " CAST(BomStageProduct.FormulaID AS Varchar(50)) AS FormulaID, isNULL(ProductMaterial.RoundOffValue,'0.000') AS ItemRoundOffValue, Cast(Document.DocumentID as Varchar(50)) as DocumentID, Stage.Name as StageName,work.UserdocumentNumber as WorkOrderNo,Productionorder.BatchQty, ProductionOrder.BatchNo,"
            strSql += " BomStageProduct.IsMain AS IsMain, BomStageProduct.IngredientState AS IngredientState, BomStageProduct.IsReqQCCal, BomStageProduct.AdjustedFrom FROM Product Item "
            ' BomStageProduct is joined to itself: INPUT rows of a stage are paired with OUTPUT
            ' rows of the same stage, so a stage with two OUTPUT rows yields each input twice with
            ' different ReqQty.
            strSql += " INNER JOIN BomStage INNER JOIN BomStageProduct ON BomStage.BomStageID = BomStageProduct.BomStageID and BomStageProduct.Movementtype='INPUT' INNER JOIN "
            strSql += " BomStageProduct as BomStageProduct1 on BomStage.BomStageID = BomStageProduct1.BomStageID and BomStageProduct1.Movementtype='OUTPUT' INNER JOIN "
            strSql += " Bom ON BomStage.BomID = Bom.BomID inner join code as Stage on Stage.CodeID=BomStage.StageID INNER JOIN Product Product ON Bom.ProductID = Product.ProductID INNER JOIN  "
            strSql += " ProductionOrder inner join ProductionorderProduct on ProductionorderProduct.ProductionorderID=PRoductionorder.ProductionorderID INNER JOIN ProductPlant ON ProductionOrder.PlantID = ProductPlant.PlantID AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
            strSql += " INNER JOIN Document ON ProductionorderProduct.DocumentID = Document.DocumentID  INNER JOIN Document as Work on work.DocumentID=productionOrder.DocumentID ON BomStage.BomID = ProductionOrderPRoduct.BomID ON "
            strSql += " Item.ProductID = BomStageProduct.ProductID LEFT OUTER JOIN ProductMaterial ON BomStageProduct.ProductID = ProductMaterial.ProductID LEFT OUTER JOIN Formula ON BomStageProduct.FormulaID = Formula.FormulaID"
            strSql += " left outer JOIN Code Code_STD ON Code_STD.CodeID = BOMStageProduct.StandardID INNER JOIN Code Code_Item ON Item.UnitID=Code_Item.CodeId"
            strSql += " inner join producttype on producttype.ProductTypeID = Item.ProductTypeID"
            ' Only order products in New, Approved or Issue status are read, and ingredients
            ' marked 'WIP Item' are excluded even though they are inputs.
            strSql += " WHERE (Document.LocationID = @LocationID) AND ProductionOrderPRoduct.Status in ('New', 'Approved','Issue')AND"
            strSql += " (ISNULL(BomStageProduct.IngredientState, '') <> 'WIP Item') AND (ISNULL(BomStageProduct.MovementType, '') = 'Input') "

            ' The filter is a comma-separated list of ProductionOrderProductIDs; each entry
            ' becomes its own SQL parameter rather than being pasted into the text.
            If StrFilter <> "" Then
                strSql += " And ProductionOrderPRoduct.ProductionOrderproductID IN(" & AddFilterParameters(objCommand, StrFilter) & ")"
            End If
            strSql += " ORDER BY Item.Name"


            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                ' A null location is sent as an empty string so the parameter always has a value.
                .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
                .Connection = ObjConn
                .Transaction = sqltran
            End With
            If Not IsNothing(ObjConn) Then
                objDa.SelectCommand = objCommand
                objDa.Fill(DsDetails, "BOM")
            End If
            'get No Of Rows from BOM
            If Not (DsDetails.Tables("BOM").Rows.Count > 0) Then

            Else
                ' Resolves each row's expiry in order of precedence: the order's own expiry date,
                ' else the login date plus the shelf life, else the login date itself.
                For i = 0 To DsDetails.Tables("BOM").Rows.Count - 1
                    If Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")) Then
                        DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate") = DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate")
                    ElseIf Not IsDBNull(DsDetails.Tables("BOM").Rows(i).Item("ShelfLifeInMonths")) Then
                        ' For example, a ShelfLifeInMonths of 24 gives the login date plus two
                        ' years; Val turns a non-numeric value into 0 months.
                        DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate") = DateAdd(DateInterval.Month, Val(DsDetails.Tables("BOM").Rows(i).Item("ShelfLifeInMonths")), dtLogindate)
                    Else
                        DsDetails.Tables("BOM").Rows(i).Item("ProductExpiryDate") = DateAdd(DateInterval.Month, 0, dtLogindate)
                    End If
                Next
            End If

            ' Runs after "BOM" is filled and on the same connection and transaction, so the lot
            ' query and BMRAllocation work inside the same transaction as the BOM read.
            CopyProductArToTemp(Tag, StrLocID, ObjConn, sqltran)

            ' The filled DataSet is returned and the field is cleared, so the result is held only
            ' by the caller afterwards.
            ExplodeBom = DsDetails
            DsDetails = Nothing
            objCommand = Nothing
        Catch ex As Exception
            DsDetails = Nothing
            objCommand = Nothing
            objError = ex
        End Try

        If Not objError Is Nothing Then
            ' TargetSite names the method where the original exception was thrown, which helps
            ' locate failures inside the nested calls.
            Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    Private Function AddFilterParameters(ByVal objCommand As SqlCommand, ByVal StrFilter As String) As String
        If String.IsNullOrEmpty(StrFilter) Then
            Return ""
        End If
        Dim parts() As String = StrFilter.Split(","c)
        Dim names(parts.Length - 1) As String
        For j As Integer = 0 To parts.Length - 1
            names(j) = "@Filter" & j.ToString()
            objCommand.Parameters.AddWithValue(names(j), parts(j).Trim().Trim("'"c).Trim())
        Next
        Return String.Join(",", names)
    End Function
    Private Sub CopyProductArToTemp(ByVal Tag As String, ByVal StrLocID As String, ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction)

        Dim i As Integer
        Dim objCommand As SqlCommand = New SqlCommand
        Dim objDa As SqlDataAdapter = New SqlDataAdapter
        Dim objError As Exception = Nothing
        Try

            ' Existing "ProductAr" rows are deleted before refilling. The loop runs from the last
            ' index down, so removing a row does not shift the rows still to be visited.
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    For i = DsDetails.Tables("ProductAr").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("ProductAr").Rows(i).Delete()
                    Next
                End If
            End If
            Dim strSql As String
            ' Loads stock lots at the location that are not on hold, are Approved or Open, and
            ' still have approved quantity left after allocation.
            strSql = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,"
            strSql += "Cast(ProductAr.LocationID as Varchar(50)) as LocationID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            strSql += "Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID, Store.Name as StoreName , "
            strSql += "ProductAr.ArNumber,ProductAr.ArDate,ProductAr.ApprovedDate,ProductAr.ApprovedQty,ProductAr.LandedRate,"
            strSql += "ProductAr.ExpiryDate,ProductAr.SamplingQty,ProductAr.AllocatedQty,ProductAr.WipQty,"
            strSql += "ProductAr.ReserveQty,ProductAr.BalanceQty,ProductAr.Status,ProductAr.BatchNo,"
            strSql += "ProductAr.MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
            strSql += "Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID,"
            strSql += "ProductAr.OldArNumber,ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0) AS AvlQty,Code.CodeID From ProductAr INNER JOIN Store ON ProductAr.StoreID = Store.StoreID"
            strSql += " INNER JOIN Code ON Store.Type = Code.CodeID  INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID"
            strSql += " WHERE (ProductAr.LocationID = @LocationID) and (ProductAr.Hold=0) "
            strSql += " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open')"
            ' Rounding to four decimals keeps tiny floating leftovers, such as 0.00001, from
            ' counting as available stock.
            strSql += " AND (ROUND(ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0), 4) > 0)"
            ' Ordering by expiry date, then approval date, then ID puts the earliest-expiring lots
            ' first, with a stable tie-break for identical dates.
            strSql += " AND (Store.Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') Order By ProductAr.ExpiryDate,ProductAr.ApprovedDate,ProductAr.ProductArID"


            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Parameters.AddWithValue("@LocationID", If(StrLocID, String.Empty))
                .Connection = ObjConn
                .Transaction = sqlTran
            End With
            If Not IsNothing(ObjConn) Then
                objDa.SelectCommand = objCommand
                objDa.Fill(DsDetails, "ProductAr")
            End If
            ' Called only after both "BOM" and "ProductAr" are filled, on the same transaction.
            BMRAllocation(Tag, StrLocID, ObjConn, sqlTran)
        Catch ex As Exception
            objError = ex
        End Try
        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Sub
    ''' <summary>
    ''' Opens a connection from DataBaseAccessSystem and wraps the whole explosion in one
    ''' transaction, which is committed on success and rolled back on any failure before the error
    ''' is rethrown.
    ''' </summary>
    Public Function ExplodeBom(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String) As DataSet
        Dim ObjConn As SqlConnection = Nothing
        Dim objError As Exception = Nothing
        Dim myDb As New DataBaseAccessSystem
        Dim objDs As DataSet
        Dim tran As SqlTransaction

        ObjConn = myDb.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection is expected to return one
        ' already opened.
        tran = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try

            objDs = ExplodeBom(Tag, StrLocID, dtLogindate, StrFilter, ObjConn, tran)
            tran.Commit()
            ExplodeBom = objDs
        Catch ex As Exception
            tran.Rollback()
            objError = ex
        End Try
        ' The connection is closed whether the work succeeded or failed, because this check
        ' follows the Try block.
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        myDb = Nothing
        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Same transactional wrapper as ExplodeBom, but it returns a new DataSet holding only a copy
    ''' of the "BMRAllocation" table after issued quantities have been netted off.
    ''' </summary>
    Public Function ExplodeBomPM(ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As Date, ByVal StrFilter As String) As DataSet
        Dim ObjConn As SqlConnection = Nothing
        Dim objError As Exception = Nothing
        Dim myDb As New DataBaseAccessSystem
        Dim objDs, objDS1, objDS2 As DataSet
        Dim tran As SqlTransaction
        Dim strSql As String
        Dim i As Integer
        Dim objDa As SqlDataAdapter = New SqlDataAdapter
        Dim objCommand As SqlCommand = New SqlCommand
        ObjConn = myDb.dbConnection
        tran = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        objDS2 = New DataSet
        objDS1 = New DataSet

        Try

            objDs = ExplodeBom(Tag, StrLocID, dtLogindate, StrFilter, ObjConn, tran)
            ' Sums issued quantities per document, order, product, item and standard. This query
            ' has no location condition, so it is narrowed only by the optional ID filter.
            strSql = " Select document.UserDocumentNumber as docno, ProductionOrderProduct.ProductionOrderID, ProductionOrderProduct.ProductID, ProductionOrderAllocation.ProductID as ItemID, ProductionOrderAllocation.StandardID, SUM(ProductionOrderAllocation.IssuedQty) as IssueQty from ProductionOrderAllocation inner join ProductionOrderProduct"
            strSql += " on ProductionOrderProduct.DocumentID=ProductionOrderAllocation.DocumentID"
            strSql += " inner join document on document.DocumentID=ProductionOrderProduct.DocumentID"
            ' AddFilterParameters is given this method's own command, so its @Filter parameters
            ' belong to the issue query.
            If StrFilter <> "" Then
                strSql += " where ProductionOrderPRoduct.ProductionOrderproductID IN(" & AddFilterParameters(objCommand, StrFilter) & ")"
            End If
            strSql += " group by document.UserDocumentNumber, ProductionOrderProduct.ProductionOrderID, ProductionOrderProduct.ProductID, ProductionOrderAllocation.ProductID, ProductionOrderAllocation.StandardID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
                .Transaction = tran
            End With
            If Not IsNothing(ObjConn) Then
                objDa.SelectCommand = objCommand
                objDa.Fill(objDS1, "Issue")
            End If
            ' Each issue total is matched to an allocation row by document number, order ID and
            ' item ID; the standard is not part of the match.
            If objDS1.Tables("Issue").Rows.Count > 0 Then
                Dim dr As DataRow
                For i = 0 To objDS1.Tables("Issue").Rows.Count - 1
                    dr = objDS1.Tables("Issue").Rows(i)
                    ' The row filter compares the text-cast IDs as quoted strings, which is why
                    ' ExplodeBom returns IDs as varchar.
                    objDs.Tables("BMRAllocation").DefaultView.RowFilter = "DocumentNumber='" + dr("docno").ToString() + "' AND ProductionOrderID='" + dr("ProductionOrderID").ToString() + "' and ItemID='" + dr("ItemID").ToString() + "'"
                    If objDs.Tables("BMRAllocation").DefaultView.Count > 0 Then
                        ' Only the first matching allocation row is reduced. For example,
                        ' allocated 50 minus issued 20 leaves 30, while issued 50 leaves 0.
                        objDs.Tables("BMRAllocation").DefaultView(0)("AllocatedQty") = objDs.Tables("BMRAllocation").DefaultView(0)("AllocatedQty") - dr("IssueQty")
                    End If
                    dr = Nothing
                Next
            End If

            ' Rows whose allocation has been fully issued or gone negative are dropped by this
            ' filter before copying.
            objDs.Tables("BMRAllocation").DefaultView.RowFilter = "AllocatedQty>0"
            ' ToTable materialises only the filtered rows into a new table; Copy makes a table
            ' that can be added to objDS2, since a table cannot belong to two DataSets.
            objDS2.Tables.Add(objDs.Tables("BMRAllocation").DefaultView.ToTable().Copy())
            tran.Commit()
            ExplodeBomPM = objDS2

        Catch ex As Exception
            tran.Rollback()
            objError = ex
        End Try
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        myDb = Nothing
        If Not objError Is Nothing Then
            Throw New ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
End Class
