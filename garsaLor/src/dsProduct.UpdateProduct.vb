Imports System.Data.SqlClient
Partial Public Class dsProduct

    ''' <summary>
    ''' Saves one product and its child tables inside a single SQL transaction. DsUpdate must
    ''' contain the tables Product, ProductPack, ProductQCParameter, ProductStandard, ProductVendor,
    ''' ProductPlant and CoverNorm. strProductid is the key used in every WHERE clause and as the
    ''' parent ID on inserted child rows. strMaterialId chooses between inserting and updating
    ''' ProductMaterial. dtdate stamps QC and vendor start dates. mstrDeleteQry carries extra
    ''' statements to run at the end. On success it returns a message naming the product code. On
    ''' failure it rolls back and throws.
    ''' </summary>
    Public Function UpdateProduct(ByVal DsUpdate As DataSet, ByVal mstrDeleteQry As String, ByVal dtdate As Date, ByVal strProductid As String, ByVal strMaterialId As String, ByVal gstrLocCode As String, ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYear As String, ByVal gstrUserName As String) As String
        Dim objException As Exception
        Dim intRows As Integer
        Dim conMendatary As SqlConnection
        Dim objDBAccess As New DataBaseAccessSystem
        Dim dsCommon As New dsMiscelleanous
        ' The connection comes from DataBaseAccessSystem and must already be open, because
        ' BeginTransaction is called on it right away.
        conMendatary = objDBAccess.dbConnection()
        Dim drMendataryRow As DataRow
        Dim tran As SqlTransaction
        ' Every statement below, including the ID lookups done through dsCommon, runs in this one
        ' transaction. A failure at any step therefore undoes all the earlier steps together.
        tran = conMendatary.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim msdaReport As New SqlDataAdapter
        Dim cmdOrganisation As New SqlCommand
        ' Holds the Code of the last Product row processed, for the success message. It stays
        ' empty if the Product table has no rows.
        Dim strProductCode As String = ""
        Dim str_ID As String
        Dim strproductpackid As String
        Dim strCoverNormId As String
        Dim strproductstandardid As String
        Dim strproductvendorid As String
        Dim strproductplantid As String
        Dim strSql As String = ""
        Dim strpoType As String
        ' A caught exception is parked here so that the connection can be closed before it is
        ' rethrown after the Try block.
        objException = Nothing
        Try
            If DsUpdate.Tables("Product").Rows.Count <> 0 Then
                ' The return value starts as the text "False". It is replaced by the success
                ' message after commit, or by an error text in the Catch block.
                strpoType = "False"
                ' Every Product row updates the same record, the one keyed by strProductid. With
                ' several rows, the last row's values are the ones that remain.
                For Each drMendataryRow In DsUpdate.Tables("Product").Rows
                    strProductCode = drMendataryRow.Item("Code")
                    strSql = "UPDATE [Product] SET "
                    ' Text columns follow one pattern. A trimmed non-empty value is wrapped in
                    ' single quotes with embedded quotes doubled, so O'Neil becomes 'O''Neil'. An
                    ' empty value becomes the SQL keyword Null. IIf evaluates both branches, so
                    ' Trim and Replace run even when Null is chosen.
                    strSql = strSql & "  [Code] = " & IIf(Trim(drMendataryRow.Item("Code")) <> "", "'" & Trim(Replace(drMendataryRow.Item("Code"), "'", "''")) & "'", "Null") & ""
                    strSql = strSql & ",  [OldCode] = " & IIf(Trim(drMendataryRow.Item("OldCode")) <> "", "'" & Trim(Replace(drMendataryRow.Item("OldCode"), "'", "''")) & "'", "Null") & ""
                    strSql = strSql & ", [ProductClassID] =  " & IIf(Trim(drMendataryRow.Item("ProductClassID")) <> "", "'" & Replace(drMendataryRow.Item("ProductClassID"), "'", "''") & "'", "Null") & ""
                    strSql = strSql & ", [ProductTypeID] =  " & IIf(Trim(drMendataryRow.Item("ProductTypeID")) <> "", "'" & Replace(drMendataryRow.Item("ProductTypeID"), "'", "''") & "'", "Null") & ""
                    ' UnitID and SecUnitID are compared without Trim. A value made only of spaces
                    ' is therefore written as quoted spaces, not as Null.
                    strSql = strSql & ", [UnitID] =  " & IIf(drMendataryRow.Item("UnitID") <> "", "'" & Replace(drMendataryRow.Item("UnitID"), "'", "''") & "'", "Null") & ""
                    strSql = strSql & ", [SecUnitID] =  " & IIf(drMendataryRow.Item("SecUnitID") <> "", "'" & Replace(drMendataryRow.Item("SecUnitID"), "'", "''") & "'", "Null") & ""
                    strSql = strSql & ", [Formula] =  " & IIf(Trim(drMendataryRow.Item("Formula")) <> "", "'" & Replace(drMendataryRow.Item("Formula"), "'", "''") & "'", "Null") & ""
                    ' Price is appended as its plain string form without quotes, so the row must
                    ' hold a numeric value.
                    strSql = strSql & ", [Price] = " & (drMendataryRow.Item("Price")) & ""
                    strSql = strSql & ", [Specification] = " & IIf(Trim(drMendataryRow.Item("Specification")) <> "", "'" & Replace(drMendataryRow.Item("Specification"), "'", "''") & "'", "Null") & ""
                    ' Val reads leading digits and gives 0 for non-numeric text. For example, "12
                    ' months" yields 12 and "abc" yields 0.
                    strSql = strSql & ", [ShelfLifeInMonths] = " & Val(drMendataryRow.Item("ShelfLifeInMonths")) & ""
                    strSql = strSql & " , [PYCNumber] = " & IIf(Trim(drMendataryRow.Item("PYCNumber")) <> "", "'" & Trim(Replace(drMendataryRow.Item("PYCNumber"), "'", "''")) & "'", "Null") & ""
                    ' BatchPrefix and CompanyID are always quoted and never Null. An empty value
                    ' is stored as an empty string.
                    strSql = strSql & " , [BatchPrefix] = '" & Trim(Replace(drMendataryRow.Item("BatchPrefix"), "'", "''")) & "'"
                    strSql = strSql & " , [CompanyID] = '" & Trim(Replace(drMendataryRow.Item("CompanyID"), "'", "''")) & "'"
                    strSql = strSql & " , [LobID] = " & IIf(Trim(drMendataryRow.Item("LobID")) <> "", "'" & Trim(Replace(drMendataryRow.Item("LobID"), "'", "''")) & "'", "Null") & ""
                    ' Boolean flags are written as the string literals '1' and '0', which SQL
                    ' Server converts to the column type.
                    If drMendataryRow.Item("IsContractorProduct") = True Then
                        strSql = strSql & ",[IsContractorProduct] = '1'"
                    Else
                        strSql = strSql & ",[IsContractorProduct] = '0'"
                    End If
                    ' An active product keeps its Name as given.
                    If drMendataryRow.Item("IsActive") = True Then
                        strSql = strSql & ",[IsActive] = '1'"
                        strSql = strSql & ", [Name] = " & IIf(Trim(drMendataryRow.Item("Name")) <> "", "'" & Trim(Replace(drMendataryRow.Item("Name"), "'", "''")) & "'", "Null") & ""
                    ElseIf drMendataryRow.Item("IsActive") = False Then
                        strSql = strSql & ",[Isactive] = '0'"
                        strSql = strSql & ", [Name] = 'Deactivate-" & IIf(Trim(drMendataryRow.Item("Name")) <> "", "" & Trim(Replace(drMendataryRow.Item("Name"), "'", "''")) & "'", "'") & ""
                    End If

                    ' The row columns POUOMId and StoreUOMId feed the table columns POUOM and
                    ' StoreUOM.
                    strSql = strSql & ", [POUOM] = " & IIf(Trim(drMendataryRow.Item("POUOMId")) <> "", "'" & Trim(Replace(drMendataryRow.Item("POUOMId"), "'", "''")) & "'", "Null") & ""
                    strSql = strSql & ", [StoreUOM] = " & IIf(Trim(drMendataryRow.Item("StoreUOMId")) <> "", "'" & Trim(Replace(drMendataryRow.Item("StoreUOMId"), "'", "''")) & "'", "Null") & ""
                    ' ConvFactor is written as the numeric result of Val without quotes, or as
                    ' Null when blank.
                    strSql = strSql & ", [ConvFactor] = " & IIf(Trim(drMendataryRow.Item("ConvFactor")) <> "", Val(drMendataryRow.Item("ConvFactor")), "Null") & ""
                    ' SND_PROD_ID is quoted, but embedded quotes are not doubled here.
                    strSql = strSql & ", [SND_PROD_ID] = " & IIf(Trim(drMendataryRow.Item("SND_PROD_ID")) <> "", "'" & drMendataryRow.Item("SND_PROD_ID") & "'", "Null")
                    ' The WHERE clause uses the strProductid argument, not any ID column in the
                    ' row.
                    strSql = strSql & " WHERE [ProductID] = '" & Trim(strProductid) & "'"

                    ' One SqlCommand is reused for every statement in this method. Connection,
                    ' text and transaction are reassigned each time, so the command always runs
                    ' inside tran.
                    With cmdOrganisation
                        .Connection = conMendatary
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = tran
                        .ExecuteNonQuery()
                    End With
                    ' An empty strMaterialId means the product has no ProductMaterial row yet, so
                    ' a new one is inserted. Otherwise the existing row matching both IDs is
                    ' updated. Because this sits inside the Product loop, each Product row
                    ' produces its own insert or update.
                    If strMaterialId = "" Then
                        ' GetNewID is given the open connection and the transaction, so the new ID
                        ' is obtained inside the same unit of work.
                        str_ID = dsCommon.GetNewID(conMendatary, tran)
                        strSql = "INSERT INTO [ProductMaterial]([ProductMaterialID], [ProductID], [PurchaseMaxTolerance],"
                        strSql = strSql & " [PurchaseMinTolerance], [RetestDays], [SamplingQuantity], [RoundOffValue],"
                        strSql = strSql & " [UpperCoverNorm], [LowerCoverNorm], [IsArRequired], [IsStandardRequired], [BagSize])"
                        strSql = strSql & " VALUES ("
                        strSql = strSql & "'" & str_ID & "'"
                        strSql = strSql & ",'" & strProductid & "'"
                        ' The tolerance and RetestDays values are inserted unquoted as numbers,
                        ' with 0 used when blank. SamplingQuantity, RoundOffValue and both cover
                        ' norms fall back to Null instead.
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("PurchaseMaxTolerance")) <> "", "" & Trim(drMendataryRow.Item("PurchaseMaxTolerance")) & "", 0) & ""
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("PurchaseMinTolerance")) <> "", "" & Trim(drMendataryRow.Item("PurchaseMinTolerance")) & "", 0) & ""
                        ' RetestDays is compared without Trim, unlike its neighbours.
                        strSql = strSql & "," & IIf(drMendataryRow.Item("RetestDays") <> "", "" & Trim(drMendataryRow.Item("RetestDays")) & "", 0) & ""
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("SamplingQuantity")) <> "", "" & Trim(drMendataryRow.Item("SamplingQuantity")) & "", "Null") & ""
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("RoundOffValue")) <> "", "" & Trim(drMendataryRow.Item("RoundOffValue")) & "", "Null") & ""
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("UpperCoverNorm")) <> "", "" & Trim(drMendataryRow.Item("UpperCoverNorm")) & "", "Null") & ""
                        strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("LowerCoverNorm")) <> "", "" & Trim(drMendataryRow.Item("LowerCoverNorm")) & "", "Null") & ""
                        If drMendataryRow.Item("IsArRequired") = True Then
                            strSql = strSql & ",'1'"
                        Else
                            strSql = strSql & ",'0'"
                        End If
                        If drMendataryRow.Item("IsStandardRequired") = True Then
                            strSql = strSql & ",'1'"
                        Else
                            strSql = strSql & ",'0'"
                        End If
                        ' BagSize is compared numerically. A zero value writes the literal 0; any
                        ' other value is written as its trimmed text, so 25.5 becomes 25.5.
                        strSql = strSql & " ," & IIf(drMendataryRow.Item("BagSize") <> 0.0, "" & Trim(drMendataryRow.Item("BagSize")) & "", 0) & ")"
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' The update uses the same defaults as the insert above: 0 for tolerances,
                        ' RetestDays and BagSize, and Null for the other numeric fields.
                        strSql = "Update [ProductMaterial] Set"
                        strSql = strSql & " PurchaseMaxTolerance = " & IIf(Trim(drMendataryRow.Item("PurchaseMaxTolerance")) <> "", "" & Trim(drMendataryRow.Item("PurchaseMaxTolerance")) & "", 0) & ""
                        strSql = strSql & ",PurchaseMinTolerance=" & IIf(Trim(drMendataryRow.Item("PurchaseMinTolerance")) <> "", "" & Trim(drMendataryRow.Item("PurchaseMinTolerance")) & "", 0) & ""
                        strSql = strSql & ",RetestDays = " & IIf(drMendataryRow.Item("RetestDays") <> "", "" & Trim(drMendataryRow.Item("RetestDays")) & "", 0) & ""
                        strSql = strSql & ",SamplingQuantity = " & IIf(Trim(drMendataryRow.Item("SamplingQuantity")) <> "", "" & Trim(drMendataryRow.Item("SamplingQuantity")) & "", "Null") & ""
                        strSql = strSql & ",RoundOffValue = " & IIf(Trim(drMendataryRow.Item("RoundOffValue")) <> "", "" & Trim(drMendataryRow.Item("RoundOffValue")) & "", "Null") & ""
                        ' The False test is explicit. A flag value that equals neither True nor
                        ' False leaves the column out of the SET list.
                        If drMendataryRow.Item("IsArRequired") = True Then
                            strSql = strSql & ",IsArRequired = '1'"
                        ElseIf drMendataryRow.Item("IsArRequired") = False Then
                            strSql = strSql & ",IsArRequired = '0'"
                        End If
                        If drMendataryRow.Item("IsStandardRequired") = True Then
                            strSql = strSql & ",IsStandardRequired = '1'"
                        ElseIf drMendataryRow.Item("IsStandardRequired") = False Then
                            strSql = strSql & ",IsStandardRequired = '0'"
                        End If
                        strSql = strSql & " ,BagSize = " & IIf(drMendataryRow.Item("BagSize") <> 0, "" & Trim(drMendataryRow.Item("BagSize")) & "", 0) & ""
                        strSql = strSql & " ,UpperCoverNorm = " & IIf(Trim(drMendataryRow.Item("UpperCoverNorm")) <> "", "" & Trim(drMendataryRow.Item("UpperCoverNorm")) & "", "Null") & ""
                        strSql = strSql & " ,LowerCoverNorm = " & IIf(Trim(drMendataryRow.Item("LowerCoverNorm")) <> "", "" & Trim(drMendataryRow.Item("LowerCoverNorm")) & "", "Null") & ""
                        ' Both ProductID and ProductMaterialID must match. If no row matches,
                        ' ExecuteNonQuery affects zero rows and no error is raised.
                        strSql = strSql & " Where ProductID = '" & Trim(strProductid) & "' AND ProductMaterialID = '" & Trim(strMaterialId) & "'"
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    End If

                Next
            End If
            'Product Pack
            If DsUpdate.Tables("ProductPack").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("ProductPack").Rows
                    ' Rows whose ProductPackID differs from the literal compared here are updated
                    ' in place. Rows carrying that literal go to the insert path.
                    If drMendataryRow.Item("ProductPackID") <> "00000000-0000-0000-0000-000000000000" Then
                        strSql = "Update ProductPack Set"
                        ' Productid and ProductPackID are concatenated without quotes. The row
                        ' values themselves must therefore already be valid SQL literal text.
                        strSql = strSql & " ProductID = " & drMendataryRow.Item("Productid") & ""
                        strSql = strSql & ",PackSize = " & IIf(Trim(drMendataryRow.Item("PackSize")) <> "", "" & drMendataryRow.Item("PackSize") & "", "Null") & ""
                        strSql = strSql & " Where ProductPackID = " & drMendataryRow.Item("ProductPackID") & ""
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' New pack rows with an empty ProductID are skipped without a statement.
                        If drMendataryRow.Item("ProductID") <> "" Then
                            strproductpackid = Nothing
                            strproductpackid = dsCommon.GetNewID(conMendatary, tran)
                            ' In the inserted row, the product being edited goes into
                            ' SemiProductID, and the row's own ProductID goes into ProductID.
                            strSql = "INSERT INTO [ProductPack]([ProductPackID], [SemiProductID], [ProductID], [PackSize]) VALUES("
                            strSql = strSql & "'" & strproductpackid & "'"
                            strSql = strSql & ",'" & strProductid & "'"
                            strSql = strSql & "," & IIf(drMendataryRow.Item("Productid") <> "", drMendataryRow.Item("Productid"), "Null") & ""
                            ' A PackSize whose text is "Null" is written as 0. Any other value is
                            ' appended unquoted.
                            strSql = strSql & "," & IIf(drMendataryRow.Item("PackSize") <> "Null", drMendataryRow.Item("PackSize"), 0) & ""
                            strSql = strSql & ")"
                            With cmdOrganisation
                                .Connection = conMendatary
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                Next
            End If

            ' All QC parameters of the product are deleted and then re-inserted from the table
            ' below. The delete must come first, or the old rows would remain next to the new
            ' ones.
            With cmdOrganisation
                strSql = "delete ProductQCParameter  where"
                strSql = strSql & " ProductID = '" & strProductid & "' "
                .Connection = conMendatary
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = tran
                .ExecuteNonQuery()
            End With

            ' When the ProductQCParameter table is empty, the product ends up with no QC
            ' parameters.
            If DsUpdate.Tables("ProductQCParameter").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("ProductQCParameter").Rows
                    strSql = " INSERT INTO [ProductQCParameter]([ProductQCParameterID], [ProductID], "
                    strSql = strSql & " [ParameterID],BaseValue,[SartDate]) VALUES("
                    ' Here the key is generated by SQL Server with NewID(), not by GetNewID as in
                    ' the other child tables.
                    strSql = strSql & " NewID()"
                    strSql = strSql & " ,'" & strProductid & "'"
                    strSql = strSql & " ,'" & drMendataryRow.Item("ParameterID") & "'"
                    ' BaseValue has embedded quotes doubled. ParameterID is quoted without
                    ' doubling.
                    strSql = strSql & " ,'" & Replace(drMendataryRow.Item("BaseValue"), "'", "''") & "'"
                    ' The date is formatted as eight digits (year, month, day) with the invariant
                    ' culture. SQL Server reads this form the same way under any language setting.
                    strSql = strSql & " ,'" & dtdate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "')"
                    With cmdOrganisation
                        .Connection = conMendatary
                        .CommandType = CommandType.Text
                        .CommandText = strSql
                        .Transaction = tran
                        .ExecuteNonQuery()
                    End With
                Next
            End If


            ' Standards, vendors, plants and cover norms share one pattern. A row with a real ID
            ' is updated; a row with the fixed literal ID is inserted with a key from GetNewID.
            If DsUpdate.Tables("ProductStandard").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("ProductStandard").Rows
                    If drMendataryRow.Item("ProductStandardID") <> "00000000-0000-0000-0000-000000000000" Then
                        strSql = "Update ProductStandard Set"
                        ' StandardID and Name are appended without quotes in both update and
                        ' insert. Their row values must already be SQL literal text.
                        strSql = strSql & " StandardID = " & IIf(Trim(drMendataryRow.Item("StandardID")) <> "", "" & drMendataryRow.Item("StandardID") & "", "Null") & ""
                        strSql = strSql & ",Name = " & IIf(Trim(drMendataryRow.Item("Name")) <> "", "" & drMendataryRow.Item("Name") & "", "NULL") & ""
                        strSql = strSql & " Where ProductStandardID = " & drMendataryRow.Item("ProductStandardID") & ""
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' New standard rows with a blank StandardID are skipped without a
                        ' statement.
                        If Trim(drMendataryRow.Item("StandardID")) <> "" Then
                            strproductstandardid = dsCommon.GetNewID(conMendatary, tran)
                            strSql = "INSERT INTO [ProductStandard]([ProductStandardID], [ProductID], [StandardID], [Name]) VALUES("
                            strSql = strSql & "'" & strproductstandardid & "'"
                            strSql = strSql & ",'" & strProductid & "'"
                            strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("StandardID")) <> "", "" & drMendataryRow.Item("StandardID") & "", "Null") & ""
                            strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("Name")) <> "", "" & drMendataryRow.Item("Name") & "", "NULL") & ""
                            strSql = strSql & ")"
                            With cmdOrganisation
                                .Connection = conMendatary
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                Next
            End If
            If DsUpdate.Tables("ProductVendor").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("ProductVendor").Rows
                    ' ProductVendorID, VendorID, VendorItemCode and VendorItemName are
                    ' concatenated unquoted, the same way as the standard columns.
                    If drMendataryRow.Item("ProductVendorID") <> "00000000-0000-0000-0000-000000000000" Then
                        strSql = "Update ProductVendor Set"
                        strSql = strSql & " VendorID = " & IIf(Trim(drMendataryRow.Item("VendorID")) <> "", "" & drMendataryRow.Item("VendorID") & "", "Null") & ""
                        strSql = strSql & ",VendorItemCode = " & IIf(Trim(drMendataryRow.Item("VendorItemCode")) <> "", "" & drMendataryRow.Item("VendorItemCode") & "", "NULL") & ""
                        strSql = strSql & ",VendorItemName = " & IIf(Trim(drMendataryRow.Item("VendorItemName")) <> "", "" & drMendataryRow.Item("VendorItemName") & "", "NULL") & ""
                        strSql = strSql & " Where ProductVendorID = " & drMendataryRow.Item("ProductVendorID") & ""
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        If Trim(Trim(drMendataryRow.Item("VendorID")) <> "") <> "" Then
                            strproductvendorid = Nothing
                            ' This test decides whether a new vendor row without a VendorID is
                            ' skipped.
                            If Trim(drMendataryRow.Item("VendorID")) <> "" Then
                                strproductvendorid = dsCommon.GetNewID(conMendatary, tran)
                                strSql = "INSERT INTO [ProductVendor]([ProductVendorID], [ProductID], [VendorID], [VendorItemCode],[VendorItemName], [Startdate]) VALUES("
                                strSql = strSql & "'" & strproductvendorid & "'"
                                strSql = strSql & ",'" & strProductid & "'"
                                strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("VendorID")) <> "", "" & drMendataryRow.Item("VendorID") & "", "Null") & ""
                                strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("VendorItemCode")) <> "", "" & drMendataryRow.Item("VendorItemCode") & "", "NULL") & ""
                                strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("VendorItemName")) <> "", "" & drMendataryRow.Item("VendorItemName") & "", "NULL") & ""
                                ' The vendor link's Startdate is taken from dtdate, in the same
                                ' eight-digit form as the QC start date.
                                strSql = strSql & ",'" & dtdate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
                                strSql = strSql & ")"
                                With cmdOrganisation
                                    .Connection = conMendatary
                                    .CommandType = CommandType.Text
                                    .CommandText = strSql
                                    .Transaction = tran
                                    .ExecuteNonQuery()
                                End With
                            End If
                        End If
                    End If
                Next
            End If
            If DsUpdate.Tables("ProductPlant").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("ProductPlant").Rows
                    ' The plant key column is named PlantProductID, not ProductPlantID.
                    If drMendataryRow.Item("PlantProductID") <> "00000000-0000-0000-0000-000000000000" Then
                        strSql = ""
                        strSql = "Update ProductPlant Set"
                        strSql = strSql & " PlantID = " & IIf(Trim(drMendataryRow.Item("PlantID")) <> "", "" & drMendataryRow.Item("PlantID") & "", "Null") & ""
                        ' BatchSize, BatchUnit and Yield are compared without Trim and default to
                        ' 0 when empty. They are appended unquoted.
                        strSql = strSql & ",BatchSize = " & IIf(drMendataryRow.Item("BatchSize") <> "", "" & drMendataryRow.Item("BatchSize") & "", 0) & ""
                        strSql = strSql & ",BatchUnit = " & IIf(drMendataryRow.Item("BatchUnit") <> "", "" & drMendataryRow.Item("BatchUnit") & "", 0) & ""
                        strSql = strSql & ",Yield = " & IIf(drMendataryRow.Item("Yield") <> "", "" & drMendataryRow.Item("Yield") & "", 0) & ""
                        strSql = strSql & " Where PlantProductID = " & drMendataryRow.Item("PlantProductID") & ""
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        If Trim(drMendataryRow.Item("PlantID")) <> "" Then
                            strproductplantid = dsCommon.GetNewID(conMendatary, tran)
                            ' As with packs, the product being edited is stored in SemiProductID.
                            ' PlantID comes from the row.
                            strSql = "INSERT INTO [ProductPlant]([PlantProductID], [PlantID], [SemiProductID], [BatchSize],[BatchUnit],[Yield]) VALUES("
                            strSql = strSql & "'" & strproductplantid & "'"
                            strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("PlantID")) <> "", "" & drMendataryRow.Item("PlantID") & "", "Null") & ""
                            strSql = strSql & ",'" & strProductid & "'"
                            strSql = strSql & "," & IIf(drMendataryRow.Item("BatchSize") <> "", "" & drMendataryRow.Item("BatchSize") & "", 0) & ""
                            strSql = strSql & "," & IIf(drMendataryRow.Item("BatchUnit") <> "", "" & drMendataryRow.Item("BatchUnit") & "", 0) & ""
                            strSql = strSql & "," & IIf(drMendataryRow.Item("Yield") <> "", "" & drMendataryRow.Item("Yield") & "", 0) & ""
                            strSql = strSql & ")"
                            With cmdOrganisation
                                .Connection = conMendatary
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                Next
            End If
            'cover norm
            If DsUpdate.Tables("CoverNorm").Rows.Count <> 0 Then
                For Each drMendataryRow In DsUpdate.Tables("CoverNorm").Rows
                    ' Cover norms are stored in the ProductLocCN table. The update also rewrites
                    ' ProductID to strProductid, which re-points the row to this product.
                    If drMendataryRow.Item("LocationCNID") <> "00000000-0000-0000-0000-000000000000" Then
                        strSql = "Update ProductLocCN Set"
                        strSql = strSql + " ProductID = '" & strProductid & "'"
                        strSql = strSql & ",LocationID = " & IIf(Trim(drMendataryRow.Item("LocationID")) <> "", "" & drMendataryRow.Item("LocationID") & "", "Null") & ""
                        ' Len is used here instead of Trim. A CoverNorm made only of spaces has a
                        ' non-zero length and is written as-is.
                        strSql = strSql & ",CoverNorm = " & IIf(Len(drMendataryRow.Item("CoverNorm")) <> 0, "" & drMendataryRow.Item("CoverNorm") & "", 0) & ""
                        strSql = strSql & " Where LocationCNID =  " & drMendataryRow.Item("LocationCNID") & ""
                        With cmdOrganisation
                            .Connection = conMendatary
                            .CommandType = CommandType.Text
                            .CommandText = strSql
                            .Transaction = tran
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' New cover-norm rows without a LocationID are skipped.
                        If Trim(drMendataryRow.Item("LocationID")) <> "" Then
                            strCoverNormId = dsCommon.GetNewID(conMendatary, tran)
                            strSql = "INSERT INTO [ProductLocCN]([LocationCNID], [ProductID], [LocationID], [CoverNorm]) VALUES("
                            strSql = strSql & " '" & strCoverNormId & "'"
                            strSql = strSql & ",'" & strProductid & "'"
                            strSql = strSql & "," & IIf(Trim(drMendataryRow.Item("LocationID")) <> "", "" & drMendataryRow.Item("LocationID") & "", "Null") & ""
                            strSql = strSql & "," & IIf(Len(drMendataryRow.Item("CoverNorm")) <> 0, "" & drMendataryRow.Item("CoverNorm") & "", 0) & ""
                            strSql = strSql & ")"
                            With cmdOrganisation
                                .Connection = conMendatary
                                .CommandType = CommandType.Text
                                .CommandText = strSql
                                .Transaction = tran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End If
                Next
            End If

            ' mstrDeleteQry holds SQL statements separated by ^. They run last, after all inserts
            ' and updates, in the same transaction.
            If Trim(mstrDeleteQry) <> "" Then
                Dim strmDelCPQmy() As String = Split(Trim(mstrDeleteQry), "^")
                ' The loop stops one short of the last element, so each statement must be followed
                ' by a ^. For example, "DELETE A^DELETE B^" splits into DELETE A, DELETE B and an
                ' empty string, and runs two statements. Without the trailing ^, the final
                ' statement would be ignored.
                For intI As Integer = LBound(strmDelCPQmy) To UBound(strmDelCPQmy) - 1
                    With cmdOrganisation
                        .Connection = conMendatary
                        .CommandType = CommandType.Text
                        .CommandText = Trim(strmDelCPQmy(intI))
                        .Transaction = tran
                        .ExecuteNonQuery()
                    End With
                Next
            End If

            ' Commit happens only after every statement has succeeded. Nothing is persisted before
            ' this point.
            tran.Commit()
            intRows = 0
            ' The message shows the code of the last Product row, or nothing if that table had no
            ' rows.
            strpoType = "DATA of Product Code " & strProductCode & " Successfully Updated..."

            dsCommon = Nothing


            tran = Nothing
            msdaReport = Nothing
            cmdOrganisation = Nothing
        Catch ex As Exception
            ' Rollback undoes every statement above, including the ID lookups done through
            ' dsCommon with this transaction.
            tran.Rollback()
            ' This error text is never returned, because the exception stored next is rethrown
            ' after the connection is closed.
            strpoType = "ERROR " & ex.Message
            dsCommon = Nothing

            tran = Nothing
            msdaReport = Nothing
            cmdOrganisation = Nothing
            objException = ex

            ' Exit Try continues after End Try, so the connection cleanup below runs on both
            ' paths.
            Exit Try
        End Try
        ' The connection is closed on both success and failure, before any rethrow.
        If conMendatary.State = ConnectionState.Open Then
            conMendatary.Close()
        End If
        conMendatary = Nothing
        objDBAccess = Nothing
        If Not objException Is Nothing Then
            ' The new exception carries only text: the original message, a line break, the class
            ' name of the running instance, a colon, and the name of the method where the error
            ' arose. For example, message M raised in method F becomes M, a new line, then
            ' dsProduct:F.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        ' This is reached only on success, so the caller receives the success message or an
        ' exception, never the "ERROR" text.
        Return strpoType
    End Function

End Class
