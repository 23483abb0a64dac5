Imports System.Data.SqlClient
Imports System.Math
Partial Public Class dsGRN


   Public miGRNNumber As Integer
   Private mstrProductTypeID As String        'To Pass the QC/Non QC/Quarantine/FG
   Private mstrProductTypeCode As String     'To Pass the QC/Non QC/Quarantine/FG
   Private mstrNewLotNumber As String          'To pass the new lot number to next record
   Private mdblCurrentLotNo As Double          'To Pass the current maximum lot number
   Private mstrConsumptionStr As String

   ''' <summary>
   ''' Both objects are created together with each dsGRN instance, so every instance holds its own
   ''' DataSet and its own dsMiscelleanous object rather than sharing them.
   ''' </summary>
   Private mdsPORecsetSchema As New DataSet
   Private objMisc As New dsMiscelleanous

   ''"************************************************************************************************
   ''Display records GRN Type
   ''"************************************************************************************************
   Public Function GetGRNType() As DataSet
      ' Builds one DataSet with four tables (GRNType, Parameter, dsCode and ProcDS) over one
      ' connection and one command object, whose text is replaced before each fill. Callers read
      ' the tables by these names, so renaming one breaks them.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      ' The connection comes from DataBaseAccessSystem. SqlDataAdapter.Fill opens a closed
      ' connection itself and closes it again afterwards, but it leaves a connection that was
      ' handed over already open still open.
      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      ' objException keeps any failure from the Try block. This lets the connection be closed
      ' first and the error be rethrown only after that.
      objException = Nothing
      Try
         Dim strSQL As String

         ' The ID columns are cast to varchar so the DataSet carries them as strings instead of
         ' Guid values. ProductTypeID gets a far wider cast than the other IDs, so it can hold a
         ' longer text value.
         strSQL = " select Name,cast(GRNDefinationID as varchar(50)) as  GRNDefinationID,code,cast(GRNtypeID as varchar(50)) as  GRNtypeID,  " & _
                  " cast(LedgerID as varchar(50)) as  LedgerID," & _
                  " cast(ProductTypeID as varchar(5000)) as  ProductTypeID from GrnDefination  " & _
                  " order by Name "
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            ' Each table name is used only once in this method, so every table holds the rows of
            ' exactly one query. If the command has no connection, that table is simply absent
            ' from the DataSet.
            objDataAdapter.Fill(Ds, "GRNType")
         End If

         ' Added on 18/01/08
         strSQL = "Select ParamValue From comParameter Where paramName='HODCNO'"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "Parameter")
         End If

         ' Added on 09/03/08
         strSQL = "Select cast(CodeID as varchar(50)) as CodeID,Name from code where codetypeid='55F7D6C8-7B6E-4446-AC90-2D2260283ACE'"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "dsCode")
         End If

         ' Added on 19/08/10
         strSQL = "Select ParamName,ParamValue From comParameter Where paramName='gstrProcessGRN'"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "ProcDS")
         End If
      Catch ex As Exception
         objException = ex
      End Try
      ' The return value is set before the error check. When an exception was caught, however, the
      ' Throw below leaves the function, so the caller gets the exception and not a partly filled
      ' DataSet.
      GetGRNType = Ds
      ' Closing only when the state is Open covers the case where Fill already closed a connection
      ' it had opened itself.
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         ' The rethrown ApplicationException carries only the original message, this class's type
         ' name and the name of the method that failed. The original exception object and its
         ' stack trace are not attached to it.
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function

   ''''"************************************************************************************************
   ''''To Fill the Location.
   ''''"************************************************************************************************
   Public Function FillCurrentLocation(ByVal strLocationID As String) As DataSet
      ' Returns the comLocMstr row for one location in a table named CurLoc. Because the filter is
      ' on LocationID, the ORDER BY on Code only matters if several rows match.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = ""
         strSQL = " Select Name,Code,cast(LocationID as  varchar(50)) as LocationID,cast(LocType as  varchar(50)) as LocType from comLocMstr Where LocationID = @LocationID Order By comLocMstr.Code"
         ' If() turns a Nothing argument into an empty string, so AddWithValue always receives a
         ' string. The ID is bound as a parameter and is not spliced into the SQL text.
         objDataCommand.Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "CurLoc")
         End If
         ' The result is assigned inside the Try, so nothing is assigned on failure. In that case
         ' the Throw below reports the error instead.
         FillCurrentLocation = Ds
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function


   '"************************************************************************************************
   'To Fill the Location.
   '"************************************************************************************************
   Public Function FillLocation() As DataSet
      ' Runs the same query as FillCurrentLocation but without a filter. It returns every
      ' comLocMstr row in a table named Loc, ordered by Name rather than Code, with LocationID and
      ' LocType as strings.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = ""
         strSQL = " Select Name,Code,cast(LocationID as  varchar(50)) as LocationID,cast(LocType as  varchar(50)) as LocType from comLocMstr  Order By comLocMstr.Name"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "Loc")
         End If
         FillLocation = Ds
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function


   '"************************************************************************************************
   'To Fill the Suppliers for multiple Grn search window.
   '"************************************************************************************************
   Public Function FillSuppliers() As DataSet
      ' Returns all suppliers from comsuppmstr in a table named Supp, ordered by supplierName.
      ' supplierId is cast to text, matching the string IDs the other methods of this class
      ' return.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = ""
         strSQL = " Select cast(supplierId as varchar(50)) as supplierId,supplierName,supplierCode from comsuppmstr Order by supplierName"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "Supp")
         End If
         FillSuppliers = Ds
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function


   '"************************************************************************************************
   'Open the  GRN Id
   '"************************************************************************************************
   Public Function OpenGRNData(Optional ByVal strFilter As String = "") As DataSet
      ' Returns GRN header rows in a table named GRNDetails, joining each document to its GRN data
      ' and GRN definition. The account is left-joined to both the supplier master and the
      ' location master because AccountID may point to either.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = ""
         strSQL = " SELECT  cast(GRNData.GRNDataID as varchar(50))as GRNDataID,  cast (Document.DocumentID as varchar(50))as DocumentID,  cast(GRNData.GRNDefinationID  as varchar(50))as GRNDefinationID,  GrnDefination.Name AS GRNDefinationName," & _
                  "   Document.UserDocumentNumber,Document.DocumentDate, cast(GRNData.AccountID  as varchar(50))as AccountID, " & _
                  "   SupplierCode = case GrnDefination.GRNTypeID when  '22516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.code  when  '32516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.code  when '{059BBBBF-1535-41EA-99A2-34276A5D2D6F}' then comLocMstr.code when '458525F0-472A-4F94-B9B4-E78D6ADA0039' then comLocMstr.code else comSuppMstr.Suppliercode end," & _
                  "   SupplierName = case  GrnDefination.GRNTypeID when  '22516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.Name when  '32516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.Name when '{059BBBBF-1535-41EA-99A2-34276A5D2D6F}' then comLocMstr.Name when  '458525F0-472A-4F94-B9B4-E78D6ADA0039' then comLocMstr.Name else comSuppMstr.SupplierName end," & _
                  "   GRNData.GateEntryNumber,  GRNData.GateEntryDate,  GRNData.ChallanNumber,  GRNData.ChallanDate," & _
                  "   GRNData.InvoiceNumber,  GRNData.InvoiceDate,  GRNData.LRNumber,  GRNData.LRDate,  cast(GRNData.TransportID  as varchar(50))as TransportID," & _
                  "   Document.Remarks ,  GRNData.GRNAmount ,GRNData.CenvatAmount,GRNData.Status, GRNData.Remarks, GRNData.InvoiceType" & _
                  "   FROM  Document INNER JOIN  GRNData ON  Document.DocumentID = GRNData.DocumentID INNER JOIN" & _
                  "   GrnDefination ON  GRNData.GRNDefinationID = GrnDefination.GrnDefinationID left outer join " & _
                  "   comsuppmstr ON  GRNData.AccountID =  comsuppmstr.supplierID left outer join" & _
                  "   comLocMstr ON GRNData.AccountID = comLocMstr.LocationID "

         ' strFilter is inserted as raw SQL ahead of the document-type condition. For example,
         ' "GRNData.Status='Open'" becomes "Where GRNData.Status='Open' and
         ' Document.Documenttype='GRN'". Because AND binds tighter than OR, a filter containing OR
         ' needs its own parentheses to keep the GRN restriction on every branch.
         If Trim(strFilter) <> "" Then
            ' Columns in strFilter must be qualified with the table names used in the FROM clause
            ' (Document, GRNData, GrnDefination, comsuppmstr, comLocMstr), since the query
            ' declares no aliases.
            strSQL = strSQL & " Where " & strFilter & " and Document.Documenttype='GRN'"
         Else
            strSQL = strSQL & " where Document.Documenttype='GRN'"
         End If
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "GRNDetails")
         End If
         OpenGRNData = Ds
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function

   '"************************************************************************************************
   'Display Detail data
   '"************************************************************************************************
   Public Function openGRNDetailData(ByVal DocumentID As String) As DataSet
      ' Loads one GRN as four tables: GRNDetails for the header, GRNProd for its stock lines,
      ' dsProcDS with ProcessDC totals, and Cenvat with the document's GrnAnalysis rows. All four
      ' run on one command. The @DocumentID parameter added for the header stays in the command's
      ' collection, so the line and analysis queries reuse it without adding it again.
      Dim Ds As DataSet
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem

      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = ""
         ' Unlike OpenGRNData, this query also returns DocumentNumber and the document's Status as
         ' DocStatus. It also names Document.Remarks remarks1, which keeps it apart from
         ' GRNData.Remarks.
         strSQL = " SELECT  cast(GRNData.GRNDataID as varchar(50))as GRNDataID, cast(Document.DocumentID  as varchar(50))as DocumentID,  cast(GRNData.GRNDefinationID  as varchar(50))as GRNDefinationID,  GrnDefination.Name AS GRNDefinationName," & _
                  "   Document.DocumentNumber,Document.UserDocumentNumber,Document.DocumentDate,Document.Status as DocStatus, cast(GRNData.AccountID  as varchar(50))as AccountID, " & _
                  "  SupplierCode = case GrnDefination.GRNTypeID when  '22516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.code  when  '32516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.code  when '{059BBBBF-1535-41EA-99A2-34276A5D2D6F}' then comLocMstr.code when '458525F0-472A-4F94-B9B4-E78D6ADA0039' then comLocMstr.code else comSuppMstr.Suppliercode end," & _
                  "   SupplierName = case  GrnDefination.GRNTypeID when  '22516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.Name when  '32516CFC-E42B-4C26-9AFD-D5D40F63B752' then comLocMstr.Name when '{059BBBBF-1535-41EA-99A2-34276A5D2D6F}' then comLocMstr.Name when  '458525F0-472A-4F94-B9B4-E78D6ADA0039' then comLocMstr.Name else comSuppMstr.SupplierName end," & _
                  "   GRNData.GateEntryNumber,  GRNData.GateEntryDate,  GRNData.ChallanNumber,  GRNData.ChallanDate," & _
                  "   GRNData.InvoiceNumber,  GRNData.InvoiceDate,  GRNData.LRNumber,  GRNData.LRDate,  cast(GRNData.TransportID  as varchar(50))as TransportID," & _
                  "   Document.Remarks as remarks1,  GRNData.GRNAmount ,GRNData.CenvatAmount,GRNData.Status, GRNData.Remarks, GRNData.InvoiceType" & _
                  "   FROM  Document INNER JOIN  GRNData ON  Document.DocumentID = GRNData.DocumentID INNER JOIN" & _
                  "   GrnDefination ON  GRNData.GRNDefinationID = GrnDefination.GrnDefinationID left outer join " & _
                  "   comsuppmstr ON  GRNData.AccountID =  comsuppmstr.supplierID left outer join" & _
                  "   comLocMstr ON GRNData.AccountID = comLocMstr.LocationID "

         strSQL = strSQL & " WHERE (Document.DocumentID =@DocumentID)"
         strSQL = strSQL & " Order by Document.DocumentNumber DESC "
         objDataCommand.Parameters.AddWithValue("@DocumentID", If(DocumentID, ""))
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "GRNDetails")
         End If

         strSQL = ""
         ' Each line is a Stock row with its StockPurchase details. Store and Product are inner
         ' joins, so a line whose store or product row is missing is dropped. The codes, AR number
         ' and purchase order are left joins, which yield NULLs when absent.
         strSQL &= " SELECT  cast(Stock.StockID  as varchar(50))as StockID, "
         strSQL &= " cast(Stock.DocumentID  as varchar(50))as DocumentID, "
         strSQL &= " cast(Stock.ProductID  as varchar(50))as ProductID, "
         strSQL &= " Product.Code, Product.Name, cast(Stock.StandardID  as varchar(50))as StandardID, "
         strSQL &= " Code_1.Name AS PharmaGroup, "
         strSQL += " Code.Name As POUOM,Code.Codeid as POUOMID, UOM.Codeid as STOREUOMID, UOM.NAme as STOREUOM, "
         strSQL += " SecUom.Name As SecUomName,SecUom.CodeID As SecUomID,"
         strSQL += " StockPurchase.Potency, StockPurchase.SecReceivedQty, "
         ' Document here is the purchase order's document, not the GRN's. So DocumentNumber and
         ' AmendmentNo describe the linked purchase order.
         strSQL &= " Document.UserDocumentNumber as DocumentNumber, PurchaseOrder.AmendmentNo, "
         strSQL &= " Stock.Batch, cast(Stock.StoreID  as varchar(50))as StoreID, Store.Name AS StoreName, "
         strSQL &= " StockPurchase.ChallanQty,cast(StockPurchase.ProcurementSource as varchar(50)) as ProcurementSource , "
         strSQL &= " StockPurchase.ReceivedQty, StockPurchase.LandedRate, StockPurchase.Packages, "
         strSQL &= " StockPurchase.Status, StockPurchase.LotNo, "
         strSQL &= " cast(StockPurchase.CurrencyID as varchar(50))as CurrencyID, StockPurchase.ExchangeRate, "
         strSQL &= " StockPurchase.LCostFactor, cast(StockPurchase.ManufacturerID as varchar(50))as ManufacturerID,"
         strSQL &= "  Code_2.Name AS MfgName, Code_3.Name AS ProcurementSourceName,"
         strSQL &= " StockPurchase.ManufacturingDate, StockPurchase.ExpiryDate, StockPurchase.Remark, "
         strSQL &= " cast(StockPurchase.PurchaseOrderID  as varchar(50))as PurchaseOrderID, "
         ' ProductID is selected twice, once from Stock and once from Product. The join makes both
         ' hold the same value, and the adapter gives the second a different column name in
         ' GRNProd.
         strSQL &= " cast(Product.ProductID  as varchar(50))as ProductID, "
         strSQL &= " cast(StockPurchase.StockPurchaseID  as varchar(50))as StockPurchaseID, "
         strSQL &= " ProductAr.ArNumber, "
         strSQL &= " StockPurchase.RejectQty, ISNULL(StockPurchase.Manufacturer, '-') as Manufacturer"
         ' The ISNULL over Seq has no alias, so its column gets a name generated by the adapter.
         ' Code reading it must use that generated name or the column's position.
         strSQL &= " ,ISnull(StockPurchase.Seq,''),StockPurchase.ReturnTypeID,Code_RType.Name as ReturnType"
         strSQL &= " FROM  Store "
         ' In this nested join, Stock, StockPurchase and Product are joined first, and the ON that
         ' comes after them attaches Store to that group. Each ON pairs tables by where it sits,
         ' so moving one changes which tables it joins.
         strSQL &= " INNER JOIN Stock INNER JOIN StockPurchase ON "
         strSQL &= " Stock.StockID = StockPurchase.StockID "
         strSQL &= " INNER JOIN Product ON Stock.ProductID = Product.ProductID "
         strSQL &= " ON Store.StoreID = Stock.StoreID "
         strSQL &= " LEFT OUTER JOIN ProductAr ON Stock.ProductArID = ProductAr.ProductArID"
         strSQL &= " LEFT OUTER JOIN Code Code_2 ON StockPurchase.ManufacturerID = Code_2.CodeID"
         strSQL += " LEFT OUTER JOIN Code ON Stockpurchase.POUOM = Code.CodeID "
         strSQL += " LEFT OUTER JOIN Code UOM ON Stockpurchase.StoreUOM = UOM.CodeID "
         strSQL += " LEFT OUTER JOIN Code SecUom ON Product.SecUnitID = SecUom.CodeID "
         strSQL += " LEFT OUTER JOIN Code Code_1 ON StockPurchase.SupplierStandardID = Code_1.CodeID "
         strSQL &= " LEFT OUTER JOIN Code Code_RType ON StockPurchase.ReturnTypeID = Code_RType.CodeID "
         ' Document and PurchaseOrder are inner-joined to each other first, and that pair is then
         ' left-joined to StockPurchase. A line without a purchase order therefore keeps its row,
         ' with a NULL order number and amendment.
         strSQL += " LEFT OUTER JOIN Document "
         strSQL += " INNER JOIN PurchaseOrder ON Document.DocumentID = PurchaseOrder.DocumentID ON"
         strSQL += " StockPurchase.PurchaseOrderID = PurchaseOrder.PurchaseOrderID "
         strSQL += " LEFT OUTER JOIN Code Code_3 ON StockPurchase.ProcurementSource= Code_3.CodeID "
         strSQL = strSQL & " WHERE (Stock.DocumentID =@DocumentID)"
         ' Lines come back ordered by lot number, and then by Seq within each lot.
         strSQL = strSQL & " Order By StockPurchase.LotNo,StockPurchase.Seq  "
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "GRNProd")
         End If

         'Added on 09/03/08
         'Added on 05/08/10
         strSQL = ""
         ' This query has no WHERE clause, so dsProcDS covers all ProcessDC rows, not just this
         ' GRN's. It returns one row per AR, product and supplier, summing InQuantity and
         ' OutQuantity. For example, two rows for the same AR, product and supplier with
         ' InQuantity 10 and 5 give one row with InQuantity 15.
         strSQL = " select ProcessDC.ProductArID,ProcessDC.ProductID,Product.Name,ProductAr.ArNumber,sum(ProcessDC.InQuantity) as InQuantity,sum(OutQuantity) as OutQuantity"
         strSQL += " ,ProcessDC.SupplierID from ProcessDC inner join Product ON Product.ProductID=ProcessDC.ProductID "
         strSQL += " inner join ProductAr ON ProductAr.ProductArID=ProcessDC.ProductArID"
         strSQL += " group by ProcessDC.ProductArID,ProcessDC.ProductID,Product.Name,ProcessDC.SupplierID,ProductAr.ArNumber"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "dsProcDS")
         End If

         ' Each Cenvat row carries the purchase order, product, standard and batch of its stock
         ' line, plus the AccountID and Value. Those keys allow each analysis value to be matched
         ' to a GRNProd row.
         strSQL = " Select StockPurchase.PurchaseOrderID, Stock.ProductID, Stock.StandardID, Stock.Batch as BatchNo, GrnAnalysis.AccountID, GrnAnalysis.Value from grnanalysis"
         strSQL = strSQL & " inner join StockPurchase on StockPurchase.StockPurchaseID=GrnAnalysis.StockPurchaseID"
         strSQL = strSQL & " inner join Stock on Stock.StockID=StockPurchase.StockID"
         strSQL = strSQL & " Where GrnAnalysis.DocumentID =@DocumentID"
         With objDataCommand
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "Cenvat")
         End If


         openGRNDetailData = Ds
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function


   '"************************************************************************************************
   '"Get GRN Status if Status other than quarantined exists
   '"************************************************************************************************
   Public Function GetGrnStatus(ByVal DocumentID As String) As Boolean
      ' Returns True when at least one stock line of the document has a StockPurchase status other
      ' than 'Quarantine'. For example, lines with statuses Quarantine, Quarantine and Approved
      ' give one row and True, while three Quarantine lines give no rows and False. A line whose
      ' Status is NULL fails the <> test in SQL and is not counted.
      Dim objDataAdapter As New SqlDataAdapter
      Dim objDataCommand As New SqlCommand
      Dim objException As Exception
      Dim Cn As SqlConnection
      Dim DbAccess As DataBaseAccessSystem
      Dim Ds As DataSet
      Ds = New DataSet
      DbAccess = New DataBaseAccessSystem
      Cn = DbAccess.dbConnection()
      objException = Nothing
      Try
         Dim strSQL As String
         strSQL = "SELECT StockPurchase.StockPurchaseID, Stock.StockID"
         strSQL = strSQL & " FROM StockPurchase INNER JOIN"
         strSQL = strSQL & " Stock ON StockPurchase.StockID = Stock.StockID"
         strSQL = strSQL & " WHERE "
         strSQL = strSQL & " (StockPurchase.Status <> 'Quarantine' )"
         strSQL = strSQL & " AND (Stock.DocumentID = @DocumentID)"
         objDataCommand.Parameters.AddWithValue("@DocumentID", If(DocumentID, ""))
         With objDataCommand
            ' First set CommandType, Text, Connection
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = Cn
         End With
         ' Set Data Adapter's Select Command by oCommand, fill DataSet/Table
         If Not IsNothing(objDataCommand.Connection) Then
            objDataAdapter.SelectCommand = objDataCommand
            objDataAdapter.Fill(Ds, "GRNSts")
         End If
         ' Tables(0) is the GRNSts table filled just above. Only its row count decides the result;
         ' the selected IDs are never read.
         GetGrnStatus = (Ds.Tables(0).Rows.Count > 0)
      Catch ex As Exception
         objException = ex
      End Try
      If Cn.State = ConnectionState.Open Then
         Cn.Close()
      End If
      Cn = Nothing
      DbAccess = Nothing
      If Not (objException Is Nothing) Then
         Throw New System.ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
      End If
      objException = Nothing
   End Function

End Class
