' Loads lookup data for quotation screens and closes purchase indents. Each Fill method gets a
' connection from DataBaseAccessSystem, runs parameterized SELECTs into a new DataSet, closes the
' connection and returns the DataSet. Doc_Status_Update does its updates inside one transaction on
' such a connection. Every method catches any exception, finishes cleanup, then rethrows it as an
' ApplicationException, so callers see only that type. The IDs chain: Fillcombo returns
' PurchaseChargeID values that FillFormula filters on, and FillFormula returns
' PurchaseChargeFormulaID values that FillPFormula filters on.
Imports System.Data.SqlClient
Public Class dsQuotationDetails
    ''' <summary>
    ''' A fixed PurchaseCharge ID that Fillcombo leaves out of the charge list; since the field is
    ''' public and per instance, reassigning it changes which charge is hidden.
    ''' </summary>
    Public hcv_BasicCharge As String = "445EA474-C95B-11D7-9313-0050BA8C68AC"

    ''' <summary>
    ''' Returns one DataSet with two tables: "TaxForm" holds Code rows of the given CodeTypeID, and
    ''' "PurchaseCharge" holds the company's charges in the given tax category. IDs are cast to
    ''' varchar(50), so each ID column holds strings.
    ''' </summary>
    Public Function Fillcombo(ByVal strTaxFormCatagory As String, ByVal strCompanyID As String, ByVal strPurchaseTaxes As String) As DataSet
        Dim dsAdap As New SqlDataAdapter
        Dim dsCom As New SqlCommand
        Dim ds As New DataSet
        Dim cn As SqlConnection
        Dim objDB As New DataBaseAccessSystem
        cn = objDB.dbConnection
        Dim objDS As DataSet
        Dim objEx As Exception = Nothing
        Try
            Dim StrSql As String
            StrSql = "SELECT cast(CodeID as varchar(50)) as CodeId,Name FROM Code"
            StrSql = StrSql + " WHERE CodeTypeID=@CodeTypeID "
            StrSql = StrSql & "ORDER BY NAME"
            With dsCom
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = cn
                .Parameters.Clear()
                ' A Nothing argument is bound as an empty string, because AddWithValue cannot
                ' infer a type from Nothing.
                .Parameters.AddWithValue("@CodeTypeID", If(strTaxFormCatagory, ""))
            End With
            If Not IsNothing(dsCom.Connection) Then
                dsAdap.SelectCommand = dsCom
                dsAdap.Fill(ds, "TaxForm")
            End If
            ' The second query reuses the same command and adapter, and Fill adds its rows to the
            ' same DataSet under a new table name.
            StrSql = "SELECT code,name,cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID ,Basis,isAdd FROM PurchaseCharge "
            StrSql = StrSql & " WHERE PurchaseCharge.CompanyID = @CompanyID "
            ' Leaves out charges whose Basis is 'S' and the charge in hcv_BasicCharge.
            StrSql = StrSql & " and TaxCatg =@TaxCatg And Basis<>'S' And PurchaseChargeID<>@BasicCharge "
            StrSql = StrSql & "ORDER BY NAME"
            With dsCom
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = cn
                ' Clearing here drops @CodeTypeID from the first query before this query's three
                ' parameters are added.
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@TaxCatg", If(strPurchaseTaxes, ""))
                .Parameters.AddWithValue("@BasicCharge", If(hcv_BasicCharge, ""))
            End With
            If Not IsNothing(dsCom.Connection) Then
                dsAdap.SelectCommand = dsCom
                dsAdap.Fill(ds, "PurchaseCharge")
            End If
        Catch ex As Exception
            ' The exception is only stored so that the cleanup below runs on both success and
            ' failure; it is rethrown after the connection is closed.
            objEx = ex
        End Try
        objDS = ds
        ds = Nothing
        dsCom = Nothing
        dsAdap = Nothing
        ' Fill leaves the connection in the state it found it, so this closes it only if it was
        ' already open.
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing
        objDB = Nothing
        If Not objEx Is Nothing Then
            ' Only the message survives the rewrap, plus this class's name and the name of the
            ' method that threw. That method may be inside SqlClient rather than here, and the
            ' original type and stack trace are dropped.
            Throw New System.ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
        Return objDS
    End Function
    ''' <summary>
    ''' Returns the formula rows of one purchase charge, ordered by name, in a table named
    ''' "Formula".
    ''' </summary>
    Public Function FillFormula(ByVal strCharge As String) As DataSet
        Dim dsAdap As New SqlDataAdapter
        Dim dsCom As New SqlCommand
        Dim ds As New DataSet
        Dim cn As SqlConnection
        Dim objDB As New DataBaseAccessSystem
        cn = objDB.dbConnection
        Dim objDS As DataSet
        Dim objEx As Exception = Nothing
        Try
            Dim StrSql As String
            StrSql = "Select cast(PurchasechargeID as varchar(50)) as PurchasechargeID,cast(PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID,code,Name from PurchaseChargeFormula"
            StrSql = StrSql & " where PurchaseChargeID= @PurchaseChargeID "
            StrSql = StrSql & "ORDER BY NAME"
            With dsCom
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = cn
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseChargeID", If(strCharge, ""))
            End With
            If Not IsNothing(dsCom.Connection) Then
                dsAdap.SelectCommand = dsCom
                dsAdap.Fill(ds, "Formula")
            End If
        Catch ex As Exception
            objEx = ex
        End Try
        objDS = ds
        ds = Nothing
        dsCom = Nothing
        dsAdap = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing
        objDB = Nothing
        If Not objEx Is Nothing Then
            Throw New System.ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
        Return objDS
    End Function
    ''' <summary>
    ''' Returns the base rows of one formula, each naming a BasePurchaseChargeID and an IsADD flag.
    ''' The table is also named "Formula" and has no ORDER BY, so row order is up to the server.
    ''' </summary>
    Public Function FillPFormula(ByVal strFormulaId As String) As DataSet
        Dim dsAdap As New SqlDataAdapter
        Dim dsCom As New SqlCommand
        Dim ds As New DataSet
        Dim cn As SqlConnection
        Dim objDB As New DataBaseAccessSystem
        cn = objDB.dbConnection
        Dim objDS As DataSet
        Dim objEx As Exception = Nothing
        Try
            Dim StrSql As String
            StrSql = "SELECT cast(PurchaseChargeFormulaBaseID as varchar(50)) as PurchaseChargeFormulaBaseID,cast(PurchaseChargeFormulaID as varchar(50)) as PurchaseChargeFormulaID ,cast(BasePurchaseChargeID as varchar(50)) as BasePurchaseChargeID, "
            StrSql = StrSql + "  IsADD FROM PurchaseChargeFormulaBase "
            StrSql = StrSql & "WHERE PurchaseChargeFormulaID = @PurchaseChargeFormulaID"
            With dsCom
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Connection = cn
                .Parameters.Clear()
                .Parameters.AddWithValue("@PurchaseChargeFormulaID", If(strFormulaId, ""))
            End With
            If Not IsNothing(dsCom.Connection) Then
                dsAdap.SelectCommand = dsCom
                dsAdap.Fill(ds, "Formula")
            End If
        Catch ex As Exception
            objEx = ex
        End Try
        objDS = ds
        ds = Nothing
        dsCom = Nothing
        dsAdap = Nothing
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing
        objDB = Nothing
        If Not objEx Is Nothing Then
            Throw New System.ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
        Return objDS
    End Function

    ''' <summary>
    ''' Marks each product row in table 1 as Closed, then closes their indent, all in one
    ''' ReadCommitted transaction. Either every update commits or none does. It returns a success
    ''' message; any failure is rethrown.
    ''' </summary>
    Public Function Doc_Status_Update(ByVal DsStatusUpdate As DataSet, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYear As String, ByVal gstrUserName As String, ByVal dtdate As DateTime, ByVal gstrIsHOF As String, ByVal HOCode As String, Optional ByVal Deleterow As String = "") As String
        Dim strResult As String
        Dim objEx As Exception = Nothing
        Dim cmd As New SqlCommand
        Dim cn As SqlConnection
        Dim objdbacsys As New DataBaseAccessSystem
        Dim objDsMiscelleanous As New dsMiscelleanous
        Dim strTempNumber As String
        Dim dr As DataRow = Nothing
        cn = objdbacsys.dbConnection
        Dim trns As SqlTransaction
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' that is already open.
        trns = cn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            ' When table 1 is empty the loop is skipped, dr stays Nothing, and the indent ID is
            ' taken from table 0 further down.
            If DsStatusUpdate.Tables(1).Rows.Count <> 0 Then
                For Each dr In DsStatusUpdate.Tables(1).Rows
                    strTempNumber = ""
                    ' Assigning a DBNull here throws, which rolls back every update made so far.
                    strTempNumber = dr("PurchaseIndentProductID")
                    Dim strSqlindentProductstatus As String = " Update PurchaseIndentProduct set Status = 'Closed' where "
                    strSqlindentProductstatus = strSqlindentProductstatus & " PurchaseIndentProduct.PurchaseIndentProductID in(@PurchaseIndentProductID) And "
                    strSqlindentProductstatus = strSqlindentProductstatus & " PurchaseIndentProduct.ProductID =  @ProductID"
                    With cmd
                        .Connection = cn
                        .CommandType = CommandType.Text
                        .CommandText = strSqlindentProductstatus
                        .Parameters.Clear()
                        ' Mid strips the first and last character: for "'AB12'" (6 chars), Mid(s,
                        ' 2, 4) gives "AB12". A value shorter than 2 chars gives a negative
                        ' length, which throws and rolls everything back. The one bound value
                        ' makes IN act as an equality test.
                        .Parameters.AddWithValue("@PurchaseIndentProductID", (Mid(strTempNumber, 2, Len(strTempNumber) - 2)))
                        .Parameters.AddWithValue("@ProductID", dr("ProductID"))
                        ' Every command on this connection must carry the pending transaction, or
                        ' SqlCommand refuses to execute.
                        .Transaction = trns
                        .ExecuteNonQuery()
                    End With
                Next
            End If
            Dim strSqlindentstatus As String = " Update PurchaseIndent set Status = 'Closed' where "
            strSqlindentstatus = strSqlindentstatus & " PurchaseIndent.PurchaseIndentID = @PurchaseIndentID"
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = strSqlindentstatus
                .Parameters.Clear()
                ' Reads the indent ID from the last product row the loop visited, or from table 0
                ' when table 1 has no rows; all product rows are taken to belong to the same indent.
                If dr Is Nothing Then dr = DsStatusUpdate.Tables(0).Rows(0)
                .Parameters.AddWithValue("@PurchaseIndentID", dr("PurchaseIndentID"))
                .Transaction = trns
                .ExecuteNonQuery()
            End With
            ' The commit comes only after the last update, so a failure in any row also undoes the
            ' indent update.
            trns.Commit()
            strResult = "Document Closed  Successfully"
            objDsMiscelleanous = Nothing
            cmd = Nothing
            trns = Nothing
        Catch ex As Exception
            strResult = "ERROR : " & ex.Message
            Try
                ' A failed rollback, for example on a broken connection, is swallowed so the
                ' original exception is still the one reported.
                trns.Rollback()
            Catch
            End Try
            objDsMiscelleanous = Nothing
            cmd = Nothing
            trns = Nothing
            objEx = ex
        End Try
        ' Runs after either the commit or the rollback, so the connection is released on both
        ' paths before any rethrow.
        If cn.State = ConnectionState.Open Then cn.Close()
        cn = Nothing
        objdbacsys = Nothing
        If Not objEx Is Nothing Then
            Throw New System.ApplicationException(objEx.Message & vbCrLf & TypeName(Me) & ":" & objEx.TargetSite.Name)
        End If
        objEx = Nothing
        Return strResult
    End Function
End Class
