Imports System.Data.SqlClient
Imports System.Math
''' <summary>
''' Reads stores, product ARs and products for selection lists, saves a 'SAA' transfer document, and
''' reads saved 'SAA' documents back, all through hand-built SQL text run against the connection
''' that DataBaseAccessSystem hands out. Every method uses the same shape: it builds the SQL, runs
''' it, clears its locals, closes the connection after the Try, and only then rethrows any failure
''' wrapped in an ApplicationException. InsertData is the only writer. It runs its whole chain
''' (Document, ProductionDocument, SamData, then paired Stock rows) in one ReadCommitted transaction
''' that either commits fully or is rolled back. The read methods return DataSets whose column
''' aliases ('CD', 'prnm', 'uom', 'docid', 'ToArNumber') callers must match.
''' </summary>
Public Class dsSAMTransfer

    ''' <summary>
    ''' Shared helper used only by InsertData, for new row keys (GetNewID) and for the document
    ''' number (Get_Doc_ID), both called with InsertData's open transaction.
    ''' </summary>
    Dim mobjCommon As New dsMiscelleanous

    ''' <summary>
    ''' Function is Used to fill the Store Combo
    ''' </summary>
    ''' <param name="LocationID"></param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>

    '---------------------------------------FillCombo--------------------------------------------------
    'Function           :       FillCombo()
    'Purpose            :       To fill Store Combo
    '---------------------------------------------------------------------------------------------------

    Function FillCombo(ByVal LocationID As String, ByVal CompanyID As String) As DataSet
        ' Returns one unnamed table of stores for a location and company, sorted by store code.
        ' The inner join to ComLocmstr drops any store whose LocationID has no ComLocmstr row, so
        ' such stores never appear even if the location matches.
        Dim myDataSet As New DataSet
        Dim strSql As String
        Dim myConnection As SqlConnection
        Dim myCommand As New SqlCommand  'SqlCommand object
        Dim myObjDAComponent As New SqlDataAdapter   'data adapter object
        Dim myDBAccessSystem As New DataBaseAccessSystem   'Data Access Component object.
        ' The connection is closed after the Try whether or not the query succeeds, so each call
        ' gets its connection from DataBaseAccessSystem and leaves nothing open behind it.
        myConnection = myDBAccessSystem.dbConnection

        ' The Catch only records the exception instead of throwing at once, so the connection
        ' close below always runs before the error leaves the method.
        Dim mobjException As Exception = Nothing

        Try

            ' StoreID is cast to varchar(50), so the returned column holds text rather than a
            ' uniqueidentifier, and callers compare and pass it as a string.
            strSql = " SELECT " & _
                     "cast(Store.StoreID as varchar(50)) as StoreID, Store.Code, Store.Name " & _
                     "from Store INNER JOIN ComLocmstr on Store.LocationID = ComLocmstr.LocationID "

            ' Each single quote is doubled so the value stays inside its SQL literal; a location
            ' value of ab'c becomes 'ab''c' in the query text.
            strSql = strSql & " where Store.LocationID = '" & Replace(LocationID, "'", "''") & "' and CompanyID= '" & Replace(CompanyID, "'", "''") & "' Order By store.Code "

            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
            End With

            ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards,
            ' but it leaves an already open connection open; the State check after the Try covers
            ' that case.
            If IsNothing(myCommand.Connection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet)
            End If

            ' The function result keeps its own reference to the DataSet, so setting myDataSet to
            ' Nothing afterwards does not empty what the caller receives.
            FillCombo = myDataSet
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

        Catch ex As Exception
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

            mobjException = ex

        End Try

        ' This runs on both success and failure because it sits outside the Try.
        If (myConnection.State = ConnectionState.Open) Then
            myConnection.Close()
        End If

        myConnection = Nothing
        myDBAccessSystem = Nothing

        If Not mobjException Is Nothing Then
            ' The wrapped message is the original text, a line break, then the class name and the
            ' failing method name joined by a colon, for example "<message>" CRLF
            ' "dsSAMTransfer:<method>". The original exception is not attached as InnerException,
            ' so its stack trace is lost.
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing

    End Function


    '---------------------------------------FillProductARToCombo--------------------------------------------------
    'Function           :       FillProductARToCombo()
    'Purpose            :       To fill Product Combo
    '---------------------------------------------------------------------------------------------------


    Function FillProductARToCombo(ByVal cmbFrmStore As String, Optional ByVal strFilter As String = "") As DataSet

        ' Returns the product ARs of one store with their landed rate, balance and approved
        ' quantities, sorted by ArNumber. Code.Name comes through a left outer join on StandardID,
        ' so an AR with no standard still appears, with a null Name.
        Dim myDataSet As New DataSet
        Dim strSql As String
        Dim myConnection As SqlConnection
        Dim myCommand As New SqlCommand  'SqlCommand object
        Dim myObjDAComponent As New SqlDataAdapter   'data adapter object

        Dim myDBAccessSystem As New DataBaseAccessSystem   'Data Access Component object.

        myConnection = myDBAccessSystem.dbConnection
        Dim mobjException As Exception = Nothing

        Try
            ' strFilter is pasted as is after the store condition, so it must begin with its own
            ' connector; for example " And ProductAr.BalanceQty > 0" gives "...StoreId = 'x'  And
            ' ProductAr.BalanceQty > 0 Order By ArNumber". Only a blank or all-space filter takes
            ' this plain branch.
            If Trim(strFilter) = "" Then
                strSql = " Select cast(ProductAr.ProductArID as varchar(50)) as ProductArID,ProductAr.ArNumber,Code.Name,ProductAr.LandedRate,ProductAr.BalanceQty , ProductAr.ApprovedQty "
                strSql = strSql & " From ProductAr LEFT OUTER JOIN Code ON ProductAr.StandardID = Code.CodeID Where ProductAr.StoreId = '" & Replace(cmbFrmStore, "'", "''") & "' Order By ArNumber "
            Else
                strSql = " Select cast(ProductAr.ProductArID as varchar(50)) as ProductArID,ProductAr.ArNumber,Code.Name,ProductAr.LandedRate,ProductAr.BalanceQty , ProductAr.ApprovedQty "
                ' The select list and join are the same as the unfiltered branch; the two branches
                ' differ only in the text inserted before Order By.
                strSql = strSql & " From ProductAr LEFT OUTER JOIN Code ON ProductAr.StandardID = Code.CodeID " & _
                 " Where ProductAr.StoreId = '" & Replace(cmbFrmStore, "'", "''") & "' " & strFilter & " Order By ArNumber "
            End If

            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
            End With

            If IsNothing(myCommand.Connection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet)
            End If

            FillProductARToCombo = myDataSet
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

        Catch ex As Exception
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing
            mobjException = ex

        End Try

        If (myConnection.State = ConnectionState.Open) Then
            myConnection.Close()
        End If

        myConnection = Nothing
        myDBAccessSystem = Nothing

        If Not mobjException Is Nothing Then
            ' Same wrapping as in FillCombo; the connection has already been closed above.
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing

    End Function

    '---------------------------------------InsertData--------------------------------------------------
    'Procedure Name      :       InsertData()
    'Purpose             :       To insert the Data in To The Database
    '---------------------------------------------------------------------------------------------------

    Public Function InsertData(ByVal CompanyID As String, _
ByVal LocationID As String, _
ByVal FinancialYearID As String, _
ByVal LobID As String, _
ByVal dtLoginDate As Date, _
ByVal Remarks As String, _
ByVal UserName As String, _
ByVal cmbFrmStoreName As String, _
ByVal HOFLocationID As String, _
ByVal FlexGridData As DataSet, _
ByVal gstrUserID As String _
) As String

        ' Saves one transfer document and returns "Document No.<number> Inserted Successfully."
        ' after commit. FlexGridData.Tables(0) must supply the columns ItemID, ARID, ToARID,
        ' BalQty, LandedRate, Qty, ReasonID and Pharma; each grid row moves Qty from its ARID to
        ' its ToARID inside the store given by cmbFrmStoreName.
        Dim myDBAccessSystem As New DataBaseAccessSystem
        Dim myConnection As SqlConnection
        myConnection = myDBAccessSystem.dbConnection
        Dim myDataSet As New DataSet
        Dim myCommand As New SqlCommand  'SqlCommand object
        Dim myObjDAComponent As New SqlDataAdapter   'data adapter object

        Dim myDBTransaction As SqlTransaction
        Dim objCommon As New dsMiscelleanous

        ' BeginTransaction needs the connection from dbConnection to be open already. It is called
        ' before the Try, so a failure here reaches the caller directly, without the
        ' ApplicationException wrapping.
        myDBTransaction = myConnection.BeginTransaction(IsolationLevel.ReadCommitted)

        Dim mobjException As Exception = Nothing
        ' i is reused as the row index of both grid loops below; both loops walk the same
        ' DefaultView in the same order.
        Dim i, intDocumentNumber As Integer

        Dim strProductionDocumentID, strProductStoCkID, strSampleStckID, strProjectNo As String
        Try

            Dim strGoCode() As String
            ReDim strGoCode(0)

            Dim strTransType As String
            Dim strSql As String

            '-----------Unique No.

            strProductionDocumentID = mobjCommon.GetNewID(myConnection, myDBTransaction)
            ' strProductionDocumentID, created on the line above, is the new Document key, and
            ' every later insert uses it as DocumentID. Get_Doc_ID supplies the visible number for
            ' type "SAA" for this company, location, financial year and date, inside the same
            ' transaction.
            intDocumentNumber = mobjCommon.Get_Doc_ID(myConnection, myDBTransaction, CompanyID, LocationID, "SAA", FinancialYearID, dtLoginDate, "", "", "")

            strSql = ""
            ' The 17 columns listed here match the 17 values appended below in order; adding or
            ' moving a column means changing both lists together.
            strSql = " INSERT INTO Document(" & _
                     "[DocumentID], " & _
                     "[CompanyID], " & _
                     "[LocationID], " & _
                     "[LOBID], " & _
                     " [YearID], " & _
                     "[DocumentType], " & _
                     "[BookID], " & _
                     "[DocumentDate], " & _
                     "[DocumentNumber], " & _
                     "[DueDate], " & _
                     "[ReconcilationDate], " & _
                     "[CurrencyID], " & _
                     "[ExchangeRate], " & _
                     "[Remarks]," & _
                     "[Preparedby], " & _
                     "[PreparedDate], " & _
                     "[CreatedBy]" & _
                     ") VALUES("
            strSql = strSql & "  '" & strProductionDocumentID & "'"
            ' A value that is blank after Trim is stored as SQL Null rather than as an empty
            ' string; a non-blank value is both trimmed and quote-escaped.
            strSql = strSql & ",  " & IIf(Trim(CompanyID) <> "", "'" & Trim(Replace(CompanyID, "'", "''")) & "'", "Null")
            strSql = strSql & ",  " & IIf(Trim(LocationID) <> "", "'" & Trim(Replace(LocationID, "'", "''")) & "'", "Null")
            strSql = strSql & ",  " & IIf(Trim(LobID) <> "", "'" & Trim(Replace(LobID, "'", "''")) & "'", "Null")
            strSql = strSql & ",  " & IIf(Trim(FinancialYearID) <> "", "'" & Trim(Replace(FinancialYearID, "'", "''")) & "'", "Null")
            ' This single append supplies two values: the fixed DocumentType 'SAA' and a Null
            ' BookID.
            strSql = strSql & ",  " & "'SAA', Null"
            ' The date is written month-first as text. A date equal to gConstMinimumDate is
            ' treated as "no date" and stored as Null.
            strSql = strSql & ",  " & IIf(dtLoginDate <> gConstMinimumDate, "'" & dtLoginDate.ToString("MM/dd/yyyy") & "'", "Null")

            strSql = strSql & ",  " & "'" & intDocumentNumber & "'"
            ' Four values in one append: Null DueDate, Null ReconcilationDate, a fixed CurrencyID
            ' literal, and an ExchangeRate of 1.
            strSql = strSql & ",  " & "Null, Null, '{6D4D986C-D338-11D5-B30E-0050BA899FDD}', 1  "
            strSql = strSql & ",  " & IIf(Trim(Remarks) <> "", "'" & Trim(Replace(Remarks, "'", "''")) & "'", "Null")

            strSql = strSql & ",  " & IIf(Trim(UserName) <> "", "'" & Trim(Replace(UserName, "'", "''")) & "'", "Null")
            ' PreparedDate reuses the login date without the gConstMinimumDate check above, so it
            ' is written even when DocumentDate became Null.
            strSql = strSql & ", " & "'" & dtLoginDate.ToString("MM/dd/yyyy") & "'"
            strSql = strSql & ",  " & "'" & Replace(gstrUserID, "'", "''") & "'"
            strSql = strSql & ")"

            With myCommand 'Inserting record into the Document table
                .Connection = myConnection
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = myDBTransaction
                .ExecuteNonQuery()
            End With
            '-------------Code Insertion 

            strSql = " Select cast(CodeID as varchar(50)) as CodeID from Code Where Code = 'SAM-AR Trn'"

            ' The same command object is reused for every statement in this method; its
            ' Transaction must be set each time, because SqlCommand refuses to run on a connection
            ' that has a pending transaction unless it is enlisted in it.
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
                .Transaction = myDBTransaction
            End With

            If IsNothing(myCommand.Connection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet, "Code")
            End If

            ' Only the first matching Code row is used. If no Code row is 'SAM-AR Trn', indexing
            ' row 0 throws, and the Catch rolls back the Document insert already made.
            strTransType = myDataSet.Tables("Code").DefaultView(0).Item("CodeID")

            'Insert in the ProductionDocument Table
            strProductStoCkID = mobjCommon.GetNewID(myConnection, myDBTransaction)
            ' Exactly one ProductionDocument row is written per document, tied to the Document by
            ' DocumentID and typed by the code found above; PlantID, ProductID and
            ' ProductionOrderID stay Null for this document type.
            strSql = " INSERT INTO ProductionDocument(" & _
                   "[ProductionDocumentID], " & _
                   "[DocumentID], " & _
                   "[TypeID], " & _
                   "[FromStoreID], " & _
                   "[PlantID], " & _
                   "[ProductID], " & _
                   "[ProductionOrderID] ," & _
                   "[Status]) VALUES("
            strSql = strSql & "  '" & strProductStoCkID & "'"
            strSql = strSql & ", '" & strProductionDocumentID & "'"
            strSql = strSql & ", '" & strTransType & "'"
            ' cmbFrmStoreName is written as FromStoreID here and as StoreID on every Stock row
            ' below, so the caller must pass the store's ID value, not its displayed name.
            strSql = strSql & ",  '" & Replace(cmbFrmStoreName, "'", "''") & "'"
            strSql = strSql & ",  " & "Null "
            strSql = strSql & ",  " & "Null "
            strSql = strSql & ",  " & "Null "
            strSql = strSql & ",  " & "'NEW'"
            strSql = strSql & ")"

            With myCommand
                .Connection = myConnection
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = myDBTransaction
                .ExecuteNonQuery()
            End With

            ' One SamData row is written for every grid row, including rows whose ItemID or ARID
            ' is blank; the Stock loop below skips those rows.
            For i = 0 To FlexGridData.Tables(0).DefaultView.Count - 1
                strSampleStckID = mobjCommon.GetNewID(myConnection, myDBTransaction)
                '------------------------------------------- Insert in Samdata
                strSql = "INSERT INTO [SamData]([SamDataID], [DocumentID], [ProductID], [ProductArID], [BookQty], " & _
                          " [AvailableQty], [Rate], [TransferToArID], [TransferQty], [NewValue], " & _
                          " [NewRate], [ReasonID], [Remarks]) VALUES( "
                strSql = strSql & " '" & strSampleStckID & "' "
                strSql = strSql & ", '" & strProductionDocumentID & "' "
                ' Blank ItemID, ARID, ToARID and ReasonID cells become Null; other values are
                ' quote-escaped and quoted.
                strSql = strSql & ",  " & IIf(Trim(FlexGridData.Tables(0).DefaultView(i).Item("ItemID")) <> "", "'" & Replace(FlexGridData.Tables(0).DefaultView(i).Item("ItemID"), "'", "''") & "'", "Null")
                strSql = strSql & ",  " & IIf(Trim(FlexGridData.Tables(0).DefaultView(i).Item("ARID")) <> "", "'" & Replace(FlexGridData.Tables(0).DefaultView(i).Item("ARID"), "'", "''") & "'", "Null")
                ' Val reads the leading number of the cell text and yields 0 when there is none,
                ' so "12.5" gives 12.5, "4 kg" gives 4, and a blank gives 0. Numbers are inserted
                ' unquoted.
                strSql = strSql & ",  " & Val(FlexGridData.Tables(0).DefaultView(i).Item("BalQty"))
                strSql = strSql & ",  " & "Null "
                strSql = strSql & ",  " & Val(FlexGridData.Tables(0).DefaultView(i).Item("LandedRate"))
                strSql = strSql & ",  " & IIf(Trim(FlexGridData.Tables(0).DefaultView(i).Item("ToARID")) <> "", "'" & Replace(FlexGridData.Tables(0).DefaultView(i).Item("ToARID"), "'", "''") & "'", "Null")
                strSql = strSql & ",  " & Val(FlexGridData.Tables(0).DefaultView(i).Item("Qty"))
                ' NewValue and NewRate are left Null; only TransferQty records the moved amount.
                strSql = strSql & ", Null,Null "

                strSql = strSql & ",  " & IIf(Trim(FlexGridData.Tables(0).DefaultView(i).Item("ReasonID")) <> "", " '" & Replace(FlexGridData.Tables(0).DefaultView(i).Item("ReasonID"), "'", "''") & "'", "Null")
                strSql = strSql & ", Null "
                strSql = strSql & " )"
                With myCommand
                    .Connection = myConnection
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = myDBTransaction
                    .ExecuteNonQuery()
                End With
            Next

            '---------------*Transfer In AR*---------------

            strSql = "Select cast(locationID as varchar(50)) as locationID From comLocmstr Where LocationID = '" & Replace(LocationID, "'", "''") & "'"
            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
                .Transaction = myDBTransaction
            End With

            If IsNothing(myCommand.Connection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet, "comLocmstr")
            End If

            ' A new StockID is requested for every grid row before the ARID/ItemID test, so
            ' skipped rows still use up an ID from GetNewID.
            For i = 0 To FlexGridData.Tables(0).DefaultView.Count - 1
                strSampleStckID = mobjCommon.GetNewID(myConnection, myDBTransaction)
                With FlexGridData.Tables(0).DefaultView.Item(i)

                    ' Stock is only touched when both the source AR and the product are present;
                    ' ToARID is not tested, and a blank one matches no AR in the batch lookup.
                    If Len(Trim(.Item("ARID"))) > 0 And Len(Trim(.Item("ItemID"))) > 0 Then

                        ' isnull swaps a Null BatchNo for the marker text '*NULL*', so a real Null
                        ' can be told apart from a value; the marker is turned back into SQL Null
                        ' when the Stock row is built.
                        strSql = "select isnull(BatchNo,'*NULL*') from productar where productarid ='" & Replace(.Item("ToARID"), "'", "''") & "'"
                        With myCommand
                            .Connection = myConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = myDBTransaction
                        End With
                        strProjectNo = myCommand.ExecuteScalar()


                        ' First of the pair: the receiving row, booked against ToARID, with the
                        ' transferred quantity as InQuantity.
                        strSql = " INSERT INTO Stock(" & _
                        "[StockID], " & _
                        "[DocumentID], " & _
                        "[ProductID]," & _
                        "[StandardID], " & _
                        "[ProductArID], " & _
                        "[Batch], " & _
                        "[StoreID], " & _
                        "[AccountID], " & _
                        "[InQuantity], " & _
                        "[OutQuantity], " & _
                        "[Source], " & _
                        "[Cost], " & _
                        "[ReasonID], " & _
                        "[Status], " & _
                        "[IsPosted]" & _
                        ") VALUES("
                        strSql = strSql & "  '" & strSampleStckID & "'"
                        strSql = strSql & ",  '" & strProductionDocumentID & "'"
                        strSql = strSql & ",  " & IIf(Trim(.Item("ItemID")) <> "", "'" & Replace(.Item("ItemID"), "'", "''") & "'", "Null")
                        ' The row's Pharma cell fills StandardID on both Stock rows.
                        strSql = strSql & ",  " & IIf(Trim(.Item("Pharma")) <> "", "'" & Replace(.Item("Pharma"), "'", "''") & "'", "Null")
                        strSql = strSql & ",  " & IIf(Trim(.Item("ToARID")) <> "", "'" & Replace(.Item("ToARID"), "'", "''") & "'", "Null")

                        ' The marker from the lookup becomes Null; any other batch value is
                        ' quote-escaped and quoted.
                        If strProjectNo = "*NULL*" Then strSql = strSql & ",  " & "Null " Else strSql = strSql & ",  " & "'" & Replace(strProjectNo, "'", "''") & "' "

                        strSql = strSql & ",  " & "'" & Replace(cmbFrmStoreName, "'", "''") & "'"
                        strSql = strSql & ", Null "
                        ' InQuantity is Qty and OutQuantity is 0 for the receiving row. The
                        ' issuing row below reverses these two, so the store's total quantity does
                        ' not change.
                        strSql = strSql & ",  " & Val(.Item("Qty"))
                        strSql = strSql & ",0 "
                        strSql = strSql & ", 'S' "
                        ' Cost is the landed rate times the quantity. With LandedRate 12.5 and Qty
                        ' 4, both Stock rows get Cost 50, because both use the same grid row's
                        ' rate.
                        strSql = strSql & ", " & GetStkCost(Val(.Item("LandedRate")), Val(.Item("Qty"))) & ""
                        strSql = strSql & ",  " & IIf(Trim(.Item("ReasonID")) <> "", "'" & Replace(.Item("ReasonID"), "'", "''") & "'", "Null")
                        ' Both Stock rows start as Status 'NEW' with IsPosted 0.
                        strSql = strSql & ", 'NEW' "
                        strSql = strSql & ",  " & 0
                        strSql = strSql & " )"

                        With myCommand
                            .Connection = myConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = myDBTransaction
                            .ExecuteNonQuery()
                        End With


                        ' Second of the pair: the issuing row, booked against the source ARID and
                        ' carrying that AR's own batch, looked up again because it can differ from
                        ' the receiving AR's batch.
                        strSql = "select isnull(BatchNo,'*NULL*') from productar where productarid ='" & Replace(.Item("ARID"), "'", "''") & "'"
                        With myCommand
                            .Connection = myConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = myDBTransaction
                        End With
                        strProjectNo = myCommand.ExecuteScalar()

                        ' A fresh ID is needed here so the issuing row does not reuse the StockID
                        ' already written for the receiving row.
                        strSampleStckID = mobjCommon.GetNewID(myConnection, myDBTransaction)

                        strSql = " INSERT INTO Stock(" & _
                        "[StockID], " & _
                        "[DocumentID], " & _
                        "[ProductID]," & _
                        "[StandardID], " & _
                        "[ProductArID], " & _
                        "[Batch], " & _
                        "[StoreID], " & _
                        "[AccountID], " & _
                        "[InQuantity], " & _
                        "[OutQuantity], " & _
                        "[Source], " & _
                        "[Cost], " & _
                        "[ReasonID], " & _
                        "[Status], " & _
                        "[IsPosted]" & _
                        ") VALUES("
                        strSql = strSql & "  '" & strSampleStckID & "'"
                        strSql = strSql & ",  '" & strProductionDocumentID & "'"
                        strSql = strSql & ",  " & IIf(Trim(.Item("ItemID")) <> "", "'" & Replace(.Item("ItemID"), "'", "''") & "'", "Null")
                        strSql = strSql & ",  " & IIf(Trim(.Item("Pharma")) <> "", "'" & Replace(.Item("Pharma"), "'", "''") & "'", "Null")
                        strSql = strSql & ",  " & IIf(Trim(.Item("ARID")) <> "", "'" & Replace(.Item("ARID"), "'", "''") & "'", "Null")

                        If strProjectNo = "*NULL*" Then strSql = strSql & ",  " & "Null " Else strSql = strSql & ",  " & "'" & Replace(strProjectNo, "'", "''") & "' "

                        strSql = strSql & ",  " & "'" & Replace(cmbFrmStoreName, "'", "''") & "'"
                        strSql = strSql & ", Null "
                        ' OutQuantity now carries Qty and InQuantity is 0, the mirror of the
                        ' receiving row.
                        strSql = strSql & ",0 "
                        strSql = strSql & ",  " & Val(.Item("Qty"))
                        strSql = strSql & ", 'S' "
                        strSql = strSql & ", " & GetStkCost(Val(.Item("LandedRate")), Val(.Item("Qty"))) & ""
                        strSql = strSql & ",  " & IIf(Trim(.Item("ReasonID")) <> "", "'" & Replace(.Item("ReasonID"), "'", "''") & "'", "Null")
                        strSql = strSql & ", 'NEW' "
                        strSql = strSql & ",  " & 0
                        strSql = strSql & " )"
                        With myCommand
                            .Connection = myConnection
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = myDBTransaction
                            .ExecuteNonQuery()
                        End With
                    End If
                End With

            Next

            ' Commit is reached only if every insert above succeeded; nothing from this call is
            ' kept unless this line runs.
            myDBTransaction.Commit()
            ' The number is joined with no space after "No.", so document number 27 gives
            ' "Document No.27 Inserted Successfully.".
            InsertData = "Document No." & intDocumentNumber & " Inserted Successfully."
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

        Catch ex As Exception

            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

            InsertData = "Insertion Failed"
            ' Rollback undoes every insert made on this transaction. After that the original
            ' exception is rethrown wrapped, so the "Insertion Failed" text set above never
            ' reaches the caller as a return value.
            myDBTransaction.Rollback()

            mobjException = ex

        End Try

        If (myConnection.State = ConnectionState.Open) Then
            myConnection.Close()
        End If

        myConnection = Nothing
        myDBAccessSystem = Nothing


        If Not mobjException Is Nothing Then
            ' Same wrapping as the read methods, raised after the rollback and after the
            ' connection is closed.
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing


    End Function

    ''' <summary>
    ''' Returns the stock value of a quantity at a rate: 12.5 and 4 give 50, and a zero on either
    ''' side gives 0. The result is written into SQL text as is.
    ''' </summary>
    Private Function GetStkCost(ByVal tLandedRate As Double, ByVal tQty As Double) As Double
        GetStkCost = tLandedRate * tQty

    End Function

    ''' <summary>
    ''' Returns two tables: "madoSAMTrnsRS" with the 'SAA' document headers, and
    ''' "madoSAMTrnsProductRS" with the SamData lines of every 'SAA' document. The 'docid' column of
    ''' the second table matches DocumentID in the first.
    ''' </summary>
    Function OpenSAMTrns(ByVal strCompanyID As String, Optional ByVal strFilter As String = "") As DataSet

        Dim mobjDataSet As DataSet
        Dim mstrSql As String
        Dim mcnConnection As SqlConnection
        Dim mcmdSqlCommand As New SqlCommand
        Dim mdaDataAdapter As New SqlDataAdapter
        Dim mDBAccessSystem As New DataBaseAccessSystem
        mobjDataSet = New DataSet

        'Get the SqlConnection object
        mcnConnection = mDBAccessSystem.dbConnection

        Dim mobjException As Exception = Nothing

        Try

            ' Store, Plant and ProductionOrder are left outer joined, so headers with a Null plant
            ' or production order still appear, with Null Code, Plant or BatchNo columns.
            mstrSql = " select cast(Document.DocumentID as varchar(50)) as DocumentID,Document.DocumentNumber,Document.DocumentDate,Store.Code as 'Code', Plant.Code as 'Plant',ProductionOrder.BatchNo, " & _
                   " Document.DocumentNumber , ProductionDocument.Status, cast(ProductionDocument.PlantID as varchar(50)) as PlantID,cast(ProductionDocument.FromStoreID  as varchar(50)) as FromStoreID, " & _
                   " cast(ProductionDocument.ProductID as varchar(50)) as ProductID ,cast(ProductionDocument.ProductionOrderID as varchar(50)) as ProductionOrderID,Document.Remarks " & _
                   " From ProductionDocument  INNER JOIN Document ON ProductionDocument.DocumentID = Document.DocumentID LEFT OUTER JOIN Store ON Store.StoreID = ProductionDocument.FromStoreID " & _
                   "LEFT OUTER JOIN Plant ON Plant.PlantID = ProductionDocument.PlantID " & _
                   " LEFT OUTER JOIN ProductionOrder ON ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID" & _
                   " WHERE Document.DocumentType = 'SAA'"

            ' Unlike the other filters in this class, strFilter here follows an " And " added by
            ' the code, so it must be a bare condition such as "Document.DocumentNumber = 27".
            If Trim(strFilter) <> "" Then
                mstrSql = mstrSql & " And " & strFilter
            End If

            ' Descending number order is added only when a filter is present; an unfiltered call
            ' returns headers in no guaranteed order.
            If Trim(strFilter) <> "" Then
                mstrSql = mstrSql & " Order By Document.DocumentNumber desc "
            End If

            With mcmdSqlCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSql
                .Connection = mcnConnection
            End With

            If IsNothing(mcmdSqlCommand.Connection) = False Then
                mdaDataAdapter.SelectCommand = mcmdSqlCommand
                mdaDataAdapter.Fill(mobjDataSet, "madoSAMTrnsRS")
            End If

            ' The line query ignores strFilter and always reads the lines of every 'SAA' document,
            ' newest number first, so callers must match lines to a header by 'docid'. Aliases a,
            ' b, c and d join Code three times (reason, AR standard, product unit) and ProductAr a
            ' second time for the target AR's number.
            mstrSql = "Select Product.code,cast(Product.ProductID as varchar(50)) as ProductID, cast(SamData.ProductArID as varchar(50)) as ProductArID,cast(SamData.TransferToArID as varchar(50)) as TransferToArID,d.ArNumber as 'ToArNumber',Product.Name, ProductAr.ArNumber,cast(Samdata.DocumentID as varchar(50)) as 'docid',SamData.TransferQty,a.Name as 'nm',BookQty,AvailableQty, Rate,b.name as 'Pharma',c.Name as 'uom',cast(SamData.ReasonID  as varchar(50)) as ReasonID " & _
                      "From SamData Inner Join document on document.DocumentID = SamData.DocumentID Inner Join Product on " & _
                      "Product.ProductID = SamData.ProductID left outer Join ProductAr on ProductAr.ProductArID = SamData.ProductArID " & _
                      "left Outer JOIN Code a on a.CodeID = SamData.ReasonID left Outer JOIN Code b on b.CodeID = ProductAr.StandardID " & _
                      "left Outer JOIN Code c on c.CodeID = Product.unitID  left Outer JOIN ProductAr d on d.ProductArID = SamData.TransferToArID " & _
                      "Where   document.documenttype = 'SAA' Order By Document.DocumentNumber desc"
            With mcmdSqlCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSql
                .Connection = mcnConnection
            End With


            ' The command object and adapter are reused from the header query; only the command
            ' text and target table name change.
            If IsNothing(mcnConnection) = False Then
                mdaDataAdapter.SelectCommand = mcmdSqlCommand
                mdaDataAdapter.Fill(mobjDataSet, "madoSAMTrnsProductRS")
            End If


            ' Both tables exist in the returned DataSet only when both queries succeeded; any
            ' failure is rethrown below instead.
            OpenSAMTrns = mobjDataSet
            mcmdSqlCommand = Nothing
            mdaDataAdapter = Nothing
            mobjDataSet = Nothing

        Catch ex As Exception
            mcmdSqlCommand = Nothing
            mdaDataAdapter = Nothing
            mobjDataSet = Nothing
            mobjException = ex
        End Try

        If (mcnConnection.State = ConnectionState.Open) Then
            mcnConnection.Close()
        End If

        mcnConnection = Nothing
        mDBAccessSystem = Nothing

        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing


    End Function

    ''' <summary>
    ''' Lists products, one row each, with code ('CD'), name ('prnm') and unit name ('uom'), sorted
    ''' by code. The inner joins to Stock, Store and ProductAr keep only products that have at least
    ''' one stock row and at least one AR.
    ''' </summary>
    Function FillProductCombo(Optional ByVal strFilter As String = "") As DataSet

        Dim myDataSet As New DataSet
        Dim strSql As String
        Dim myConnection As SqlConnection
        Dim myCommand As New SqlCommand  'SqlCommand object
        Dim myObjDAComponent As New SqlDataAdapter   'data adapter object
        Dim myDBAccessSystem As New DataBaseAccessSystem   'Data Access Component object.

        myConnection = myDBAccessSystem.dbConnection

        Dim mobjException As Exception = Nothing

        Try
            ' strFilter goes in after the code-type condition and before Group By, so it must
            ' start with " And ". Because Stock and Store are joined, it can test their columns,
            ' for example " And Store.StoreID = '...'".
            If Trim(strFilter) <> "" Then
                ' Joining Stock and ProductAr yields one row per stock-and-AR pair; the Group By
                ' collapses these back to one row per product.
                strSql = "SELECT  cast(Product.ProductID as varchar(50)) as ProductID , " & _
                         "Product.Code as 'CD', Product.Name AS 'prnm', " & _
                         "Code.Name as 'uom' From Product " & _
                         " INNER JOIN Code ON Product.UnitID = Code.CodeID " & _
                         "INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID " & _
                         " INNER JOIN Stock ON Product.ProductID = Stock.ProductID " & _
                         "INNER JOIN Store ON Store.StoreID = Stock.StoreID " & _
                         " INNER JOIN ProductAr ON Product.Productid = ProductAr.Productid " & _
                         " Where CodeType.CodeTypeID = '6D16B89E-0A36-11D6-B36B-0050BA899FDD' " & strFilter & " Group By Product.ProductID, Product.Code, Product.Name,Code.Name Order By Product.Code "
            Else
                strSql = "SELECT cast(Product.ProductID as varchar(50)) as ProductID , " & _
                         "Product.Code as 'CD', Product.Name AS 'prnm', " & _
                         "Code.Name as 'uom' From Product " & _
                         " INNER JOIN Code ON Product.UnitID = Code.CodeID " & _
                         "INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID " & _
                         " INNER JOIN Stock ON Product.ProductID = Stock.ProductID " & _
                         "INNER JOIN Store ON Store.StoreID = Stock.StoreID " & _
                         " INNER JOIN ProductAr ON Product.Productid = ProductAr.Productid " & _
                         " Where CodeType.CodeTypeID = '6D16B89E-0A36-11D6-B36B-0050BA899FDD' " & " Group By Product.ProductID, Product.Code, Product.Name,Code.Name Order By Product.Code "
            End If

            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
            End With


            ' The unit join is limited to one fixed CodeTypeID, so a product whose unit code has
            ' another type is left out.
            If IsNothing(myConnection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet)
            End If

            FillProductCombo = myDataSet
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

        Catch ex As Exception
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

            mobjException = ex

        End Try

        If (myConnection.State = ConnectionState.Open) Then
            myConnection.Close()
        End If

        myConnection = Nothing
        myDBAccessSystem = Nothing

        If Not mobjException Is Nothing Then
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing

    End Function


    '---------------------------------------FillProductARCombo--------------------------------------------------
    'Function           :       FillProductARCombo()
    'Purpose            :       To fill Product AR Combo
    '---------------------------------------------------------------------------------------------------


    Function FillProductARCombo(ByVal cmbFrmStore As String, Optional ByVal strFilter As String = "") As DataSet


        ' Like FillProductARToCombo, but it also returns ProductID and the standard's CodeID, and
        ' keeps only ARs whose BalanceQty is above zero.
        Dim myDataSet As New DataSet
        Dim strSql As String
        Dim myConnection As SqlConnection
        Dim myCommand As New SqlCommand  'SqlCommand object
        Dim myObjDAComponent As New SqlDataAdapter   'data adapter object
        Dim myDBAccessSystem As New DataBaseAccessSystem   'Data Access Component object.

        myConnection = myDBAccessSystem.dbConnection

        Dim mobjException As Exception = Nothing

        Try
            strSql = " Select cast(Productar.ProductArID as varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,Productar.ArNumber,code.Name,cast(Code.CodeID as varchar(50)) as CodeID,"
            strSql = strSql & "ProductAr.LandedRate,ProductAr.BalanceQty,ProductAr.ApprovedQty From ProductAr left outer join Code on ProductAr.StandardId = Code.codeId "
            ' The strict "> 0" leaves out ARs with a zero or negative balance; the left outer join
            ' keeps ARs that have no standard, with a Null Name and CodeID.
            strSql = strSql & " Where ProductAr.StoreId = '" & Replace(cmbFrmStore, "'", "''") & "'  And  ProductAr.BalanceQty > 0  Order By ARNumber "


            With myCommand
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = myConnection
            End With


            If IsNothing(myConnection) = False Then
                myObjDAComponent.SelectCommand = myCommand
                myObjDAComponent.Fill(myDataSet)
            End If

            FillProductARCombo = myDataSet
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

        Catch ex As Exception
            myCommand = Nothing
            myObjDAComponent = Nothing
            myDataSet = Nothing

            mobjException = ex

        End Try

        If (myConnection.State = ConnectionState.Open) Then
            myConnection.Close()
        End If

        myConnection = Nothing
        myDBAccessSystem = Nothing

        If Not mobjException Is Nothing Then
            ' Same wrapping as in FillCombo: the original message, a line break, then class and
            ' method name.
            Throw New ApplicationException(mobjException.Message + vbCrLf + TypeName(Me) + ":" + mobjException.TargetSite.Name)
        End If

        mobjException = Nothing

    End Function

End Class
