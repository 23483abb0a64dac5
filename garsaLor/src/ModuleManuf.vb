' Looks up landed costs for purchase and stock records on SQL Server, and one function also writes
' per-account cost rows into GrnAnalysis. The first three functions run on the caller's connection
' and transaction, so their reads and the insert commit or roll back with the caller's work. The
' last one reuses a SqlCommand built by the caller and changes only its text and one parameter.
' Every function catches any failure and rethrows it as an ApplicationException whose message ends
' with "Module1:" and the name of the method where the original exception arose.
Imports System.Data.SqlClient

Module ModuleManuf


    ''' <summary>
    ''' Returns the LandedCost of the PurchaseOrderProduct row that matches both the order and the
    ''' product, or 0 when no row matches. A null ID is sent as an empty string, not DBNull.
    ''' </summary>
    Public Function GetTotalLandedCost(ByRef objConn As SqlConnection, ByRef sqltrans As SqlTransaction, ByVal tstrProductID As String, ByVal tstrPOID As String, ByVal tdblAppQty As Double) As Double

        Dim objDataSet As New DataSet
        Dim strSql As String
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim m_Exception As Exception
        m_Exception = Nothing

        Try

            strSql = "Select LandedCost from PurchaseOrderProduct where PurchaseOrderID=@PurchaseOrderID"
            strSql = strSql + " And ProductID =@ProductID"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPOID, ""))
                .Parameters.AddWithValue("@ProductID", If(tstrProductID, ""))
            End With
            ' Without a connection the adapter is never filled, so the Tables(0) lookup below
            ' throws and the caller gets an ApplicationException instead of 0.
            If IsNothing(sqlcmd.Connection) = False Then
                da.SelectCommand = sqlcmd
                da.Fill(objDataSet, "ReasonData")
            End If
            If (objDataSet.Tables(0).DefaultView.Count > 0) Then
                ' The cell comes back as Object and is converted to Double on assignment, so a
                ' DBNull LandedCost fails here and is rethrown like any other error.
                GetTotalLandedCost = objDataSet.Tables(0).DefaultView.Item(0).Item("LandedCost")
            Else
                GetTotalLandedCost = 0
            End If
            objDataSet = Nothing
            sqlcmd = Nothing
            da = Nothing

        Catch ex As Exception

            objDataSet = Nothing
            sqlcmd = Nothing
            da = Nothing
            m_Exception = ex

        End Try

        ' Throw the exception to the parent
        If Not (m_Exception Is Nothing) Then
            Throw New ApplicationException(m_Exception.Message + vbNewLine + "Module1" + ":" + m_Exception.TargetSite.Name)
        Else
            m_Exception = Nothing
        End If

    End Function

    ''' <summary>
    ''' Follows the same pattern as GetTotalLandedCost, but reads LandedRate from the StockPurchase
    ''' rows under the given order whose Stock row carries the given ProductArID. It returns the
    ''' first row's rate, or 0 when nothing matches.
    ''' </summary>
    Public Function GetTotalLandedCostGRNApp(ByRef objConn As SqlConnection, ByRef sqltrans As SqlTransaction, ByVal tstrProductID As String, ByVal tstrPOID As String, ByVal tdblAppQty As Double, ByVal strProductArID As String) As Double

        Dim objDataSet As New DataSet
        Dim strSql As String
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim m_Exception As Exception
        m_Exception = Nothing

        Try

            strSql = "select LandedRate from StockPurchase "
            strSql = strSql & " inner join stock on stock.StockID=StockPurchase.StockID"
            strSql = strSql & " where PurchaseOrderID=@PurchaseOrderID"
            strSql = strSql & " and stock.ProductarID=@ProductArID"
            With sqlcmd
                .Connection = objConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = sqltrans
                .Parameters.AddWithValue("@PurchaseOrderID", If(tstrPOID, ""))
                .Parameters.AddWithValue("@ProductArID", If(strProductArID, ""))
            End With
            If IsNothing(sqlcmd.Connection) = False Then
                da.SelectCommand = sqlcmd
                da.Fill(objDataSet, "ReasonData")
            End If
            If (objDataSet.Tables(0).DefaultView.Count > 0) Then
                GetTotalLandedCostGRNApp = objDataSet.Tables(0).DefaultView.Item(0).Item("LandedRate")
            Else
                GetTotalLandedCostGRNApp = 0
            End If
            objDataSet = Nothing
            sqlcmd = Nothing
            da = Nothing

        Catch ex As Exception

            objDataSet = Nothing
            sqlcmd = Nothing
            da = Nothing
            m_Exception = ex

        End Try

        ' Throw the exception to the parent
        If Not (m_Exception Is Nothing) Then
            Throw New ApplicationException(m_Exception.Message + vbNewLine + "Module1" + ":" + m_Exception.TargetSite.Name)
        Else
            m_Exception = Nothing
        End If

    End Function

    ''' <summary>
    ''' Runs four steps on one command: find the ProductAr's GRN document, read its stock
    ''' in-quantity, insert per-account cost shares into GrnAnalysis, then return the total share.
    ''' </summary>
    Public Function GetLandedCostforPGRN(ByRef objConn As SqlConnection, ByRef sqltrans As SqlTransaction, ByVal strProductArID As String) As Double

        Dim m_Exception As Exception
        m_Exception = Nothing
        Dim sqlcmd As New SqlClient.SqlCommand
        Dim strSql As String
        Dim GRNDocID As String
        Dim InQuantity As Double
        Try

            'To Get the GRN Doc ID from the Product ar id 
            strSql = " SELECT ProductAr.GRNDocumentID from ProductAr "
            strSql = strSql & " WHERE (ProductArID =@ProductArID)"
            With sqlcmd
                .CommandText = strSql
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@ProductArID", If(strProductArID, ""))
                ' If no ProductAr row matches, ExecuteScalar yields Nothing and ToString throws,
                ' so the failure surfaces before anything is inserted.
                GRNDocID = .ExecuteScalar.ToString()
            End With

            ' The @ProductArID parameter added for the previous query is still on the command and
            ' binds here as well. A null quantity is read as 0.
            strSql = " SELECT isnull(Inquantity,0) from Stock "
            strSql = strSql & " WHERE (ProductArID =@ProductArID)"
            With sqlcmd
                .CommandText = strSql
                .Connection = objConn
                .Transaction = sqltrans
                InQuantity = .ExecuteScalar
            End With


            'Inserting all the rows of grnanalysis table into GRNANALYSIS table , with divided by the quanatity

            strSql = " Insert into GrnAnalysis "
            ' There is no column list, so GrnAnalysis must take a new id, then DocumentID,
            ' StockPurchaseID, AccountID and Value in that order. One row is produced for each
            ' account, document and stock purchase group.
            strSql = strSql & " SELECT NEWID(),tbl.* from"
            strSql = strSql & " (select stock.DocumentID,StockPurchase.StockPurchaseID ,"
            ' InQuantity is written into the SQL text in the invariant culture, so 12.5 never
            ' appears as 12,5. Example: rates 5 and 2 with out-quantities 4 and 10, over an
            ' in-quantity of 20, give 20/20 + 20/20 = 2.
            strSql = strSql & " GrnAnalysis.AccountID, Sum((isnull(ProductAr.LandedRate,0) * isnull(ProcessDC.OutQuantity,0))/ " & InQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") as Value "
            strSql = strSql & " from ProductAr"
            strSql = strSql & " inner join ProcessDC ON ProductAr.ProductArID = ProcessDC.ProductArID "
            strSql = strSql & " inner join stock ON stock.ProductArID=ProductAr.ProductArID "
            strSql = strSql & " inner join StockPurchase ON StockPurchase.StockID= stock.StockID "
            strSql = strSql & " inner join GrnAnalysis ON GrnAnalysis.StockPurchaseID=StockPurchase.StockPurchaseID "
            strSql = strSql & " WHERE (ProcessDC.DocumentID =@GRNDocID) "
            strSql = strSql & " group by GrnAnalysis.AccountID,stock.DocumentID,StockPurchase.StockPurchaseID)tbl"
            With sqlcmd
                .CommandText = strSql
                .Connection = objConn
                .Transaction = sqltrans
                .Parameters.AddWithValue("@GRNDocID", GRNDocID)
                .ExecuteNonQuery()
            End With

            ' Computes the same per-line sum as the insert, but over ProcessDC rows alone. The
            ' outer isnull gives 0 when the document has no lines.
            strSql = " Select isnull( Sum((isnull(ProductAr.LandedRate,0) * isnull(ProcessDC.OutQuantity,0))/ " & InQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture) & "),0) as Value"
            strSql = strSql & " from ProductAr inner join ProcessDC ON ProductAr.ProductArID = ProcessDC.ProductArID"
            strSql = strSql & " WHERE (ProcessDC.DocumentID =@GRNDocID)"
            With sqlcmd
                .CommandText = strSql
                .Connection = objConn
                .Transaction = sqltrans
                GetLandedCostforPGRN = .ExecuteScalar()
            End With

        Catch ex As Exception

            sqlcmd = Nothing
            m_Exception = ex

        End Try

        ' Throw the exception to the parent
        If Not (m_Exception Is Nothing) Then
            Throw New ApplicationException(m_Exception.Message + vbNewLine + "Module1" + ":" + m_Exception.TargetSite.Name)
        Else
            m_Exception = Nothing
        End If

    End Function

    ''' <summary>
    ''' Uses the caller's command with its connection and transaction as they are, changing only
    ''' CommandText and one parameter.
    ''' </summary>
    Public Function GetTotalLandedCostForSTMS(ByVal sqlCmd As SqlCommand, ByVal strProductArID As String) As Double
        Dim m_exception As Exception = Nothing
        Dim strSql As String
        Dim prmProductArID As SqlParameter
        Try

            ' Each StockPurchase row of the ProductAr's own GRN stock adds LandedRate plus
            ' CenvatRate, with a null CenvatRate counted as 0. Example: rows 10+1 and 12+null sum
            ' to 23, and no rows give 0.
            strSql = " SELECT isnull(Sum(StockPurchase.LandedRate+isnull(StockPurchase.CenvatRate,0)),0) as LandedRate"
            strSql = strSql & " FROM ProductAr "
            strSql = strSql & " INNER JOIN Stock ON "
            strSql = strSql & " ProductAr.ProductArID = Stock.ProductArID "
            strSql = strSql & " AND ProductAr.GRNDocumentID = Stock.DocumentID "
            strSql = strSql & " INNER JOIN StockPurchase ON "
            strSql = strSql & " Stock.StockID = StockPurchase.StockID"
            strSql = strSql & " WHERE (ProductAr.ProductArID =@STMSProductArID)"
            With sqlCmd
                .CommandText = strSql
                prmProductArID = .Parameters.AddWithValue("@STMSProductArID", If(strProductArID, ""))
                Try
                    GetTotalLandedCostForSTMS = .ExecuteScalar
                Finally
                    ' Removing the parameter in Finally leaves the caller's command without
                    ' @STMSProductArID even when the query fails, so the command can be passed in
                    ' again.
                    .Parameters.Remove(prmProductArID)
                End Try
            End With

        Catch ex As Exception
            ' sqlCmd is ByVal, so this only drops the local reference.
            sqlCmd = Nothing
            m_exception = ex
        End Try
        If Not (m_exception Is Nothing) Then
            Throw New ApplicationException(m_exception.Message + vbNewLine + "Module1" + ":" + m_exception.TargetSite.Name)
        Else
            m_exception = Nothing
        End If

    End Function

End Module
