' Loads and saves quality-control sampling and analysis data held in SQL Server. The read methods
' build a SQL text, bind parameters, fill a DataSet through a SqlDataAdapter and return it. The
' write methods run a series of statements inside one ReadCommitted transaction and commit only
' after every step has succeeded. GetSampledItems lists items waiting in Sampling.
' cmdViewdtls_Click and fillInputs supply protocol tests, formula inputs and saved results, which
' cmdSaveClick writes back; cmdapproveView_Click lists only items whose analysis carries IsCOA=1,
' and ApprovePRod moves selected rows to Approved. Each method opens its own connection through
' DataBaseAccessSystem, closes it if it is still open, and rethrows any failure as an
' ApplicationException.
Imports System.Data.SqlClient

''' <summary>
''' The class has no fields, so calls share no state. Each method builds its own
''' DataBaseAccessSystem, connection, command and adapter, and lets go of them before it returns.
''' </summary>
Public Class dsQCAnalysis

    ''' <summary>
    ''' Picks one of five queries by the menu text Strmenuitem. Any text other than the four named
    ''' values falls to the last branch. Whichever query runs, its rows go into a table named
    ''' "GrnData", so callers tell the shapes apart by the columns they find. LocationID,
    ''' strProductTypeID and the two GRN dates feed the filters of whichever branch runs.
    ''' </summary>
    Public Function GetSampledItems(ByVal Strmenuitem As String, ByVal LocationID As String, ByVal dtLoginDate As Date, ByVal strProductTypeID As String, ByVal dtGrnfromDate As Date, ByVal dtGrnToDate As Date) As System.Data.DataSet

        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim strSQL As String
        Dim dbAccess As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        ' The connection comes from DataBaseAccessSystem. If it arrives open, Fill leaves it open,
        ' which is why the State check after the Try closes it.
        cn = dbAccess.dbConnection
        Dim ds As New DataSet
        ' Holds any caught exception until the connection has been closed, so the rethrow at the
        ' end never leaves the connection open.
        Dim objError As Exception = Nothing

        Try
            ' Branch for purchase receipts: stock lines whose StockPurchase status is still
            ' 'Sampling', joined to their AR record, product, GRN definition and unit names.
            If Strmenuitem = "Analysis" Then

                ' IDs are cast to varchar(50) so they come back as text and compare directly with
                ' the string IDs used elsewhere in this class.
                strSQL = "SELECT productar.BatchNo,cast(Document.DocumentID as varchar(50)) as DocumentID, "
                strSQL = strSQL & " Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate, "
                strSQL = strSQL & " Document.DocumentType,cast(GRNData.GRNDefinationID as varchar(50)) as GRNDefinationID,"
                strSQL = strSQL & " cast(GRNDefination.GRNtypeID as varchar(50)) as GRNtypeID,ProductAr.ArNumber,Productar.Ardate,"
                strSQL = strSQL & " cast(ProductAr.ProductArID as varchar(50)) AS ARID, Product.Code AS PRodCode, "
                strSQL = strSQL & " Product.Name AS ProdName,cast(Product.ProductID as varchar(50)) AS ProdID, "
                strSQL = strSQL & " SecUom.Name AS SecUomName,"
                strSQL = strSQL & " StoreUom.Name AS UOMName,cast(GRNDefination.InvCntlAccountID as varchar(50)) as InvCntlAccountID,"
                strSQL = strSQL & " cast(StockPurchase.PurchaseOrderID as varchar(50)) as PurchaseOrderID, "
                strSQL = strSQL & " StockPurchase.SecReceivedQty , "
                strSQL = strSQL & " StockPurchase.ReceivedQty as ReceivedQty, cast(Stock.ReasonID as varchar(50)) as ReasonID,"
                strSQL = strSQL & " cast(Stock.StoreID as varchar(50)) as StoreID, Code_1.Name AS PharmaGroup, "
                strSQL = strSQL & " cast(Stock.StandardID as varchar(50)) AS PharmaGroupID, "
                strSQL = strSQL & " cast(Stock.StockID as varchar(50)) as StockID, "
                strSQL = strSQL & " IsNull(StockPurchase.SecSamplingQty, 0) as SecSamplingQty,StockPurchase.Potency,"
                ' SamplingQty adds the first sampling and any resampling, with NULL counted as 0.
                ' For example, SamplingQty 5 with ReSamplingQty NULL gives 5, and 5 with 2 gives
                ' 7.
                strSQL = strSQL & " IsNull(ProductAr.SamplingQty, 0) + IsNull(ProductAr.ReSamplingQty, 0) as SamplingQty, ProductAr.LandedRate, isnull(StockPurchase.Seq,''), isnull(Stockpurchase.cenvatRate,0) as cenvatRate"
                strSQL = strSQL & " FROM ProductAr INNER JOIN Stock ON ProductAr.ProductArID = Stock.ProductArID "
                strSQL = strSQL & " INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID "
                strSQL = strSQL & " INNER JOIN"
                strSQL = strSQL & " GRNData ON Stock.DocumentID = GRNData.DocumentID "
                strSQL = strSQL & " INNER JOIN Document ON GRNData.DocumentID = Document.DocumentID "
                ' The units of measure and the standard come through LEFT OUTER JOINs, so a
                ' product with no StoreUom, SecUnitID or standard still appears, with NULL names.
                strSQL = strSQL & " INNER JOIN Product ON ProductAr.ProductID = Product.ProductID LEFT OUTER JOIN"
                strSQL = strSQL & " Code StoreUom ON Product.StoreUom = StoreUom.CodeID "
                strSQL = strSQL & " LEFT OUTER JOIN  Code Code_1 ON ProductAr.StandardID = Code_1.CodeID INNER JOIN"
                strSQL = strSQL & " GrnDefination ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID "
                strSQL = strSQL & " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " (Document.LocationID= @LocationID) and "
                ' Receipts dated after the login date are left out, even when no date range is
                ' given.
                strSQL = strSQL & " document.documentdate<= @LoginDate and "
                strSQL = strSQL & " (StockPurchase.Status = 'Sampling')  "
                ' The product-type filter is added only for a non-empty strProductTypeID, so an
                ' empty value lists every product type.
                If strProductTypeID <> "" Then
                    strSQL = strSQL & " and Product.productTypeID =@ProductTypeID  "
                End If
                ' The date range applies only when the from-date differs from gConstMinimumDate,
                ' which callers pass to mean "no range". BETWEEN includes both end dates.
                If Not dtGrnfromDate = gConstMinimumDate Then
                    strSQL = strSQL & " and Document.documentdate  between  @FromDate and @ToDate"
                End If
                ' Newest document numbers come first, and lines within one document keep their
                ' StockPurchase.Seq order.
                strSQL = strSQL & " order by Document.DocumentNumber DESC, StockPurchase.Seq "
            ElseIf Strmenuitem = "PTNAnalysis" Then
                strSQL = "Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,	"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productar.ProductArID as ARID,  ProductAr.ArNumber, "
                strSQL = strSQL & " ProductAr.ArDate,productar.ProductID as ProdID ,PRoductar.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                strSQL = strSQL & " PTNData.Quantity as Qty     from PTNData "
                strSQL = strSQL & " inner join PTNType on  PTNData.ptntypeid=PTNType.PTNTypeID"
                strSQL = strSQL & " inner join Stock on Stock.StockID = ptndata.stockID"
                strSQL = strSQL & " inner join Productar on Productar.ProductArID=Stock.ProductArID"
                strSQL = strSQL & " inner join PRoduct on Product.ProductID=Productar.PRoductID"
                strSQL = strSQL & " inner join Document on document.DocumentID=Stock.DocumentID"
                strSQL = strSQL & " inner join ProductionDocument  on ProductionDocument.DocumentID=Stock.DocumentID"
                strSQL = strSQL & " inner join ProductionOrder   on ProductionOrder.ProductionOrderID=ProductionDocument.ProductionOrderID"
                strSQL = strSQL & " left outer join  ProductarQcanalysis on ProductarQcanalysis.ProductarID=Productar.ProductArID"
                ' This branch uses none of the location, date or product-type parameters. They are
                ' still bound below, and SQL Server ignores parameters the text does not
                ' reference.
                strSQL = strSQL & " Where PTNType.isQcReq=1 and Stock.Status<>'Updated'"
            ElseIf Strmenuitem = "ProdAnalysis" Then
                strSQL = " Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productarwip.ProductArWIPID as ARID,  ProductArWIP.ArNumber, "
                strSQL = strSQL & " ProductArWIP.ArDate,productarwip.ProductID as ProdID ,PRoductarwip.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                strSQL = strSQL & " ProductionOrder.ActualProductionQty as Qty  "
                strSQL = strSQL & " from Productarwip "
                strSQL = strSQL & " inner join PRODUCT on Product.ProductID=ProductArWIP.productid "
                strSQL = strSQL & " inner join ProductionOrder on ProductionOrder.ProductionOrderID=Productarwip.GRNDocumentID "
                strSQL = strSQL & " inner join Document on document.DocumentID=ProductionOrder.DocumentID "
                strSQL = strSQL & " Where Productarwip.Status='Sampling' and Document.DocumentType='BMR' and (ProductArWIP.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductArWIP.ArDate between @FromDate and @ToDate"

                ' In this branch the product-type filter is always added. An empty
                ' strProductTypeID therefore compares against an empty string instead of being
                ' skipped.
                strSQL = strSQL & " and Product.ProductTypeID=@ProductTypeID  "
            ElseIf Strmenuitem = "RetestAnalysis" Then
                strSQL = strSQL & " Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,"
                strSQL = strSQL & " productar.BatchNo, productar.ProductArID as ARID,  productar.ArNumber, "
                strSQL = strSQL & " productar.ArDate,productar.ProductID as ProdID ,productar.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                strSQL = strSQL & " ChangePharmaGroup.BalanceQty as Qty  "
                strSQL = strSQL & " from Document "
                strSQL = strSQL & " inner join ChangePharmaGroup on document.DocumentID=ChangePharmaGroup.DocumentID"
                strSQL = strSQL & " inner join productar on productar.ProductArID=ChangePharmaGroup.NewProdutArID"
                strSQL = strSQL & " inner join product on productar.ProductID=Product.ProductID"
                strSQL = strSQL & " Where Productar.Status='Sampling' and Document.DocumentType='RTS' and (ProductAr.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductAr.ArDate between @FromDate and @ToDate"

                strSQL = strSQL & " and Product.ProductTypeID=@ProductTypeID  "
            Else

                ' Default branch: WIP AR rows whose GRNDocumentID points at a production order
                ' stage. The quantity is that stage's EquivalentQuantity, and the document is the
                ' parent order's BMR.
                strSQL = "  Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productarwip.ProductArWIPID as ARID,  ProductArWIP.ArNumber, "
                strSQL = strSQL & " ProductArWIP.ArDate,productarwip.ProductID as ProdID ,PRoductarwip.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                strSQL = strSQL & " ProductionOrderStage.EquivalentQuantity as Qty    "
                strSQL = strSQL & " from Productarwip  inner join PRODUCT on Product.ProductID=ProductArWIP.productid "
                strSQL = strSQL & " inner join ProductionOrderStage on Productarwip.GRNDocumentID=ProductionOrderStage.ProductionOrderStageID "
                strSQL = strSQL & " inner join ProductionOrder on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID "
                strSQL = strSQL & " inner join Document on document.DocumentID=ProductionOrder.DocumentID "
                strSQL = strSQL & " Where Productarwip.Status='Sampling' and Document.DocumentType='BMR' and (ProductArWIP.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductArWIP.ArDate between @FromDate and @ToDate"

                strSQL = strSQL & " and Product.ProductTypeID=@ProductTypeID  "
            End If
            ' All five parameters are bound whatever branch ran, so every SQL text above can use
            ' any of them without further checks.
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                .Parameters.AddWithValue("@LocationID", If(LocationID, String.Empty))
                ' Dates are sent as text in MM/dd/yyyy form, not as date values, so SQL Server
                ' converts them on comparison.
                .Parameters.AddWithValue("@LoginDate", dtLoginDate.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, String.Empty))
                .Parameters.AddWithValue("@FromDate", dtGrnfromDate.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@ToDate", dtGrnToDate.ToString("MM/dd/yyyy"))
            End With

            ' The query runs only when a connection object exists. Otherwise an empty DataSet is
            ' returned.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "GrnData")
            End If
            GetSampledItems = ds
            ' Clearing the local after setting the return value does not affect the DataSet that
            ' the caller receives.
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ' On failure no value is assigned to the function result, so it stays Nothing. The
            ' stored exception is rethrown below.
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objError = ex

        End Try
        ' Closes the connection only if Fill or the provider left it open.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        dbAccess = Nothing

        If Not objError Is Nothing Then
            ' Keeps only the original message, the class name and the name of the method where the
            ' error was raised (TargetSite). The original exception object is not attached.
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Mirrors GetSampledItems for the approval screen. Each branch keeps only items whose analysis
    ''' carries IsCOA=1, which a non-draft cmdSaveClick on an existing analysis sets. It also adds
    ''' ApproveQty, RejectQty and IsApprove columns for the grid to fill in. Results again go into
    ''' "GrnData".
    ''' </summary>
    Public Function cmdapproveView_Click(ByVal Strmenuitem As String, ByVal LocationID As String, ByVal dtLoginDate As Date, ByVal strProductTypeID As String, ByVal dtGrnfromDate As Date, ByVal dtGrnToDate As Date) As System.Data.DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim strSQL As String
        Dim dbAccess As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        cn = dbAccess.dbConnection
        Dim ds As New DataSet
        Dim objError As Exception = Nothing

        Try
            If Strmenuitem = "Analysis" Then

                ' Unlike GetSampledItems, this branch also returns Document.LocationID.
                strSQL = "SELECT productar.BatchNo,cast(Document.DocumentID as varchar(50)) as DocumentID, Document.LocationID, "
                strSQL = strSQL & " Document.UserDocumentNumber AS GRNNo, Document.DocumentDate AS GRNDate, "
                strSQL = strSQL & " Document.DocumentType,cast(GRNData.GRNDefinationID as varchar(50)) as GRNDefinationID,"
                strSQL = strSQL & " cast(GRNDefination.GRNtypeID as varchar(50)) as GRNtypeID,ProductAr.ArNumber,"
                strSQL = strSQL & " cast(ProductAr.ProductArID as varchar(50)) AS ARID, Product.Code AS PRodCode, "
                strSQL = strSQL & " Product.Name AS ProdName,cast(Product.ProductID as varchar(50)) AS ProdID, "
                strSQL = strSQL & " SecUom.Name AS SecUomName,"
                strSQL = strSQL & " StoreUom.Name AS UOMName,cast(GRNDefination.InvCntlAccountID as varchar(50)) as InvCntlAccountID,"
                strSQL = strSQL & " cast(StockPurchase.PurchaseOrderID as varchar(50)) as PurchaseOrderID, "
                strSQL = strSQL & " StockPurchase.SecReceivedQty , "
                strSQL = strSQL & " StockPurchase.ReceivedQty as ReceivedQty, cast(Stock.ReasonID as varchar(50)) as ReasonID,"
                strSQL = strSQL & " cast(Stock.StoreID as varchar(50)) as StoreID, Code_1.Name AS PharmaGroup, "
                strSQL = strSQL & " cast(Stock.StandardID as varchar(50)) AS PharmaGroupID, "
                strSQL = strSQL & " cast(Stock.StockID as varchar(50)) as StockID, "
                strSQL = strSQL & " IsNull(StockPurchase.SecSamplingQty, 0) as SecSamplingQty,StockPurchase.Potency,"
                strSQL = strSQL & " IsNull(ProductAr.SamplingQty, 0) + IsNull(ProductAr.ReSamplingQty, 0) as SamplingQty, ProductAr.LandedRate, isnull(StockPurchase.Seq,'')"
                ' The placeholders are typed so the grid gets editable columns: ApproveQty and
                ' RejectQty start as NULL decimals, and IsApprove starts as a false bit.
                strSQL = strSQL & " , Cast(NULL as Decimal) as ApproveQty, Cast(NULL as Decimal) as RejectQty,isnull(StockPurchase.CenvatRate,0)  as CenvatRate, Cast(0 as bit) as IsApprove"
                strSQL = strSQL & " FROM ProductAr INNER JOIN Stock ON ProductAr.ProductArID = Stock.ProductArID "
                strSQL = strSQL & " INNER JOIN StockPurchase ON Stock.StockID = StockPurchase.StockID "
                strSQL = strSQL & " INNER JOIN"
                strSQL = strSQL & " GRNData ON Stock.DocumentID = GRNData.DocumentID "
                strSQL = strSQL & " INNER JOIN Document ON GRNData.DocumentID = Document.DocumentID "
                strSQL = strSQL & " INNER JOIN Product ON ProductAr.ProductID = Product.ProductID LEFT OUTER JOIN"
                strSQL = strSQL & " Code StoreUom ON Product.StoreUom = StoreUom.CodeID "
                ' This inner join drops receipts with no analysis row or with isCOA other than 1.
                ' An AR with several finished analysis rows would appear once per row.
                strSQL = strSQL & " inner join ProductArQcAnalysis on ProductArQcAnalysis.ProductarID=Productar.ProductarID and isCOA=1"
                strSQL = strSQL & " LEFT OUTER JOIN  Code Code_1 ON ProductAr.StandardID = Code_1.CodeID INNER JOIN"
                strSQL = strSQL & " GrnDefination ON GRNData.GRNDefinationID = GrnDefination.GrnDefinationID "
                strSQL = strSQL & " Left Join Code SecUom on SecUom.CODEID = Product.SecUnitID"
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " (Document.LocationID= @LocationID) and "
                strSQL = strSQL & " document.documentdate<= @LoginDate and "
                strSQL = strSQL & " (StockPurchase.Status = 'Sampling') "
                If strProductTypeID <> "" Then
                    strSQL = strSQL & " and Product.productTypeID =@ProductTypeID  "
                End If
                If Not dtGrnfromDate = gConstMinimumDate Then
                    strSQL = strSQL & " and Document.documentdate  between  @FromDate and @ToDate"
                End If
                strSQL = strSQL & " order by Document.DocumentNumber DESC, StockPurchase.Seq "
            ElseIf Strmenuitem = "PTNAnalysis" Then
                strSQL = "Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,	"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productar.ProductArID as ARID,  ProductAr.ArNumber, "
                strSQL = strSQL & " ProductAr.ArDate,productar.ProductID as ProdID ,PRoductar.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                ' The PTN rows get the same three approval placeholders, after the PTN quantity.
                strSQL = strSQL & " PTNData.Quantity as Qty ,Cast(NULL as Decimal) as ApproveQty, Cast(NULL as Decimal) as RejectQty, Cast(0 as bit) as IsApprove    from PTNData "
                strSQL = strSQL & " inner join PTNType on  PTNData.ptntypeid=PTNType.PTNTypeID"
                strSQL = strSQL & " inner join Stock on Stock.StockID = ptndata.stockID"
                strSQL = strSQL & " inner join Productar on Productar.ProductArID=Stock.ProductArID"
                strSQL = strSQL & " inner join PRoduct on Product.ProductID=Productar.PRoductID"
                strSQL = strSQL & " inner join Document on document.DocumentID=Stock.DocumentID"
                strSQL = strSQL & " inner join ProductionDocument  on ProductionDocument.DocumentID=Stock.DocumentID"
                strSQL = strSQL & " inner join ProductionOrder   on ProductionOrder.ProductionOrderID=ProductionDocument.ProductionOrderID"
                strSQL = strSQL & " left outer join  ProductarQcanalysis on ProductarQcanalysis.ProductarID=Productar.ProductArID"
                ' The left join to the analysis table followed by isNULL(iscoa,0)=1 keeps only
                ' stock with a finished analysis. Unmatched rows become 0 and are filtered out.
                strSQL = strSQL & " Where PTNType.isQcReq=1 and Stock.Status<>'Updated' and isNULL(iscoa,0)=1 "
            ElseIf Strmenuitem = "ProdAnalysis" Then
                ' In this approval version the ProdAnalysis branch has no product-type filter, so
                ' strProductTypeID has no effect here.
                strSQL = " Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productarwip.ProductArWIPID as ARID,  ProductArWIP.ArNumber, "
                strSQL = strSQL & " ProductArWIP.ArDate,productarwip.ProductID as ProdID ,PRoductarwip.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                strSQL = strSQL & " ProductionOrder.ActualProductionQty as Qty,Cast(NULL as Decimal) as ApproveQty, Cast(NULL as Decimal) as RejectQty, Cast(0 as bit) as IsApprove   "
                strSQL = strSQL & " from Productarwip "
                strSQL = strSQL & " inner join PRODUCT on Product.ProductID=ProductArWIP.productid "
                strSQL = strSQL & " inner join ProductionOrder on ProductionOrder.ProductionOrderID=Productarwip.GRNDocumentID "
                strSQL = strSQL & " inner join Document on document.DocumentID=ProductionOrder.DocumentID "
                ' The analysis row is keyed by the WIP AR ID, since the analysis table's
                ' ProductarID column holds either an AR or a WIP AR ID.
                strSQL = strSQL & " inner join  ProductarQcanalysis on ProductarQcanalysis.ProductarID=Productarwip.ProductarwipID and isNULL(isCOA,0)=1 "
                strSQL = strSQL & " Where Productarwip.Status='Sampling' and Document.DocumentType='BMR' and (ProductArWIP.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductArWIP.ArDate between @FromDate and @ToDate"

            ElseIf Strmenuitem = "RetestAnalysis" Then
                strSQL = strSQL & " Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DocNo, Document.DocumentDate as DocDate,"
                strSQL = strSQL & " productar.BatchNo, productar.ProductArID as ARID,  productar.ArNumber, "
                strSQL = strSQL & " productar.ArDate,productar.ProductID as ProdID ,productar.StandardID as PharmaGroupID ,PRoduct.Code as ProdCode, PRoduct.Name as ProdName ,  "
                ' Here BalanceQty comes back as ReceivedQty, next to the ChangePharmaGroup
                ' SamplingQty, instead of the Qty column used in GetSampledItems.
                strSQL = strSQL & " ChangePharmaGroup.BalanceQty as  ReceivedQty , ChangePharmaGroup.SamplingQty  "
                strSQL = strSQL & " , Cast(NULL as Decimal) as ApproveQty, Cast(NULL as Decimal) as RejectQty, Cast(0 as bit) as IsApprove"
                strSQL = strSQL & " from Document "
                strSQL = strSQL & " inner join ChangePharmaGroup on document.DocumentID=ChangePharmaGroup.DocumentID"
                strSQL = strSQL & " inner join productar on productar.ProductArID=ChangePharmaGroup.NewProdutArID"
                strSQL = strSQL & " inner join product on productar.ProductID=Product.ProductID "
                strSQL = strSQL & " inner join productarqcanalysis on productar.ProductarID=productarqcanalysis.ProductarID "
                strSQL = strSQL & " Where Productar.Status='Sampling' and iscoa=1 and Document.DocumentType='RTS' and (ProductAr.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductAr.ArDate between @FromDate and @ToDate"

                strSQL = strSQL & " and Product.ProductTypeID=@ProductTypeID  "
            Else

                ' The aliases here are upper-case (DOCNO, PRODCODE, RECEIVEDQTY). DataTable column
                ' lookups by name ignore case when the names are unique.
                strSQL = "  Select Document.DocumentID, Document.DocumentType , Document.UserDocumentNumber as DOCNO, Document.DocumentDate as DOCDATE,"
                strSQL = strSQL & " ProductionOrder.BatchNo, Productarwip.ProductArWIPID as ARID,  ProductArWIP.ArNumber, "
                strSQL = strSQL & " ProductArWIP.ArDate,productarwip.ProductID as ProdID ,PRoductarwip.StandardID as PharmaGroupID ,PRoduct.Code as PRODCODE, PRoduct.Name as PRODNAME ,  "
                strSQL = strSQL & " ProductionOrderStage.EquivalentQuantity as RECEIVEDQTY  , Cast(NULL as Decimal) as ApproveQty, Cast(NULL as Decimal) as RejectQty, Cast(0 as bit) as IsApprove  "
                strSQL = strSQL & " from Productarwip  inner join PRODUCT on Product.ProductID=ProductArWIP.productid "
                strSQL = strSQL & " inner join ProductionOrderStage on Productarwip.GRNDocumentID=ProductionOrderStage.ProductionOrderStageID "
                strSQL = strSQL & " inner join ProductionOrder on ProductionOrder.ProductionOrderID=ProductionOrderStage.ProductionOrderID "
                strSQL = strSQL & " inner join Document on document.DocumentID=ProductionOrder.DocumentID "
                ' Only stages whose WIP AR has a finished analysis (isCOA=1) are listed.
                strSQL = strSQL & " inner join ProductArQcAnalysis on ProductArQcAnalysis.ProductarID=Productarwip.ProductarwipID and isCOA=1"
                strSQL = strSQL & " Where Productarwip.Status='Sampling' and Document.DocumentType='BMR' and (ProductArWIP.LocationID=@LocationID) "
                strSQL = strSQL & " and ProductArWIP.ArDate between @FromDate and @ToDate"


                strSQL = strSQL & " and Product.ProductTypeID=@ProductTypeID  "
            End If
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                .Parameters.AddWithValue("@LocationID", If(LocationID, String.Empty))
                .Parameters.AddWithValue("@LoginDate", dtLoginDate.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, String.Empty))
                .Parameters.AddWithValue("@FromDate", dtGrnfromDate.ToString("MM/dd/yyyy"))
                .Parameters.AddWithValue("@ToDate", dtGrnToDate.ToString("MM/dd/yyyy"))
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "GrnData")
            End If
            ' Returns the filled DataSet. The tail below is the same close-and-rethrow pattern as
            ' in GetSampledItems.
            cmdapproveView_Click = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objError = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        dbAccess = Nothing

        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Fills two lookup tables with one command and one adapter: "ProductType" for the product-type
    ''' combo and "Parameter" for the 'ManualArNo' setting. LocationID is not used by either query.
    ''' </summary>
    Public Function FillCombos(ByVal LocationID As String) As System.Data.DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim strSQL As String
        Dim dbAccess As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        cn = dbAccess.dbConnection
        Dim ds As New DataSet
        Dim objError As Exception = Nothing

        Try
            ' The ID is cast to varchar(50) so the combo value is text, matching the string
            ' strProductTypeID that GetSampledItems expects.
            strSQL = "select cast(producttypeid as varchar(50)) as producttypeid,name as ProductType from producttype"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            ' The second query reuses the same command and adapter. Only the text changes, since
            ' neither query has parameters.
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "ProductType")
            End If
            ' Returns every column of the 'ManualArNo' row(s) in ComParameter, and no rows if that
            ' parameter is not defined.
            strSQL = "select * from Comparameter where paramname = 'ManualArNo'"

            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With
            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "Parameter")
            End If

            FillCombos = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objError = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        dbAccess = Nothing

        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Builds the data for one analysis screen. The "Analysis" table has one row per test in the
    ''' active QC protocol for the AR's product and standard, with any results already saved. The
    ''' "Inputs" table holds formula inputs and QC parameter values already saved for that AR. The
    ''' ID may belong to either an AR or a WIP AR row.
    ''' </summary>
    Public Function cmdViewdtls_Click(ByVal StrProdARID As String) As System.Data.DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim strSQL As String
        Dim dbAccess As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        cn = dbAccess.dbConnection
        Dim ds As New DataSet
        Dim objError As Exception = Nothing

        Try

            ' Sno is not qualified with a table, so it must resolve to a single joined table's
            ' column. The remaining columns describe the protocol test, its limits and its
            ' formula.
            strSQL = "Select ProductAr.ProductarID, Sno, Productar.ProductID, Productar.StandardID , QcProtocolMstr.ProtocolID, qcProtocoldtls.testid, QCtestmstr.Name as TestName, "
            strSQL = strSQL & " QCProtocolDtls.FormulaID, QCProtocolDtls.fromLimit , QCProtocolDtls.ToLimit, QCProtocolDtls.Description,QCProtocolDtls.Specification,"
            strSQL = strSQL & " ProductArQcAnalysisDtls.OutputVal as OutputVal, ProductArQcAnalysisDtls.Remarks as Remarks, ProductArQcAnalysis.AnalysisID, ProductarQcAnalysis.Remarks as COARemarks "
            strSQL = strSQL & " from Productar"
            strSQL = strSQL & " inner join QcProtocolMstr on Productar.ProductID=QcProtocolMstr.ProductID"
            ' Both sides turn NULL into the same literal, so an AR with no standard matches a
            ' protocol with no specification. A plain equality would never match two NULLs.
            strSQL = strSQL & " and isnull(Productar.StandardID,'00000000-0000-0000-0000-000000000000')=ISNULL(QcProtocolMstr.SpecificationID,'00000000-0000-0000-0000-000000000000')"
            ' Only an active protocol is used. If several active protocols fit the same product
            ' and standard, their tests all appear.
            strSQL = strSQL & " and isActive='1'"
            strSQL = strSQL & " inner join QCProtocolDtls on QCProtocolDtls.ProtocolID=QcProtocolmstr.Protocolid"
            strSQL = strSQL & " inner join QCTestMstr on QCTestMstr.TestID=QCProtocolDtls.TestID"
            ' Left joins keep every protocol test even before any analysis exists. OutputVal,
            ' Remarks and AnalysisID are then NULL, and cmdSaveClick relies on an empty AnalysisID
            ' to insert a new analysis.
            strSQL = strSQL & " Left outer join ProductArQcAnalysis on ProductArQcAnalysis.ProductarID=Productar.ProductarID"
            strSQL = strSQL & " left outer join ProductArQcAnalysisDtls on ProductarQCAnalysisDtls.AnalysisID=ProductArQcAnalysis.AnalysisID "
            strSQL = strSQL & " and ProductArQcAnalysisDTls.testID=QCTestMstr.testID "
            strSQL = strSQL & " Where ProductAR.ProductARID=@ProdARID"
            ' UNION ALL puts the AR and WIP AR versions in one table. Both halves filter on the
            ' same ID, so rows come only from whichever table holds that ID.
            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & " Select ProductAr.ProductArWIPID as ProductarID, Sno, Productar.ProductID, Productar.StandardID , QcProtocolMstr.ProtocolID, qcProtocoldtls.testid, QCtestmstr.Name as TestName, "
            strSQL = strSQL & " QCProtocolDtls.FormulaID, QCProtocolDtls.fromLimit , QCProtocolDtls.ToLimit, QCProtocolDtls.Description,QCProtocolDtls.Specification,"
            strSQL = strSQL & " ProductArQcAnalysisDtls.OutputVal as OutputVal, ProductArQcAnalysisDtls.Remarks as Remarks, ProductArQcAnalysis.AnalysisID, ProductarQcAnalysis.Remarks as COARemarks "
            ' The alias lets the WIP half reuse the same column expressions, and ProductArWIPID is
            ' renamed ProductarID so both halves share one column layout.
            strSQL = strSQL & " from ProductArWIP as productar"
            strSQL = strSQL & " inner join QcProtocolMstr on Productar.ProductID=QcProtocolMstr.ProductID"
            strSQL = strSQL & " and isnull(Productar.StandardID,'00000000-0000-0000-0000-000000000000')=ISNULL(QcProtocolMstr.SpecificationID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " and isActive='1'"
            strSQL = strSQL & " inner join QCProtocolDtls on QCProtocolDtls.ProtocolID=QcProtocolmstr.Protocolid"
            strSQL = strSQL & " inner join QCTestMstr on QCTestMstr.TestID=QCProtocolDtls.TestID"
            strSQL = strSQL & " Left outer join ProductArQcAnalysis on ProductArQcAnalysis.ProductarID=Productar.ProductArWIPID"
            strSQL = strSQL & " left outer join ProductArQcAnalysisDtls on ProductarQCAnalysisDtls.AnalysisID=ProductArQcAnalysis.AnalysisID "
            strSQL = strSQL & " and ProductArQcAnalysisDTls.testID=QCTestMstr.testID "
            strSQL = strSQL & " Where ProductAR.ProductArWIPID=@ProdARID"


            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                ' A null ID is sent as an empty string.
                .Parameters.AddWithValue("@ProdARID", If(StrProdARID, String.Empty))
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                da.Fill(ds, "Analysis")
            End If
            ' First half: one row per formula input of each protocol test that has a formula, with
            ' the saved input value if one exists. DISTINCT removes duplicates caused by shared
            ' inputs.
            strSQL = " Select distinct PRoductar.ProductArID,QcProtocoldtls.TestID, QcFormulaDtls.InputID, Cast(ProductARQCInputValue.Value as Decimal(18,2)) as Value  from Productar inner join QcProtocolMstr"
            strSQL = strSQL & " on QcProtocolMstr.ProductID=Productar.ProductID and isnull(QcProtocolMstr.SpecificationID,'00000000-0000-0000-0000-000000000000')=isnull(ProductAr.StandardID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " inner join QcProtocoldtls on QcProtocolMstr.ProtocolID=QcProtocoldtls.ProtocolID"
            strSQL = strSQL & " inner join QcFormulaDtls on QcFormulaDtls.FormulaID=QcProtocoldtls.FormulaID "
            ' The saved value must match the AR, the input and the test, so one input used by two
            ' tests keeps a separate value for each.
            strSQL = strSQL & " left outer join ProductARQCInputValue on ProductARQCInputValue.ProductArID=Productar.ProductArID"
            strSQL = strSQL & " and ProductARQCInputValue.InputID=QcFormulaDtls.InputID and ProductARQCInputValue.testID= QcProtocoldtls.testID "
            strSQL = strSQL & " Where ProductAR.ProductARID=@ProdARID"
            strSQL = strSQL & " UNION ALL  "
            ' Second half: QC parameter values. TestID is set to NULL and the protocol TestID goes
            ' in the InputID column. cmdSaveClick uses that NULL/empty TestID to send these rows
            ' to ProductarQcParameterValue instead of the input-value table.
            strSQL = strSQL & " Select distinct PRoductar.ProductArID,NULL, TestID, Cast(ProductArQCParameterValue.QCParameterValue as Decimal(18,2)) as Value  "
            ' Both Inputs halves read only Productar, so for a WIP AR ID this table comes back
            ' empty.
            strSQL = strSQL & " from Productar "
            strSQL = strSQL & " inner join QcProtocolMstr"
            strSQL = strSQL & " on QcProtocolMstr.ProductID=Productar.ProductID and isnull(QcProtocolMstr.SpecificationID,'00000000-0000-0000-0000-000000000000')=isnull(ProductAr.StandardID,'00000000-0000-0000-0000-000000000000')"
            strSQL = strSQL & " inner join QcProtocoldtls on QcProtocolMstr.ProtocolID=QcProtocoldtls.ProtocolID"
            strSQL = strSQL & " left outer join ProductArQCParameterValue on productarqcparametervalue.ProductArID=Productar.ProductArID"
            strSQL = strSQL & " and ProductArQCParameterValue.ProductQCParameterID=TestID"
            strSQL = strSQL & " Where ProductAR.ProductARID=@ProdARID"

            ' Parameters are not cleared, so the @ProdARID bound for the first query is reused by
            ' this one.
            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' Returns the Inputs rows alongside the Analysis rows in the same DataSet.
                da.Fill(ds, "Inputs")
            End If

            cmdViewdtls_Click = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objError = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        dbAccess = Nothing

        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Lists the inputs of one formula for one test, so the user can enter values. The ID arguments
    ''' are compared as strings, and a null one becomes an empty string.
    ''' </summary>
    Public Function fillInputs(ByVal StrPRodArID As String, ByVal StrFormulaID As String, ByVal Strtestid As String) As System.Data.DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim strSQL As String
        Dim dbAccess As New DataBaseAccessSystem
        Dim cn As SqlClient.SqlConnection
        cn = dbAccess.dbConnection
        Dim ds As New DataSet
        Dim objError As Exception = Nothing

        Try
            ' @TestID is echoed back as a column, and Value starts as a NULL decimal(18,2). That
            ' gives each row the TestId, InputID and Value columns that cmdSaveClick reads from
            ' its Inputs table.
            strSQL = "Select @TestID as TestId , QcFormulaDtls.FormulaID,Formula ,  InputID,QCTestMstr.Name as InputName,  CAST(NULL as decimal(18,2)) as Value "
            strSQL = strSQL & "  from QcFormulaDtls inner join QCTestMstr on QCTestmstr.testID=QcFormulaDtls.InputID"
            strSQL = strSQL & "  inner join QCFormulaMstr on QCFormulaMstr.FormulaID= QcFormulaDtls.FormulaID "
            ' Only the formula ID filters the rows. The test ID only labels them.
            strSQL = strSQL & " Where QcFormulaDtls.FormulaID=@FormulaID"


            With cmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = cn
                .Parameters.AddWithValue("@TestID", If(Strtestid, String.Empty))
                .Parameters.AddWithValue("@FormulaID", If(StrFormulaID, String.Empty))
            End With

            If Not IsNothing(cmd.Connection) Then
                da.SelectCommand = cmd
                ' Rows go into a table named "Inputs", like the formula half of cmdViewdtls_Click.
                da.Fill(ds, "Inputs")
            End If

            fillInputs = ds
            ds = Nothing
            cmd = Nothing
            da = Nothing
        Catch ex As Exception
            ds = Nothing
            cmd = Nothing
            da = Nothing
            objError = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        dbAccess = Nothing

        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Writes user-edited AR numbers to WIP AR rows. Each row of the "Update" table supplies ArNo
    ''' and ARID, and all updates run in one transaction, so either every row is saved or none is.
    ''' An empty table commits nothing and still returns "Success".
    ''' </summary>
    Public Function cmdUpdateArno(ByVal Dstdata As DataSet, ByVal strmnuitem As String) As String
        Dim objDatabase As New DataBaseAccessSystem
        Dim obsms As New dsMiscelleanous

        Dim cn As SqlConnection
        cn = objDatabase.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must return one already open
        ' here.
        Dim tn As SqlTransaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim objError As Exception = Nothing

        Try


            Dim intcnt As Integer
            Dim strProdArid As String
            Dim strSQL As String

            ' The "Update" table must exist in Dstdata. A missing table throws inside the Try,
            ' rolls back, and is rethrown.
            For intcnt = 0 To Dstdata.Tables("Update").Rows.Count - 1
                With Dstdata.Tables("Update").Rows(intcnt)
                    strSQL = " Update Productarwip Set ArNumber=@ArNo "
                    strSQL = strSQL & " Where Productarwipid=@ARID"
                    ' Parameters are cleared each pass because the same command object is reused
                    ' for every row.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ArNo", .Item("ArNo").ToString)
                    cmd.Parameters.AddWithValue("@ARID", .Item("ARID").ToString)

                End With
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    ' Every statement must be enlisted in the transaction, or SqlCommand refuses
                    ' to run on a connection that has one pending.
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With

            Next
            ' The result is set before Commit. If Commit throws, the Catch still turns the call
            ' into an exception.
            cmdUpdateArno = "Success"
            tn.Commit()
        Catch ex As Exception
            ' Undoes every row already updated in this call.
            tn.Rollback()
            obsms = Nothing
            tn = Nothing
            da = Nothing
            cmd = Nothing
            objError = ex

        End Try
        ' The connection is closed whether the transaction committed or rolled back.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        objDatabase = Nothing
        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Saves one analysis: the header from the first "Analysis" row, one detail per "AnalysisDtls"
    ''' row, and the values in "Inputs". blnDraft decides whether the analysis is left as a draft or
    ''' finalised. Everything runs in one transaction and returns "Sucess" (spelled this way) on
    ''' commit.
    ''' </summary>
    Public Function cmdSaveClick(ByVal dstData As DataSet, ByVal blnDraft As Boolean) As String
        Dim objDatabase As New DataBaseAccessSystem
        Dim obsms As New dsMiscelleanous

        Dim cn As SqlConnection
        cn = objDatabase.dbConnection
        Dim tn As SqlTransaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim objError As Exception = Nothing

        Try

            Dim intcnt As Integer
            Dim strSQL, strAnalysisID As String
            ' An empty AnalysisID, which is what cmdViewdtls_Click returns before any analysis
            ' exists, means a new header is inserted. Otherwise the existing header is updated and
            ' its children are replaced.
            If dstData.Tables("Analysis").Rows(0).Item("AnalysisID").ToString = "" Then
                ' The new ID is generated on the same connection and transaction, so it is rolled
                ' back with everything else if a later step fails.
                strAnalysisID = obsms.GetNewID(cn, tn)
                With dstData.Tables("Analysis").Rows(0)
                    cmd.Parameters.Clear()
                    ' The column-less INSERT fills the table's columns in their defined order: ID,
                    ' AR, start date, end date, two flags, remarks. The values must stay in that
                    ' order.
                    strSQL = "Insert into ProductArQcAnalysis Values(@AnalysisID,@ProductARID,"
                    cmd.Parameters.AddWithValue("@AnalysisID", If(strAnalysisID, String.Empty))
                    cmd.Parameters.AddWithValue("@ProductARID", .Item("ProductARID").ToString)
                    strSQL = strSQL & " @StartDate,"
                    cmd.Parameters.AddWithValue("@StartDate", CDate(.Item("StartDate")).ToString("MM/dd/yyyy"))
                    ' A draft has no end date yet, so NULL goes in its place and no @EndDate
                    ' parameter is bound.
                    If blnDraft Then
                        strSQL = strSQL & " NULL, "
                    Else
                        strSQL = strSQL & " @EndDate,"
                        cmd.Parameters.AddWithValue("@EndDate", CDate(.Item("EndDate")).ToString("MM/dd/yyyy"))
                    End If
                    ' The two flag values differ only in the second one: draft saves write 1,0 and
                    ' final saves write 1,1.
                    If blnDraft Then

                        strSQL = strSQL & "1,0,"
                    Else
                        strSQL = strSQL & "1,1,"
                    End If
                    strSQL = strSQL & " @Remarks)"
                    cmd.Parameters.AddWithValue("@Remarks", .Item("Remarks").ToString)
                End With
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With
            Else
                ' For an existing header, the ID from the screen data is reused for the detail
                ' rows below.
                strAnalysisID = dstData.Tables("Analysis").Rows(0).Item("AnalysisID").ToString
                ' A final save sets the end date, clears isDraft and sets IsCOA=1, which makes the
                ' item visible to cmdapproveView_Click.
                If blnDraft = False Then

                    strSQL = "Update ProductArQcAnalysis Set Remarks=@Remarks,  EndTime =@EndDate, isDraft=0, IsCOA=1 Where AnalysisID=@AnalysisID"
                    With cmd
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@Remarks", dstData.Tables("Analysis").Rows(0).Item("Remarks").ToString)
                        .Parameters.AddWithValue("@EndDate", CDate(dstData.Tables("Analysis").Rows(0).Item("EndDate")).ToString("MM/dd/yyyy"))
                        .Parameters.AddWithValue("@AnalysisID", strAnalysisID)
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = tn
                        .ExecuteNonQuery()
                    End With
                Else

                    ' A draft save changes only the remarks, and only while the analysis is still
                    ' a draft. A finalised analysis keeps its remarks.
                    strSQL = "Update ProductArQcAnalysis Set Remarks =@Remarks Where AnalysisID=@AnalysisID and isDraft=1"
                    With cmd
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@Remarks", dstData.Tables("Analysis").Rows(0).Item("Remarks").ToString)
                        .Parameters.AddWithValue("@AnalysisID", strAnalysisID)
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = tn
                        .ExecuteNonQuery()
                    End With
                End If
                ' Existing detail rows are deleted so the loop below can insert the current set
                ' without duplicates. A new analysis skips this, as it has no children yet.
                strSQL = " delete ProductArQcAnalysisDtls Where AnalysisID=@AnalysisID"
                With cmd
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@AnalysisID", strAnalysisID)
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With

                ' Saved formula inputs are keyed by AR, not by analysis, so they are cleared for
                ' the whole AR.
                strSQL = " delete ProductArQCInputValue Where ProductarID=@ProductarID"
                With cmd
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductarID", dstData.Tables("Analysis").Rows(0).Item("ProductarID").ToString)
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With

                ' QC parameter values are cleared the same way, by AR, before being inserted
                ' again.
                strSQL = " Delete ProductarQcParameterValue Where ProductArID=@ProductarID"
                With cmd
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@ProductarID", dstData.Tables("Analysis").Rows(0).Item("ProductarID").ToString)
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With

            End If
            ' Each detail row gets a server-generated ID from NewID() and is linked to the
            ' analysis ID chosen above.
            For intcnt = 0 To dstData.Tables("AnalysisDtls").Rows.Count - 1
                With dstData.Tables("AnalysisDtls").Rows(intcnt)
                    cmd.Parameters.Clear()
                    strSQL = "Insert into ProductArQcAnalysisDtls Values(NewID(),@AnalysisID,"
                    cmd.Parameters.AddWithValue("@AnalysisID", If(strAnalysisID, String.Empty))
                    strSQL = strSQL & " @ProtocolID, @TestID,"
                    cmd.Parameters.AddWithValue("@ProtocolID", .Item("ProtocolID").ToString)
                    cmd.Parameters.AddWithValue("@TestID", .Item("TestID").ToString)
                    ' An empty FormulaID or OutputVal is stored as NULL instead of an empty
                    ' string. The NULL literal is written into the SQL and no parameter is bound
                    ' for it.
                    If .Item("FormulaID") = "" Then
                        strSQL = strSQL & " NULL, "
                    Else
                        strSQL = strSQL & " @FormulaID,"
                        cmd.Parameters.AddWithValue("@FormulaID", .Item("FormulaID").ToString)
                    End If
                    If .Item("OutputVal") = "" Then
                        strSQL = strSQL & " NULL, "
                    Else
                        strSQL = strSQL & " @OutputVal,"
                        cmd.Parameters.AddWithValue("@OutputVal", .Item("OutputVal").ToString)
                    End If
                    ' The column order here too must match the detail table's defined order, with
                    ' Procedure last.
                    strSQL = strSQL & " @Remarks,@Procedure )"
                    cmd.Parameters.AddWithValue("@Remarks", .Item("Remarks").ToString)
                    cmd.Parameters.AddWithValue("@Procedure", .Item("Procedure").ToString)

                End With
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Transaction = tn
                    .ExecuteNonQuery()
                End With
            Next
            ' First pass over Inputs: rows with a TestID are formula inputs and go to
            ' ProductarQcInputValue, keyed by AR, test and input.
            For intcnt = 0 To dstData.Tables("Inputs").Rows.Count - 1
                strSQL = ""

                With dstData.Tables("Inputs").Rows(intcnt)
                    ' A DBNull TestID gives "" through ToString, so parameter rows from
                    ' cmdViewdtls_Click skip this pass.
                    If Not .Item("TestID").ToString = "" Then
                        ' Inputs left empty (DBNull) are not stored. Since the old values were
                        ' deleted above, clearing a value removes it.
                        If Not IsDBNull(.Item("Value")) Then
                            cmd.Parameters.Clear()
                            strSQL = ""
                            strSQL = strSQL & " Insert into ProductarQcInputValue Values(newid(), @ProductarID"
                            cmd.Parameters.AddWithValue("@ProductarID", dstData.Tables("Analysis").Rows(0).Item("ProductarID").ToString)
                            strSQL = strSQL & " ,@TestID"
                            cmd.Parameters.AddWithValue("@TestID", .Item("TestID").ToString)
                            strSQL = strSQL & " ,@InputID, @Value)"
                            cmd.Parameters.AddWithValue("@InputID", .Item("InputID").ToString)
                            cmd.Parameters.AddWithValue("@Value", .Item("Value").ToString)
                        End If
                    End If
                End With

                ' strSQL stays empty when a row is skipped, so no statement runs for it.
                If Not strSQL = "" Then
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = tn
                        .ExecuteNonQuery()
                    End With
                End If
            Next

            ' Second pass over the same rows: rows with no TestID are QC parameter values, and
            ' their protocol test ID sits in InputID.
            For intcnt = 0 To dstData.Tables("Inputs").Rows.Count - 1
                strSQL = ""

                With dstData.Tables("Inputs").Rows(intcnt)

                    If .Item("TestID").ToString = "" Then
                        If Not IsDBNull(.Item("Value")) Then
                            cmd.Parameters.Clear()
                            strSQL = ""
                            strSQL = strSQL & " Insert into ProductarQcParameterValue Values(newid(), @ProductarID"
                            cmd.Parameters.AddWithValue("@ProductarID", dstData.Tables("Analysis").Rows(0).Item("ProductarID").ToString)
                            strSQL = strSQL & " ,@InputID, @Value"
                            cmd.Parameters.AddWithValue("@InputID", .Item("InputID").ToString)
                            cmd.Parameters.AddWithValue("@Value", .Item("Value").ToString)
                            ' The row stores the literal '100' and the same @Value again, which
                            ' the column-less INSERT places by the table's column order.
                            strSQL = strSQL & ", '100', @Value)"
                        End If
                    End If
                End With

                If Not strSQL = "" Then
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = strSQL
                        .Transaction = tn
                        .ExecuteNonQuery()
                    End With
                End If
            Next
            ' Set before Commit. A failing Commit is caught and rethrown, so callers never see
            ' this string for a failed save.
            cmdSaveClick = "Sucess"
            tn.Commit()
        Catch ex As Exception
            ' Any failure, including a missing "Analysis" row or table, rolls back the header, the
            ' details and the input values together.
            tn.Rollback()
            obsms = Nothing
            tn = Nothing
            da = Nothing
            cmd = Nothing
            objError = ex

        End Try
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        objDatabase = Nothing
        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
    ''' <summary>
    ''' Approves each row of the first table in dstData whose isSelect is "Y". The row's StrMenuItem
    ''' decides the steps: ProdAnalysis rows also finish the production order through
    ''' dsProductionApprove, and all others mark the WIP AR and its stage Approved. It returns True
    ''' on commit and False when a dsProductionApprove step returns an empty string.
    ''' </summary>
    Public Function ApprovePRod(ByVal dstData As DataSet, ByVal gdtLoginDate As Date) As Boolean
        Dim objDatabase As New DataBaseAccessSystem
        Dim obsms As New dsMiscelleanous

        Dim cn As SqlConnection
        cn = objDatabase.dbConnection
        ' One transaction covers every selected row, so if one step fails, all approvals in this
        ' call are undone.
        Dim tn As SqlTransaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim da As New SqlDataAdapter
        Dim cmd As New SqlCommand
        Dim objError As Exception = Nothing

        Try

            Dim strmainid As String
            Dim intcnt As Integer
            Dim strSQL As String
            Dim strProductionOrderID As String
            Dim stractualQty As String
            Dim objApproval As dsProductionApprove
            For intcnt = 0 To dstData.Tables(0).Rows.Count - 1
                ' Rows whose isSelect is anything but exactly "Y" are skipped.
                If dstData.Tables(0).Rows(intcnt)("isSelect").ToString = "Y" Then

                    If Not dstData.Tables(0).Rows(intcnt)("StrMenuItem").ToString = "ProdAnalysis" Then
                        ' PTN rows first mark all QC-required PTN stock of the document as
                        ' 'Updated', which removes it from the PTNAnalysis lists.
                        If dstData.Tables(0).Rows(intcnt)("StrMenuItem").ToString = "PTNAnalysis" Then

                            strSQL = " Update Stock SET Status='Updated' "
                            strSQL = strSQL & " Where StockID in ( Select StockID from PTNData"
                            strSQL = strSQL & " inner join PTNType on ptndata.PTNTypeID=PTNType.PTNTypeID"
                            strSQL = strSQL & " Where PTNData.DocumentID=@DocumentID and PTNType.isQcReq=1 )"

                            With cmd
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@DocumentID", dstData.Tables(0).Rows(intcnt)("DocumentID").ToString)
                                .Connection = cn
                                .CommandType = CommandType.Text
                                .CommandText = strSQL
                                .Transaction = tn
                                .ExecuteNonQuery()
                            End With
                        End If

                        ' The approval date is the login date passed in, sent as MM/dd/yyyy text.
                        strSQL = " Update ProductarWip Set Status='Approved' , ApprovedDate=@ApprovedDate"
                        strSQL = strSQL & " Where ProductArWIPID= @ArID"
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ApprovedDate", gdtLoginDate.ToString("MM/dd/yyyy"))
                            .Parameters.AddWithValue("@ArID", dstData.Tables(0).Rows(intcnt)("ArID").ToString)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            .ExecuteNonQuery()
                        End With

                        ' The stage is found through the WIP AR's GRNDocumentID, the same link the
                        ' default query in GetSampledItems uses.
                        strSQL = " Update productionOrderStage Set Status='Approved'"
                        strSQL = strSQL & "  from productionOrderStage inner join ProductarWip on productionOrderStage.ProductionOrderStageID=ProductarWip.grndocumentID"
                        strSQL = strSQL & " Where ProductArWIPID= @ArID"
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ArID", dstData.Tables(0).Rows(intcnt)("ArID").ToString)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            .ExecuteNonQuery()
                        End With

                    Else
                        ' ProdAnalysis path: the WIP AR's GRNDocumentID is a production order ID
                        ' here, as in the ProdAnalysis query of GetSampledItems.
                        objApproval = New dsProductionApprove
                        strSQL = " Update ProductarWip Set Status='Approved' , ApprovedDate=@ApprovedDate"
                        strSQL = strSQL & " Where ProductArWIPID= @ArID"
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ApprovedDate", gdtLoginDate.ToString("MM/dd/yyyy"))
                            .Parameters.AddWithValue("@ArID", dstData.Tables(0).Rows(intcnt)("ArID").ToString)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            .ExecuteNonQuery()
                        End With
                        strSQL = " Select GrnDocumentID from  ProductarWip "
                        strSQL = strSQL & " Where ProductArWIPID= @ArID"
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ArID", dstData.Tables(0).Rows(intcnt)("ArID").ToString)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            ' ExecuteScalar returns Nothing when no row matches, and ToString on
                            ' it then throws. The Catch turns that into a rollback.
                            strProductionOrderID = .ExecuteScalar.ToString
                        End With

                        ' The plant's batch size for the order's semi-product is passed as the
                        ' quantity to GetCost below.
                        strSQL = " Select ProductPlant.BatchSize from ProductionOrder inner join  ProductPlant on ProductionOrder.PlantID=ProductPlant.PlantID"
                        strSQL = strSQL & " AND ProductionOrder.SemiProductID = ProductPlant.SemiProductID "
                        strSQL = strSQL & " Where ProductionOrderID = @ProductionOrderID"


                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductionOrderID", strProductionOrderID)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            stractualQty = .ExecuteScalar.ToString
                        End With

                        ' Sets the production order's StatusProduction to 'PrdnApp' before the
                        ' WIP, cost and stock steps.
                        strSQL = strSQL & " Update ProductionOrder Set"
                        strSQL = strSQL & " StatusProduction = 'PrdnApp' "
                        strSQL = strSQL & " Where ProductionOrderID = @ProductionOrderID"
                        With cmd
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@ProductionOrderID", strProductionOrderID)
                            .Connection = cn
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Transaction = tn
                            .ExecuteNonQuery()
                        End With
                        strSQL = ""
                        ' The three dsProductionApprove steps run in order on the same connection
                        ' and transaction. Each returns a string, and an empty one means that step
                        ' failed.
                        strSQL = objApproval.UpdateWipItem(cn, tn, strProductionOrderID)

                        ' On an empty result the transaction is rolled back and control jumps past
                        ' Commit. No exception is set and no result assigned, so the function
                        ' returns False.
                        If strSQL = "" Then
                            tn.Rollback()
                            GoTo lnExit
                        End If
                        strSQL = ""
                        ' GetCost also receives the row's BatchNo and the batch size read above.
                        strSQL = objApproval.GetCost(cn, tn, strProductionOrderID, dstData.Tables(0).Rows(intcnt)("BatchNo").ToString, stractualQty)

                        If strSQL = "" Then
                            tn.Rollback()
                            GoTo lnExit
                        End If
                        strSQL = ""
                        ' The last step, on the same transaction, gets only the production order
                        ' ID.
                        strSQL = objApproval.UpdateSNDStock(cn, tn, strProductionOrderID)

                        If strSQL = "" Then
                            tn.Rollback()
                            GoTo lnExit
                        End If

                    End If
                End If
            Next
            ' Only reached when every selected row finished without an empty-string step result or
            ' an exception.
            ApprovePRod = True
            tn.Commit()
        Catch ex As Exception
            ' An exception returns False, but the rethrow below means callers see the exception,
            ' not the False.
            tn.Rollback()
            ApprovePRod = False
            obsms = Nothing
            tn = Nothing
            da = Nothing
            cmd = Nothing
            objError = ex

        End Try
' Reached after a commit, after a caught exception, or directly after an empty-string step rolled
' back the transaction.
lnExit:

        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cn = Nothing
        objDatabase = Nothing
        If Not objError Is Nothing Then
            Throw New System.ApplicationException(objError.Message & vbCrLf & TypeName(Me) & ":" & objError.TargetSite.Name)
        End If
        objError = Nothing
    End Function
End Class
