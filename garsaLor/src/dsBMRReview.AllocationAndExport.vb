' Reads BMR allocation details and fills the per-user report table rptmnufAllocation. GetBMRAlloc
' runs one parameterised query per incoming BMRAllocation row and gathers every result in one
' BMRAlloc table. cmdExport and cmdExport_click both delete the caller's rows from
' rptmnufAllocation, insert one row per BmrAllocation row, and return the ParamValue stored under
' the name rptmnufAllocation. cmdExport does all of this inside one transaction, can first rebuild
' the rows through dsBPRApprove.ExplodeBom, and adds batch data read from ProductionOrder. Text
' dates in the rows go through ConvertToDate, which reads them as day/month/year. Failures caught
' in the three data methods are rethrown as an ApplicationException carrying the message, the
' class name and the failing method's name.
Imports System.Data.SqlClient

Partial Public Class dsBMRReview
#Region " GLOBAL VARIABLES "
#End Region

	''' <summary>
	''' Returns a new DataSet whose BMRAlloc table holds the document, semi-product, item and AR
	''' details for every input row. A null DsData, a missing BMRAllocation table or zero rows give
	''' a DataSet with no tables at all.
	''' </summary>
	Public Function GetBMRAlloc(ByVal DsData As DataSet) As DataSet
		Dim objCommand As New SqlCommand
		Dim objDataBaseAccess As New DataBaseAccessSystem
		Dim ObjConnection As SqlConnection = objDataBaseAccess.dbConnection()
		Dim ObjDataAdapter As New SqlDataAdapter
		Dim DsDisplay As New DataSet
		Dim objException As Exception = Nothing
		Dim mstrSql As String
		Dim intRows As Integer
		Try
			If Not IsNothing(DsData) AndAlso Not IsNothing(DsData.Tables("BMRAllocation")) Then
				If DsData.Tables("BMRAllocation").Rows.Count > 0 Then
					For intRows = 0 To DsData.Tables("BMRAllocation").Rows.Count - 1
						' One command object serves every row, so last row's parameters must be
						' cleared before this row's SQL is built.
						objCommand.Parameters.Clear()
						mstrSql = "Select Distinct Cast(Document.DocumentID as Varchar(50)) as DocumentID,Document.DocumentNumber,Document.DocumentDate,Product_1.Name as ProductName,"
						mstrSql &= "Cast(Product_1.ProductID as Varchar(50)) as ProductID,Product.Code as ItemCode,Product.Name As ItemName,"
						mstrSql &= "Cast(ProductAr.ProductArID as Varchar(50)) as ProductARID,Cast(ProductAr.StandardID as Varchar(50)) "
						mstrSql &= " as StandardID,ProductAr.ArNumber,Cast(ProductAr.ProductID as Varchar(50)) as ItemID,Cast(ProductionOrder.ProductionOrderID"
						mstrSql &= " as Varchar(50)) as ProductionOrderID From Document INNER JOIN ProductionOrder ON ProductionOrder.DocumentID=Document.DocumentID INNER JOIN"
						' The cross join pairs the order's semi-product with every Product. Only
						' the filters added below narrow it down to one item or AR line.
						mstrSql &= " Product Product_1 ON Product_1.ProductID=ProductionOrder.SemiProductID Cross JOIN Product "
						mstrSql &= " Left Outer JOIN ProductAr ON ProductAr.ProductID=Product.ProductID Where ProductionOrder.DocumentID = Document.DocumentID And ProductionOrder.SemiProductID = Product_1.ProductID And "
						mstrSql &= " ProductionOrder.ProductionOrderID=@ProductionOrderID"
						objCommand.Parameters.AddWithValue("@ProductionOrderID", DsData.Tables("BMRAllocation").Rows(intRows).Item("ProductionOrderID"))
						' A row with a non-empty ProductArID is matched on its AR line:
						' ProductArID, item, store and optionally standard. Otherwise it is
						' matched on Product.ProductID alone. Filtering on ProductAr columns also
						' drops the rows where the left join found no AR line.
						If Not IsDBNull(DsData.Tables("BMRAllocation").Rows(intRows).Item("ProductArID")) AndAlso DsData.Tables("BMRAllocation").Rows(intRows).Item("ProductArID") <> "" Then
							mstrSql &= " And ProductAr.ProductArID=@ProductArID And"
							objCommand.Parameters.AddWithValue("@ProductArID", DsData.Tables("BMRAllocation").Rows(intRows).Item("ProductArID"))
							mstrSql &= " ProductAr.ProductID=@ItemID And"
							objCommand.Parameters.AddWithValue("@ItemID", DsData.Tables("BMRAllocation").Rows(intRows).Item("ItemID"))
							mstrSql &= " ProductAr.StoreID=@StoreID "
							objCommand.Parameters.AddWithValue("@StoreID", DsData.Tables("BMRAllocation").Rows(intRows).Item("StoreID"))
							' StandardID is only tested for DBNull, so an empty string still adds
							' the filter.
							If Not IsDBNull(DsData.Tables("BMRAllocation").Rows(intRows).Item("StandardID")) Then
								mstrSql &= " And ProductAr.StandardID=@StandardID"
								objCommand.Parameters.AddWithValue("@StandardID", DsData.Tables("BMRAllocation").Rows(intRows).Item("StandardID"))
							End If
						Else
							mstrSql &= " And Product.ProductID=@ProductID "
							objCommand.Parameters.AddWithValue("@ProductID", DsData.Tables("BMRAllocation").Rows(intRows).Item("ProductID"))
						End If
						' The ORDER BY must come after every optional filter, so it is appended
						' last.
						mstrSql &= " Order By Document.DocumentNumber,Product.Name"
						With objCommand
							.CommandType = CommandType.Text
							.CommandText = mstrSql
							.Connection = ObjConnection
						End With
						If Not IsNothing(objCommand.Connection) Then
							ObjDataAdapter.SelectCommand = objCommand
							' Fill with the same table name appends to BMRAlloc. Rows from all
							' input rows accumulate there. DISTINCT only removes duplicates within
							' one query, not across input rows.
							ObjDataAdapter.Fill(DsDisplay, "BMRAlloc")
						End If
					Next
				End If
			End If
			GetBMRAlloc = DsDisplay
			DsDisplay = Nothing
			ObjDataAdapter = Nothing
			objCommand = Nothing
		Catch ex As Exception
			DsDisplay = Nothing
			ObjDataAdapter = Nothing
			objCommand = Nothing
			objException = ex
		End Try
		' Runs on both success and failure, so the connection is closed before any exception is
		' rethrown.
		If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
		ObjConnection = Nothing
		objDataBaseAccess = Nothing
		If Not objException Is Nothing Then
			' The original exception is replaced. Only its message, this class's name and the
			' failing method's name reach the caller.
			Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
		End If

		objException = Nothing
	End Function
	''' <summary>
	''' Returns True when the item's expiry date is acceptable for the product. The ignore flag wins
	''' over everything. With the active-only flag, ingredients whose state is not "ACTIVE"
	''' (case-insensitive) always pass. In every other case the item must expire strictly after the
	''' product, so equal dates return False.
	''' </summary>
	Private Function ValidateExpiryDate(ByVal blnCheckExpDateForActiveProdOnly As Boolean, ByVal dtProductExpDate As Date, _
		  ByVal dtItemExpDate As Date, ByVal strIngredientState As String, ByVal blnIgnoreItemExpDateInBmr As Boolean) As Boolean
		Dim blnVal As Boolean = False
		If blnIgnoreItemExpDateInBmr = True Then
			blnVal = True
		Else
			If blnCheckExpDateForActiveProdOnly = True Then
				If UCase(strIngredientState) = "ACTIVE" Then
					If dtItemExpDate > dtProductExpDate Then
						blnVal = True
					Else
						blnVal = False
					End If
				Else
					blnVal = True
				End If
			Else
				If dtItemExpDate > dtProductExpDate Then
					blnVal = True
				Else
					blnVal = False
				End If
			End If
		End If
		Return blnVal
	End Function

	''' <summary>
	''' Rebuilds the caller's rows in rptmnufAllocation and returns the configured ParamValue. The
	''' delete, the inserts and the parameter read all share one transaction, so a failure anywhere
	''' leaves the table as it was.
	''' </summary>
	Public Function cmdExport(ByVal DstAllocate As DataSet, ByVal Tag As String, ByVal StrLocID As String, ByVal dtLogindate As DateTime, ByVal StrFilter As String, ByVal struserID As String) As String
		Dim StrSql As String
		Dim dba As New DataBaseAccessSystem
		Dim ObjConnection As SqlConnection = Nothing
		Dim Objex As Exception = Nothing
		Dim dtsql As DataSet
		ObjConnection = dba.dbConnection
		' The transaction is started before the Try. Every command below, and ExplodeBom, must be
		' given both this connection and this transaction.
		Dim objTransaction As SqlTransaction = ObjConnection.BeginTransaction(IsolationLevel.ReadCommitted)
		Dim objCommand As New SqlCommand
		Dim ObjDataAdapter As New SqlDataAdapter
		Dim ObjBpr As New dsBPRApprove
		Try
			' A blank or all-space Tag keeps the caller's DstAllocate. Any other Tag replaces it
			' with the rows ExplodeBom builds.
			If Trim(Tag) = "" Then
			Else
				DstAllocate = ObjBpr.ExplodeBom(Tag, StrLocID, dtLogindate, StrFilter, ObjConnection, objTransaction)
			End If
			StrSql = "Delete rptmnufAllocation where Username= @UserName"
			With objCommand
				.CommandType = CommandType.Text
				.CommandText = StrSql
				.Connection = ObjConnection
				.Transaction = objTransaction
				.Parameters.Clear()
				' A Nothing user id becomes an empty string, so such calls clear and fill the rows
				' stored under "".
				.Parameters.AddWithValue("@UserName", If(struserID, ""))
				.ExecuteNonQuery()
			End With
			For i As Integer = 0 To DstAllocate.Tables("BmrAllocation").Rows.Count - 1
				With DstAllocate.Tables("BmrAllocation").Rows(i)
					' Batch number, batch quantity, capacity rate and shelf life come from the
					' row's production order, not from DstAllocate.
					StrSql = "select BatchNo,BatchQty,CapicityRate,ShelfLifeInMonths from ProductionOrder where ProductionOrderID=@ProductionOrderID "
					objCommand.Parameters.Clear()
					objCommand.Parameters.AddWithValue("@ProductionOrderID", .Item("ProductionOrderid").ToString)
					With objCommand
						.CommandType = CommandType.Text
						.CommandText = StrSql
						.Connection = ObjConnection
						.Transaction = objTransaction
					End With
					If Not IsNothing(objCommand.Connection) Then
						ObjDataAdapter.SelectCommand = objCommand
						' A fresh DataSet for each row keeps Rows(0) below pointing at this row's
						' production order rather than an earlier one.
						dtsql = New DataSet
						ObjDataAdapter.Fill(dtsql, "ProdOrd")
					End If
					' The VALUES list is left open here. Its closing parenthesis is only appended
					' after the parameters are bound.
					StrSql = " Insert Into rptmnufAllocation (PlantID,ProductionOrderid,ProductID,ProductBatchSize,ProductExpiryDate,Bomid,Bomstageid,Storeid,"
					StrSql = StrSql & " Stageorder,MovementType,ItemID,ReqQty,StandardID,ExplosionOrder,ProductArID,ApprovedQty,TotAllocatedQty,"
					StrSql = StrSql & " AllocatedQty,NewPharmagroupID,itemRoundoffvalue,ismain,IngredientState,Docno,docdate,Prodcode,Prodoldcode,"
					StrSql = StrSql & " ProdName,ItemCode,ItemOldCode,ItemName,ItemType,UnitName,Arnumber,Pharmagroup,StageName,UserName,BatchNo,BatchQty,ShelfLifeInMonths,CapicityRate)"
					StrSql = StrSql & " Values(@PlantID,@ProductionOrderid,@ProductID,@ProductBatchSize,@ProductExpiryDate,@Bomid,@Bomstageid,@Storeid,"
					StrSql = StrSql & " @Stageorder,@MovementType,@ItemID,@ReqQty,@StandardID,@ExplosionOrder,@ProductArID,@ApprovedQty,@TotAllocatedQty,"
					StrSql = StrSql & " @AllocatedQty,@NewPharmagroupID,@itemRoundoffvalue,@ismain,@IngredientState,@Docno,@docdate,@Prodcode,@Prodoldcode,"
					StrSql = StrSql & " @ProdName,@ItemCode,@ItemOldCode,@ItemName,@ItemType,@UnitName,@Arnumber,@Pharmagroup,@StageName,@UserName,@BatchNo,@BatchQty,@ShelfLifeInMonths,@CapicityRate"
					objCommand.Parameters.Clear()
					objCommand.Parameters.AddWithValue("@PlantID", .Item("PlantID").ToString)
					objCommand.Parameters.AddWithValue("@ProductionOrderid", .Item("ProductionOrderid").ToString)
					objCommand.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
					objCommand.Parameters.AddWithValue("@ProductBatchSize", .Item("ProductBatchSize").ToString)
					' ConvertToDate reads the stored value as day/month/year. It is then sent as
					' month/day/year text.
					objCommand.Parameters.AddWithValue("@ProductExpiryDate", (ConvertToDate(.Item("ProductExpiryDate"))).ToString("MM/dd/yyyy"))
					objCommand.Parameters.AddWithValue("@Bomid", .Item("Bomid").ToString)
					objCommand.Parameters.AddWithValue("@Bomstageid", .Item("Bomstageid").ToString)
					objCommand.Parameters.AddWithValue("@Storeid", .Item("Storeid").ToString)
					objCommand.Parameters.AddWithValue("@Stageorder", .Item("Stageorder").ToString)
					objCommand.Parameters.AddWithValue("@MovementType", .Item("MovementType").ToString)
					objCommand.Parameters.AddWithValue("@ItemID", .Item("ItemID").ToString)
					' DBNull.ToString gives "", so both null and empty quantities are stored as
					' "0".
					If .Item("ReqQty").ToString <> "" Then
						objCommand.Parameters.AddWithValue("@ReqQty", .Item("ReqQty").ToString)
					Else
						objCommand.Parameters.AddWithValue("@ReqQty", "0")
					End If

					objCommand.Parameters.AddWithValue("@StandardID", .Item("StandardID").ToString)
					objCommand.Parameters.AddWithValue("@ExplosionOrder", .Item("ExplosionOrder").ToString)
					objCommand.Parameters.AddWithValue("@ProductArID", .Item("ProductArID").ToString)
					objCommand.Parameters.AddWithValue("@ApprovedQty", .Item("ApprovedQty").ToString)
					objCommand.Parameters.AddWithValue("@TotAllocatedQty", .Item("TotAllocatedQty").ToString)
					objCommand.Parameters.AddWithValue("@AllocatedQty", .Item("AllocatedQty").ToString)
					' The source column is NewPharmagrpID, while the target column and parameter
					' are NewPharmagroupID.
					objCommand.Parameters.AddWithValue("@NewPharmagroupID", .Item("NewPharmagrpID").ToString)
					objCommand.Parameters.AddWithValue("@itemRoundoffvalue", .Item("itemRoundoffvalue").ToString)
					objCommand.Parameters.AddWithValue("@ismain", .Item("ismain").ToString)
					objCommand.Parameters.AddWithValue("@IngredientState", .Item("IngredientState").ToString)
					objCommand.Parameters.AddWithValue("@Docno", .Item("DocumentNumber").ToString)
					objCommand.Parameters.AddWithValue("@docdate", (ConvertToDate(.Item("DocumentDate"))).ToString("MM/dd/yyyy"))
					objCommand.Parameters.AddWithValue("@Prodcode", .Item("Productcode").ToString)
					objCommand.Parameters.AddWithValue("@Prodoldcode", .Item("Productoldcode").ToString)
					objCommand.Parameters.AddWithValue("@ProdName", .Item("ProductName").ToString)
					objCommand.Parameters.AddWithValue("@ItemCode", .Item("ItemCode").ToString)
					objCommand.Parameters.AddWithValue("@ItemOldCode", .Item("ItemOldCode").ToString)
					objCommand.Parameters.AddWithValue("@ItemName", .Item("ItemName").ToString)
					objCommand.Parameters.AddWithValue("@ItemType", .Item("ItemType").ToString)
					objCommand.Parameters.AddWithValue("@UnitName", .Item("UnitName").ToString)
					objCommand.Parameters.AddWithValue("@Arnumber", .Item("Arnumber").ToString)
					objCommand.Parameters.AddWithValue("@Pharmagroup", .Item("Pharmagroup").ToString)
					objCommand.Parameters.AddWithValue("@StageName", .Item("StageName").ToString)
					objCommand.Parameters.AddWithValue("@UserName", If(struserID, ""))
					' If the production order was not found, Rows(0) throws. The whole export is
					' then rolled back.
					objCommand.Parameters.AddWithValue("@BatchNo", dtsql.Tables("ProdOrd").Rows(0).Item("BatchNo").ToString)
					objCommand.Parameters.AddWithValue("@BatchQty", dtsql.Tables("ProdOrd").Rows(0).Item("BatchQty").ToString)
					objCommand.Parameters.AddWithValue("@ShelfLifeInMonths", dtsql.Tables("ProdOrd").Rows(0).Item("ShelfLifeInMonths").ToString)
					objCommand.Parameters.AddWithValue("@CapicityRate", dtsql.Tables("ProdOrd").Rows(0).Item("CapicityRate").ToString)
					' Closes the VALUES list opened above. Without it the insert statement is
					' malformed.
					StrSql = StrSql & " )"
				End With
				With objCommand
					.CommandType = CommandType.Text
					.CommandText = StrSql
					.Connection = ObjConnection
					.Transaction = objTransaction
					.ExecuteNonQuery()
				End With
			Next
			' The return value is the ParamValue of the comparameter row named rptmnufAllocation.
			StrSql = " Select ParamValue from comparameter where ParamName= 'rptmnufAllocation'"
			With objCommand
				.CommandType = CommandType.Text
				.CommandText = StrSql
				.Connection = ObjConnection
				.Transaction = objTransaction
				' If no such row exists, ExecuteScalar returns Nothing and ToString throws. This
				' happens before Commit, so the delete and inserts are rolled back.
				cmdExport = .ExecuteScalar.ToString
			End With
			' Commit happens only after the parameter has been read. Any earlier failure ends in
			' the rollback below.
			objTransaction.Commit()

			dtsql = Nothing

		Catch ex As Exception
			Objex = ex
			Try
				' A failing rollback is ignored, so the caller still receives the original error.
				objTransaction.Rollback()
			Catch
			End Try
		End Try
		If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
		ObjConnection = Nothing
		dba = Nothing
		dtsql = Nothing
		If Not Objex Is Nothing Then
			Throw New ApplicationException(Objex.Message & vbCrLf & TypeName(Me) & ":" & Objex.TargetSite.Name)
		End If
		Objex = Nothing
	End Function

	''' <summary>
	''' Clears the caller's rows from rptmnufAllocation and inserts one row per BmrAllocation row,
	''' then returns the configured ParamValue. Unlike cmdExport, it uses no BOM explosion, no
	''' ProductionOrder batch columns and no transaction. Each statement takes effect on its own, so
	''' rows inserted before a failure remain.
	''' </summary>
	Public Function cmdExport_click(ByVal dstdata As DataSet, ByVal struserID As String) As String
		Dim strSQL As String
		Dim Objex As Exception = Nothing
		Dim objCommand As New SqlCommand
		Dim dba As New DataBaseAccessSystem
		Dim ObjConnection As SqlConnection = dba.dbConnection
		Dim dtsql As New DataSet
		Try
			' The delete uses struserID, but each inserted row takes UserName from its own data
			' row. The two can refer to different users.
			strSQL = "Delete rptmnufAllocation where Username= @UserName"
			With objCommand
				.CommandType = CommandType.Text
				.CommandText = strSQL
				.Connection = ObjConnection
				.Parameters.Clear()
				.Parameters.AddWithValue("@UserName", If(struserID, ""))
				.ExecuteNonQuery()
			End With
			For i As Integer = 0 To dstdata.Tables("BmrAllocation").Rows.Count - 1
				With dstdata.Tables("BmrAllocation").Rows(i)
					strSQL = " Insert Into rptmnufAllocation (PlantID,ProductionOrderid,ProductID,ProductBatchSize,ProductExpiryDate,Bomid,Bomstageid,Storeid,"
					strSQL = strSQL & " Stageorder,MovementType,ItemID,ReqQty,StandardID,ExplosionOrder,ProductArID,ApprovedQty,TotAllocatedQty,"
					strSQL = strSQL & " AllocatedQty,NewPharmagroupID,itemRoundoffvalue,ismain,IngredientState,Docno,docdate,Prodcode,Prodoldcode,"
					strSQL = strSQL & " ProdName,ItemCode,ItemOldCode,ItemName,ItemType,UnitName,Arnumber,Pharmagroup,StageName,UserName)"
					strSQL = strSQL & " Values(@PlantID,@ProductionOrderid,@ProductID,@ProductBatchSize,@ProductExpiryDate,@Bomid,@Bomstageid,@Storeid,"
					strSQL = strSQL & " @Stageorder,@MovementType,@ItemID,@ReqQty,@StandardID,@ExplosionOrder,@ProductArID,@ApprovedQty,@TotAllocatedQty,"
					strSQL = strSQL & " @AllocatedQty,@NewPharmagroupID,@itemRoundoffvalue,@ismain,@IngredientState,@Docno,@docdate,@Prodcode,@Prodoldcode,"
					strSQL = strSQL & " @ProdName,@ItemCode,@ItemOldCode,@ItemName,@ItemType,@UnitName,@Arnumber,@Pharmagroup,@StageName,@UserName)"
					objCommand.Parameters.Clear()
					objCommand.Parameters.AddWithValue("@PlantID", .Item("PlantID").ToString)
					objCommand.Parameters.AddWithValue("@ProductionOrderid", .Item("ProductionOrderid").ToString)
					objCommand.Parameters.AddWithValue("@ProductID", .Item("ProductID").ToString)
					objCommand.Parameters.AddWithValue("@ProductBatchSize", .Item("ProductBatchSize").ToString)
					' CDate parses the expiry value with the current culture. DocumentDate below
					' goes through ConvertToDate's day/month/year reading instead.
					objCommand.Parameters.AddWithValue("@ProductExpiryDate", CDate(.Item("ProductExpiryDate")).ToString("MM/dd/yyyy"))
					objCommand.Parameters.AddWithValue("@Bomid", .Item("Bomid").ToString)
					objCommand.Parameters.AddWithValue("@Bomstageid", .Item("Bomstageid").ToString)
					objCommand.Parameters.AddWithValue("@Storeid", .Item("Storeid").ToString)
					objCommand.Parameters.AddWithValue("@Stageorder", .Item("Stageorder").ToString)
					objCommand.Parameters.AddWithValue("@MovementType", .Item("MovementType").ToString)
					objCommand.Parameters.AddWithValue("@ItemID", .Item("ItemID").ToString)
					' DBNull.ToString gives "", so both null and empty quantities are stored as
					' "0".
					If .Item("ReqQty").ToString <> "" Then
						objCommand.Parameters.AddWithValue("@ReqQty", .Item("ReqQty").ToString)
					Else
						objCommand.Parameters.AddWithValue("@ReqQty", "0")
					End If

					objCommand.Parameters.AddWithValue("@StandardID", .Item("StandardID").ToString)
					objCommand.Parameters.AddWithValue("@ExplosionOrder", .Item("ExplosionOrder").ToString)
					objCommand.Parameters.AddWithValue("@ProductArID", .Item("ProductArID").ToString)
					objCommand.Parameters.AddWithValue("@ApprovedQty", .Item("ApprovedQty").ToString)
					objCommand.Parameters.AddWithValue("@TotAllocatedQty", .Item("TotAllocatedQty").ToString)
					objCommand.Parameters.AddWithValue("@AllocatedQty", .Item("AllocatedQty").ToString)
					objCommand.Parameters.AddWithValue("@NewPharmagroupID", .Item("NewPharmagrpID").ToString)
					objCommand.Parameters.AddWithValue("@itemRoundoffvalue", .Item("itemRoundoffvalue").ToString)
					objCommand.Parameters.AddWithValue("@ismain", .Item("ismain").ToString)
					objCommand.Parameters.AddWithValue("@IngredientState", .Item("IngredientState").ToString)
					objCommand.Parameters.AddWithValue("@Docno", .Item("DocumentNumber").ToString)
					objCommand.Parameters.AddWithValue("@docdate", (ConvertToDate(.Item("DocumentDate"))).ToString("MM/dd/yyyy"))
					objCommand.Parameters.AddWithValue("@Prodcode", .Item("Productcode").ToString)
					objCommand.Parameters.AddWithValue("@Prodoldcode", .Item("Productoldcode").ToString)
					objCommand.Parameters.AddWithValue("@ProdName", .Item("ProductName").ToString)
					objCommand.Parameters.AddWithValue("@ItemCode", .Item("ItemCode").ToString)
					objCommand.Parameters.AddWithValue("@ItemOldCode", .Item("ItemOldCode").ToString)
					objCommand.Parameters.AddWithValue("@ItemName", .Item("ItemName").ToString)
					objCommand.Parameters.AddWithValue("@ItemType", .Item("ItemType").ToString)
					objCommand.Parameters.AddWithValue("@UnitName", .Item("UnitName").ToString)
					objCommand.Parameters.AddWithValue("@Arnumber", .Item("Arnumber").ToString)
					objCommand.Parameters.AddWithValue("@Pharmagroup", .Item("Pharmagroup").ToString)
					objCommand.Parameters.AddWithValue("@StageName", .Item("StageName").ToString)
					objCommand.Parameters.AddWithValue("@UserName", .Item("UserName").ToString)
				End With
				With objCommand
					.CommandType = CommandType.Text
					.CommandText = strSQL
					.Connection = ObjConnection
					' Executes outside any transaction, so this insert stands even if a later row
					' fails.
					.ExecuteNonQuery()
				End With
			Next
			strSQL = " Select ParamValue from comparameter where ParamName= 'rptmnufAllocation'"
			With objCommand
				.CommandType = CommandType.Text
				.CommandText = strSQL
				.Connection = ObjConnection
				' A missing comparameter row makes ExecuteScalar return Nothing. ToString then
				' throws, and the caller gets an ApplicationException after the rows have already
				' been written.
				cmdExport_click = .ExecuteScalar.ToString
			End With
		Catch ex As Exception
			Objex = ex
		End Try
		If ObjConnection.State = ConnectionState.Open Then ObjConnection.Close()
		ObjConnection = Nothing
		dba = Nothing
		If Not Objex Is Nothing Then
			Throw New ApplicationException(Objex.Message & vbCrLf & TypeName(Me) & ":" & Objex.TargetSite.Name)
		End If

		Objex = Nothing

	End Function

	''' <summary>
	''' Splits the text on "/" and builds the date with DateSerial(year, month, day): part 0 is the
	''' day, part 1 the month, part 2 the year. For example, 07/03/&lt;year&gt; gives day 7 of month
	''' 3. Fewer than three parts raise an index error. Any trailing time text on the year part
	''' makes CInt fail. DateSerial rolls out-of-range parts over, so month 13 becomes January of
	''' the next year.
	''' </summary>
	Function ConvertToDate(ByVal strDate As String) As Date
		Dim MyArr() As String
		MyArr = Split(strDate, "/")
		Return DateSerial(CInt(MyArr(2)), CInt(MyArr(1)), CInt(MyArr(0)))
	End Function
End Class
