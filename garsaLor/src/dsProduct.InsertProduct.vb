Imports System.Data.SqlClient
Partial Public Class dsProduct



    ''' <summary>
    ''' Saves one new product and all its related records inside a single ReadCommitted transaction,
    ''' taking each part from a fixed table position in DsInsert: table 0 holds product rows, and
    ''' tables 1 to 6 hold pack, QC parameter, standard, vendor, plant and location cover-norm rows.
    ''' One ID from GetNewID becomes the ProductID for the product row and the link value for every
    ''' child insert, so the child tables all point at that one product. Each statement is built as
    ''' SQL text, and all of them share one SqlCommand, connection and transaction. On success it
    ''' commits and returns the product code; on any failure it rolls back, closes the connection
    ''' and throws an ApplicationException.
    ''' </summary>
    Public Function InsertProduct(ByVal DsInsert As DataSet, ByVal gstrLocCode As String, _
    ByVal gStrLocationID As String, ByVal gstrCompCode As String, ByVal gstrFinanialYear As String, _
    ByVal gstrUserName As String, ByVal dtdate As Date) As String


        Dim strQry As String = ""
        Dim strProdId As String = ""
        Dim objDBAccess As New DataBaseAccessSystem
        Dim ObjMisclnews As New dsMiscelleanous

        Dim objConn As SqlConnection
        Dim objTrans As SqlTransaction
        ' BeginTransaction only works on an open connection, so dbConnection must hand back one
        ' that is already open. These two calls sit outside the Try, so a failure here reaches the
        ' caller directly and no rollback is attempted.
        objConn = objDBAccess.dbConnection()
        ' Every command below sets Transaction to objTrans, so the single Commit or Rollback at
        ' the end covers the product and all of its child rows together.
        objTrans = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim daFill As New SqlDataAdapter
        Dim dr As DataRow
        Dim cmdExecuteQuery As New SqlCommand()
        Dim strMessage As String
        Dim strProdMatId As String
        Dim strNewId As String
        Dim strProdTechId As String
        Dim strProdQCId As String
        Dim strVendorId As String
        Dim strPlantProductId As String
        Dim strProdLocId As String
        Dim strProductId As String = ""
        Dim strPromoPrd As String = ""
        Dim strProdlob As String = ""
        Dim intCounter As Integer = 1
        ' Holds the caught exception so the connection can be closed after the Try before the
        ' exception is thrown again.
        Dim objException As Exception = Nothing

        Try

            ' When table 0 is empty, no product row is written and strProdId stays "", but the
            ' child tables are still processed using an empty strProductId.
            If DsInsert.Tables(0).Rows.Count <> 0 Then

                ' Fetched once per call. LIKE with no wildcard acts as an equality test on the
                ' name, and the result is used later to decide which rows also get a productbatch
                ' row.
                strQry = " select cast(producttypeid as varchar(100)) as ProductTypeID from producttype where name like 'PROMOTIONAL'"

                With cmdExecuteQuery
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strQry
                    .Transaction = objTrans
                End With
                strPromoPrd = CStr(cmdExecuteQuery.ExecuteScalar())



                ' Created once, before the loop, so the product row and every child insert in
                ' tables 1 to 6 share this same ProductID.
                strProductId = ObjMisclnews.GetNewID(objConn, objTrans)
                ' This placeholder is replaced by the product code after a commit. On failure it
                ' becomes an error text.
                strMessage = "False"

                For Each dr In DsInsert.Tables(0).Rows
                    ' A code of "NEW" asks getProductCode to produce the code from the name; any
                    ' other value is used as the code itself.
                    If dr("Code") = "NEW" Then
                        ' Apostrophes are doubled before the value goes into a quoted SQL literal,
                        ' so a name like O'Neil becomes O''Neil and the literal stays closed.
                        strProdId = getProductCode(Trim(Replace(dr("Name"), "'", "''")))
                    Else
                        strProdId = Trim(Replace(dr("Code"), "'", "''"))
                    End If
                    ' The VALUES list appended below must follow exactly this column order,
                    ' because each line adds one positional value.
                    strQry = "INSERT INTO [Product]([ProductID], [Code], [Name], [StartDate], [EndDate], [ProductClassID]" _
                    & ", [ProductTypeID], [UnitID], [Fraction], [Price], [Specification], [ShelfLifeInMonths]" _
                    & ", [IsContractorProduct], [POUOM], [StoreUOM], [ConvFactor],[IsActive],[SND_PROD_ID],[PYCNumber],[BatchPrefix],[lobID], oldCode,SecUnitID,Formula,CompanyID) VALUES("
                    strQry = strQry & "'" & strProductId & "'"
                    strQry = strQry & ", '" & strProdId & "'"
                    strQry = strQry & " ,'" & Trim(Replace(dr("Name"), "'", "''")) & "'"
                    ' The start date is written month first as MM/dd/yyyy, so SQL Server must read
                    ' it in a month-day-year order.
                    strQry = strQry & " ,'" & dtdate.ToString("MM/dd/yyyy") & "'"
                    ' EndDate is always NULL for a new product, and Fraction is always 0 two lines
                    ' below.
                    strQry = strQry & ", NULL "
                    strQry = strQry & " ,'" & dr("ProductClassID") & "'"
                    strQry = strQry & " ,'" & dr("ProductTypeID") & "'"
                    strQry = strQry & " ,'" & dr("UnitID") & "'"
                    strQry = strQry & " ,0"
                    ' Price goes in without quotes, as a numeric literal.
                    strQry = strQry & " ," & dr("Price")
                    strQry = strQry & " ,'" & Trim(Replace(dr("Specification"), "'", "''")) & "'"
                    ' A blank shelf life becomes SQL NULL. Otherwise the trimmed text is inserted
                    ' unquoted as a number, for example "12" gives 12.
                    strQry = strQry & " ," & IIf(Trim(dr("ShelfLifeInMonths")) <> "", "" & Trim(Replace(dr("ShelfLifeInMonths"), "'", "''")) & "", "Null")
                    ' Boolean columns are written as the literals 1 or 0, because the statement is
                    ' plain text rather than typed parameters.
                    If dr("IsContractorProduct") = True Then
                        strQry = strQry & ",1"
                    Else
                        strQry = strQry & ",0"
                    End If
                    ' Blank unit-of-measure IDs become NULL, and non-blank ones become quoted
                    ' strings. The same pattern applies to PYCNumber and LobID below.
                    strQry = strQry & " ," & IIf(Trim(dr("POUOMId")) <> "", "'" & Trim(Replace(dr("POUOMId"), "'", "''")) & "'", "Null")
                    strQry = strQry & " ," & IIf(Trim(dr("StoreUOMId")) <> "", "'" & Trim(Replace(dr("StoreUOMId"), "'", "''")) & "'", "Null")
                    ' Val reads the leading number from the text, so "2.5 kg" gives 2.5 and text
                    ' with no leading digits gives 0.
                    strQry = strQry & " ," & IIf(Trim(dr("ConvFactor")) <> "", Val(dr("ConvFactor")), "Null")

                    If dr("IsActive") = True Then
                        strQry = strQry & ",1"
                    Else
                        strQry = strQry & ",0"
                    End If
                    strQry = strQry & " , '" & dr("SND_PROD_ID") & "'"
                    strQry = strQry & " ," & IIf(Trim(dr("PYCNumber")) <> "", "'" & Trim(Replace(dr("PYCNumber"), "'", "''")) & "'", "Null")
                    strQry = strQry & " ,'" & Trim(Replace(dr("BatchPrefix"), "'", "''")) & "'"
                    strQry = strQry & " ," & IIf(Trim(dr("LobID")) <> "", "'" & Trim(Replace(dr("LobID"), "'", "''")) & "'", "Null")
                    ' OldCode, SecUnitID, Formula and CompanyID are always quoted, so a blank
                    ' value is stored as an empty string rather than NULL.
                    strQry = strQry & " ,'" & Trim(Replace(dr("OldCode"), "'", "''")) & "'"
                    strQry = strQry & " ,'" & Trim(Replace(dr("SecUnitID"), "'", "''")) & "'"
                    strQry = strQry & " ,'" & Trim(Replace(dr("Formula"), "'", "''")) & "'"
                    strQry = strQry & " ,'" & Trim(Replace(dr("CompanyID"), "'", "''")) & "'"
                    strQry = strQry & ")"

                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With

                    ' Reads the ProductID back by the code just inserted. If several products
                    ' share that code, ExecuteScalar returns the first row's value.
                    strQry = "select CAST(ProductID AS VARCHAR(100)) AS ProductID from product where code = '" & strProdId & "'"

                    With cmdExecuteQuery
                        .CommandText = strQry
                        .CommandType = CommandType.Text
                        .Connection = objConn
                        .Transaction = objTrans
                    End With
                    ' The text form of the ID is kept for the productbatch parameter below.
                    strProdlob = CStr(cmdExecuteQuery.ExecuteScalar())

                    ' This is a string comparison between the varchar-cast PROMOTIONAL type ID and
                    ' the row's ProductTypeID text, so both must be spelled the same, including
                    ' letter case.
                    If strPromoPrd = dr("ProductTypeID") Then

                        ' The shared command keeps its parameters between uses. Clearing them
                        ' stops a second promotional row from adding @ProductID and @rate a second
                        ' time.
                        cmdExecuteQuery.Parameters.Clear()

                        ' No column list is given, so the values must match the productbatch
                        ' table's column order. The 'N/A' and '0' values are fixed for every
                        ' promotional product.
                        strQry = " insert into productbatch values (newid(), @ProductID, 'N/A', null, null, null, @Rate, '0')"

                        cmdExecuteQuery.Parameters.Add("@ProductID", SqlDbType.VarChar).Value = strProdlob
                        cmdExecuteQuery.Parameters.Add("@rate", SqlDbType.Float).Value = dr("Price")

                        With cmdExecuteQuery
                            .CommandText = strQry
                            .CommandType = CommandType.Text
                            .Connection = objConn
                            .Transaction = objTrans
                            .ExecuteNonQuery()
                        End With

                    End If


                    ' A fresh ID is taken for the ProductMaterial row, which links to the product
                    ' through strProductId.
                    strProdTechId = ObjMisclnews.GetNewID(objConn, objTrans)
                    strQry = "INSERT INTO [ProductMaterial]([ProductMaterialID], [ProductID], [PurchaseMaxTolerance],"
                    strQry = strQry & " [PurchaseMinTolerance], [RetestDays], [SamplingQuantity], [RoundOffValue],"
                    strQry = strQry & " [UpperCoverNorm], [LowerCoverNorm], [IsArRequired], [IsStandardRequired], [BagSize])"
                    strQry = strQry & " VALUES("
                    strQry = strQry & "'" & strProdTechId & "'"
                    strQry = strQry & ",'" & strProductId & "'"
                    ' Blank tolerances and retest days fall back to 0, while blank sampling,
                    ' round-off and cover-norm values become NULL. Non-blank values are inserted
                    ' unquoted as numbers.
                    strQry = strQry & "," & IIf(Trim(dr("PurchaseMaxTolerance")) <> "", "" & Trim(dr("PurchaseMaxTolerance")) & "", 0)
                    strQry = strQry & "," & IIf(Trim(dr("PurchaseMinTolerance")) <> "", "" & Trim(dr("PurchaseMinTolerance")) & "", 0)
                    strQry = strQry & "," & IIf(dr("RetestDays") <> "", "" & Trim(dr("RetestDays")) & "", 0)
                    strQry = strQry & "," & IIf(Trim(dr("SamplingQuantity")) <> "", "" & Trim(dr("SamplingQuantity")) & "", "Null")
                    strQry = strQry & "," & IIf(Trim(dr("RoundOffValue")) <> "", "" & Trim(dr("RoundOffValue")) & "", "Null")
                    strQry = strQry & "," & IIf(Trim(dr("UpperCoverNorm")) <> "", "" & Trim(dr("UpperCoverNorm")) & "", "Null")
                    strQry = strQry & "," & IIf(Trim(dr("LowerCoverNorm")) <> "", "" & Trim(dr("LowerCoverNorm")) & "", "Null")
                    If dr("IsArRequired") = True Then
                        strQry = strQry & ",1"
                    Else
                        strQry = strQry & ",0"
                    End If
                    If dr("IsStandardRequired") = True Then
                        strQry = strQry & ",1"
                    Else
                        strQry = strQry & ",0"
                    End If
                    ' A BagSize of 0 is written as 0, and any other value is written as its
                    ' trimmed text. This also closes the VALUES list.
                    strQry = strQry & " ," & IIf(dr("BagSize") <> 0.0, "" & Trim(dr("BagSize")) & "", 0) & ")"
                Next
                With cmdExecuteQuery
                    .Connection = objConn
                    .CommandType = CommandType.Text
                    .CommandText = strQry
                    .Transaction = objTrans
                    .ExecuteNonQuery()
                End With
            End If

            ' The remaining blocks all follow one pattern: skip rows whose key column is blank,
            ' take a new ID from GetNewID, link the row to strProductId, and run the insert on the
            ' shared transaction.
            If DsInsert.Tables(1).Rows.Count <> 0 Then
                strNewId = Nothing
                For Each dr In DsInsert.Tables(1).Rows
                    If Trim(dr("Productid")) <> "" Then
                        strNewId = ObjMisclnews.GetNewID(objConn, objTrans)
                        ' The new product's ID goes into SemiProductID, while the row's Productid
                        ' goes into the ProductID column.
                        strQry = "INSERT INTO [ProductPack]([ProductPackID], [SemiProductID], [ProductID], [PackSize]) VALUES("
                        strQry = strQry & "'" & strNewId & "'"
                        strQry = strQry & ",'" & strProductId & "'"
                        ' Productid is inserted without quotes, so it must already be valid SQL,
                        ' such as a quoted literal.
                        strQry = strQry & "," & IIf(dr("Productid") <> "", dr("Productid"), "Null")
                        ' Only the literal text "Null" maps to 0. Any other PackSize, including an
                        ' empty one, is inserted as it stands.
                        strQry = strQry & "," & IIf(dr("PackSize") <> "Null", dr("PackSize"), 0)
                        strQry = strQry & ")"

                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next
            End If
            strProdQCId = Nothing
            If DsInsert.Tables(2).Rows.Count <> 0 Then
                For Each dr In DsInsert.Tables(2).Rows
                    If Trim(dr("ParameterID")) <> "" Then
                        strProdQCId = ObjMisclnews.GetNewID(objConn, objTrans)
                        ' SartDate is written with the same MM/dd/yyyy start date that the product
                        ' row uses.
                        strQry = "INSERT INTO [ProductQCParameter]([ProductQCParameterID], [ProductID], [ParameterID],basevalue,[SartDate]) VALUES("
                        strQry = strQry & "'" & strProdQCId & "'"
                        strQry = strQry & ",'" & strProductId & "'"
                        strQry = strQry & "," & IIf(Trim(dr("ParameterID")) <> "", "'" & dr("ParameterID") & "'", "Null")
                        ' BaseValue is always quoted with apostrophes doubled, so a blank value is
                        ' stored as an empty string.
                        strQry = strQry & ",'" & Replace(dr("BaseValue"), "'", "''") & "'"
                        strQry = strQry & ",'" & dtdate.ToString("MM/dd/yyyy") & "'"
                        strQry = strQry & ")"
                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next
            End If

            strProdMatId = Nothing
            If DsInsert.Tables(3).Rows.Count <> 0 Then
                For Each dr In DsInsert.Tables(3).Rows
                    If Trim(dr("StandardID")) <> "" Then
                        strProdMatId = ObjMisclnews.GetNewID(objConn, objTrans)
                        strQry = "INSERT INTO [ProductStandard]([ProductStandardID], [ProductID], [StandardID], [Name]) VALUES("
                        strQry = strQry & "'" & strProdMatId & "'"
                        strQry = strQry & ",'" & strProductId & "'"
                        ' StandardID and Name are inserted without quotes, so each must already be
                        ' a valid SQL value. Blank values become NULL.
                        strQry = strQry & "," & IIf(Trim(dr("StandardID")) <> "", dr("StandardID"), "Null")
                        strQry = strQry & "," & IIf(Trim(dr("Name")) <> "", dr("Name"), "NULL")
                        strQry = strQry & ")"
                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next
            End If

            strVendorId = Nothing
            If DsInsert.Tables(4).Rows.Count <> 0 Then
                For Each dr In DsInsert.Tables(4).Rows
                    If Trim(dr("VendorID")) <> "" Then
                        strVendorId = ObjMisclnews.GetNewID(objConn, objTrans)
                        strQry = "INSERT INTO [ProductVendor]([ProductVendorID], [ProductID]," _
                        & " [VendorID], [VendorItemCode],[VendorItemName], [Startdate]) VALUES("
                        strQry = strQry & "'" & strVendorId & "'"
                        strQry = strQry & ",'" & strProductId & "'"
                        ' VendorID, VendorItemCode and VendorItemName are all inserted unquoted,
                        ' and blank values become NULL.
                        strQry = strQry & "," & IIf(Trim(dr("VendorID")) <> "", dr("VendorID"), "Null")
                        strQry = strQry & "," & IIf(Trim(dr("VendorItemCode")) <> "", dr("VendorItemCode"), "NULL")
                        strQry = strQry & "," & IIf(Trim(dr("VendorItemName")) <> "", dr("VendorItemName"), "NULL")
                        strQry = strQry & ",'" & dtdate.ToString("MM/dd/yyyy") & "'"
                        strQry = strQry & ")"
                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next
            End If
            strPlantProductId = Nothing

            If DsInsert.Tables(5).Rows.Count <> 0 Then
                For Each dr In DsInsert.Tables(5).Rows
                    If Trim(dr("PlantID")) <> "" Then
                        strPlantProductId = ObjMisclnews.GetNewID(objConn, objTrans)
                        ' Here the product's ID goes into SemiProductID, and PlantID comes second.
                        strQry = "INSERT INTO [ProductPlant]([PlantProductID], [PlantID], [SemiProductID], [BatchSize],[BatchUnit],[Yield]) VALUES("
                        strQry = strQry & "'" & strPlantProductId & "'"
                        strQry = strQry & "," & IIf(Trim(dr("PlantID")) <> "", dr("PlantID"), "Null")
                        strQry = strQry & ",'" & strProductId & "'"
                        ' Empty BatchSize, BatchUnit or Yield values become 0. Any other value is
                        ' inserted unquoted.
                        strQry = strQry & "," & IIf(dr("BatchSize") <> "", dr("BatchSize"), 0)
                        strQry = strQry & "," & IIf(dr("BatchUnit") <> "", dr("BatchUnit"), 0)
                        strQry = strQry & "," & IIf(dr("Yield") <> "", dr("Yield"), 0)
                        strQry = strQry & ")"
                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next
            End If


            strProdLocId = Nothing
            If DsInsert.Tables(6).Rows.Count <> 0 Then
                For Each dr In DsInsert.Tables(6).Rows
                    If Trim(dr("LocationID")) <> "" Then
                        strProdLocId = ObjMisclnews.GetNewID(objConn, objTrans)
                        strQry = "INSERT INTO [ProductLocCN]([LocationCNID], [ProductID], [LocationID], [CoverNorm]) VALUES("
                        strQry = strQry & " '" & strProdLocId & "'"
                        strQry = strQry & ",'" & strProductId & "'"
                        strQry = strQry & "," & IIf(Trim(dr("LocationID")) <> "", dr("LocationID"), "Null")
                        ' A CoverNorm with zero length becomes 0, and otherwise its value is
                        ' inserted as it stands.
                        strQry = strQry & "," & IIf(Len(dr("CoverNorm")) <> 0, dr("CoverNorm"), 0)
                        strQry = strQry & ")"
                    With cmdExecuteQuery
                        .Connection = objConn
                        .CommandType = CommandType.Text
                        .CommandText = strQry
                        .Transaction = objTrans
                        .ExecuteNonQuery()
                    End With
                    End If
                Next

            End If

            ' Commit runs only after every table has been inserted without error, so either the
            ' whole product is saved or none of it is.
            objTrans.Commit()
            ' The return value is the code of the last product row processed, or "" when table 0
            ' was empty.
            strMessage = strProdId
            ObjMisclnews = Nothing
            objTrans = Nothing
            daFill = Nothing
            cmdExecuteQuery = Nothing
        Catch ex As Exception
            ' Because the exception is thrown again below, this text is never returned to the
            ' caller.
            strMessage = "ERROR : " & ex.Message
            ' This undoes every insert made so far in this call, including any child rows.
            objTrans.Rollback()
            ObjMisclnews = Nothing
            objTrans = Nothing
            daFill = Nothing
            cmdExecuteQuery = Nothing
            objException = ex
        End Try
        ' This runs after both the success path and the failure path, so the connection is closed
        ' before the method returns or throws.
        If (objConn.State = ConnectionState.Open) Then
            objConn.Close()
        End If
        objConn = Nothing
        objDBAccess = Nothing

        If objException IsNot Nothing Then
            ' The new message is the original message, a new line, the runtime class name, a
            ' colon, and the name of the method that raised the error. The original exception is
            ' not attached as an inner exception.
            Throw New ApplicationException(objException.Message & vbNewLine & TypeName(Me) & ":" & objException.TargetSite.Name)
        Else
            objException = Nothing
            Return strMessage
        End If
    End Function

End Class
