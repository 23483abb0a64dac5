' Reads purchase quotation, charge, product and comparison records from SQL Server into DataSets,
' and closes saved comparison records. Every public method follows the same pattern: it gets a
' connection from DataBaseAccessSystem.dbConnection, builds SQL text and named parameters on a new
' SqlCommand, and fills a DataSet through a SqlDataAdapter. It then closes the connection and
' rethrows any captured error as an ApplicationException. OpenCQC uses AddQuotationIDParameters to
' turn a quoted ID list into parameters, and fills the shared madoQuotationCharges field with
' ProductQuotation and ProductCharges tables. LoadClass takes a DataSet holding a ProductCharges
' table, such as the one OpenCQC returns, and uses it to choose which charge master rows to load.
Imports System.Data.SqlClient

Public Class dsPurchaseCQC

   ''' <summary>
   ''' Within this class only OpenCQC touches this field, because LoadClass's parameter of the same
   ''' name shadows it. OpenCQC creates a new DataSet here when the field is Nothing, returns it and
   ''' then clears the field, so after each call the field is Nothing and the caller holds the only
   ''' reference.
   ''' </summary>
   Public madoQuotationCharges As New DataSet

   ''' <summary>
   ''' IsBrowsing is text passed through CBool, so "True", "False" or numeric text work. Any other
   ''' text throws inside the Try and comes back as an ApplicationException. Both branches fill a
   ''' table named "Product", but the browsing branch fills it with Document rows, so callers must
   ''' know which shape they asked for.
   ''' </summary>
   Public Function FillCombo(ByVal strProducttypeID As String, ByVal IsBrowsing As String) As DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myDS As New DataSet
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()

       Try
           If Not CBool(IsBrowsing) Then
               sSQL = " select Cast(Product.ProductID as Varchar(50)) as ProductID,Name,Code from Product "
               ' Trim turns Nothing into "", so Nothing or blank lists every product. Any other
               ' value is compared with Product.ProductTypeID.
               If Trim(strProducttypeID) <> "" Then
                   sSQL = sSQL & " where Product.ProductTypeID = @ProductID "
                   sqlCmd.Parameters.AddWithValue("@ProductID", strProducttypeID)
               End If
               sSQL = sSQL & " Order by Name"
               With sqlCmd
                   .CommandType = CommandType.Text
                   .CommandText = sSQL
                   .Connection = myConnection
               End With
               ' The connection was just assigned, so this is false only if dbConnection returned
               ' Nothing. In that case no query runs, and the caller gets a DataSet with no tables
               ' instead of an error.
               If Not IsNothing(sqlCmd.Connection) Then
                   sqlDataAdapter.SelectCommand = sqlCmd
                   sqlDataAdapter.Fill(myDS, "Product")
               End If
           Else
               ' The browsing branch ignores strProducttypeID and lists every document whose
               ' DocumentType is 'CQC', ordered by DocumentNumber.
               sSQL = "SELECT Cast(DocumentID as Varchar(50)) as DocumentID,DocumentNumber,UserDocumentNumber FROM Document"
               sSQL = sSQL & " WHERE DocumentType ='CQC'"
               sSQL = sSQL & " ORDER BY DocumentNumber"
               With sqlCmd
                   .CommandType = CommandType.Text
                   .CommandText = sSQL
                   .Connection = myConnection
               End With
               If Not IsNothing(sqlCmd.Connection) Then
                   sqlDataAdapter.SelectCommand = sqlCmd
                   sqlDataAdapter.Fill(myDS, "Product")
               End If
           End If
           FillCombo = myDS
           ' Clearing the local only drops this variable's reference; the DataSet already set as
           ' the return value still reaches the caller.
           myDS = Nothing
           sqlDataAdapter = Nothing
           sqlCmd = Nothing
       Catch exp As Exception
           myDS = Nothing
           sqlDataAdapter = Nothing
           sqlCmd = Nothing
           ' The error is held rather than rethrown here, so the connection below is closed before
           ' the caller sees it.
           myExp = exp
       End Try

       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           ' The message joins the original text, a line break, the class name and the name of the
           ' method where the original exception was raised, which can be a framework method
           ' rather than FillCombo. The original exception is not attached as InnerException, so
           ' its type and stack trace do not reach the caller.
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   Private Function AddQuotationIDParameters(ByVal sqlCmd As SqlClient.SqlCommand, ByVal strQuotationIDs As String) As String
       ' A one-character input gives Mid a negative length, which throws ArgumentException. A
       ' two-character input leaves an empty inner string, and Split then yields one empty item,
       ' so one parameter holding "" is added.
       Dim strInner As String = Mid(strQuotationIDs, 2, Len(strQuotationIDs) - 2)
       Dim strNames As New System.Collections.Generic.List(Of String)
       Dim index As Integer = 0
       For Each strID As String In strInner.Split(","c)
           Dim strParam As String = "@QuotationID" & index
           ' The parameters are added to the caller's command, so they stay available for every
           ' later CommandText set on that same command.
           sqlCmd.Parameters.AddWithValue(strParam, strID.Trim().Trim("'"c).Trim())
           strNames.Add(strParam)
           index += 1
       Next
       Return String.Join(",", strNames)
   End Function

   Public Function OpenCQC(ByVal strQuotationIDs As String, ByVal strInquiryIDs As String, ByVal strProductID As String, ByVal strStandardID As String) As DataSet
       Dim strQuotationParams As String = ""
       Dim myDS As New DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()

       Try
           ' The field is cleared at the end of every call, so this normally builds a fresh
           ' DataSet, and Fill never appends to tables left over from an earlier call.
           If madoQuotationCharges Is Nothing Then
               madoQuotationCharges = New DataSet
           End If
           sSQL = " SELECT Document.UserDocumentNumber  AS QuotationNo, CAst(Document.DocumentID as Varchar(50)) as DocumentID,cast(Quotation.QuotationID as varchar(50)) as QuotationID, Quotation.VendorID, Quotation.PaymentTerms, "
           sSQL = sSQL & " ComSuppMstr.SupplierCode AS VendorNo, ComSuppMstr.SupplierName AS VendorName, QuotationProduct.QuotationProductID, cast(QuotationProduct.ProductID as varchar(50)) as ProductID ,"
           sSQL = sSQL & " Product.Code AS ProductCode, Product.Name AS ProductName, cast(QuotationProduct.StandardID as varchar(50)) as StandardID, QuotationProduct.Qauntity as"
           sSQL = sSQL & " Quantity, QuotationProduct.LeadTime, QuotationProduct.BasicPrice, QuotationProduct.Per,"
           sSQL = sSQL & " QuotationProduct.LandedCost FROM Quotation INNER JOIN QuotationProduct"
           sSQL = sSQL & " ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN ComSuppMstr ON Quotation.VendorID = ComSuppMstr.SupplierID "
           sSQL = sSQL & " INNER JOIN Document ON Quotation.DocumentID = Document.DocumentID"
           sSQL = sSQL & " Inner Join Product ON QuotationProduct.ProductID = Product.ProductID WHERE"
           sSQL = sSQL & " QuotationProduct.ProductID = @ProductID"
           ' A Nothing product ID is sent as an empty string, so the command never carries a
           ' parameter with no value.
           sqlCmd.Parameters.AddWithValue("@ProductID", If(strProductID, ""))
           ' In VB, Nothing compares equal to "", so a Nothing list skips the quotation filter,
           ' just as an empty one does.
           If strQuotationIDs <> "" Then
               ' The returned parameter-name list is kept in strQuotationParams so the charges
               ' query below can repeat the same IN filter without adding the parameters twice.
               strQuotationParams = AddQuotationIDParameters(sqlCmd, strQuotationIDs)
               sSQL = sSQL & " AND Quotation.QuotationID IN (" & strQuotationParams & ") "
           End If

           ' Ascending LandedCost puts the lowest landed cost first in ProductQuotation.
           sSQL = sSQL & " ORDER BY QuotationProduct.LandedCost "
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(madoQuotationCharges, "ProductQuotation")
           End If

           ' The second query reuses the first query's joins and adds QuotationProductCharge and
           ' PurchaseCharge. A charge whose formula ID finds no PurchaseChargeFormula row is still
           ' returned, with null formula columns, because of the LEFT OUTER JOIN.
           sSQL = " SELECT Document.UserDocumentNumber  AS QuotationNo,CAst(Document.DocumentID as Varchar(50)) as DocumentID, cast(Quotation.QuotationID as varchar(50)) as QuotationID, QuotationProductCharge.QuotationProductChargeID, cast(QuotationProductCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID , "
           sSQL = sSQL & " QuotationProductCharge.PurchaseChargePosition, QuotationProductCharge.PurchaseChargeFormulaID, cast(QuotationProductCharge.ChargeRate as decimal) as ChargeRate ,"
           sSQL = sSQL & " cast(QuotationProductCharge.ChargeOn as decimal) as ChargeOn, QuotationProductCharge.ChargeValue , PurchaseCharge.Code, PurchaseCharge.Name"
           sSQL = sSQL & " As ChargeName, PurchaseCharge.Basis, PurchaseChargeFormula.Code AS ChargeFormulaCode,"
           sSQL = sSQL & " PurchaseChargeFormula.Name AS ChargeFormulaName FROM Quotation INNER JOIN QuotationProduct"
           sSQL = sSQL & " ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN comSuppMstr ON Quotation.VendorID = ComSuppMstr.SupplierID"
           sSQL = sSQL & " INNER JOIN Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN"
           sSQL = sSQL & " QuotationProductCharge ON QuotationProduct.QuotationProductID = QuotationProductCharge.QuotationProductID"
           sSQL = sSQL & " INNER JOIN PurchaseCharge ON QuotationProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID"
           sSQL = sSQL & " LEFT OUTER JOIN PurchaseChargeFormula ON QuotationProductCharge.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID "
           sSQL = sSQL & " INNER JOIN Product ON QuotationProduct.ProductID = Product.ProductID "
           sSQL = sSQL & " Where QuotationProduct.ProductID = @ProductID"
           If strQuotationIDs <> "" Then
               sSQL = sSQL & " And Quotation.QuotationID  IN (" & strQuotationParams & ")"
           End If
           ' The standard filter is added only after the first fill, so it narrows ProductCharges
           ' but not ProductQuotation.
           If strStandardID <> "" Then
               sSQL = sSQL & " AND QuotationProduct.StandardID = @StandardID"
               sqlCmd.Parameters.AddWithValue("@StandardID", strStandardID)
           End If
           ' Replacing CommandText keeps the parameters already on the command, which is what lets
           ' @ProductID and the quotation parameters serve this query too.
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(madoQuotationCharges, "ProductCharges")
           End If
           OpenCQC = madoQuotationCharges
           ' The field is cleared after the result is assigned, which leaves the next call to
           ' create its own DataSet.
           madoQuotationCharges = Nothing
           sqlDataAdapter = Nothing
           sqlCmd = Nothing
       Catch exp As Exception
           ' On failure any table already filled is dropped along with the field, and the held
           ' error is rethrown after the connection closes.
           madoQuotationCharges = Nothing
           sqlDataAdapter = Nothing
           sqlCmd = Nothing
           myExp = exp
       End Try

       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   ''' <summary>
   ''' Returns PurchaseCharge rows with one fixed TaxCatg value, in a table named "Product". When
   ''' not browsing, the charge IDs come from the rows visible in the given DataSet's ProductCharges
   ''' view. When browsing, they come from a subquery over the saved comparison whose PurchaseCQCID
   ''' equals QuotationNo. When no ID list or subquery is built, no IN filter is applied, so every
   ''' charge of that category is returned.
   ''' </summary>
   Public Function LoadClass(ByVal madoQuotationCharges As DataSet, ByVal QuotationNo As String, ByVal isBrowsing As Boolean) As DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myDS As New DataSet
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim strChargeIDs As String = ""
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()
       Try

           If Not (isBrowsing) Then
               If Not madoQuotationCharges Is Nothing Then
                   ' DefaultView honours any RowFilter the caller has set on ProductCharges, so
                   ' only the visible rows supply charge IDs. If the table is missing, the lookup
                   ' returns Nothing and the resulting error is rethrown as an
                   ' ApplicationException.
                   If madoQuotationCharges.Tables("ProductCharges").DefaultView.Count > 0 Then
                       For index As Integer = 0 To madoQuotationCharges.Tables("ProductCharges").DefaultView.Count - 1
                           Dim strChargeParam As String = "@ChargeID" & index
                           strChargeIDs = strChargeIDs & strChargeParam & ","
                           ' Each visible row gets its own parameter. A charge that appears on
                           ' several quotations is therefore listed more than once, which IN
                           ' accepts.
                           sqlCmd.Parameters.AddWithValue(strChargeParam, Convert.ToString(madoQuotationCharges.Tables("ProductCharges").DefaultView(index)("PurchaseChargeID")))
                       Next
                       ' Appending "." and then removing ",." strips the trailing comma. For
                       ' example, "@ChargeID0,@ChargeID1," becomes "@ChargeID0,@ChargeID1,." and
                       ' then "@ChargeID0,@ChargeID1". Parameter names contain no dots, so only
                       ' that final pair is replaced.
                       strChargeIDs = strChargeIDs & "."
                       strChargeIDs = Replace(strChargeIDs, ",.", "")
                   End If
               End If
           Else
               If QuotationNo <> "" Then
                   ' In this branch strChargeIDs holds a subquery rather than a name list. If the
                   ' subquery finds no rows, IN matches nothing and the result is empty. That
                   ' differs from an empty QuotationNo, which leaves the filter off entirely.
                   strChargeIDs = " SELECT QPC.PurchaseChargeID From"
                   strChargeIDs = strChargeIDs & " ProductCQC PC INNER JOIN"
                   strChargeIDs = strChargeIDs & " ProductCQCQuotation PCQ ON PC.PurchaseCQCID = PCQ.ProductCQCID INNER JOIN"
                   strChargeIDs = strChargeIDs & " QuotationProductCharge QPC ON PCQ.QuotationProductID = QPC.QuotationProductID"
                   strChargeIDs = strChargeIDs & " WHERE PC.PurchaseCQCID = @QuotationNo "
                   sqlCmd.Parameters.AddWithValue("@QuotationNo", QuotationNo)
               End If
           End If
           sSQL = " SELECT cast(PurchaseCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID,CompanyID,Code,Name,Basis,IsAdd,AccountID,IsTax,TaxCatg,TaxValue,IsCosting from PurchaseCharge   WHERE TaxCatg='445EA47B-C95B-11D7-9313-0050BA8C68AC'"
           If strChargeIDs <> "" Then
               sSQL = sSQL & " and PurchaseChargeID  IN(" & strChargeIDs & ")"
           End If
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "Product")
           End If
           LoadClass = myDS
           ' Only the ByVal parameter copy is cleared; the caller's reference to its DataSet is
           ' unaffected.
           madoQuotationCharges = Nothing
           myDS = Nothing
           sqlDataAdapter = Nothing
       Catch exp As Exception
           myExp = exp
       End Try

       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function
   ''' <summary>
   ''' Looks up the landed cost of a product on its purchase order document with the highest
   ''' DocumentNumber for the given company and location. It returns 0 when no row is found or the
   ''' cost is null.
   ''' </summary>
   Public Function getLastPurchaseRate(ByVal pstrProductID As String, ByVal CompanyID As String, ByVal LocID As String) As Double
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim myDS As New DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()
       Try
           sSQL = " SELECT PurchaseOrderProduct.LandedCost"
           sSQL = sSQL & " FROM PurchaseOrderProduct INNER JOIN PurchaseOrder ON PurchaseOrderProduct.PurchaseOrderID = PurchaseOrder.PurchaseOrderID"
           sSQL = sSQL & " INNER JOIN Document ON PurchaseOrder.DocumentID = Document.DocumentID"
           sSQL = sSQL & " WHERE ProductID=@ProductID"
           sSQL = sSQL & " And Document.CompanyID=@CompanyID"
           sSQL = sSQL & " And Document.LocationID =@LocationID"
           ' The subquery groups by ProductID under a single-product filter, so it yields at most
           ' one MAX value, which the equality needs. When the product has no orders there, the
           ' subquery is NULL, nothing matches, and the method returns 0.
           sSQL = sSQL & " And Document.DocumentNumber = ("
           sSQL = sSQL & " SELECT MAX(Document.DocumentNumber) AS Expr1"
           sSQL = sSQL & " FROM PurchaseOrder INNER JOIN"
           sSQL = sSQL & " Document ON PurchaseOrder.DocumentID = Document.DocumentID INNER JOIN"
           sSQL = sSQL & " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID"
           sSQL = sSQL & " WHERE   ProductID = @ProductID"
           sSQL = sSQL & " And Document.CompanyID=@CompanyID"
           sSQL = sSQL & " And Document.LocationID =@LocationID"
           sSQL = sSQL & " GROUP BY PurchaseOrderProduct.ProductID)"
           ' Grouping by LandedCost returns one row per distinct cost on that document, and only
           ' the first row is read below.
           sSQL = sSQL & " GROUP BY PurchaseOrderProduct.LandedCost"
           sqlCmd.Parameters.AddWithValue("@ProductID", If(pstrProductID, ""))
           sqlCmd.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
           sqlCmd.Parameters.AddWithValue("@LocationID", If(LocID, ""))
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "LastPurchaseRate")
           End If
           ' Tables(0) exists only if Fill ran. If dbConnection returned Nothing, this line throws
           ' and the error is rethrown as an ApplicationException.
           If myDS.Tables(0).DefaultView.Count > 0 Then
               ' IIf evaluates both branches, which is harmless here because reading a DBNull item
               ' does not throw. For example, a DBNull cost returns 0 and 12.5 returns 12.5,
               ' converted from Object to Double on return.
               getLastPurchaseRate = IIf(IsDBNull(myDS.Tables(0).DefaultView(0).Item("LandedCost")), 0, myDS.Tables(0).DefaultView(0).Item("LandedCost"))
           Else
               getLastPurchaseRate = 0
           End If
       Catch exp As Exception
           myExp = exp
       End Try
       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   ''' <summary>
   ''' Returns saved comparison headers with their ranked quotation lines and vendor details, in a
   ''' table named "ProductCharges". The product and document filters apply only when their
   ''' arguments are non-empty.
   ''' </summary>
   Public Function FindCQC(ByVal cmbSort As String, ByVal pstrProductID As String, ByVal pstrDocumentID As String) As DataSet
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim myDS As New DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()

       Try
           sSQL = " SELECT  cast(ProductCQC.PurchaseCQCID as varchar(50)) as PurchaseCQCID, Cast(ProductCQC.DocumentID as Varchar(50)) as DocumentID, cast(ProductCQC.ProductID as varchar(50)) as ProductID, ProductCQC.CQCDate, ProductCQC.LastPurchaseRate, "
           sSQL = sSQL & " ProductCQC.Remark AS HeaderRemark, ProductCQCQuotation.ProductCQCQuotationID, ProductCQCQuotation.QuotationProductID, "
           sSQL = sSQL & " cast(ProductCQCQuotation.SystemRank as integer) as SystemRank, ProductCQCQuotation.UserRank, ProductCQCQuotation.LandedCost, "
           sSQL = sSQL & " cast(ProductCQCQuotation.Adjustment as integer) as Adjustment, ProductCQCQuotation.Remark AS DetailRemark, cast(Quotation.QuotationID as varchar(50)) as QuotationID, Quotation.PaymentTerms, "
           sSQL = sSQL & " Document.userDocumentNumber AS QuotationNo, ComSuppMstr.SupplierCode AS VendorNo, ComSuppMstr.SupplierName AS VendorName, "
           sSQL = sSQL & " QuotationProduct.Qauntity AS Quantity, QuotationProduct.LeadTime, QuotationProduct.BasicPrice "
           sSQL = sSQL & " FROM         Document INNER JOIN "
           sSQL = sSQL & " Quotation ON Document.DocumentID = Quotation.DocumentID INNER JOIN "
           sSQL = sSQL & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN "
           ' The nested join first pairs ProductCQC with ProductCQCQuotation, then links that pair
           ' to QuotationProduct through the second ON clause.
           sSQL = sSQL & " ProductCQC INNER JOIN "
           sSQL = sSQL & " ProductCQCQuotation ON ProductCQC.PurchaseCQCID = ProductCQCQuotation.ProductCQCID ON "
           sSQL = sSQL & " QuotationProduct.QuotationProductID = ProductCQCQuotation.QuotationProductID INNER JOIN "
           sSQL = sSQL & " ComSuppMstr ON Quotation.VendorID = ComSuppMstr.SupplierID "
           ' Under SQL comparison rules, rows whose Status is NULL also fail this test and are
           ' left out. After Doc_Status_Update closes a record, this query no longer returns it.
           sSQL = sSQL & " where ProductCQC.Status <> 'Closed' "
           If pstrProductID <> "" Then
               sSQL = sSQL & " And QuotationProduct.ProductID=@ProductID"
               sqlCmd.Parameters.AddWithValue("@ProductID", pstrProductID)
           End If
           If pstrDocumentID <> "" Then
               sSQL = sSQL & " And ProductCQC.DocumentID=@DocumentID"
               sqlCmd.Parameters.AddWithValue("@DocumentID", pstrDocumentID)
           End If
           ' Only the exact text "System Rank" sorts by SystemRank; any other value, including
           ' Nothing, sorts by UserRank.
           If cmbSort = "System Rank" Then
               sSQL = sSQL & " Order by SystemRank"
           Else
               sSQL = sSQL & " Order by UserRank"
           End If
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "ProductCharges")
           End If

       Catch exp As Exception
           myExp = exp
       End Try
       ' The result is assigned even after an error, but the rethrow below means the caller never
       ' receives it in that case.
       FindCQC = myDS
       myDS = Nothing

       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   ''' <summary>
   ''' Lists charge lines for one quotation, bound as a single value and compared with =. Unlike
   ''' OpenCQC, QuotationNo here is Document.DocumentNumber, not UserDocumentNumber.
   ''' </summary>
   Public Function FillChargeDetails(ByVal sQuotationIDs As String, ByVal strProductID As String, ByVal strStandardID As String) As DataSet
       Dim myExp As Exception = Nothing
       Dim sSQL As String
       Dim myDS As New DataSet
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()

       Try
           sSQL = " SELECT Document.DocumentNumber AS QuotationNo, Quotation.QuotationID, QuotationProductCharge.QuotationProductChargeID, cast(QuotationProductCharge.PurchaseChargeID as varchar(50)) as PurchaseChargeID, "
           sSQL = sSQL & " QuotationProductCharge.PurchaseChargePosition, QuotationProductCharge.PurchaseChargeFormulaID, cast(QuotationProductCharge.ChargeRate as decimal) as ChargeRate,"
           sSQL = sSQL & " cast(QuotationProductCharge.ChargeOn as decimal) as ChargeOn , cast(QuotationProductCharge.ChargeValue as decimal) as ChargeValue, PurchaseCharge.Code, PurchaseCharge.Name"
           sSQL = sSQL & " As ChargeName, PurchaseCharge.Basis, PurchaseChargeFormula.Code AS ChargeFormulaCode,"
           sSQL = sSQL & " PurchaseChargeFormula.Name AS ChargeFormulaName FROM Quotation INNER JOIN QuotationProduct"
           sSQL = sSQL & " ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN comSuppMstr ON Quotation.VendorID = comSuppMstr.SupplierID"
           sSQL = sSQL & " INNER JOIN Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN"
           sSQL = sSQL & " QuotationProductCharge ON QuotationProduct.QuotationProductID = QuotationProductCharge.QuotationProductID"
           sSQL = sSQL & " INNER JOIN PurchaseCharge ON QuotationProductCharge.PurchaseChargeID = PurchaseCharge.PurchaseChargeID"
           ' The formula row joins only when it also belongs to the same PurchaseCharge. Otherwise
           ' the charge line is still returned, with null formula columns.
           sSQL = sSQL & " LEFT OUTER JOIN PurchaseChargeFormula ON QuotationProductCharge.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID "
           sSQL = sSQL & " AND PurchaseCharge.PurchaseChargeID = PurchaseChargeFormula.PurchaseChargeID "
           sSQL = sSQL & " Inner Join Product ON QuotationProduct.ProductID = Product.ProductID "
           sSQL = sSQL & " WHERE Quotation.QuotationID = @QuotationID"
           sqlCmd.Parameters.AddWithValue("@QuotationID", If(sQuotationIDs, ""))

           ' Trim makes a blank or whitespace-only product ID skip the filter. The standard ID
           ' below is only compared with "", so whitespace there still adds a filter.
           If Trim(strProductID) <> "" Then
               sSQL = sSQL & " And Product.ProductID=@ProductID"
               sqlCmd.Parameters.AddWithValue("@ProductID", strProductID)
           End If
           If strStandardID <> "" Then
               sSQL = sSQL & " AND QuotationProduct.StandardID = @StandardID"
               sqlCmd.Parameters.AddWithValue("@StandardID", strStandardID)
           End If

           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "ChargeDetails")
           End If

       Catch exp As Exception
           myExp = exp
       End Try
       FillChargeDetails = myDS
       myDS = Nothing

       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   ''' <summary>
   ''' Always filters by product type; a Nothing type is sent as an empty string. Names are cast to
   ''' varchar(50), so longer names come back cut to 50 characters. Rows land in a table named
   ''' "MyTable".
   ''' </summary>
   Public Function FillProductCombo(ByVal cmbProductType As String) As DataSet
       Dim myDS As New DataSet
       Dim sSQL As String
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim myExp As Exception = Nothing

       Try
           sSQL = " select cast(Name as varchar(50)) as Name,cast(ProductID as varchar(50))as ProductID, Code from Product where ProductTypeID = @ProductTypeID"
           sSQL = sSQL & " Order by Name"
           sqlCmd.Parameters.AddWithValue("@ProductTypeID", If(cmbProductType, ""))
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "MyTable")
           End If
           FillProductCombo = myDS
           myDS = Nothing
           sqlCmd = Nothing
           sqlDataAdapter = Nothing
       Catch exp As Exception
           myDS = Nothing
           sqlCmd = Nothing
           sqlDataAdapter = Nothing
           myExp = exp
       End Try
       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function

   ''' <summary>
   ''' Lists saved comparisons for one product within a company, each with its document number cast
   ''' to int. A DocumentNumber that cannot convert to int makes the query fail.
   ''' </summary>
   Public Function fillCQCNo(ByVal pstrProductID As String, ByVal LocationID As String, ByVal CompanyID As String) As DataSet
       Dim myDS As New DataSet
       Dim sSQL As String
       Dim objDsMisc As New dsMiscelleanous
       Dim sqlCmd As New SqlClient.SqlCommand
       Dim sqlDataAdapter As New SqlClient.SqlDataAdapter
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()
       Dim myExp As Exception = Nothing
       Try
           sSQL = "SELECT cast(ProductCQC.PurchaseCQCID as varchar(50)) as PurchaseCQCID,cast(ProductCQC.DocumentID as varchar(50)) as DocumentID,ProductCQC.CQCDate,Cast(Document.DocumentNumber as int) as DocumentNumber"
           sSQL = sSQL & " FROM ProductCQC INNER JOIN Document ON ProductCQC.DocumentID = Document.DocumentID"
           sSQL = sSQL & " WHERE ProductCQC.ProductID =@ProductID"
           sSQL = sSQL & " And Document.CompanyID=@CompanyID"
           sqlCmd.Parameters.AddWithValue("@ProductID", If(pstrProductID, ""))
           sqlCmd.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
           ' The setting is read on every call. Any value other than "Y" also restricts the list
           ' to LocationID, and the parameter is added only in that case.
           If objDsMisc.getParameterValue("ViewAllLocation") <> "Y" Then
               sSQL = sSQL & " And Document.LocationID=@LocationID"
               sqlCmd.Parameters.AddWithValue("@LocationID", If(LocationID, ""))
           End If
           sSQL = sSQL & " ORDER BY DocumentNumber"
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
           End With
           If Not IsNothing(sqlCmd.Connection) Then
               sqlDataAdapter.SelectCommand = sqlCmd
               sqlDataAdapter.Fill(myDS, "FillCQC")
           End If
           fillCQCNo = myDS
           sqlCmd = Nothing
           sqlDataAdapter = Nothing
           myDS = Nothing
       Catch exp As Exception
           sqlCmd = Nothing
           sqlDataAdapter = Nothing
           myDS = Nothing
           myExp = exp
       End Try
       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function
   ''' <summary>
   ''' Sets Status to 'Closed' on one ProductCQC row inside a transaction. The result is never
   ''' assigned, so callers get Nothing back and learn of failure only through the exception.
   ''' </summary>
   Public Function Doc_Status_Update(ByVal PurchaseCQCID As String) As DataSet
       Dim sSQL As String
       Dim myExp As Exception
       Dim myDataAccess As New DataBaseAccessSystem
       Dim myConnection As SqlClient.SqlConnection = myDataAccess.dbConnection()
       ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
       ' already open. The call sits outside the Try, so an error here reaches the caller without
       ' the ApplicationException wrapping.
       Dim sqlTran As SqlClient.SqlTransaction = myConnection.BeginTransaction()
       Dim sqlCmd As New SqlClient.SqlCommand

       myExp = Nothing

       Try
           sSQL = " Update ProductCQC set Status = 'Closed' where "
           sSQL = sSQL & " ProductCQC.PurchaseCQCID = @PurchaseCQCID"
           sqlCmd.Parameters.AddWithValue("@PurchaseCQCID", If(PurchaseCQCID, ""))
           With sqlCmd
               .CommandType = CommandType.Text
               .CommandText = sSQL
               .Connection = myConnection
               ' SqlClient requires a command on a connection with a pending transaction to be
               ' enlisted in it; leaving this out makes ExecuteNonQuery throw.
               .Transaction = sqlTran
               ' An ID that matches no row updates nothing and raises no error, so the commit
               ' still runs.
               .ExecuteNonQuery()
           End With
           sqlTran.Commit()
       Catch exp As Exception
           ' Rolling back before the connection closes discards the update, and the held error is
           ' rethrown afterwards.
           sqlTran.Rollback()
           myExp = exp
       End Try
       If myConnection.State = ConnectionState.Open Then
           myConnection.Close()
       End If
       myConnection = Nothing
       myDataAccess = Nothing
       If Not (myExp Is Nothing) Then
           Throw New ApplicationException(myExp.Message & vbCrLf & TypeName(Me) & ":" & myExp.TargetSite.Name)
       End If
       myExp = Nothing
   End Function
End Class
