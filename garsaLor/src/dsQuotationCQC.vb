''' <summary>
''' Reads product types and products into DataSets, loads quotation rows for CQC through the
''' MyQuotationCQC1 stored procedure, and writes CQC documents for selected products. Each public
''' method gets its own connection from DataBaseAccessSystem, closes it before returning, and
''' rethrows any caught error as an ApplicationException that carries the message, the class name
''' and the name of the failing method. InsertCQC does all its writes in one ReadCommitted
''' transaction. For each row of the RowData table it filters the Details quotations by ProductID,
''' inserts a Document row, a ProductCQC row and one ProductCQCQuotation row per matching quotation,
''' then marks quotations and inquiry products 'CQC'. UpdateQuotation is its private helper and must
''' receive the same connection and transaction, so that its updates commit or roll back with the
''' rest.
''' </summary>
Public Class dsQuotationCQC
    ''' <summary>
    ''' Returns ProductTypeID, Code and Name from ProductType, ordered by Name. A blank or
    ''' whitespace-only ID returns every type, and any other value adds a parameterised WHERE on
    ''' that one ID. ProductTypeID is cast to varchar(50) so callers get it as text rather than as a
    ''' GUID.
    ''' </summary>
    Public Function GetProductType(ByVal strProductTypeID As String) As DataSet
        Dim ObjConn As SqlClient.SqlConnection
        Dim ObjDA As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDB As DataBaseAccessSystem
        Dim ds As New DataSet
        Dim Resultds As DataSet
        Dim ObjException As Exception
        Dim strSQL As String
        ObjDB = New DataBaseAccessSystem
        ObjConn = ObjDB.dbConnection()
        ' The error is held here instead of being thrown at once, so the connection is closed
        ' first and the exception is then rethrown in one place.
        ObjException = Nothing
        Try
            strSQL = " select cast(ProductTypeID as varchar(50)) as ProductTypeID,Code ,Name  from ProductType "

            ' Trim makes "   " count as blank. GetProduct compares without Trim, so there a
            ' whitespace value is sent as a filter.
            If Not Trim(strProductTypeID) = "" Then
                strSQL = strSQL & " WHERE ProductTypeID=@ProductTypeID"
                ObjCmd.Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
            End If

            ' ORDER BY is appended after the optional WHERE so the clauses stay in valid SQL order
            ' either way.
            strSQL = strSQL & " ORDER BY Name"
            With ObjCmd
                .Connection = ObjConn
                .CommandText = strSQL
                .CommandType = CommandType.Text
            End With
            ' Fill runs only when a connection object was supplied. Without one, the method
            ' returns an empty DataSet with no tables.
            If Not IsNothing(ObjCmd.Connection) Then
                ObjDA.SelectCommand = ObjCmd
                ObjDA.Fill(ds)
            End If
        Catch ex As Exception
            ObjException = ex
        End Try
        ' The DataSet is captured even after a failure, but the throw below means callers only
        ' receive it on success.
        Resultds = ds
        ' Closing is conditional because the connection may not be open. A DataAdapter's Fill
        ' leaves a connection in the state it found it.
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        ObjDB = Nothing
        If Not ObjException Is Nothing Then
            ' The new message is the original text, a line break, then "dsQuotationCQC:" and
            ' TargetSite.Name. That name is the method that raised the original error, which may
            ' be a data-provider method rather than this one. Only this text is carried over to
            ' the caller.
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
        Return Resultds
    End Function

    ''' <summary>
    ''' With a type ID, returns that type's products ordered by Name. With an empty string, returns
    ''' all products and adds no ORDER BY. In VB a Nothing string compares equal to "", so Nothing
    ''' also takes the all-products branch.
    ''' </summary>
    Public Function GetProduct(ByVal strProductTypeID As String) As DataSet
        Dim ObjConn As SqlClient.SqlConnection
        Dim ObjDA As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDB As DataBaseAccessSystem
        Dim ds As New DataSet
        Dim Resultds As DataSet
        Dim ObjException As Exception
        Dim strSQL As String
        ObjDB = New DataBaseAccessSystem
        ObjConn = ObjDB.dbConnection()
        ObjException = Nothing
        Try
            ' The test is untrimmed: a value of " " takes the filtered branch and is sent as
            ' @ProductTypeID.
            If strProductTypeID <> "" Then
                strSQL = " select cast(ProductID as varchar(50)) as ProductID,Code,Name from Product where ProductTypeID = @ProductTypeID order by Name"
                ObjCmd.Parameters.AddWithValue("@ProductTypeID", strProductTypeID)
            Else
                strSQL = " select cast(ProductID as varchar(50)) as ProductID,Code,Name from Product"
            End If

            With ObjCmd
                .CommandType = CommandType.Text
                .Connection = ObjConn
                .CommandText = strSQL
            End With

            If Not IsNothing(ObjCmd.Connection) Then
                ObjDA.SelectCommand = ObjCmd
                ObjDA.Fill(ds)
            End If

        Catch ex As Exception
            ObjException = ex
        End Try
        Resultds = ds
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        ObjDB = Nothing
        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
        Return Resultds
    End Function
    ''' <summary>
    ''' Runs the stored procedure MyQuotationCQC1 and returns its rows in a table named
    ''' "IndentProducts". The location sent depends on the ViewAllLocation setting, and the
    ''' procedure runs with no command timeout.
    ''' </summary>
    Public Function OpenQuotation(ByVal strFilter As String, _
                                  ByVal strProducttypeId As String, _
                                  ByVal strCompanyID As String, _
                                  ByVal strLocationID As String, _
                                  ByVal strLoginDate As Date) As DataSet

        Dim ObjConn As SqlClient.SqlConnection
        Dim ObjDA As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDB As New DataBaseAccessSystem
        Dim ObjDs As DataSet
        Dim dsParameterSetting As New dsMiscelleanous
        Dim Resultds As DataSet
        Dim ObjException As Exception
        ObjDs = New DataSet
        ObjConn = ObjDB.dbConnection
        ObjException = Nothing
        Try
            With ObjCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = "MyQuotationCQC1"
                .Connection = ObjConn
                ' The product type, company and login date are passed as given. Only the location
                ' is transformed on the next line.
                .Parameters.Add(New SqlClient.SqlParameter("@ProdTypeID", strProducttypeId))
                .Parameters.Add(New SqlClient.SqlParameter("@CompanyID", strCompanyID))
                ' If the ViewAllLocation parameter is "Y", the single character "%" is sent.
                ' Otherwise braces are stripped, so "{1A2B}" becomes "1A2B". IIf evaluates both
                ' branches, so the Replace calls run in either case.
                .Parameters.Add(New SqlClient.SqlParameter("@LocationID", IIf(dsParameterSetting.getParameterValue("ViewAllLocation") = "Y", "%", Replace(Replace(strLocationID, "{", ""), "}", ""))))
                .Parameters.Add(New SqlClient.SqlParameter("@LoginDate", strLoginDate))
                ' A CommandTimeout of 0 lets the stored procedure run without a time limit.
                .CommandTimeout = 0

                If Not IsNothing(ObjCmd.Connection) Then
                    ObjDA.SelectCommand = ObjCmd
                    ' The table is named explicitly, so callers can read it as "IndentProducts" or
                    ' as table 0.
                    ObjDA.Fill(ObjDs, "IndentProducts")
                End If
            End With

            ' The reference is copied before ObjDs is cleared, so clearing the local variable does
            ' not affect the DataSet returned.
            Resultds = ObjDs
            ObjDA.Dispose()
            ObjCmd.Dispose()
            ObjDs = Nothing
        Catch ex As Exception
            ' On failure Resultds stays unassigned, but the rethrow below means it is never
            ' returned.
            ObjDA.Dispose()
            ObjCmd.Dispose()
            ObjDs = Nothing
            ObjException = ex
        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        ObjDB = Nothing

        If Not ObjException Is Nothing Then
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing

        Return Resultds
    End Function
    ''' <summary>
    ''' For each RowData row that has matching Details quotations, it creates one CQC document and
    ''' returns "Updated Successfully." followed by a "Document Number: ..." line per document. It
    ''' returns Nothing when no row matched. Code mixes Tables("RowData") with Tables(0) and
    ''' Tables("Details") with Tables(0), and Rows(i) with DefaultView.Item(i). This only lines up
    ''' when each named table is the first in its DataSet and the RowData view is unsorted and
    ''' unfiltered.
    ''' </summary>
    Public Function InsertCQC(ByVal dsRowNo As DataSet, ByVal madoQuotations As DataSet, ByVal CQCSchemaRS As DataSet, ByVal CompanyID As String, _
                              ByVal LocationID As String, ByVal LOBID As String, ByVal CQC As String, ByVal FinancialYearID As String, _
                              ByVal dtLoginDate As Date, ByVal BOOK_ID As String, ByVal CompanyCurrencyID As String, ByVal ExchangeRate As String, ByVal strUserID As String) As String

        Dim ObjConn As SqlClient.SqlConnection
        Dim ObjDA As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjDB As DataBaseAccessSystem
        Dim strFault As String
        Dim ObjDs As New DataSet
        Dim dt As New DataSet
        Dim ObjException As Exception
        Dim ObjDsMisc As New dsMiscelleanous
        Dim SqlTrans As SqlClient.SqlTransaction
        Dim RowCtr As Integer
        Dim QtnRowCtr As Integer
        Dim EnterDocID As String
        Dim NewPurchaseCQCID As String
        Dim ErrorStatus As Integer
        Dim QtnIDs As String
        Dim InqIDs As String
        Dim InqRowCtr As Integer
        Dim NewStockCQCQtnID As String
        Dim CQCDocNo As String
        Dim strMessage As String
        Dim strSQL As String
        ObjDB = New DataBaseAccessSystem
        ObjConn = ObjDB.dbConnection()
        ' BeginTransaction needs an open connection, so dbConnection must return one already open.
        ' Every command below joins this transaction, so one failure undoes all rows.
        SqlTrans = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        ObjException = Nothing
        Try
            For RowCtr = 0 To dsRowNo.Tables("RowData").Rows.Count - 1
                If madoQuotations.Tables("Details").Rows.Count > 0 Then
                    ' The filter stays on the caller's Details view. The inner loop's
                    ' Tables(0).DefaultView enumerates exactly these filtered rows, provided
                    ' Details is table 0.
                    madoQuotations.Tables("Details").DefaultView.RowFilter = "ProductID='" & dsRowNo.Tables("RowData").Rows(RowCtr).Item("ProductID") & "'"
                    ' A product with no matching quotations is skipped entirely: no document is
                    ' created, no number is taken and no message line is added.
                    If madoQuotations.Tables("Details").DefaultView.Count > 0 Then
                        QtnIDs = dsRowNo.Tables("RowData").Rows(RowCtr).Item("QuotationIDs")
                        'Call GetNewDocID to enter the records in Document Table
                        NewPurchaseCQCID = ObjDsMisc.GetNewID(ObjConn, SqlTrans)
                        ' Two fresh IDs are taken inside the transaction. NewPurchaseCQCID keys
                        ' the ProductCQC row and EnterDocID keys the Document row that it
                        ' references.
                        EnterDocID = ObjDsMisc.GetNewID(ObjConn, SqlTrans)
                        ' One document number is drawn per product. It is written to both
                        ' DocumentNumber and UserDocumentNumber.
                        CQCDocNo = ObjDsMisc.Get_Doc_ID(ObjConn, SqlTrans, CompanyID, LocationID, "CQC", FinancialYearID, dtLoginDate, BOOK_ID, "", "")
                        ' strMessage starts as Nothing, which VB's & treats as "", so the first
                        ' line needs no special case.
                        strMessage = strMessage & "Document Number: " & CQCDocNo & vbCrLf

                        ' Values follow the column list order. Each optional ID is trimmed and has
                        ' its quotes doubled, and a blank ID becomes NULL: " " gives Null, and
                        ' "ab'c" gives 'ab''c'.
                        strSQL = " INSERT INTO Document([DocumentID], [CompanyID], [LocationID], [LOBID], " & _
                                " [YearID], [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber], " & _
                                " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks], " & _
                                "[PreparedBy], [ApprovedBy], [IssuedBy]) VALUES("
                        '[DocumentID] - UniqueIdentifier, Not Null
                        strSQL = strSQL & "  '" & EnterDocID & "'"

                        '[CompanyID] - UniqueIdentifier, Null
                        strSQL = strSQL & ",  " & IIf(Not (Trim(CompanyID) = ""), "'" & Trim(Replace(CompanyID, "'", "''")) & "'", "Null")
                        '[LocationID] - UniqueIdentifier, Null
                        strSQL = strSQL & ",  " & IIf(Not (Trim(LocationID) = ""), "'" & Trim(Replace(LocationID, "'", "''")) & "'", "Null")
                        '[LOBID] - UniqueIdentifier, Null
                        strSQL = strSQL & ",  " & IIf(Not (Trim(LOBID) = ""), "'" & Trim(Replace(LOBID, "'", "''")) & "'", "Null")
                        '[YearID] - UniqueIdentifier, Null
                        strSQL = strSQL & ",  " & IIf(Not (Trim(FinancialYearID) = ""), "'" & Trim(Replace(FinancialYearID, "'", "''")) & "'", "Null")

                        '[DocumentType] - VarChar(4), Null
                        strSQL = strSQL & ",  'CQC', Null"
                        '[DocumentDate] - DateTime, Not Null
                        strSQL = strSQL & ",  '" & dtLoginDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                        '[DocumentNumber] - VarChar(25), Not Null
                        strSQL = strSQL & ",  '" & CQCDocNo & "'"
                        '[UserDocumentNumber] - VarChar(25), Not Null
                        strSQL = strSQL & ",  '" & CQCDocNo & "'"
                        '[DueDate] - DateTime, Null
                        '[ReconcilationDate] - DateTime, Null
                        '[CurrencyID] - UniqueIdentifier, Null
                        strSQL = strSQL & ",  Null, Null,'" & Replace(CompanyCurrencyID, "'", "''") & "','" & Replace(ExchangeRate, "'", "''") & "'"
                        '[Remarks] - VarChar(255), Null
                        strSQL = strSQL & ",  Null"
                        '[PreparedBy] - UniqueIdentifier, Not Null
                        strSQL = strSQL & ",  '" & Replace(strUserID, "'", "''") & "'"
                        '[ApprovedBy] - UniqueIdentifier, Not Null
                        strSQL = strSQL & ",  '" & Replace(strUserID, "'", "''") & "'"
                        '[IssuedBy] - UniqueIdentifier, Not Null
                        strSQL = strSQL & ",  '" & Replace(strUserID, "'", "''") & "'"
                        ' The earlier 'CQC', Null pair fills DocumentType and BookID, so BOOK_ID
                        ' reaches only Get_Doc_ID. Dates use yyyyMMdd with the invariant culture,
                        ' a form SQL Server reads as a date whatever its language setting.
                        strSQL = strSQL & ")"

                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Connection = ObjConn
                            .Transaction = SqlTrans
                            ' The command must carry the transaction. SqlCommand refuses to run on
                            ' a connection that has a pending local transaction unless the command
                            ' is enlisted in it.
                            .ExecuteNonQuery()
                        End With
                        'Insert into ProductCQC

                        strSQL = " INSERT INTO [ProductCQC] ([PurchaseCQCID], [DocumentID], [ProductID], [CQCDate],  "
                        ' The ProductCQC row ties the product to the new document. Its Status
                        ' always starts as 'New'.
                        strSQL = strSQL & "[LastPurchaseRate], [Remark], [Status]) VALUES("

                        '[PurchaseCQCID] - UniqueIdentifier, Not Null
                        strSQL = strSQL & " '" & NewPurchaseCQCID & "' "
                        '[DocumentID] - UniqueIdentifier, Null
                        strSQL = strSQL & ", '" & EnterDocID & "' "
                        '[ProductID] - UniqueIdentifier, Not Null
                        strSQL = strSQL & ",  " & IIf(Not (Trim(dsRowNo.Tables(0).DefaultView.Item(RowCtr).Item("ProductID")) = ""), "'" & Replace(dsRowNo.Tables(0).DefaultView.Item(RowCtr).Item("ProductID"), "'", "''") & "'", "Null")
                        '[CQCDate] - DateTime, Not Null
                        strSQL = strSQL & ", '" & dtLoginDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                        '[LastPurchaseRate] - Decimal, Null
                        strSQL = strSQL & ", '" & IIf(Not (Trim(dsRowNo.Tables("RowData").DefaultView.Item(RowCtr).Item("LastRate")) = ""), Val(dsRowNo.Tables("RowData").DefaultView.Item(RowCtr).Item("LastRate")), "0") & "'"
                        '[Remark] - VarChar(255), Null
                        strSQL = strSQL & ", " & IIf(Not (Trim(dsRowNo.Tables("RowData").DefaultView.Item(RowCtr).Item("Remarks")) = ""), "'" & Replace(dsRowNo.Tables("RowData").DefaultView.Item(RowCtr).Item("Remarks"), "'", "''") & "'", "Null")
                        '[Status] - VarChar(10), Not Null
                        strSQL = strSQL & ", 'New')"
                        ' Before this runs, a blank LastRate becomes '0'. Otherwise Val keeps the
                        ' leading number, so "12.50 kg" gives 12.5, and the value is quoted for
                        ' SQL Server to convert to decimal. Blank Remarks become NULL. ProductID
                        ' comes from DefaultView.Item(RowCtr), while the filter above used
                        ' Rows(RowCtr).
                        With ObjCmd
                            .CommandType = CommandType.Text
                            .CommandText = strSQL
                            .Connection = ObjConn
                            .Transaction = SqlTrans
                            .ExecuteNonQuery()
                        End With

                        'Insert into ProductCQCQuotation
                        For QtnRowCtr = 0 To madoQuotations.Tables("Details").DefaultView.Count - 1
                            ' Each quotation gets its own new row ID, but every row in this loop
                            ' points to the same ProductCQC row through NewPurchaseCQCID.
                            NewStockCQCQtnID = ObjDsMisc.GetNewID(ObjConn, SqlTrans)

                            ' Numeric columns below are unquoted. A DBNull becomes 0 and other
                            ' values go through Val, so a SystemRank of "3" is written as 3 and a
                            ' DBNull LandedCost as 0.
                            strSQL = " INSERT INTO [ProductCQCQuotation] ([ProductCQCQuotationID], [ProductCQCID], "
                            strSQL = strSQL & " [QuotationProductID], [SystemRank], [UserRank], [LandedCost], "
                            strSQL = strSQL & " [Adjustment], [Remark]) VALUES("

                            '[ProductCQCQuotationID] - UniqueIdentifier, Not Null
                            strSQL = strSQL & " '" & NewStockCQCQtnID & "'"
                            '[ProductCQCID] - UniqueIdentifier, Not Null
                            strSQL = strSQL & ", '" & NewPurchaseCQCID & "'"
                            '[QuotationProductID] - UniqueIdentifier, Not Null
                            strSQL = strSQL & ",  " & IIf(Not IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("QuotationProductID")), "'" & Replace(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("QuotationProductID"), "'", "''") & "'", "Null")
                            '[SystemRank] - Int, Null
                            strSQL = strSQL & ", " & IIf(IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("SystemRank")), 0, Val(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("SystemRank")))
                            '[UserRank] - Int, Null
                            strSQL = strSQL & ", " & IIf(IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("UserRank")), 0, Val(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("UserRank")))
                            '[LandedCost] - Decimal, Null
                            strSQL = strSQL & ", " & IIf(IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("LandedCost")), 0, Val(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("LandedCost")))
                            '[Adjustment] - Decimal, Null
                            strSQL = strSQL & ", " & IIf(IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("Adjustment")), 0, Val(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("Adjustment")))

                            '[Remark] - VarChar(255), Null
                            If Not IsDBNull(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("DetailRemark")) Then
                                strSQL = strSQL & ", '" & Replace(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("DetailRemark"), "'", "''") & "')"
                            Else
                                ' A DBNull DetailRemark is written as NULL. Any other value has
                                ' its quotes doubled and closes the VALUES list.
                                strSQL = strSQL & ", NULL)"
                            End If
                            With ObjCmd
                                .CommandType = CommandType.Text
                                .CommandText = strSQL
                                .Connection = ObjConn
                                .Transaction = SqlTrans
                                .ExecuteNonQuery()
                            End With

                            ' This marks the quotation product, and possibly its whole quotation,
                            ' inside the same transaction. QuotationID and QuotationProductID come
                            ' from the same filtered view row.
                            Call UpdateQuotation(madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("QuotationID"), madoQuotations.Tables(0).DefaultView.Item(QtnRowCtr).Item("QuotationProductID"), ObjConn, SqlTrans)

                            'Update the Inquiry to "CQC"
                            If dsRowNo.Tables(0).Rows(RowCtr).Item("Inquiries") > 0 Then
                                'Get the Inquiry Product ID
                                InqIDs = dsRowNo.Tables(0).Rows(RowCtr).Item("InquiryIDs")
                                ' The Inquiries block sits inside the quotation loop, so for a
                                ' product with N quotations the same inquiry rows are looked up
                                ' and set to 'CQC' N times.
                                strSQL = ""
                                strSQL = " Select cast(PurchaseInquiryProduct.PurchaseInquiryProductID As varchar(50)) as InquiryProductID from PurchaseInquiryProduct Where "
                                ' Parameters are cleared before building the IN list, so no names
                                ' from an earlier product remain on the shared command.
                                ObjCmd.Parameters.Clear()
                                ' InquiryIDs is expected as a quoted list. "'A1','B2'" loses its
                                ' outer quotes with Mid, giving "A1','B2", and then splits on
                                ' "','" into A1 and B2. A value shorter than two characters makes
                                ' Mid fail, and the whole call is rolled back.
                                Dim InqIDList As String() = Split(Mid(InqIDs, 2, Len(InqIDs) - 2), "','")
                                Dim InqParamList As String = ""
                                For InqRowCtr = 0 To InqIDList.Length - 1
                                    If InqRowCtr > 0 Then InqParamList = InqParamList & ","
                                    ' The placeholders are numbered @InquiryID0, @InquiryID1 and
                                    ' so on, matching the AddWithValue names on the next line.
                                    InqParamList = InqParamList & "@InquiryID" & InqRowCtr
                                    ObjCmd.Parameters.AddWithValue("@InquiryID" & InqRowCtr, InqIDList(InqRowCtr))
                                Next
                                strSQL = strSQL & " PurchaseInquiryProduct.PurchaseInquiryID in (" & InqParamList & ") "
                                strSQL = strSQL & " AND PurchaseInquiryProduct.ProductID = '" & Replace(dsRowNo.Tables(0).Rows(RowCtr).Item("ProductID"), "'", "''") & "'"
                                ' A DBNull or empty PharmaGroupID matches only inquiry products
                                ' whose StandardID IS NULL. Otherwise StandardID must equal it.
                                If Not (IIf(IsDBNull(dsRowNo.Tables(0).Rows(RowCtr).Item("PharmaGroupID")), "", dsRowNo.Tables(0).Rows(RowCtr).Item("PharmaGroupID")) = "") Then
                                    strSQL = strSQL & " AND PurchaseInquiryProduct.StandardID = '" & Replace(dsRowNo.Tables(0).Rows(RowCtr).Item("PharmaGroupID"), "'", "''") & "'"
                                Else
                                    strSQL = strSQL & " AND PurchaseInquiryProduct.StandardID is NULL"
                                End If
                                dt = New DataSet
                                With ObjCmd
                                    .CommandType = CommandType.Text
                                    .CommandText = strSQL
                                    .Connection = ObjConn
                                    .Transaction = SqlTrans
                                End With

                                ObjDA.SelectCommand = ObjCmd
                                ' This select also needs the command's Transaction set, because it
                                ' runs on the connection holding the open transaction.
                                ObjDA.Fill(dt, "PurchaseInquiryProduct")
                                ' Clearing here leaves the following UPDATE text commands with no
                                ' parameters from the inquiry list.
                                ObjCmd.Parameters.Clear()
                                If dt.Tables(0).Rows.Count > 0 Then
                                    For InqRowCtr = 0 To dt.Tables(0).Rows.Count - 1
                                        strSQL = " Update PurchaseInquiryProduct set Status = 'CQC' where "
                                        ' The update repeats the ProductID condition, so only
                                        ' inquiry products of this product change status.
                                        strSQL = strSQL & " PurchaseInquiryProduct.PurchaseInquiryProductID = '" & dt.Tables(0).Rows(InqRowCtr).Item("InquiryProductID") & "'"
                                        strSQL = strSQL & " and PurchaseInquiryProduct.ProductID = '" & Replace(dsRowNo.Tables(0).Rows(RowCtr).Item("ProductID"), "'", "''") & "'"

                                        With ObjCmd
                                            .CommandType = CommandType.Text
                                            .CommandText = strSQL
                                            .Connection = ObjConn
                                            .Transaction = SqlTrans
                                            .ExecuteNonQuery()
                                        End With
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ErrorStatus = 0
            If Not (strMessage = "") Then
                ' strFault is set only when at least one document was made. Otherwise the method
                ' returns Nothing.
                strFault = "Updated Successfully." & vbCrLf & strMessage
            End If
            ' Commit happens once, after every row, so the documents from one call are saved
            ' together or not at all.
            SqlTrans.Commit()
            ObjCmd = Nothing
            ObjDA = Nothing
            dsRowNo = Nothing
            madoQuotations = Nothing
            dt = Nothing
            SqlTrans = Nothing
            CQCSchemaRS = Nothing
        Catch ex As Exception
            strFault = ex.Message
            ' Rollback undoes every Document, ProductCQC, ProductCQCQuotation and status change
            ' made in this call. The caught exception is then rethrown after the connection is
            ' closed.
            SqlTrans.Rollback()
            ObjCmd = Nothing
            dsRowNo = Nothing
            madoQuotations = Nothing
            ObjDA = Nothing
            SqlTrans = Nothing
            dt = Nothing
            SqlTrans = Nothing
            CQCSchemaRS = Nothing
            ObjException = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        ObjDB = Nothing

        If Not ObjException Is Nothing Then
            ' The same wrapping as the read methods applies here, so callers of InsertCQC see a
            ' failure as an exception rather than as the returned text.
            Throw New ApplicationException(ObjException.Message & vbCrLf & TypeName(Me) & ":" & ObjException.TargetSite.Name)
        End If
        ObjException = Nothing
        Return strFault
    End Function
    ''' <summary>
    ''' Sets one quotation product to 'CQC', then promotes the whole quotation to 'CQC' once none of
    ''' its products remain outside that status. For example, with three products of which two are
    ''' already 'CQC', marking the third leaves the check empty and the Quotation row is updated.
    ''' </summary>
    Private Sub UpdateQuotation(ByVal pstrQuotationID As String, ByVal pstrQuotationProductID As String, _
                                ByVal ObjConn As SqlClient.SqlConnection, ByVal Sqltrans As SqlClient.SqlTransaction)
        Dim ObjDs As New DataSet
        Dim ObjDA As New SqlClient.SqlDataAdapter
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim strSQL As String
        Dim RowCtr As Integer

        strSQL = " Update QuotationProduct set Status = 'CQC'"
        strSQL = strSQL & " WHERE QuotationProduct.QuotationProductID = '" & Replace(pstrQuotationProductID, "'", "''") & "'"
        With ObjCmd
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = ObjConn
            ' The caller's transaction is reused, so this change stays uncommitted until InsertCQC
            ' commits and is undone if it rolls back.
            .Transaction = Sqltrans
            .ExecuteNonQuery()
        End With

        strSQL = "SELECT     Document.UserDocumentNumber, Quotation.Status as QtnStatus, Product.Name, QuotationProduct.Status AS Expr1, QuotationProduct.QuotationProductID"
        strSQL = strSQL & " FROM         Quotation INNER JOIN"
        strSQL = strSQL & " Document ON Quotation.DocumentID = Document.DocumentID INNER JOIN"
        strSQL = strSQL & " QuotationProduct ON Quotation.QuotationID = QuotationProduct.QuotationID INNER JOIN"
        strSQL = strSQL & " Product ON QuotationProduct.ProductID = Product.ProductID"
        strSQL = strSQL & " WHERE QuotationProduct.QuotationID = '" & Replace(pstrQuotationID, "'", "''") & "'"
        ' Inner joins to Document and Product, plus "<> 'CQC'", mean only products with those
        ' joined rows and a non-NULL status other than 'CQC' count as still open. A product with a
        ' NULL status does not block the quotation update.
        strSQL = strSQL & " AND QuotationProduct.Status <> 'CQC'"
        With ObjCmd
            .CommandType = CommandType.Text
            .CommandText = strSQL
            .Connection = ObjConn
            .Transaction = Sqltrans
        End With

        If Not IsNothing(ObjCmd.Connection) Then
            ObjDA.SelectCommand = ObjCmd
            ObjDA.Fill(ObjDs, "UpdtQuotation")
        End If

        ' Zero remaining rows means every counted product of this quotation is now 'CQC', so the
        ' Quotation header follows.
        If ObjDs.Tables(0).DefaultView.Count = 0 Then
            strSQL = "UPDATE Quotation SET Status='CQC' WHERE QuotationID='" & Replace(pstrQuotationID, "'", "''") & "'"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = ObjConn
                .Transaction = Sqltrans
                .ExecuteNonQuery()
            End With
        End If
        ObjDs = Nothing
    End Sub


End Class
