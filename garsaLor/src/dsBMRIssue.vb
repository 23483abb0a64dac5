''' <summary>
''' Lists documents awaiting material issue, matches each exploded requirement against approved
''' ProductAr stock lots, and posts issues as 'PIS' documents with stock, WIP and allocation
''' records. Allocation shares the DsDetails field: ExplodeBomPM loads the BOMPM requirements, then
''' CopyProductArToTemp loads lots and calls BMRAllocation, which passes each requirement to
''' GeneralIssue with DBalQty and iRoundOffVal set and collects results in the BMRAllocation table
''' built by BMRTable. GetRoundOffvalue must run earlier on the same instance for its default
''' rounding to apply. UpdateData writes an issue in one transaction and UpdateIssueStat closes
''' selected items. Most methods wrap failures in ApplicationException, but GetDocumentID shows a
''' message box instead.
''' </summary>
Public Class dsBMRIssue
    ''' <summary>
    ''' Working set for the allocation path. ExplodeBomPM replaces it with the exploded requirements
    ''' (table BOMPM), CopyProductArToTemp adds the ProductAr lots, BMRTable adds the BMRAllocation
    ''' result table, and GeneralIssue reads and edits all three. Because it lives on the instance,
    ''' BMRAllocation rows from one run stay until ExplodeBomPM replaces the whole set.
    ''' </summary>
    Dim DsDetails As DataSet = New DataSet

    ''' <summary>
    ''' Quantity of the current BOMPM row still to be allocated. BMRAllocation sets it from the
    ''' row's Quantity before each GeneralIssue call, and GeneralIssue lowers it lot by lot until it
    ''' reaches 0 or the lots run out.
    ''' </summary>
    Private DBalQty As Double
    ''' <summary>
    ''' Decimal places for rounding the allocated totals of the current BOMPM row: the row's
    ''' ItemRoundOffValue, or CInt(RoundOffValue) when that column is null. Math.Round accepts only
    ''' 0 to 15 digits, so a larger value makes the rounding call raise.
    ''' </summary>
    Private iRoundOffVal As Integer
    ''' <summary>
    ''' Company default for rounding, read by GetRoundOffvalue. It stays 0 on an instance where that
    ''' method has not run, so requirements without their own ItemRoundOffValue then carry 0.
    ''' </summary>
    Private RoundOffValue As Double

    ''' <summary>
    ''' Returns one table named Data listing what a user can pick for issue at a company and
    ''' location, newest document first. StrTag picks the source: BPRFormulationIssue lists BPR
    ''' production-order products with status Approved or Issue; BMRFormulationIssue lists
    ''' production orders on BMR documents; any other tag lists production orders on BPI documents.
    ''' Every variant requires an Approved or Issue status, so items set to 'IssueEnd' by
    ''' UpdateIssueStat drop out of the list.
    ''' </summary>
    Function GetData(ByVal StrComID As String, ByVal StrLocID As String, ByVal StrTag As String) As DataSet
        Dim ds As New DataSet
        Dim ExceptionObj As Exception = Nothing
        Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ObjDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim objDBConnection As New DataBaseAccessSystem
        Dim ObjConn As SqlClient.SqlConnection = objDBConnection.dbConnection()
        Try
            Dim strSelect As String
            If StrTag <> "BPRFormulationIssue" Then
                strSelect = "SELECT Cast(HDR.ProductionOrderID as Varchar(50)) as ProductionOrderID,Cast(HDR.DocumentID as Varchar(50)) as DocumentID,"
                strSelect = strSelect & "Cast(HDR.PlantID as Varchar(50)) as PlantID,Cast(HDR.SemiProductID as Varchar(50)) as SemiProductID,"
                strSelect = strSelect & "Cast(HDR.BOMID as Varchar(50)) as BOMID,HDR.ContractorBatchNo, "
                strSelect = strSelect & "Cast(DOC.COMPANYID as Varchar(50)) as CompanyID,HDR.StatusProduction,IsContractorProduct,"
                strSelect = strSelect & "Cast(DOC.LocationID as Varchar(50)) as LocationID,PROD.CODE, PROD.Name, Code.Name As Unit,HDR.CapicityRate,Plant.BatchSize,"
                ' TotQty is the order's capacity rate times the plant batch size, e.g. rate 2 with
                ' batch size 500 gives 1000. IsSelect is a bit column whose value is 0 on every
                ' row returned.
                strSelect = strSelect & " HDR.CapicityRate * Plant.BatchSize As TotQty,HDR.BatchNo,Doc.DocumentNumber,HDR.StatusIssue,cast(0 as bit) as IsSelect"
                ' Comma joins are used here, so the join conditions live in the WHERE clause
                ' below; dropping one of them there would multiply the rows returned.
                strSelect = strSelect & " From PRODUCTIONORDER HDR, DOCUMENT DOC, PRODUCT PROD, ProductPlant Plant, Code"
                strSelect = strSelect & " WHERE HDR.DOCUMENTID = DOC.DOCUMENTID AND HDR.SEMIPRODUCTID= PROD.PRODUCTID AND"
                strSelect = strSelect & " Plant.PlantID = HDR.PlantID And Plant.SemiProductID = HDR.SemiProductID And"
                ' Production orders also need StatusProduction New or Prdn, so an order can be
                ' approved for issue and still be hidden once production moves past those states.
                strSelect = strSelect & " (HDR.StatusIssue = 'Approved' Or HDR.StatusIssue = 'Issue') And Prod.unitID = Code.codeID And"
                strSelect = strSelect & " (HDR.StatusProduction = 'New' Or HDR.StatusProduction= 'Prdn') And"
                strSelect = strSelect & " DOC.COMPANYID  = @CompanyID AND"
                ' Inside the production-order branch the tag only switches the document type:
                ' BMRFormulationIssue reads BMR documents and every other tag reads BPI documents.
                If StrTag <> "BMRFormulationIssue" Then
                    strSelect = strSelect & " DOC.DocumentType='BPI' And "
                Else
                    strSelect = strSelect & " DOC.DocumentType='BMR' And "
                End If
                strSelect = strSelect & " DOC.lOCATIONID = @LocationID Order By Doc.Documentdate Desc, Doc.DocumentNumber DESC"
            ElseIf StrTag = "BPRFormulationIssue" Then
                ' Each row is one ProductionOrderProduct line joined to its pack product, its BOM
                ' and its parent production order for the batch number.
                strSelect = "Select Document.DocumentID,Cast(Productionorderproduct.ProductionorderproductID as varchar(50)) as ProductionorderproductID, Document.UserDocumentNumber as BPRNo, Document.DocumentDate as BPRDate,  "
                strSelect = strSelect & " Product.name as PackName, Product.Code as Pack_code, Product.oldCode as Pack_oldcode, ProductionOrder.BatchNo,"
                strSelect = strSelect & " bom.name as BOMname, ProductionOrderproduct.PlanQuantity,ProductionOrderProduct.Remarks,cast(0 as bit) as IsSelect"
                strSelect = strSelect & " from Document inner join Productionorderproduct on Document.DocumentID=ProductionOrderProduct.DocumentID"
                strSelect = strSelect & " inner join Product on Product.ProductID = ProductionOrderproduct.PRoductID"
                strSelect = strSelect & " inner join bom on bom.BomID=productionOrderproduct.bomID"
                strSelect = strSelect & " inner join ProductionOrder on ProductionOrder.ProductionOrderID=ProductionOrderProduct.ProductionOrderID"
                strSelect = strSelect & " Where ProductionOrderproduct.Status in ('Approved','Issue') and Document.DocumentType='BPR' "
                strSelect = strSelect & " AND Document.CompanyID =@CompanyID AND"
                strSelect = strSelect & " Document.lOCATIONID = @LocationID Order By Document.Documentdate Desc, Document.DocumentNumber DESC "
            End If

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = ObjConn
                ' If() turns a Nothing argument into an empty string, so each parameter always
                ' carries a value when the command runs.
                .Parameters.AddWithValue("@CompanyID", If(StrComID, ""))
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With

            ' The adapter fills only when the command has a connection; otherwise an empty DataSet
            ' with no Data table is returned.
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds, "Data")
            End If

            ' GetData is assigned before the locals are cleared, so the caller still receives the
            ' set; setting ds to Nothing only drops this local reference.
            GetData = ds

            ds = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing

        Catch Exp As Exception
            ds = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExceptionObj = Exp
        End Try

        ' Placed after the Try block so the connection is closed on both the success and the
        ' failure path.
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDBConnection = Nothing

        If Not ExceptionObj Is Nothing Then
            ' The new ApplicationException carries the original message plus this class name and
            ' the name of the method that failed; the original exception is not attached as
            ' InnerException, so its stack trace does not travel with it.
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function

    ''' <summary>
    ''' Returns a DataSet whose Allocation table holds the stored allocations still open for the
    ''' given production orders, optionally extended with freshly computed ones. StrFilter is a
    ''' comma-separated list of ProductionOrderID values, quotes allowed, expanded into one
    ''' parameter per value. Only allocations with a nonzero AllocatedQuantity above IssuedQty are
    ''' read, so an allocation of 10 with 10 issued is left out while one with 4 issued stays; rows
    ''' are sorted by stage, item and store.
    ''' </summary>
    Function GetAllocData(ByVal StrFilter As String, ByVal StrlocID As String, ByVal dtloginDate As Date, ByVal tag As String) As DataSet
        Dim ds As New DataSet
        Dim ExceptionObj As Exception = Nothing
        Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim ObjDa As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim objDBConnection As New DataBaseAccessSystem
        Dim ObjConn As SqlClient.SqlConnection = objDBConnection.dbConnection()
        Dim objStockDs As New DataSet
        Dim objBMRRvsDs As New dsBMRReview

        Try
            Dim StrSelect As String

            ' IDs are cast to varchar(50), so every ID column of Allocation is a string column,
            ' and the rows appended below write their IDs as text into the same columns.
            StrSelect = "SELECT Cast(ProductionOrderAllocation.ProductionOrderAllocationID as Varchar(50)) as ProductionOrderAllocationID,"
            StrSelect = StrSelect & " Cast(ProductionOrderAllocation.ProductionOrderID as Varchar(50)) as ProductionOrderID,"
            StrSelect = StrSelect & " Cast(ProductionOrderAllocation.BomStageID as Varchar(50)) as BomStageID,Cast(ProductionOrderAllocation.ProductID as Varchar(50)) AS ItemID,"
            StrSelect = StrSelect & " Product.Code AS ItemCode, Product.OldCode AS OldItemCode, Product.Name AS ItemName, ProductType.Name as ProducTypeName, Cast(ProductionOrderAllocation.StandardID as Varchar(50)) AS PharmaGroupID,"
            ' ProductPackID is an empty string on every stored allocation read here.
            StrSelect = StrSelect & " ProductStandard.Name AS PharmaGroup, 1 as BomOrder, Cast(ProductionOrderAllocation.ProductArID as Varchar(50)) as ProductArID,"
            StrSelect = StrSelect & " ProductAr.LandedRate,ProductionOrder.BatchNo,Store.Name As StoreName,Cast(Store.StoreID as Varchar(50)) As StoreID,"
            StrSelect = StrSelect & " ProductionOrderAllocation.AllocatedQuantity, ProductionOrderAllocation.IssuedQty,ProductionOrderAllocation.Status,'' as ProductPackID,"
            StrSelect = StrSelect & " Document.DocumentNumber, Cast(ProductionOrder.DocumentID as Varchar(50)) as DocumentID,Cast(ProductionOrder.PlantID as Varchar(50)) as PlantID,"
            StrSelect = StrSelect & " Cast(ProductionOrder.SemiProductID as Varchar(50)) AS ProductID,Product_1.Code AS ProductCode, Product_1.Name AS ProductName,"
            StrSelect = StrSelect & " Cast(BomStage.StageID as Varchar(50)) as StageID,Code_1.Code AS StageCode,Code_1.Name AS StageName,"
            StrSelect = StrSelect & " Cast(Code.CodeID as Varchar(50)) AS UoMID,Code.Code AS UoMCode, Code.Name AS UomName, ProductAr.ArNumber,ProductAr.BalanceQty,ProductionOrder.BatchQTy"
            StrSelect = StrSelect & " From ProductionOrderAllocation INNER JOIN Product ON ProductionOrderAllocation.ProductID = Product.ProductID LEFT OUTER JOIN"
            StrSelect = StrSelect & " Code ON Product.StoreUOM = Code.CodeID LEFT OUTER JOIN Code ProductStandard ON ProductionOrderAllocation.StandardID = ProductStandard.CodeID"
            StrSelect = StrSelect & " INNER JOIN ProductionOrder ON ProductionOrderAllocation.ProductionOrderID = ProductionOrder.ProductionOrderID INNER JOIN"
            StrSelect = StrSelect & " Product Product_1 ON ProductionOrder.SemiProductID = Product_1.ProductID INNER JOIN BomStage ON "
            StrSelect = StrSelect & " ProductionOrderAllocation.BomStageID = BomStage.BomStageID INNER JOIN Code Code_1 ON BomStage.StageID = Code_1.CodeID INNER JOIN"
            StrSelect = StrSelect & " Document ON Document.DocumentID = ProductionOrder.DocumentID INNER JOIN ProductAr ON ProductionOrderAllocation.ProductArID = ProductAr.ProductArID"
            StrSelect = StrSelect & " INNER JOIN Store ON ProductionOrderAllocation.StoreID = Store.StoreID "
            StrSelect = StrSelect & " /* INNER JOIN ( Select BomStageProductID,BomStageID,MovementType,ProductID,StandardID,ExplosionOrder,Quantity,FormulaID,IsMain,IngredientState,IsReqQCCal,AdjustedFrom,Stages from bomstagePRoduct  UNION "
            StrSelect = StrSelect & " Select bomstageproduct.BomStageProductID,BomStageID,MovementType,bomstagealternateProduct.ProductID,bomstagealternateProduct.StandardID,ExplosionOrder,bomstagealternateProduct.Quantity,FormulaID,IsMain,IngredientState,IsReqQCCal,AdjustedFrom,Stages from bomstageproduct "
            StrSelect = StrSelect & " inner join bomstagealternateProduct  on bomstageproduct.BomStageProductID=bomstagealternateProduct.BomStageProductID) BomStageProduct ON "
            StrSelect = StrSelect & " ProductionOrderAllocation.BomStageID = BomStageProduct.BomStageID AND"
            StrSelect = StrSelect & " ProductionOrderAllocation.ProductID = BomStageProduct.ProductID AND "
            StrSelect = StrSelect & " ISNULL(ProductionOrderAllocation.StandardID, '00000000-0000-0000-0000-000000000000') = ISNULL(BomStageProduct.StandardID, '00000000-0000-0000-0000-000000000000') */"
            StrSelect = StrSelect & " Inner Join ProductType on ProductType.ProductTypeID = Product.ProductTypeID"
            StrSelect = StrSelect & " WHERE ProductionOrderAllocation.AllocatedQuantity<>0 and ProductionOrderAllocation.AllocatedQuantity - ProductionOrderAllocation.IssuedQty>0"
            ' AddInListParameters adds @ProductionOrderID0, @ProductionOrderID1 and so on to
            ' ObjCmd while the text is built, so the parameters exist before CommandText is set.
            ' Example: StrFilter "'A','B'" yields IN(@ProductionOrderID0,@ProductionOrderID1) with
            ' values A and B.
            StrSelect = StrSelect & " And  ProductionOrderAllocation.ProductionOrderID IN(" & AddInListParameters(ObjCmd, StrFilter, "ProductionOrderID") & ") " & _
                                    " Order By StageName, ItemName, StoreID"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = ObjConn
            End With

            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds, "Allocation")
            End If

            ' Computed allocations are added only when tag is empty:
            ' dsBMRReview.ExplodeBom_WhileIssue, given the same orders, location and login date,
            ' returns a BmrAllocation table whose rows are appended to Allocation. A non-empty tag
            ' returns the stored allocations alone.
            If Len(tag.ToString()) = 0 Then
                objStockDs = objBMRRvsDs.ExplodeBom_WhileIssue(tag, StrlocID, dtloginDate, StrFilter)
                Dim i As Integer
                ' A result without a BmrAllocation table, or with no rows in it, appends nothing
                ' and the stored allocations are returned as read.
                If objStockDs.Tables.Contains("BmrAllocation") Then
                    If objStockDs.Tables("BmrAllocation").Rows.Count > 0 Then
                        Dim dr As DataRow
                        For i = 0 To objStockDs.Tables("BmrAllocation").Rows.Count - 1
                            ' Rows with AllocatedQty of 0 or less are skipped, so nothing is
                            ' appended for them.
                            If objStockDs.Tables("BmrAllocation").Rows(i)("AllocatedQty") > 0 Then
                                dr = ds.Tables("Allocation").NewRow
                                Dim drStockrow As DataRow
                                drStockrow = objStockDs.Tables("BmrAllocation").Rows(i)
                                ' ProductionOrderAllocationID stays null, which is what sets these
                                ' rows apart from the stored allocations read above; IssuedQty 0,
                                ' Status Issue and LandedRate 1 are fixed values for them.
                                dr("ProductionOrderAllocationID") = DBNull.Value
                                dr("ProductionOrderID") = drStockrow("ProductionOrderID").ToString()
                                dr("BomStageID") = drStockrow("BOMStageID").ToString()
                                dr("ItemID") = drStockrow("ItemID")
                                dr("ItemCode") = drStockrow("ItemCode")
                                dr("ItemName") = drStockrow("ItemName")
                                dr("OldItemCode") = drStockrow("ItemOldCode")
                                dr("ProducTypeName") = drStockrow("ItemType")
                                dr("PharmaGroupID") = drStockrow("StandardID").ToString()
                                dr("PharmaGroup") = drStockrow("PharmaGroup").ToString()
                                ' BomOrder takes the source row's ExplosionOrder, while every
                                ' stored allocation holds the literal 1 from the query.
                                dr("BomOrder") = drStockrow("ExplosionOrder")
                                dr("ProductArID") = drStockrow("ProductArID")
                                dr("LandedRate") = 1
                                dr("BatchNo") = ""
                                ' GetStoreName and GetDocumentID each run one query on this
                                ' method's connection for every appended row, so n appended rows
                                ' cost 2n extra round trips.
                                dr("StoreName") = GetStoreName(drStockrow("StoreID"), ObjConn)
                                dr("StoreID") = drStockrow("StoreID")
                                dr("AllocatedQuantity") = drStockrow("AllocatedQty")
                                dr("IssuedQty") = 0
                                dr("Status") = "Issue"
                                dr("ProductPackID") = ""
                                dr("DocumentNumber") = drStockrow("DocumentNumber")
                                ' GetDocumentID reports its own failures in a message box and
                                ' returns Nothing instead of raising, so a failed lookup does not
                                ' stop this loop.
                                dr("DocumentID") = GetDocumentID(drStockrow("ProductionOrderID").ToString(), ObjConn)
                                dr("PlantID") = drStockrow("PlantID")
                                dr("ProductID") = drStockrow("ProductID")
                                dr("ProductCode") = drStockrow("ProductCode")
                                dr("ProductName") = drStockrow("ProductName")
                                ' StageID receives the BOM stage ID here, while stored rows get
                                ' BomStage.StageID from the query; StageCode, UoMID and UoMCode
                                ' stay null.
                                dr("StageID") = drStockrow("BOMStageID")
                                dr("StageCode") = DBNull.Value
                                dr("StageName") = drStockrow("StageName")
                                dr("UoMID") = System.DBNull.Value
                                dr("UoMCode") = DBNull.Value
                                dr("UomName") = drStockrow("UnitName")
                                dr("ArNumber") = drStockrow("ARNumber")
                                ' BalanceQty comes from the source's ApprovedQty and BatchQTy from
                                ' its ReqQty, so these columns hold different figures for appended
                                ' rows than for stored rows.
                                dr("BalanceQty") = drStockrow("ApprovedQty")
                                dr("BatchQTy") = drStockrow("ReqQty")
                                ds.Tables("Allocation").Rows.Add(dr)
                                drStockrow = Nothing
                            End If
                        Next
                    End If

                End If
            End If


            GetAllocData = ds

            ds = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing

        Catch Exp As Exception
            ds = Nothing
            ObjDa = Nothing
            ObjCmd = Nothing
            ExceptionObj = Exp
        End Try

        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDBConnection = Nothing

        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function

    ''' <summary>
    ''' Looks up one store's name on the caller's connection and returns it, or an empty string when
    ''' the store has no row or a null Name. The caller owns the connection, so it is not closed
    ''' here; failures are rethrown as ApplicationException.
    ''' </summary>
    Function GetStoreName(ByVal StrStoreID As String, ByVal ObjConn As SqlClient.SqlConnection) As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDa As New SqlClient.SqlDataAdapter
        Dim ds1 As New DataSet
        Dim ExceptionObj As Exception = Nothing
        Dim strName As String
        Try
            Dim strSelect As String
            strSelect = " Select isNULL(Name,'') As Name from Store where Storeid=@StoreID"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = ObjConn
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds1, "Store")
            End If
            ' When Fill was skipped because ObjConn is Nothing, there is no Store table and this
            ' line raises; the Catch turns that into the wrapped exception.
            If ds1.Tables("Store").Rows.Count > 0 Then
                strName = ds1.Tables("Store").Rows(0)("Name").ToString()
            Else
                strName = ""
            End If


        Catch Exp As Exception
            ExceptionObj = Exp
        End Try
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
        Return strName
    End Function

    ''' <summary>
    ''' Returns the StandardID of one ProductAr lot as text, or an empty string when the lot has no
    ''' row or no standard. It follows GetStoreName's pattern: runs on the caller's connection,
    ''' leaves it as found, and wraps failures.
    ''' </summary>
    Function GetPharmaID(ByVal StrArID As String, ByVal ObjConn As SqlClient.SqlConnection) As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDa As New SqlClient.SqlDataAdapter
        Dim ds1 As New DataSet
        Dim ExceptionObj As Exception = Nothing
        Dim strName As String
        Try
            Dim strSelect As String
            strSelect = " Select isNULL(Cast(StandardID as Varchar(50)),'') As Name from Productar where ProductarID=@ProductArID"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = ObjConn
                .Parameters.AddWithValue("@ProductArID", If(StrArID, ""))
            End With
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDa.SelectCommand = ObjCmd
                ObjDa.Fill(ds1, "Pharma")
            End If
            If ds1.Tables("Pharma").Rows.Count > 0 Then
                strName = ds1.Tables("Pharma").Rows(0)("Name").ToString()
            Else
                strName = ""
            End If


        Catch Exp As Exception
            ExceptionObj = Exp
        End Try
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
        Return strName
    End Function

    ''' <summary>
    ''' Returns the DocumentID of one production order as text. ExecuteScalar is called directly, so
    ''' ObjConn must already be open. When no order matches, ExecuteScalar returns Nothing and
    ''' ToString raises; that and any other failure is shown in a MsgBox and the function returns
    ''' Nothing instead of raising.
    ''' </summary>
    Function GetDocumentID(ByVal StrProdID As String, ByVal ObjConn As SqlClient.SqlConnection) As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim Str As String
        Dim strDocID As String
        Try
            Dim strSelect As String
            strSelect = " Select isNULL(DocumentID,'') As Name from ProductIonOrder where ProductIonOrderid=@ProductionOrderID"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = ObjConn
                .Parameters.AddWithValue("@ProductionOrderID", If(StrProdID, ""))
                Str = .ExecuteScalar.ToString()
            End With
            strDocID = Str
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return strDocID
    End Function

    ''' <summary>
    ''' First step of the allocation path: replaces DsDetails with what dsBPRApprove.ExplodeBomPM
    ''' returns for the location and order filter, and returns that same set. CopyProductArToTemp
    ''' and BMRAllocation then expect it to contain a BOMPM table. dtLoginDate is never assigned, so
    ''' the default Date value is what gets passed on.
    ''' </summary>
    Function ExplodeBomPM(ByVal StrLocID As String, ByVal StrComID As String, ByVal StrFilter As String) As DataSet
        Dim obj As New DataBaseAccessSystem
        Dim ObjMiscDS As New dsMiscelleanous
        Dim ObjConn As SqlClient.SqlConnection = obj.dbConnection()
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDa As New SqlClient.SqlDataAdapter
        Dim objBMRA As New dsBPRApprove
        Dim dtLoginDate As Date
        Dim ExceptionObj As Exception = Nothing
        Try
            ' Assigning to the field rather than a local is what makes the requirements visible to
            ' the later CopyProductArToTemp and GeneralIssue calls; any BMRAllocation table from
            ' an earlier run goes away with the old set.
            DsDetails = objBMRA.ExplodeBomPM("", StrLocID, dtLoginDate, StrFilter)
            ExplodeBomPM = DsDetails
        Catch Exp As Exception
            ExceptionObj = Exp
        End Try

        ' The connection opened at the top is only closed here, because the explosion itself runs
        ' inside dsBPRApprove.
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        obj = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing


    End Function

    ''' <summary>
    ''' Second step: reloads DsDetails.ProductAr with the lots still free at StrLocID, then runs
    ''' BMRAllocation, so one call performs the whole allocation. ObjConn comes from the caller and
    ''' is neither opened nor closed here. Lots load earliest ExpiryDate first, then ApprovedDate,
    ''' then ArNumber, and GeneralIssue walks them in that order, so the soonest-expiring stock is
    ''' allocated first.
    ''' </summary>
    Sub CopyProductArToTemp(ByVal StrLocID As String, ByVal ObjConn As SqlClient.SqlConnection)
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim Objda As New SqlClient.SqlDataAdapter
        Dim ExceptionObj As Exception = Nothing
        Dim k As Integer
        Try
            ' Rows are deleted from the last index down so the loop stays valid when Delete
            ' removes a row outright, as it does for Added rows. Rows that came from an earlier
            ' Fill are only marked Deleted; they stay in the table but drop out of DefaultView, so
            ' GeneralIssue sees only the lots loaded below.
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    For k = DsDetails.Tables("ProductAr").Rows.Count - 1 To 0 Step -1
                        DsDetails.Tables("ProductAr").Rows(k).Delete()
                    Next
                End If
            End If

            Dim strSelect As String
            strSelect = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,STORE.Name as StoreName,Store.Code as StoreCode,"
            strSelect = strSelect & " Cast(ProductAr.LocationID as Varchar(50)) as LocationID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            strSelect = strSelect & " Cast(ProductAr.StandardID as Varchar(50)) as StandardID,Cast(ProductAr.StoreID as Varchar(50)) as StoreID,"
            strSelect = strSelect & " ProductAr.ArNumber,ProductAr.ArDate,ProductAr.ApprovedDate,ProductAr.ApprovedQty,ProductAr.LandedRate,"
            strSelect = strSelect & " ProductAr.ExpiryDate,ProductAr.SamplingQty,ProductAr.AllocatedQty,ProductAr.WipQty,"
            strSelect = strSelect & " ProductAr.ReserveQty,ProductAr.BalanceQty,ProductAr.Status,ProductAr.BatchNo,"
            strSelect = strSelect & " ProductAr.MfgDate,Cast(ProductAr.ManufacturerID as Varchar(50)) as ManufacturerID,"
            strSelect = strSelect & " Cast(ProductAr.GRNDocumentID as Varchar(50)) as GRNDocumentID,Cast(ProductAr.SupplierID as Varchar(50)) as SupplierID,"
            ' AvlQty is computed once by this query and lowered in memory by GeneralIssue as lots
            ' are allocated. Example: ApprovedQty 100 and AllocatedQty 62.5 give AvlQty 37.5.
            strSelect = strSelect & " ProductAr.OldArNumber,ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0) AS AvlQty From ProductAr"
            strSelect = strSelect & " INNER JOIN STORE ON STORE.STOREID=ProductAr.STOREID"
            strSelect = strSelect & " WHERE (ProductAr.LocationID = @LocationID) "
            ' A lot qualifies only if it is Approved or Open, HOLD is '0', its store's Type
            ' differs from the identifier on the next line, and its free quantity rounded to 4
            ' places is above 0. Example: ApprovedQty 10 with AllocatedQty 9.99998 leaves 0.00002,
            ' which rounds to 0, so the lot is left out.
            strSelect = strSelect & " AND (ProductAr.Status = 'Approved' OR ProductAr.Status = 'Open') AND HOLD='0'"
            strSelect = strSelect & " AND (Store.Type <> 'C013FA8D-3FA9-11D6-B3AE-0050BA899FDD') "
            strSelect = strSelect & " AND (ROUND(ISNULL(ProductAr.ApprovedQty, 0) - ISNULL(ProductAr.AllocatedQty, 0), 4) > 0)"
            strSelect = strSelect & " Order By ProductAr.ExpiryDate,ProductAr.ApprovedDate,ProductAr.Arnumber"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = ObjConn
                .Parameters.AddWithValue("@LocationID", If(StrLocID, ""))
            End With

            ' When ObjConn is Nothing no lots are loaded, but BMRAllocation below still runs on
            ' whatever ProductAr holds.
            If Not IsNothing(ObjConn) Then
                Objda.SelectCommand = ObjCmd
                Objda.Fill(DsDetails, "ProductAr")
            End If

            ' Allocation runs straight after the reload, so every BOMPM row is matched against
            ' this fresh lot list, with AvlQty untouched by earlier runs.
            BMRAllocation(ObjConn)


        Catch Exp As Exception
            ExceptionObj = Exp
        End Try

        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing

    End Sub

    ''' <summary>
    ''' Walks the BOMPM rows in table order and allocates each through GeneralIssue, first loading
    ''' the fields GeneralIssue reads: DBalQty from Quantity and iRoundOffVal from ItemRoundOffValue
    ''' or the RoundOffValue default. Rows are not independent: lots used by an earlier row keep a
    ''' lower AvlQty for later rows of the same item, so row order decides which production order
    ''' gets which lot.
    ''' </summary>
    Sub BMRAllocation(ByVal ObjConn As SqlClient.SqlConnection)
        Dim ExceptionObj As Exception = Nothing
        Dim i As Integer
        Dim StrProdid As String
        Dim strItemid As String

        Try
            If Not IsNothing(DsDetails.Tables("BOMPM")) Then
                If DsDetails.Tables("BOMPM").Rows.Count > 0 Then
                    For i = 0 To DsDetails.Tables("BOMPM").Rows.Count - 1
                        ' Quantity is converted to Double on assignment, so a null Quantity raises
                        ' here and the whole allocation call fails with the wrapped exception.
                        DBalQty = DsDetails.Tables("BOMPM").Rows(i)("Quantity")
                        strItemid = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                        StrProdid = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")

                        If Not IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("ItemRoundOffValue")) Then
                            iRoundOffVal = DsDetails.Tables("BOMPM").Rows(i)("ItemRoundOffValue")
                        Else
                            ' CInt rounds to the nearest whole number with halves going to the
                            ' even neighbour, so a RoundOffValue of 2.5 gives 2 and 3.5 gives 4.
                            iRoundOffVal = CInt(RoundOffValue)
                        End If
                        ' A Quantity of 0 or less produces no BMRAllocation row at all, not even
                        ' an 'NA' one.
                        If DBalQty > 0 Then
                            GeneralIssue(ObjConn, i)
                        End If
                    Next
                End If
            End If

        Catch Exp As Exception
            ExceptionObj = Exp
        End Try
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing

    End Sub

    ''' <summary>
    ''' Allocates DBalQty of BOMPM row i across the matching lots and appends one BMRAllocation row
    ''' per lot used. A lot with enough AvlQty takes the whole remainder and ends the loop; a lot
    ''' with less gives all it has and the loop moves on; if the last matching lot is passed with
    ''' quantity still owed, a shortfall row records it. With no matching lot at all, a single 'NA'
    ''' row carries the full quantity. Nothing happens when DsDetails has no ProductAr table.
    ''' </summary>
    Sub GeneralIssue(ByVal ObjConn As SqlClient.SqlConnection, ByVal i As Integer)
        Dim ExceptionObj As Exception = Nothing
        Dim k As Integer
        Dim Adjqty As Double
        Dim tempAdqty As Double
        Try
            If Not IsNothing(DsDetails.Tables("ProductAr")) Then
                If DsDetails.Tables("ProductAr").Rows.Count > 0 Then
                    If Not IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")) Then
                        ' Lots match on ProductID equal to the row's ITEMID and, when the row has
                        ' one, on StandardID. The IDs compare as text, which works because
                        ' CopyProductArToTemp casts ProductID and StandardID to varchar(50).
                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductID='" & DsDetails.Tables("BOMPM").Rows(i)("ITEMID") & "' And StandardID='" & DsDetails.Tables("BOMPM").Rows(i)("StandardID") & "'"
                    Else
                        ' Without a StandardID on the requirement any standard of the item
                        ' matches, so lots of several standards can be consumed for one row.
                        DsDetails.Tables("ProductAr").DefaultView.RowFilter = "ProductID='" & DsDetails.Tables("BOMPM").Rows(i)("ITEMID") & "'"
                    End If

                End If
                ' BMRTable is called for every requirement but adds the table only the first time,
                ' so rows accumulate across all BOMPM rows. It runs even when ProductAr has no
                ' rows, so the 'NA' branch below always has a table to add to.
                BMRTable()
                If (DsDetails.Tables("ProductAr").DefaultView.Count > 0) Then
                    For k = 0 To DsDetails.Tables("ProductAr").DefaultView.Count - 1
                        ' Whole-remainder case. Example: DBalQty 30 against a lot with AvlQty 40
                        ' and AllocatedQty 60 gives a row with AllocatedQty 30, IssueQty 60 and
                        ' TotAllocatedQty 90; the lot then holds AllocatedQty 90 and AvlQty 10,
                        ' and DBalQty drops to 0.
                        If DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") >= DBalQty Then
                            Dim dr As DataRow
                            dr = DsDetails.Tables("BMRAllocation").NewRow
                            dr("PlantID") = DsDetails.Tables("BOMPM").Rows(i)("PlantID")
                            dr("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            dr("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            dr("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            dr("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            dr("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            dr("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            dr("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            dr("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            dr("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            dr("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            dr("ArNumber") = DsDetails.Tables("productAr").DefaultView.Item(k)("ArNumber")
                            dr("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("StoreName")
                            dr("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            dr("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            dr("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            dr("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            dr("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            dr("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("LandedRate")
                            dr("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            dr("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            ' IssueQty is copied before the lot's AllocatedQty is raised further
                            ' down, so it records what was allocated on the lot before this
                            ' requirement.
                            dr("IssueQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty")
                            dr("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("BalanceQty")
                            dr("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            dr("ProductExpiryDate") = DsDetails.Tables("BOMPM").Rows(i)("ProductExpiryDate")
                            dr("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            dr("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            dr("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("StoreID")
                            dr("StageOrder") = DsDetails.Tables("BOMPM").Rows(i)("StageOrder")
                            dr("MovementType") = DsDetails.Tables("BOMPM").Rows(i)("MovementType")
                            dr("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            dr("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            dr("ExplosionOrder") = DsDetails.Tables("BOMPM").Rows(i)("ExplosionOrder")
                            dr("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("ProductArID")
                            ' ApprovedQty in the result holds the quantity taken from this lot,
                            ' not the lot's approved stock.
                            dr("ApprovedQty") = DBalQty
                            tempAdqty = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") + DBalQty
                            ' TotAllocatedQty is rounded only when iRoundOffVal is positive; e.g.
                            ' 60 plus 30.456 with iRoundOffVal 2 gives 90.46.
                            If Val(iRoundOffVal) > 0 Then
                                dr("TotAllocatedQty") = System.Math.Round(tempAdqty, iRoundOffVal)
                            Else
                                dr("TotAllocatedQty") = tempAdqty
                            End If

                            dr("AllocatedQty") = DBalQty
                            dr("NewPharmaGrpID") = ""
                            dr("ItemRoundOffValue") = iRoundOffVal
                            dr("IsMain") = ""
                            dr("IngredientState") = ""
                            ' The row is added before the lot is edited, so every lot value copied
                            ' into it shows the lot as it was before this requirement.
                            DsDetails.Tables("BMRAllocation").Rows.Add(dr)
                            ' This check holds whenever it is reached, since lot k was just read
                            ' through the view.
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                Adjqty = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") + DBalQty
                                If Not Val((iRoundOffVal > 0)) = 0 Then
                                    tempAdqty = System.Math.Round(Adjqty, iRoundOffVal)
                                Else
                                    tempAdqty = Adjqty
                                End If
                                DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") = tempAdqty
                            End If
                            ' AvlQty is lowered after AllocatedQty is raised; editing those two
                            ' columns leaves the ProductID and StandardID filter unchanged, so lot
                            ' k stays at index k for both edits.
                            DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") - DBalQty
                            ' Clearing DBalQty and leaving the loop skips the shortfall check
                            ' below, so a fully covered requirement never gets a shortfall row.
                            DBalQty = 0
                            Exit For
                        ElseIf DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") > 0 AndAlso DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") < DBalQty Then
                            Dim dr As DataRow
                            dr = DsDetails.Tables("BMRAllocation").NewRow
                            dr("PlantID") = DsDetails.Tables("BOMPM").Rows(i)("PlantID")
                            dr("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            dr("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            dr("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            dr("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            dr("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            dr("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            dr("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            dr("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            dr("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            dr("ArNumber") = DsDetails.Tables("productAr").DefaultView.Item(k)("ArNumber")
                            dr("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("StoreName")
                            dr("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            dr("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            dr("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            dr("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            dr("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            dr("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("LandedRate")
                            dr("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            dr("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            dr("IssueQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty")
                            dr("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("BalanceQty")
                            dr("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            dr("ProductExpiryDate") = DsDetails.Tables("BOMPM").Rows(i)("ProductExpiryDate")
                            dr("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            dr("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            dr("StoreID") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("StoreID")
                            dr("StageOrder") = DsDetails.Tables("BOMPM").Rows(i)("StageOrder")
                            dr("MovementType") = DsDetails.Tables("BOMPM").Rows(i)("MovementType")
                            dr("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            dr("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            dr("ExplosionOrder") = DsDetails.Tables("BOMPM").Rows(i)("ExplosionOrder")
                            dr("ProductArID") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("ProductArID")
                            ' Here ApprovedQty and AllocatedQty take the lot's whole AvlQty, read
                            ' before AvlQty is zeroed at the end of this branch.
                            dr("ApprovedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty")
                            tempAdqty = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") + DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty")
                            If Val(iRoundOffVal) > 0 Then
                                dr("TotAllocatedQty") = System.Math.Round(tempAdqty, iRoundOffVal)
                            Else
                                dr("TotAllocatedQty") = tempAdqty
                            End If
                            dr("AllocatedQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty")
                            dr("NewPharmaGrpID") = ""
                            dr("ItemRoundOffValue") = iRoundOffVal
                            dr("IsMain") = ""
                            dr("IngredientState") = ""
                            DsDetails.Tables("BMRAllocation").Rows.Add(dr)
                            If DsDetails.Tables("ProductAr").DefaultView.Count > 0 Then
                                Adjqty = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") + DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty")
                                If Not Val((iRoundOffVal > 0)) = 0 Then
                                    tempAdqty = System.Math.Round(Adjqty, iRoundOffVal)
                                Else
                                    tempAdqty = Adjqty
                                End If
                                DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty") = tempAdqty
                            End If
                            ' DBalQty must be lowered before AvlQty is set to 0, because the
                            ' subtraction reads the lot's AvlQty; swapping the two lines would
                            ' leave DBalQty unchanged.
                            DBalQty = DBalQty - DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty")
                            DsDetails.Tables("ProductAr").DefaultView.Item(k)("AvlQty") = 0
                        End If
                        ' Shortfall check, reached after either branch and acting only on the last
                        ' matching lot. Example: DBalQty 50 and a single lot with AvlQty 20: the
                        ' partial branch leaves 30, k is the last index, so a row with
                        ' AllocatedQty 30 and empty ProductArID and StoreID is added. Its
                        ' ArNumber, StoreName, LandedRate, IssueQty and BalanceQty still come from
                        ' that last lot as updated above.
                        If (k = DsDetails.Tables("ProductAr").DefaultView.Count - 1 And DBalQty > 0) Then
                            Dim dr As DataRow
                            dr = DsDetails.Tables("BMRAllocation").NewRow
                            dr("PlantID") = ""
                            dr("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                            dr("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                            dr("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                            dr("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                            dr("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                            dr("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                            dr("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                            dr("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                            dr("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                            dr("ArNumber") = DsDetails.Tables("productAr").DefaultView.Item(k)("ArNumber")
                            dr("StoreName") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("StoreName")
                            dr("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                            dr("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                            dr("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                            dr("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                            dr("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                            dr("LandedRate") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("LandedRate")
                            dr("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                            dr("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                            dr("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                            dr("IssueQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("AllocatedQty")
                            dr("BalanceQty") = DsDetails.Tables("ProductAr").DefaultView.Item(k)("BalanceQty")
                            dr("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                            ' gConstMinimumDate fills the DateTime column where no lot expiry
                            ' applies.
                            dr("ProductExpiryDate") = gConstMinimumDate
                            dr("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                            dr("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                            dr("StoreID") = ""
                            dr("StageOrder") = ""
                            dr("MovementType") = ""
                            dr("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                            dr("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                            dr("ExplosionOrder") = ""
                            dr("ProductArID") = ""
                            ' ApprovedQty and TotAllocatedQty are 0 because no stock backs this
                            ' row, while AllocatedQty keeps the unmet amount.
                            dr("ApprovedQty") = 0
                            dr("TotAllocatedQty") = 0
                            dr("AllocatedQty") = DBalQty
                            dr("NewPharmaGrpID") = ""
                            dr("ItemRoundOffValue") = iRoundOffVal
                            dr("IsMain") = ""
                            dr("IngredientState") = ""
                            DsDetails.Tables("BMRAllocation").Rows.Add(dr)
                            Exit For
                        End If
                    Next

                Else
                    ' No lot matches the item, or ProductAr has no rows: one row carries the whole
                    ' requirement with ArNumber 'NA', the same text UpdateData compares ArNo
                    ' against.
                    Dim dr As DataRow
                    dr = DsDetails.Tables("BMRAllocation").NewRow
                    dr("PlantID") = ""
                    dr("ProductionOrderID") = DsDetails.Tables("BOMPM").Rows(i)("ProductionOrderID")
                    dr("ProductID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                    dr("ProductCode") = DsDetails.Tables("BOMPM").Rows(i)("ProductCode")
                    dr("ProductName") = DsDetails.Tables("BOMPM").Rows(i)("ProductName")
                    dr("ItemCode") = DsDetails.Tables("BOMPM").Rows(i)("ItemCode")
                    dr("ItemName") = DsDetails.Tables("BOMPM").Rows(i)("ItemName")
                    dr("OldItemCode") = DsDetails.Tables("BOMPM").Rows(i)("OldCode")
                    dr("ProductType") = DsDetails.Tables("BOMPM").Rows(i)("ProductType")
                    dr("BomOrder") = DsDetails.Tables("BOMPM").Rows(i)("BomOrder")
                    dr("StageName") = DsDetails.Tables("BOMPM").Rows(i)("StageName")
                    dr("ArNumber") = "NA"
                    dr("StoreName") = ""
                    dr("PhGroup") = DsDetails.Tables("BOMPM").Rows(i)("PharmaGrp")
                    dr("UnitName") = DsDetails.Tables("BOMPM").Rows(i)("UnitName")
                    dr("DocumentID") = DsDetails.Tables("BOMPM").Rows(i)("DocumentID")
                    dr("BatchNo") = DsDetails.Tables("BOMPM").Rows(i)("BatchNo")
                    dr("BatchQty") = DsDetails.Tables("BOMPM").Rows(i)("BatchQty")
                    dr("LandedRate") = 0
                    dr("ProductPackID") = DsDetails.Tables("BOMPM").Rows(i)("ProductID")
                    dr("StageID") = DsDetails.Tables("BOMPM").Rows(i)("StageID")
                    dr("WorkOrderNo") = DsDetails.Tables("BOMPM").Rows(i)("DocumentNumber")
                    dr("IssueQty") = 0
                    dr("BalanceQty") = 0
                    dr("ProductBatchSize") = DsDetails.Tables("BOMPM").Rows(i)("ProductBatchSize")
                    dr("ProductExpiryDate") = gConstMinimumDate
                    dr("BOMID") = DsDetails.Tables("BOMPM").Rows(i)("BOMID")
                    dr("BOMStageID") = DsDetails.Tables("BOMPM").Rows(i)("BOMStageID")
                    dr("StoreID") = ""
                    dr("StageOrder") = ""
                    dr("MovementType") = ""
                    dr("ItemID") = DsDetails.Tables("BOMPM").Rows(i)("ItemID")
                    dr("StandardID") = IIf(IsDBNull(DsDetails.Tables("BOMPM").Rows(i)("StandardID")), "", DsDetails.Tables("BOMPM").Rows(i)("StandardID"))
                    dr("ExplosionOrder") = ""
                    dr("ProductArID") = ""
                    dr("ApprovedQty") = 0
                    dr("TotAllocatedQty") = 0
                    dr("AllocatedQty") = DBalQty
                    dr("NewPharmaGrpID") = ""
                    dr("ItemRoundOffValue") = iRoundOffVal
                    dr("IsMain") = ""
                    dr("IngredientState") = ""
                    DsDetails.Tables("BMRAllocation").Rows.Add(dr)
                End If
            End If
        Catch Exp As Exception
            ExceptionObj = Exp
        End Try
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Sub

    ''' <summary>
    ''' Defines the BMRAllocation result table and adds it to DsDetails only when no table of that
    ''' name exists, so repeated calls keep the first table and its rows. Nearly every column is
    ''' String, so quantities and rates assigned by GeneralIssue are stored as text; only BomOrder
    ''' (Int32) and ProductExpiryDate (DateTime) are typed, and values put into them must convert to
    ''' those types.
    ''' </summary>
    Sub BMRTable()
        Dim ds As New DataTable
        Dim ExceptionObj As Exception = Nothing
        Try
            With ds
                .Columns.Add("PlantID", Type.GetType("System.String"))
                .Columns.Add("ProductionOrderID", Type.GetType("System.String"))
                .Columns.Add("ProductID", Type.GetType("System.String"))
                .Columns.Add("ProductCode", Type.GetType("System.String"))
                .Columns.Add("ProductName", Type.GetType("System.String"))
                .Columns.Add("ItemCode", Type.GetType("System.String"))
                .Columns.Add("OldItemCode", Type.GetType("System.String"))
                .Columns.Add("ItemName", Type.GetType("System.String"))
                .Columns.Add("ProductType", Type.GetType("System.String"))
                .Columns.Add("StageName", Type.GetType("System.String"))
                .Columns.Add("BomOrder", Type.GetType("System.Int32"))
                .Columns.Add("ArNumber", Type.GetType("System.String"))
                .Columns.Add("StoreName", Type.GetType("System.String"))
                .Columns.Add("PhGroup", Type.GetType("System.String"))
                .Columns.Add("UnitName", Type.GetType("System.String"))
                .Columns.Add("DocumentID", Type.GetType("System.String"))
                .Columns.Add("LandedRate", Type.GetType("System.String"))
                .Columns.Add("ProductPackID", Type.GetType("System.String"))
                .Columns.Add("ProductBatchSize", Type.GetType("System.String"))
                .Columns.Add("ProductExpiryDate", Type.GetType("System.DateTime"))
                .Columns.Add("BOMID", Type.GetType("System.String"))
                .Columns.Add("BomStageID", Type.GetType("System.String"))
                .Columns.Add("StageID", Type.GetType("System.String"))
                .Columns.Add("WorkOrderNo", Type.GetType("System.String"))
                .Columns.Add("BatchNo", Type.GetType("System.String"))
                .Columns.Add("BatchQty", Type.GetType("System.String"))
                .Columns.Add("IssueQty", Type.GetType("System.String"))
                .Columns.Add("StoreID", Type.GetType("System.String"))
                .Columns.Add("BalanceQty", Type.GetType("System.String"))
                .Columns.Add("StageOrder", Type.GetType("System.String"))
                .Columns.Add("MovementType", Type.GetType("System.String"))
                .Columns.Add("ItemID", Type.GetType("System.String"))
                .Columns.Add("StandardID", Type.GetType("System.String"))
                .Columns.Add("ExplosionOrder", Type.GetType("System.String"))
                .Columns.Add("ProductArID", Type.GetType("System.String"))
                .Columns.Add("ApprovedQty", Type.GetType("System.String"))
                .Columns.Add("TotAllocatedQty", Type.GetType("System.String"))
                .Columns.Add("AllocatedQty", Type.GetType("System.String"))
                .Columns.Add("NewPharmaGrpID", Type.GetType("System.String"))
                .Columns.Add("ItemRoundOffValue", Type.GetType("System.String"))
                .Columns.Add("IsMain", Type.GetType("System.String"))
                .Columns.Add("IngredientState", Type.GetType("System.String"))
            End With
            ds.TableName = "BMRAllocation"
            ' The empty Then branch keeps an existing table as it is; the DataTable just built is
            ' then left unused.
            If DsDetails.Tables.Contains("BMRAllocation") Then
            Else
                DsDetails.Tables.Add(ds)

            End If
        Catch Exp As Exception
            ExceptionObj = Exp
        End Try

        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Sub

    ''' <summary>
    ''' Reads the RoundOffValue company parameter into the RoundOffValue field. BMRAllocation uses
    ''' that field only for requirements without an ItemRoundOffValue, so this must run on the same
    ''' instance before CopyProductArToTemp to have any effect. If several rows match, the last one
    ''' read wins; if none, the field keeps its previous value.
    ''' </summary>
    Sub GetRoundOffvalue(ByVal ObjConn As SqlClient.SqlConnection)
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim drCommon As SqlClient.SqlDataReader = Nothing
        Dim strSql As String
        Dim Exp As Exception = Nothing
        Try
            strSql = "Select ParamValue From ComParameter Where ParamName = 'RoundOffValue'"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
                drCommon = .ExecuteReader(CommandBehavior.Default)
            End With
            While drCommon.Read
                ' The value is converted to Double on assignment, so a non-numeric ParamValue
                ' raises and reaches the caller as the wrapped exception.
                RoundOffValue = drCommon("ParamValue")
            End While
            drCommon.Close()
            ObjCmd = Nothing
        Catch ex As Exception
            ' The reader is closed on failure too, since an open reader blocks further commands on
            ' the caller's connection unless MARS is enabled.
            If Not drCommon Is Nothing Then drCommon.Close()
            ObjCmd = Nothing
            Exp = ex
        End Try
        If Not IsNothing(Exp) Then
            Throw New System.ApplicationException(Exp.Message & vbCrLf & Me.GetType.Name & ":" & Exp.TargetSite.Name)
        End If
        Exp = Nothing
    End Sub

    ''' <summary>
    ''' Marks the selected items as finished for issue by setting their status to 'IssueEnd', which
    ''' removes them from GetData's list. StrProdOrderID is a comma-separated ID list expanded by
    ''' AddInListParameters. Strmnuitem equal to BPRFormulationIssue updates
    ''' ProductionOrderProduct.Status by ProductionOrderProductID, and any other value updates
    ''' ProductionOrder.StatusIssue by ProductionOrderID, matching the key GetData returns for the
    ''' same tag.
    ''' </summary>
    Sub UpdateIssueStat(ByVal StrProdOrderID As String, ByVal Strmnuitem As String)
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim Objuser As New DataBaseAccessSystem
        Dim ObjConn As SqlClient.SqlConnection = Objuser.dbConnection()
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' already opened; the single UPDATE is then committed or rolled back as a whole.
        Dim ObjTrans As System.Data.SqlClient.SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ExceptionObj As Exception = Nothing
        Try
            Dim strUpdate As String
            If Strmnuitem <> "BPRFormulationIssue" Then
                strUpdate = "Update ProductionOrder Set StatusIssue = 'IssueEnd' Where ProductionOrderID IN( " & AddInListParameters(ObjCmd, StrProdOrderID, "ProductionOrderID") & ")"
            Else
                strUpdate = "Update ProductionOrderProduct Set Status = 'IssueEnd' Where ProductionOrderProductID IN( " & AddInListParameters(ObjCmd, StrProdOrderID, "ProductionOrderProductID") & ")"
            End If
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strUpdate
                .Connection = ObjConn
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With
            ObjTrans.Commit()
            ObjCmd = Nothing
            ObjTrans = Nothing
        Catch Exp As Exception
            ObjTrans.Rollback()
            ObjCmd = Nothing
            ObjTrans = Nothing
            ExceptionObj = Exp
        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        Objuser = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing

    End Sub

    ''' <summary>
    ''' Posts one material issue in a single ReadCommitted transaction and returns "Data Updated
    ''' Successfully", or raises on failure. DsData needs a Document table whose first row gives
    ''' company, location, year, login date, user, currency and exchange rate, and a Product table
    ''' with one row per issued line. One 'PIS' document is created, then each line gets a Stock out
    ''' entry, a StockWip in entry, its allocation record and status updates; after commit a summary
    ''' email may follow.
    ''' </summary>
    Function UpdateData(ByVal DsData As DataSet, ByVal StrLocID As String, ByVal StrEmailID As String, ByRef Errmsg As String) As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim d As DataBaseAccessSystem = New DataBaseAccessSystem
        Dim objUser As dsMiscelleanous = New dsMiscelleanous
        Dim ObjConn As SqlClient.SqlConnection = d.dbConnection()
        Dim ObjTrans As System.Data.SqlClient.SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ExceptionObj As Exception = Nothing
        Dim ObjAll As New dsMiscelleanous
        Dim StrInsert As String
        Dim StrDocNo As String
        Dim StrStockID As String
        Dim ObjStockId As String
        Dim strStockWipID As String
        Dim strgstrWaterProdID As String
        Dim strProdID As String
        Dim ObjWipID As String
        Dim obj As String
        Dim ObjBOMPM As dsSAMApproval
        Dim strEmailVal As String

        Try

            If Not IsNothing(DsData) Then
                ' The PIS document header is created only when Product holds at least one line.
                If DsData.Tables("Product").Rows.Count > 0 Then
                    With DsData.Tables("Document").Rows(0)
                        StrDocNo = objUser.Get_Doc_ID(ObjConn, ObjTrans, .Item("CompanyID"), .Item("LocationID"), "PIS", .Item("YearID"), .Item("LoginDate"), "", "", "")
                    End With
                    With ObjCmd
                        .CommandType = CommandType.Text
                        ' SELECT NEWID() gives the new document's key up front, because the same
                        ' value is needed as the Stock and StockWip DocumentID and for the posting
                        ' and tracking calls further down.
                        .CommandText = "Select NewID()"
                        .Connection = ObjConn
                        .Transaction = ObjTrans

                        StrStockID = .ExecuteScalar().ToString()
                    End With
                    With DsData.Tables("Document").Rows(0)

                        StrInsert = " INSERT INTO Document (DocumentID,CompanyID,LocationID,LOBID,YearID,DocumentType"
                        StrInsert = StrInsert & " ,DocumentDate,DocumentNumber,UserDocumentNumber,CurrencyID"
                        StrInsert = StrInsert & " ,ExchangeRate,Remarks,Preparedby, PreparedDate, CreatedBy, ReferenceID) VALUES("
                        StrInsert = StrInsert & " @DocumentID, @CompanyID, @LocationID,"
                        StrInsert = StrInsert & " NULL, @YearID,'PIS',"
                        StrInsert = StrInsert & " @DocumentDate, @DocumentNumber ,"
                        StrInsert = StrInsert & " @UserDocumentNumber ,"
                        StrInsert = StrInsert & " @CurrencyID, @ExchangeRate, NULL, "
                        StrInsert = StrInsert & " @PreparedBy,"
                        StrInsert = StrInsert & " @PreparedDate,"
                        StrInsert = StrInsert & " @CreatedBy,"
                        StrInsert = StrInsert & " @ReferenceID"
                        StrInsert = StrInsert & " )"

                        ' The same ObjCmd serves every statement, so its parameters are cleared
                        ' before each new set is added.
                        ObjCmd.Parameters.Clear()
                        ObjCmd.Parameters.AddWithValue("@DocumentID", If(StrStockID, ""))
                        ObjCmd.Parameters.AddWithValue("@CompanyID", .Item("CompanyID").ToString())
                        ObjCmd.Parameters.AddWithValue("@LocationID", .Item("LocationID").ToString())
                        ObjCmd.Parameters.AddWithValue("@YearID", .Item("YearID").ToString())
                        ' Dates go in as MM/dd/yyyy text rather than DateTime values, so SQL
                        ' Server converts them according to its own date format settings.
                        ObjCmd.Parameters.AddWithValue("@DocumentDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
                        ObjCmd.Parameters.AddWithValue("@DocumentNumber", If(StrDocNo, ""))
                        ObjCmd.Parameters.AddWithValue("@UserDocumentNumber", If(StrDocNo, ""))
                        ObjCmd.Parameters.AddWithValue("@CurrencyID", .Item("CurrencyID").ToString())
                        ObjCmd.Parameters.AddWithValue("@ExchangeRate", .Item("ExchangeRate").ToString())
                        ObjCmd.Parameters.AddWithValue("@PreparedBy", Trim(.Item("UserName")))
                        ObjCmd.Parameters.AddWithValue("@PreparedDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
                        ObjCmd.Parameters.AddWithValue("@CreatedBy", Trim(.Item("UserName")))
                        ' ReferenceID links the new PIS document to the first product line's
                        ' source document only.
                        ObjCmd.Parameters.AddWithValue("@ReferenceID", DsData.Tables("Product").Rows(0).Item("DocumentID").ToString())
                    End With
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = ObjConn
                        .Transaction = ObjTrans
                        .ExecuteNonQuery()
                    End With
                End If
                For i As Integer = 0 To DsData.Tables("Product").Rows.Count - 1
                    ' For lines of IsType PM with a real AR number the lot's AllocatedQty is
                    ' raised by Qty. Val reads the leading number of the text, so a Qty of "12.5"
                    ' adds 12.5 and a non-numeric Qty adds 0.
                    If Trim(DsData.Tables("Product").Rows(i).Item("IsType")) = "PM" And Trim(DsData.Tables("Product").Rows(i).Item("ArNo")) <> "NA" Then
                        StrInsert = "Update ProductAr Set "
                        StrInsert = StrInsert & " AllocatedQty = IsNull(AllocatedQty, 0) + @Qty"
                        StrInsert = StrInsert & " Where ProductArID = @ProductArID"
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = StrInsert
                            .Connection = ObjConn
                            .Transaction = ObjTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@Qty", Val(DsData.Tables("Product").Rows(i).Item("Qty")))
                            .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                            .ExecuteNonQuery()
                        End With
                    Else

                        ' Lines that are not PM or have ArNo 'NA' raise the lot's AllocatedQty
                        ' only when their ItemID, as text, equals the GstrWaterProdID parameter,
                        ' which is re-read for each such line.
                        StrInsert = "Select ISNULL(ParamValue,'') from comparameter Where paramName='GstrWaterProdID'"
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = StrInsert
                            .Connection = ObjConn
                            .Transaction = ObjTrans
                            .Parameters.Clear()
                            strProdID = .ExecuteScalar.ToString()
                        End With
                        If strProdID = DsData.Tables("Product").Rows(i).Item("ItemID").ToString Then
                            StrInsert = "Update ProductAr Set "
                            StrInsert = StrInsert & " AllocatedQty = IsNull(AllocatedQty, 0) + @Qty"
                            StrInsert = StrInsert & " Where ProductArID = @ProductArID"
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = StrInsert
                                .Connection = ObjConn
                                .Transaction = ObjTrans
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@Qty", Val(DsData.Tables("Product").Rows(i).Item("Qty")))
                                .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If

                    ' Each line becomes one Stock row with OutQuantity equal to Qty, Source 'I',
                    ' Status 'Issue', IsPosted 1 and AccountID set to the location ID; Cost is
                    ' LandedRate times Qty, e.g. rate 4.5 and Qty 20 give 90.
                    StrInsert = " INSERT INTO Stock(StockID, DocumentID, ProductID, StandardID, ProductArID, Batch, StoreID,"
                    StrInsert = StrInsert & " AccountID, InQuantity, OutQuantity, Source, Cost, ReasonID, Status, IsPosted) "
                    StrInsert = StrInsert & " Values (@StockID, "
                    StrInsert = StrInsert & " @DocumentID, "
                    StrInsert = StrInsert & " @ProductID, "
                    StrInsert = StrInsert & " @StandardID "
                    StrInsert = StrInsert & ", @ProductArID, "
                    StrInsert = StrInsert & " Null, "
                    StrInsert = StrInsert & " @StoreID, "
                    StrInsert = StrInsert & " @AccountID, "
                    StrInsert = StrInsert & " 0, "
                    StrInsert = StrInsert & " @OutQuantity, "
                    StrInsert = StrInsert & " 'I', "
                    StrInsert = StrInsert & " @Cost, "
                    StrInsert = StrInsert & " Null, 'Issue', 1)"
                    ' Each new key comes from GetNewID, which is handed the same connection and
                    ' transaction as the inserts.
                    Dim StrNewStockID As String = objUser.GetNewID(ObjConn, ObjTrans)
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = ObjConn
                        .Transaction = ObjTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@StockID", If(StrNewStockID, ""))
                        .Parameters.AddWithValue("@DocumentID", If(StrStockID, ""))
                        .Parameters.AddWithValue("@ProductID", DsData.Tables("Product").Rows(i).Item("ItemID").ToString())
                        ' StandardID is NULL when PharmaGrpNo is null or blank; otherwise the text
                        ' of the PharmaGrp column is stored.
                        If IsDBNull(DsData.Tables("Product").Rows(i).Item("PharmaGrpNo")) = True OrElse Trim(DsData.Tables("Product").Rows(i).Item("PharmaGrpNo")) = "" Then
                            .Parameters.AddWithValue("@StandardID", DBNull.Value)
                        Else
                            .Parameters.AddWithValue("@StandardID", DsData.Tables("Product").Rows(i).Item("PharmaGrp").ToString())
                        End If
                        .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                        .Parameters.AddWithValue("@StoreID", DsData.Tables("Product").Rows(i).Item("StoreID").ToString())
                        .Parameters.AddWithValue("@AccountID", If(StrLocID, ""))
                        .Parameters.AddWithValue("@OutQuantity", Val(DsData.Tables("Product").Rows(i).Item("Qty")))
                        .Parameters.AddWithValue("@Cost", Val(DsData.Tables("Product").Rows(i).Item("LandedRate")) * Val(DsData.Tables("Product").Rows(i).Item("Qty")))
                        .ExecuteNonQuery()
                    End With
                    ' The matching StockWip row records the same Qty coming in (InQuantity), keyed
                    ' by order, BOM stage (the line's StageID) and lot, with RefDocID pointing to
                    ' the line's source document.
                    StrInsert = " INSERT INTO StockWip (StockWipID, DocumentID, PlantID, "
                    StrInsert = StrInsert & " ProductionOrderID, BomStageID, ProductID, "
                    StrInsert = StrInsert & " ProductArID, Source, InQuantity, OutQuantity, Status, RefDocID)"
                    StrInsert = StrInsert & " Values (@StockWipID, @DocumentID, "
                    StrInsert = StrInsert & " @PlantID, @ProductionOrderID, "
                    StrInsert = StrInsert & " @BomStageID, @ProductID, "
                    StrInsert = StrInsert & " @ProductArID, 'I', "
                    StrInsert = StrInsert & " @InQuantity,0,'Updated', @RefDocID ) "
                    Dim StrNewStockWipID As String = objUser.GetNewID(ObjConn, ObjTrans)
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = ObjConn
                        .Transaction = ObjTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@StockWipID", If(StrNewStockWipID, ""))
                        .Parameters.AddWithValue("@DocumentID", If(StrStockID, ""))
                        .Parameters.AddWithValue("@PlantID", DsData.Tables("Product").Rows(i).Item("PlantID").ToString())
                        .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                        .Parameters.AddWithValue("@BomStageID", DsData.Tables("Product").Rows(i).Item("StageID").ToString())
                        .Parameters.AddWithValue("@ProductID", DsData.Tables("Product").Rows(i).Item("ItemID").ToString())
                        .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                        .Parameters.AddWithValue("@InQuantity", Val(DsData.Tables("Product").Rows(i).Item("Qty")))
                        .Parameters.AddWithValue("@RefDocID", DsData.Tables("Product").Rows(i).Item("DocumentID").ToString())
                        .ExecuteNonQuery()

                    End With
                    ' PM lines with an AR number always get a new allocation row with
                    ' AllocatedQuantity and IssuedQty both equal to Qty. Other lines reuse an
                    ' existing allocation for the same order, lot and stage when there is one, and
                    ' insert a new one the same way otherwise.
                    If Trim(DsData.Tables("Product").Rows(i).Item("IsType")) = "PM" And Trim(DsData.Tables("Product").Rows(i).Item("ArNo")) <> "NA" Then
                        StrInsert = " INSERT INTO [ProductionOrderAllocation]([ProductionOrderAllocationID], "
                        StrInsert = StrInsert & " [ProductionOrderID], [ProductPackID], [BomStageID], [ProductID], "
                        StrInsert = StrInsert & " [StandardID], [ProductArID], [StoreID], [AllocatedQuantity], "
                        StrInsert = StrInsert & " [IssuedQty], [Status], [DocumentID])"
                        StrInsert = StrInsert & " Values(@ProductionOrderAllocationID, "
                        StrInsert = StrInsert & " @ProductionOrderID,"
                        StrInsert = StrInsert & " @ProductPackID"
                        StrInsert = StrInsert & ", @BomStageID,"
                        StrInsert = StrInsert & " @ProductID,"
                        StrInsert = StrInsert & " @StandardID"
                        StrInsert = StrInsert & ", @ProductArID"
                        StrInsert = StrInsert & ", @StoreID,"
                        StrInsert = StrInsert & " @AllocatedQuantity,"
                        StrInsert = StrInsert & " @IssuedQty,"
                        StrInsert = StrInsert & " 'Issue', @DocumentID)"
                        Dim StrNewAllocID As String = objUser.GetNewID(ObjConn, ObjTrans)
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = StrInsert
                            .Connection = ObjConn
                            .Transaction = ObjTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductionOrderAllocationID", If(StrNewAllocID, ""))
                            .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                            ' TrimmedOrNull stores NULL for a blank ProductPackID or PharmaGrp
                            ' instead of an empty string.
                            .Parameters.AddWithValue("@ProductPackID", TrimmedOrNull(DsData.Tables("Product").Rows(i).Item("ProductPackID")))
                            .Parameters.AddWithValue("@BomStageID", DsData.Tables("Product").Rows(i).Item("StageID").ToString())
                            .Parameters.AddWithValue("@ProductID", DsData.Tables("Product").Rows(i).Item("ItemID").ToString())
                            .Parameters.AddWithValue("@StandardID", TrimmedOrNull(DsData.Tables("Product").Rows(i).Item("PharmaGrp")))
                            .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                            .Parameters.AddWithValue("@StoreID", DsData.Tables("Product").Rows(i).Item("StoreID").ToString())
                            ' Qty is passed here as the row holds it, without Val, so its type in
                            ' the Product table decides the SQL parameter type.
                            .Parameters.AddWithValue("@AllocatedQuantity", DsData.Tables("Product").Rows(i).Item("Qty"))
                            .Parameters.AddWithValue("@IssuedQty", DsData.Tables("Product").Rows(i).Item("Qty"))
                            .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i).Item("DocumentID").ToString())
                            .ExecuteNonQuery()
                        End With
                    Else
                        StrInsert = "Select Count(*) from  ProductionOrderAllocation "
                        StrInsert = StrInsert & " Where ProductionOrderID = @ProductionOrderID And "
                        StrInsert = StrInsert & " ProductArID = @ProductArID "
                        StrInsert = StrInsert & " and BomStageID= @BomStageID "
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = StrInsert
                            .Connection = ObjConn
                            .Transaction = ObjTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                            .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                            .Parameters.AddWithValue("@BomStageID", DsData.Tables("Product").Rows(i).Item("StageID").ToString())
                        End With

                        ' Count(*) comes back as an Integer, so comparing it with 0 picks insert
                        ' or update. Example: an existing allocation with IssuedQty 5 and a line
                        ' Qty of 3 ends with IssuedQty 8 and an unchanged AllocatedQuantity.
                        If ObjCmd.ExecuteScalar = 0 Then
                            StrInsert = " INSERT INTO [ProductionOrderAllocation]([ProductionOrderAllocationID], "
                            StrInsert = StrInsert & " [ProductionOrderID], [ProductPackID], [BomStageID], [ProductID], "
                            StrInsert = StrInsert & " [StandardID], [ProductArID], [StoreID], [AllocatedQuantity], "
                            StrInsert = StrInsert & " [IssuedQty], [Status], [DocumentID])"
                            StrInsert = StrInsert & " Values(@ProductionOrderAllocationID, "
                            StrInsert = StrInsert & " @ProductionOrderID,"
                            StrInsert = StrInsert & " @ProductPackID"
                            StrInsert = StrInsert & ", @BomStageID,"
                            StrInsert = StrInsert & " @ProductID,"
                            StrInsert = StrInsert & " @StandardID"
                            StrInsert = StrInsert & ", @ProductArID"
                            StrInsert = StrInsert & ", @StoreID,"
                            StrInsert = StrInsert & " @AllocatedQuantity,"
                            StrInsert = StrInsert & " @IssuedQty,"
                            StrInsert = StrInsert & " 'Issue', @DocumentID)"
                            Dim StrNewAllocID As String = objUser.GetNewID(ObjConn, ObjTrans)
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = StrInsert
                                .Connection = ObjConn
                                .Transaction = ObjTrans
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@ProductionOrderAllocationID", If(StrNewAllocID, ""))
                                .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                                .Parameters.AddWithValue("@ProductPackID", TrimmedOrNull(DsData.Tables("Product").Rows(i).Item("ProductPackID")))
                                .Parameters.AddWithValue("@BomStageID", DsData.Tables("Product").Rows(i).Item("StageID").ToString())
                                .Parameters.AddWithValue("@ProductID", DsData.Tables("Product").Rows(i).Item("ItemID").ToString())
                                .Parameters.AddWithValue("@StandardID", TrimmedOrNull(DsData.Tables("Product").Rows(i).Item("PharmaGrp")))
                                .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                                .Parameters.AddWithValue("@StoreID", DsData.Tables("Product").Rows(i).Item("StoreID").ToString())
                                .Parameters.AddWithValue("@AllocatedQuantity", DsData.Tables("Product").Rows(i).Item("Qty"))
                                .Parameters.AddWithValue("@IssuedQty", DsData.Tables("Product").Rows(i).Item("Qty"))
                                .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i).Item("DocumentID").ToString())
                                .ExecuteNonQuery()
                            End With
                        Else
                            ' Only IssuedQty rises; Status is set to 'Issue' on every allocation
                            ' matching the order, lot and stage if more than one exists.
                            StrInsert = "Update ProductionOrderAllocation Set IssuedQty=IssuedQty + @Qty,"
                            StrInsert = StrInsert & "Status='Issue'"
                            StrInsert = StrInsert & " Where ProductionOrderID = @ProductionOrderID And "
                            StrInsert = StrInsert & " ProductArID = @ProductArID "
                            StrInsert = StrInsert & " and BomStageID= @BomStageID "
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = StrInsert
                                .Connection = ObjConn
                                .Transaction = ObjTrans
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@Qty", DsData.Tables("Product").Rows(i).Item("Qty"))
                                .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                                .Parameters.AddWithValue("@ProductArID", DsData.Tables("Product").Rows(i).Item("ProductArID").ToString())
                                .Parameters.AddWithValue("@BomStageID", DsData.Tables("Product").Rows(i).Item("StageID").ToString())
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If

                    ' Each line marks its production order 'Issue', which keeps it in GetData's
                    ' list until UpdateIssueStat sets 'IssueEnd'.
                    StrInsert = " Update ProductionOrder Set StatusIssue = 'Issue' Where ProductionorderID = @ProductionOrderID"
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = ObjConn
                        .Transaction = ObjTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("Product").Rows(i).Item("ProductionOrderID").ToString())
                        .ExecuteNonQuery()
                    End With
                    ' Only PM lines with an AR number move the ProductionOrderProduct rows of
                    ' their source document to 'Issue'.
                    If Trim(DsData.Tables("Product").Rows(i).Item("IsType")) = "PM" And Trim(DsData.Tables("Product").Rows(i).Item("ArNo")) <> "NA" Then
                        StrInsert = "Update ProductionOrderproduct Set Status='Issue' Where DocumentID="
                        StrInsert = StrInsert & " @DocumentID "
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = StrInsert
                            .Connection = ObjConn
                            .Transaction = ObjTrans
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i).Item("DocumentID").ToString())
                            .ExecuteNonQuery()
                        End With
                    End If

                    ' IssuedBy and IssuedDate go on the line's source document, not on the new PIS
                    ' document; several lines from one document write the same values once per
                    ' line.
                    StrInsert = " Update Document set ISSUEDBY= @IssuedBy, IssuedDate = @IssuedDate"
                    StrInsert = StrInsert & " Where DocumentID = @DocumentID"

                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = ObjConn
                        .Transaction = ObjTrans
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@IssuedBy", DsData.Tables("Document").Rows(0).Item("UserName").ToString())
                        .Parameters.AddWithValue("@IssuedDate", CDate(DsData.Tables("Document").Rows(0).Item("LoginDate")).ToString("MM/dd/yyyy"))
                        .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(i).Item("DocumentID").ToString())
                        .ExecuteNonQuery()
                    End With

                    ObjBOMPM = New dsSAMApproval

                    ' The posting flag is read on every line, and ExecuteScalar's result is
                    ' compared with True below, so the parameter text must convert to a Boolean.
                    StrInsert = "Select ParamValue from ComParameter where ParamName = 'faPostingFromErpINV'"
                    With ObjCmd
                        .Connection = ObjConn
                        .CommandType = CommandType.Text
                        StrInsert = StrInsert
                        .CommandText = StrInsert
                        .Transaction = ObjTrans
                        .Parameters.Clear()
                    End With
                    ' InsertfaDetails sits inside the line loop, so with posting enabled it runs
                    ' once per line, each time for the same new document ID.
                    If ObjCmd.ExecuteScalar = True Then
                        With DsData.Tables("Document").Rows(0)
                            ObjBOMPM.InsertfaDetails(StrStockID, "PIS", .Item("LocationID"), .Item("LoginDate"), .Item("UserName"), ObjCmd, ObjConn)
                        End With
                    End If

                    ' Tracking is written per line: the new PIS document as 'New' and the line's
                    ' source document as 'Issue', both through ObjCmd, which still carries the
                    ' open transaction.
                    Call UpdateDocumentTracking(StrStockID, "New", DsData.Tables("Document").Rows(0).Item("LoginDate"), DsData.Tables("Document").Rows(0).Item("UserName"), ObjCmd)
                    Call UpdateDocumentTracking(DsData.Tables("Product").Rows(i).Item("DocumentID"), "Issue", DsData.Tables("Document").Rows(0).Item("LoginDate"), DsData.Tables("Document").Rows(0).Item("UserName"), ObjCmd)
                Next i
            End If
            ' The email switch is read on the same command after the loop, which still carries the
            ' transaction set on it by the last statement inside the loop.
            StrInsert = " Select ParamValue from comParameter where ParamName = 'SampleInvoiceEmail'"
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrInsert
                strEmailVal = .ExecuteScalar
            End With
            ' Commit covers the document header, every Stock, StockWip and allocation write and
            ' every status update; nothing is committed before this point.
            ObjTrans.Commit()
            UpdateData = "Data Updated Successfully"
            ObjCmd = Nothing
            ObjTrans = Nothing

            ' strEmailVal is converted to Boolean for And, and the email is built only after
            ' Commit. If the email raises, the Catch finds ObjTrans already Nothing, so nothing is
            ' rolled back, yet the call still raises although the issue is saved.
            If strEmailVal And StrEmailID <> "" Then

                EmailBodyIssue(DsData, StrEmailID, Errmsg)

            End If

        Catch Exp As Exception
            ' While the transaction is still pending, undoes the document, stock, WIP, allocation
            ' and status changes made in this call.
            If Not ObjTrans Is Nothing Then ObjTrans.Rollback()
            UpdateData = ""
            ObjCmd = Nothing
            ObjTrans = Nothing
            ExceptionObj = Exp
        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        d = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Function

    ''' <summary>
    ''' Builds an HTML summary of the issued lines and sends it through EmailToEmployee on a
    ''' connection of its own. The heading is the company name of the first line's document. Lines
    ''' are grouped by WorkOrderNo: whenever it differs from the previous line's value a new
    ''' bordered table starts with the product, work order, batch and batch size header, so lines
    ''' must arrive sorted by work order to get one table per order.
    ''' </summary>
    Public Sub EmailBodyIssue(ByVal DsData As DataSet, ByVal StrEmailID As String, ByRef Errmsg As String)
        Dim ExceptionObj As Exception = Nothing
        Dim strEmailBody As String = ""
        Dim strsub As String
        Dim objDBConnection As New DataBaseAccessSystem
        Dim objmisc As New dsMiscelleanous
        Dim ObjConn As SqlClient.SqlConnection = objDBConnection.dbConnection()
        Dim ObjCmdcomp As New SqlClient.SqlCommand
        Dim StrSelect As String
        Dim strCompname As String
        Dim strcurrDocno As String
        Dim strPrevDocno As String = ""
        Dim strCreatedBy As String
        Try

            StrSelect = "Select Distinct CompanyName From comCompanyMstr Inner Join Document On Document.CompanyId = comCompanyMstr.CompanyId"
            StrSelect = StrSelect & " Where Document.DocumentId in (@DocumentID)"
            With ObjCmdcomp
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                ' The IN list holds a single parameter, so only the first line's document decides
                ' the company name; if no document matches, ExecuteScalar returns Nothing and the
                ' heading concatenates as blank.
                .Parameters.AddWithValue("@DocumentID", DsData.Tables("Product").Rows(0).Item("DocumentID").ToString())
                strCompname = .ExecuteScalar
            End With

            strsub = " Issue for BMR"
            For i As Integer = 0 To DsData.Tables("Product").Rows.Count - 1
                Dim dr As DataRow = DsData.Tables("Product").Rows(i)
                ' Example: lines with WorkOrderNo W1, W1, W2 produce two tables, the first with
                ' two item rows and the second with one. Each group begins by emitting </table>,
                ' which also closes the previous group's table.
                If DsData.Tables("Product").Rows(i).Item("WorkOrderNo").ToString() <> strPrevDocno Then
                    strPrevDocno = dr("WorkOrderNo").ToString()
                    strEmailBody = strEmailBody & "</table><br><br><br>"

                    strEmailBody = strEmailBody & "<Table cellpadding='0' cellspacing='0' Border = '0' Width = '100%' style='border:1px solid #000000'> <tr><th style='border-bottom:1px solid #000000' align='center' colspan='6'>" & strCompname & "</th></tr> <tr><th style='border-bottom:1px solid #000000' colspan='6' align = 'center'> BMR DETAILS </th></tr>"

                    strEmailBody = strEmailBody & "<tr><th style=''colspan='2'border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:5px;'  align = 'left'>Product Code</th>" & vbTab & "<th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:5px;'  align = 'left'>Product Name</th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Work Order</th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch No  </th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Batch Size  </th></tr>"

                    strEmailBody = strEmailBody & "<tr><td style=''colspan='2'border-right:1px solid #000000;padding-left:10px;'>" & dr("ProductCode").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("ProductName").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("WorkOrderNo").ToString() & "</td> "
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("BatchNo").ToString() & "</td> "
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("BatchQty").ToString() & "</td> </tr>"
                    strEmailBody = strEmailBody & "<tr><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Code</th><th  style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item OldCode</th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Item Name</th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>UOM</th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>Quantity  </th><th style='border-right:1px solid #000000;border-bottom:1px solid #000000;padding-left:10px;'  align = 'left'>ArNumber  </th></tr>"

                End If
                ' After the block above strPrevDocno equals this line's WorkOrderNo, so every line
                ' adds one item row.
                If dr("WorkOrderNo").ToString() = strPrevDocno Then

                    strEmailBody = strEmailBody & "<tr><td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("ItemCode").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("ItemOldCode").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("ItemName").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='border-right:1px solid #000000;padding-left:10px;'>" & dr("UOM").ToString() & "</td>"
                    strEmailBody = strEmailBody & "<td style='padding-left:10px;'>" & dr("Qty").ToString() & "</td> "
                    strEmailBody = strEmailBody & "<td style='padding-left:10px;'>" & dr("ArNo").ToString() & "</td> </tr>"

                End If
                dr = Nothing
            Next
            ' The whole body goes out as one message to StrEmailID with the subject set above;
            ' Errmsg is handed on unchanged.
            EmailToEmployee(strEmailBody, StrEmailID, strsub, ObjConn, Errmsg)
        Catch Exp As Exception
            ObjCmdcomp = Nothing
            ExceptionObj = Exp
        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDBConnection = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)
        End If
        ExceptionObj = Nothing
    End Sub

    ''' <summary>
    ''' Prepares the material ticket report: clears the current user's rows in rptMunfMatTicket,
    ''' inserts one row per Product line, and returns the report name held in the MatTicketForBPR
    ''' parameter when strmnuitem contains BPR, otherwise MatTicketForBMR. The user is the UserName
    ''' of the first Document row. No transaction is used, so if one insert fails the delete and
    ''' earlier inserts remain and the exception is rethrown.
    ''' </summary>
    Function CmdMatTkt_Click(ByVal dstdata As DataSet, ByVal strmnuitem As String) As String
        Dim ExceptionObj As Exception = Nothing
        Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim objDBConnection As New DataBaseAccessSystem
        Dim ObjConn As SqlClient.SqlConnection = objDBConnection.dbConnection()
        Dim strRptName As String
        Try

            ' Deleting by user first means each call replaces only that user's previous ticket, so
            ' rows prepared by other users are left alone.
            Dim strInsert As String = "Delete rptMunfMatTicket where Username= @UserName"

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .Connection = ObjConn
                .Parameters.AddWithValue("@UserName", dstdata.Tables("Document").Rows(0).Item("UserName").ToString())
                .ExecuteNonQuery()
            End With

            For i As Integer = 0 To dstdata.Tables("Product").Rows.Count - 1
                With dstdata.Tables("Product").Rows(i)
                    strInsert = " insert into rptMunfMatTicket"
                    strInsert = strInsert & " (Username,ProductionOrderID,DocumentID,ProductID,ProductCode,ProductName,StageName,ItemID,ItemCode,ItemName,"
                    strInsert = strInsert & " ItemOldCode,ArNo,PharmaGrpNo,PharmaGrp,UOM,Qty,IsType,ProductarID,StoreID,StoreName,LandedRate,PlantID,ProductPackID,StageID,WorkOrderNo,BatchNo,BatchQty,BalQty)"
                    strInsert = strInsert & " values(@UserName, @ProductionOrderID, @DocumentID,"
                    strInsert = strInsert & " @ProductID, @ProductCode, @ProductName,"
                    strInsert = strInsert & " @StageName, @ItemID, @ItemCode, @ItemName,"
                    strInsert = strInsert & " @ItemOldCode, @ArNo, @PharmaGrpNo,"
                    strInsert = strInsert & " @PharmaGrp,"
                    strInsert = strInsert & " @UOM, @Qty, @IsType, @ProductarID, @StoreID, @StoreName,"
                    strInsert = strInsert & " @LandedRate, @PlantID,"
                    strInsert = strInsert & " @ProductPackID,"
                    strInsert = strInsert & " @StageID, @WorkOrderNo, @BatchNo,"
                    strInsert = strInsert & " @BatchQty,"
                    strInsert = strInsert & " @BalQty)"
                    ObjCmd.Parameters.Clear()
                    ObjCmd.Parameters.AddWithValue("@UserName", dstdata.Tables("Document").Rows(0).Item("UserName").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductionOrderID", .Item("ProductionOrderID").ToString())
                    ObjCmd.Parameters.AddWithValue("@DocumentID", .Item("DocumentID").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductCode", .Item("ProductCode").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductName", .Item("ProductName").ToString())
                    ObjCmd.Parameters.AddWithValue("@StageName", .Item("StageName").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemID", .Item("ItemID").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemCode", .Item("ItemCode").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemName", .Item("ItemName").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemOldCode", .Item("ItemOldCode").ToString())
                    ObjCmd.Parameters.AddWithValue("@ArNo", .Item("ArNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@PharmaGrpNo", .Item("PharmaGrpNo").ToString())
                    If .Item("PharmaGrp").ToString() = "" Then
                        ObjCmd.Parameters.AddWithValue("@PharmaGrp", DBNull.Value)
                    Else
                        ObjCmd.Parameters.AddWithValue("@PharmaGrp", .Item("PharmaGrp").ToString())
                    End If
                    ObjCmd.Parameters.AddWithValue("@UOM", .Item("UOM").ToString())
                    ' Every value is passed as text, so SQL Server converts quantities, rates and
                    ' IDs to the column types on insert.
                    ObjCmd.Parameters.AddWithValue("@Qty", .Item("Qty").ToString())
                    ObjCmd.Parameters.AddWithValue("@IsType", .Item("IsType").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductarID", .Item("ProductarID").ToString())
                    ObjCmd.Parameters.AddWithValue("@StoreID", .Item("StoreID").ToString())
                    ObjCmd.Parameters.AddWithValue("@StoreName", .Item("StoreName").ToString())
                    ObjCmd.Parameters.AddWithValue("@LandedRate", .Item("LandedRate").ToString())
                    ObjCmd.Parameters.AddWithValue("@PlantID", .Item("PlantID").ToString())
                    ' A blank ProductPackID, like a blank PharmaGrp above, is stored as NULL.
                    If .Item("ProductPackID") = "" Then
                        ObjCmd.Parameters.AddWithValue("@ProductPackID", DBNull.Value)
                    Else
                        ObjCmd.Parameters.AddWithValue("@ProductPackID", .Item("ProductPackID").ToString())
                    End If
                    ObjCmd.Parameters.AddWithValue("@StageID", .Item("StageID").ToString())
                    ObjCmd.Parameters.AddWithValue("@WorkOrderNo", .Item("WorkOrderNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@BatchNo", .Item("BatchNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@BatchQty", .Item("BatchQty").ToString())
                    ObjCmd.Parameters.AddWithValue("@BalQty", .Item("BalQty").ToString())
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = strInsert
                        .Connection = ObjConn
                        .ExecuteNonQuery()
                    End With

                End With
            Next
            ' Contains is case-sensitive, so only the exact letters BPR in strmnuitem select the
            ' BPR report.
            If strmnuitem.Contains("BPR") Then
                strInsert = " Select ParamValue from comparameter where ParamName= 'MatTicketForBPR'"
            Else
                strInsert = " Select ParamValue from comparameter where ParamName= 'MatTicketForBMR'"
            End If

            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strInsert
                .Connection = ObjConn
                ' If the parameter row is missing, ExecuteScalar returns Nothing and ToString
                ' raises, which reaches the caller as the wrapped exception.
                strRptName = .ExecuteScalar.ToString()
            End With


        Catch Exp As Exception
            ExceptionObj = Exp

        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDBConnection = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)

        End If
        ExceptionObj = Nothing

        Return strRptName

    End Function

    ''' <summary>
    ''' Refills rptMunfPickList from the first table of dstdata, one row per line, for the pick list
    ''' report. It is declared without a return type, so it returns Object, and its caller receives
    ''' Nothing. Like CmdMatTkt_Click it runs without a transaction, so each statement commits on
    ''' its own, and failures are rethrown as ApplicationException.
    ''' </summary>
    Function CmdPickList_Click(ByVal dstdata As DataSet)
        Dim ExceptionObj As Exception = Nothing
        Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim objDBConnection As New DataBaseAccessSystem
        Dim ObjConn As SqlClient.SqlConnection = objDBConnection.dbConnection()
        Try
            ' Only the rows of the users named in dstdata are removed, each user once, so pick
            ' lists prepared by other users are kept.
            Dim strInsert As String = " Delete rptMunfPickList where UserName = @UserName"

            ' ToTable(True, "UserName") yields the distinct user names of the input, so ten lines
            ' from two users run two DELETE statements.
            For Each drUser As DataRow In New DataView(dstdata.Tables(0)).ToTable(True, "UserName").Rows
                With ObjCmd
                    .CommandType = CommandType.Text
                    .CommandText = strInsert
                    .Connection = ObjConn
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@UserName", drUser.Item("UserName").ToString())
                    .ExecuteNonQuery()
                End With
            Next

            ' Parameters are cleared for each line so the command never carries the previous
            ' line's values into the next insert.
            For i As Integer = 0 To dstdata.Tables(0).Rows.Count - 1
                With dstdata.Tables(0).Rows(i)
                    strInsert = " insert into rptMunfPickList"
                    strInsert = strInsert & " (ProductNo, ProductName, Stage, BatchNo, PharmaGroup, "
                    strInsert = strInsert & " UoM, Store, ItemNo, ItemName, ARNo, Qty, IssueQty, UserName)"
                    strInsert = strInsert & " values(@ProductNo,"
                    strInsert = strInsert & " @ProductName,"
                    strInsert = strInsert & " @Stage,"
                    strInsert = strInsert & " @BatchNo,"
                    strInsert = strInsert & " @PharmaGroup,"
                    strInsert = strInsert & " @UoM,"
                    strInsert = strInsert & " @Store,"
                    strInsert = strInsert & " @ItemNo,"
                    strInsert = strInsert & " @ItemName,"
                    strInsert = strInsert & " @ARNo,"
                    strInsert = strInsert & " @Qty,"
                    strInsert = strInsert & " @IssueQty,"
                    strInsert = strInsert & " @UserName)"
                    ObjCmd.Parameters.Clear()
                    ObjCmd.Parameters.AddWithValue("@ProductNo", .Item("ProductNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@ProductName", .Item("ProductName").ToString())
                    ObjCmd.Parameters.AddWithValue("@Stage", .Item("Stage").ToString())
                    ObjCmd.Parameters.AddWithValue("@BatchNo", .Item("BatchNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@PharmaGroup", .Item("PharmaGroup").ToString())
                    ObjCmd.Parameters.AddWithValue("@UoM", .Item("UoM").ToString())
                    ObjCmd.Parameters.AddWithValue("@Store", .Item("Store").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemNo", .Item("ItemNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@ItemName", .Item("ItemName").ToString())
                    ObjCmd.Parameters.AddWithValue("@ARNo", .Item("ARNo").ToString())
                    ObjCmd.Parameters.AddWithValue("@Qty", .Item("Qty").ToString())
                    ObjCmd.Parameters.AddWithValue("@IssueQty", .Item("IssueQty").ToString())
                    ObjCmd.Parameters.AddWithValue("@UserName", .Item("UserName").ToString())
                    With ObjCmd
                        .CommandType = CommandType.Text
                        .CommandText = strInsert
                        .Connection = ObjConn
                        .ExecuteNonQuery()
                    End With

                End With
            Next

        Catch Exp As Exception
            ExceptionObj = Exp

        End Try
        If ObjConn.State = ConnectionState.Open Then ObjConn.Close()
        ObjConn = Nothing
        objDBConnection = Nothing
        If Not ExceptionObj Is Nothing Then
            Throw New System.ApplicationException(ExceptionObj.Message & vbCrLf & Me.GetType.Name & ":" & ExceptionObj.TargetSite.Name)

        End If
        ExceptionObj = Nothing
    End Function

    Private Function AddInListParameters(ByVal ObjCmd As SqlClient.SqlCommand, ByVal StrList As String, ByVal StrPrefix As String) As String
        Dim Names As New System.Collections.Generic.List(Of String)
        For Each StrItem As String In If(StrList, "").Split(","c)
            Dim StrName As String = "@" & StrPrefix & Names.Count.ToString()
            ObjCmd.Parameters.AddWithValue(StrName, StrItem.Trim().Trim("'"c))
            Names.Add(StrName)
        Next
        Return String.Join(",", Names.ToArray())
    End Function

    ''' <summary>
    ''' Maps DBNull, Nothing and all-blank values to DBNull.Value so the database gets NULL, and
    ''' sends anything else as trimmed text, e.g. " P1 " becomes "P1". The DBNull and Nothing tests
    ''' come before ToString because ToString on Nothing would raise.
    ''' </summary>
    Private Function TrimmedOrNull(ByVal objValue As Object) As Object
        If IsDBNull(objValue) OrElse objValue Is Nothing OrElse Trim(objValue.ToString()) = "" Then
            Return DBNull.Value
        End If
        Return Trim(objValue.ToString())
    End Function
End Class
