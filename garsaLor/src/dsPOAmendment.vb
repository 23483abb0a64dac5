' Reads the documents that can be amended, and then the supplier and product lines of one chosen
' document, into DataSets for purchase orders, rate contracts and the documents typed 'RR'. Both
' functions get a connection from DataBaseAccessSystem and reuse one SqlCommand and one
' SqlDataAdapter. Each Boolean flag adds its own named tables, so callers read the results by
' table name, and several flags can fill one DataSet. Any exception is held until the connection
' is closed, then rethrown as an ApplicationException.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Public Class dsPOAmendment
    ''' <summary>
    ''' Returns a DataSet with up to three tables, AmendPO, AmendRC and AmendRR, one for each flag
    ''' that is True; with every flag False the DataSet comes back empty. Only the AmendPO query
    ''' uses the company, location and product type arguments.
    ''' </summary>
    Function GetData(ByVal gStrComPanyID As String, ByVal strLocationID As String, ByVal strProductTypeID As String, ByVal IsAmendPO As Boolean, Optional ByVal IsAmendRC As Boolean = False, Optional ByVal IsAmendRR As Boolean = False) As DataSet
        Dim dataAdapter As New SqlDataAdapter
        Dim selectComm As New SqlCommand
        Dim dsData As New DataSet
        Dim objDBAccess As New DataBaseAccessSystem
        Dim objMisc As New dsMiscelleanous
        Dim dbConnection As SqlConnection
        Dim strSQLStr As String
        Dim objMyException As System.Exception = Nothing
        ' Fill opens a closed connection and closes it again, so the explicit close after the Try
        ' block only acts when this call hands back a connection that is already open.
        dbConnection = objDBAccess.dbConnection()

        Try
            If IsAmendPO = True Then
                strSQLStr = ""
                ' The ID columns are cast to varchar(50) so that AmendPO holds them as strings.
                ' UserDocumentNumber joins the number and the date in style 103 (dd/mm/yyyy), so
                ' number 125 shows as "125-dd/mm/yyyy".
                strSQLStr = " SELECT Distinct cast(PurchaseOrder.PurchaseOrderID as varchar(50)) as PurchaseOrderID,cast(PurchaseOrder.DocumentID as varchar(50)) as DocumentID , cast(PurchaseOrder.RefID  as varchar(50)) as  RefID, Document.DocumentNumber As PONumber, Document.DocumentDate "
                strSQLStr += " As PODate, Document.UserDocumentNumber + '-' + convert(varchar(10) , Document.DocumentDate , 103) as UserDocumentNumber FROM PurchaseOrder INNER JOIN"
                strSQLStr += " Document ON PurchaseOrder.DocumentID = Document.DocumentID INNER JOIN "
                strSQLStr += " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN"
                strSQLStr += " Product ON PurchaseOrderProduct.ProductID = Product.ProductID "
                ' Only POs and their amendments ('AMN') are listed. An order drops out once its
                ' status is Closed or Amended, and it needs at least one Approved product line.
                strSQLStr += " where (Document.DocumentType = 'PO' OR Document.DocumentType = 'AMN') And PurchaseOrderProduct.status = 'Approved' And PurchaseOrder.status <> 'Closed' "
                strSQLStr += " And  Document.UserDocumentNumber is not null And  PurchaseOrder.Status <> 'Amended' "
                ' This keeps orders with quantity still to bill: a line with Quantity 10 and
                ' BillQty 7 qualifies, while BillQty 10 does not. DISTINCT folds the several
                ' qualifying lines of one order into one row.
                strSQLStr += " And (PurchaseOrderProduct.Quantity-PurchaseOrderProduct.BillQty)>0"
                strSQLStr &= " And Document.CompanyID=@CompanyID"
                ' When the parameter ViewAllAmendLocation is exactly "Y", every location of the
                ' company is listed. Any other returned value keeps the location filter.
                If Not objMisc.getParameterValue("ViewAllAmendLocation") = "Y" Then
                    strSQLStr &= " And Document.LocationID = @LocationID"
                End If
                ' Trim turns Nothing into "", so a missing or blank product type leaves out the
                ' product type filter and lists every type.
                If Not Trim(strProductTypeID) = "" Then
                    strSQLStr = strSQLStr & " And Product.ProductTypeID=@ProductTypeID"
                End If
                strSQLStr += " Order By userDocumentNumber Desc"

                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQLStr
                    .Connection = dbConnection
                    .Parameters.Clear()
                    ' If(x, "") passes an empty string in place of Nothing, because AddWithValue
                    ' would otherwise leave the parameter without a usable value.
                    .Parameters.AddWithValue("@CompanyID", If(gStrComPanyID, ""))
                    .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                    .Parameters.AddWithValue("@ProductTypeID", If(strProductTypeID, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendPO")
                End If
            End If
            If IsAmendRC = True Then
                ' The rate contract query has no company or location filter and no parameters; it
                ' lists every contract that has an Approved line and is not Closed.
                strSQLStr = " SELECT distinct RateContract.RateContractID, RateContract.DocumentID, Document.DocumentNumber As RCNumber, Document.DocumentDate"
                strSQLStr += " As RCDate, cast(Document.UserDocumentNumber as integer) as UserDocumentNumber FROM RateContract INNER JOIN "
                strSQLStr += " Document ON RateContract.DocumentID = Document.DocumentID  INNER JOIN "
                strSQLStr += " RateContractProduct ON RateContract.RateContractID = RateContractProduct.RateContractID "
                strSQLStr += " where Document.DocumentType = 'RC' And RateContractProduct.Status = 'Approved' And RateContract.status <> 'Closed' And "
                ' The order is numeric, so contract 9 comes before 10. A UserDocumentNumber that
                ' is not numeric makes the cast fail in SQL Server, and the error is rethrown
                ' below.
                strSQLStr += " Document.UserDocumentNumber is not null Order By cast(Document.UserDocumentNumber as integer)"

                ' The same command object is reused; its text and connection are replaced here,
                ' and this query text refers to no parameter.
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQLStr
                    .Connection = dbConnection
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRC")
                End If
            End If
            If IsAmendRR = True Then
                strSQLStr = ""
                ' 'RR' documents come from the PurchaseOrder tables, like POs, but without the PO
                ' billing and company filters.
                strSQLStr = " SELECT distinct PurchaseOrder.PurchaseOrderID, PurchaseOrder.DocumentID, Document.DocumentNumber"
                strSQLStr += " As RRNumber, Document.DocumentDate  As RRDate, Document.UserDocumentNumber FROM "
                strSQLStr += " PurchaseOrder INNER JOIN Document ON PurchaseOrder.DocumentID = Document.DocumentID "
                strSQLStr += " INNER JOIN  PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID "
                strSQLStr += " where Document.DocumentType = 'RR' And "
                strSQLStr += " PurchaseOrderProduct.status = 'Approved' And PurchaseOrder.status <> 'Closed' And "
                ' The order here is by the text value, so "10" sorts before "9", unlike the
                ' numeric order of AmendRC.
                strSQLStr += " Document.UserDocumentNumber is not null Order By Document.UserDocumentNumber "

                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQLStr
                    .Connection = dbConnection
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRR")
                End If
            End If
            ' The result is assigned only on success; on an exception control goes to the Catch
            ' and the function ends by throwing.
            GetData = dsData
            dsData = Nothing
            dataAdapter = Nothing
            selectComm = Nothing
            objMisc = Nothing
        Catch objException As System.Exception
            dsData = Nothing
            dataAdapter = Nothing
            selectComm = Nothing
            objMisc = Nothing
            objMyException = objException
        End Try
        ' This runs on both paths, so the connection is closed whether or not a query failed,
        ' before any exception is raised.
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDBAccess = Nothing
        If Not objMyException Is Nothing Then
            ' The new message is the original text, a line break, then the class name and the
            ' failing method, e.g. "…" & vbCrLf & "dsPOAmendment:Fill". The original exception is
            ' not attached as the inner exception.
            Throw New System.ApplicationException(objMyException.Message & vbCrLf & TypeName(Me) & ":" & objMyException.TargetSite.Name)
        End If
        objMyException = Nothing
    End Function
    ''' <summary>
    ''' PONumber is used as the document ID, not the displayed number. It is matched against
    ''' PurchaseOrderID for the PO and RR flags and against RateContractID for the RC flag. Each
    ''' flag adds a header table (…V) and a line table.
    ''' </summary>
    Function GetVendorData(ByVal PONumber As String, ByVal IsAmendPO As Boolean, Optional ByVal IsAmendRC As Boolean = False, Optional ByVal IsAmendRR As Boolean = False) As DataSet
        Dim dataAdapter As New SqlDataAdapter
        Dim selectComm As New SqlCommand
        Dim dsData As New DataSet
        Dim objDBAccess As New DataBaseAccessSystem
        Dim objMisc As New dsMiscelleanous
        Dim dbConnection As SqlConnection
        Dim strSQL As String
        Dim objMyException As System.Exception = Nothing
        dbConnection = objDBAccess.dbConnection()

        Try
            If IsAmendPO = True Then
                strSQL = " SELECT cast(ComSuppMstr.SupplierID as varchar(50))as VendorId, ComSuppMstr.SupplierCode As VendorCode, ComSuppMstr.SupplierName As VendorName, cast(PurchaseOrder.AccountID as varchar(50))as AccountID,"
                strSQL += " cast(PurchaseOrder.PurchaseOrderID as varchar(50))as PurchaseOrderID , PurchaseOrder.AmendmentNo FROM PurchaseOrder INNER JOIN"
                strSQL += " ComSuppMstr ON PurchaseOrder.AccountID = ComSuppMstr.SupplierID"
                ' The header row comes from joining the order's AccountID to
                ' ComSuppMstr.SupplierID. An order whose account has no matching supplier row
                ' returns no header.
                strSQL = strSQL & " where PurchaseOrder.PurchaseOrderID = @PONumber "
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    ' The parameters are cleared before each query because the shared command
                    ' keeps the ones added for the previous query.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendPOV")
                End If

                strSQL = " SELECT cast(PurchaseOrder.PurchaseOrderID as varchar(50))as PurchaseOrderID, cast(PurchaseOrderProduct.ProductID  as varchar(50))as ProductID, "
                ' The Group By merges lines of the same product at the same landed cost and sums
                ' their quantity. Two lines of 5 and 3 at one cost become one row of 8, while two
                ' different costs stay as two rows.
                strSQL += " Sum(PurchaseOrderProduct.Quantity) as Quantity, PurchaseOrderProduct.LandedCost, Product.Code As productCode, Product.Name As ProductName, Code.Name as PhGroupName "
                strSQL += " FROM PurchaseOrder INNER JOIN "
                strSQL += " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN "
                strSQL += " Product ON PurchaseOrderProduct.ProductID = Product.ProductID "
                ' With the LEFT OUTER JOIN, a product line with no matching StandardID is still
                ' listed, with PhGroupName Null.
                strSQL += " LEFT OUTER JOIN Code ON PurchaseOrderProduct.StandardID = Code.CodeID "
                strSQL = strSQL & " Where PurchaseOrder.PurchaseOrderID = @PONumber "
                strSQL += " Group By PurchaseOrder.PurchaseOrderID, PurchaseOrderProduct.ProductID, "
                strSQL += " PurchaseOrderProduct.LandedCost, Product.Code, Product.Name, Code.Name "
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendPODetails")
                End If
            End If
            If IsAmendRC = True Then
                strSQL = " SELECT RateContract.RateContractID, RateContract.VendorID, ComSuppMstr.SupplierCode As VendorCode, ComSuppMstr.SupplierName "
                strSQL += " As VendorName, RateContract.AmendmentNo FROM RateContract INNER JOIN "
                strSQL += " ComSuppMstr ON RateContract.VendorID = ComSuppMstr.SupplierID "
                strSQL = strSQL & " where RateContract.RateContractID = @PONumber "
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRCV")
                End If

                strSQL = " SELECT Distinct RateContract.RateContractID, RateContractProduct.ProductID, Product.Code As ProductCode, "
                ' For rate contracts, MinQuantity is returned under the column name Quantity, so
                ' callers can read both detail tables the same way.
                strSQL += " Product.Name As ProductName, RateContractProduct.MinQuAntity As Quantity, RateContractProduct.LandedCost, Code.Name as PhGroupName "
                strSQL += " FROM RateContract INNER JOIN "
                strSQL += " RateContractProduct ON RateContract.RateContractID = RateContractProduct.RateContractID INNER JOIN "
                strSQL += " Product ON RateContractProduct.ProductID = Product.ProductID "
                strSQL += " LEFT OUTER JOIN Code ON RateContractProduct.StandardID = Code.CodeID "
                strSQL = strSQL & " where RateContract.RateContractID = @PONumber "
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRCDetails")
                End If
            End If
            If IsAmendRR = True Then
                ' The RR vendor comes from the Vendor table joined on AccountID, not from
                ' ComSuppMstr as for POs and contracts, so the column names match but the source
                ' differs.
                strSQL = " SELECT Vendor.VendorID, Vendor.Code As VendorCode, Vendor.Name As VendorName, PurchaseOrder.AccountID,"
                strSQL += " PurchaseOrder.PurchaseOrderID, PurchaseOrder.AmendmentNo FROM PurchaseOrder INNER JOIN "
                strSQL += " Vendor ON PurchaseOrder.AccountID = Vendor.AccountID "
                strSQL = strSQL & " where PurchaseOrder.PurchaseOrderID = @PONumber "
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRRV")
                End If

                ' The RR details are not grouped: each PurchaseOrderProduct line is its own row,
                ' and its PurchaseOrderProductID is returned with it.
                strSQL = " SELECT PurchaseOrder.PurchaseOrderID, PurchaseOrderProduct.PurchaseOrderProductID, PurchaseOrderProduct.ProductID, "
                strSQL += " PurchaseOrderProduct.Quantity, PurchaseOrderProduct.LandedCost, Product.Code As productCode, Product.Name As ProductName"
                strSQL += " FROM PurchaseOrder INNER JOIN"
                strSQL += " PurchaseOrderProduct ON PurchaseOrder.PurchaseOrderID = PurchaseOrderProduct.PurchaseOrderID INNER JOIN"
                strSQL += " Product ON PurchaseOrderProduct.ProductID = Product.ProductID"
                strSQL = strSQL & " where PurchaseOrder.PurchaseOrderID = @PONumber"
                With selectComm
                    .CommandType = CommandType.Text
                    .CommandText = strSQL
                    .Connection = dbConnection
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PONumber", If(PONumber, ""))
                End With
                If Not IsNothing(selectComm.Connection) Then
                    dataAdapter.SelectCommand = selectComm
                    dataAdapter.Fill(dsData, "AmendRRDetail")
                End If
            End If
            ' Cleanup and error handling mirror GetData: the result is set only on success, the
            ' connection is closed on both paths, and failures come back as an
            ' ApplicationException naming this class.
            GetVendorData = dsData
            dsData = Nothing
            dataAdapter = Nothing
            selectComm = Nothing
            objMisc = Nothing
        Catch objException As System.Exception
            dsData = Nothing
            dataAdapter = Nothing
            selectComm = Nothing
            objMisc = Nothing
            objMyException = objException
        End Try
        If dbConnection.State = ConnectionState.Open Then
            dbConnection.Close()
        End If
        dbConnection = Nothing
        objDBAccess = Nothing
        If Not objMyException Is Nothing Then
            Throw New System.ApplicationException(objMyException.Message & vbCrLf & TypeName(Me) & ":" & objMyException.TargetSite.Name)
        End If
        objMyException = Nothing
    End Function
End Class
