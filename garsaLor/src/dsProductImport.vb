Imports System.Data.SqlClient
''' <summary>
''' Imports products from a sheet: each row names its Code and Name and, by name, its ProductType,
''' ProductClass and Unit; the plant rows name ProductCode, PlantCode and BatchSize.
''' </summary>
Public Class dsProductImport

    ''' <summary>
    ''' Checks each product row against the product masters. Returns the rows with the ids found
    ''' (ProductTypeID, ProductClassID, UnitID) and, in Remarks, what is wrong with each; Remarks is
    ''' empty for a row that can be imported.
    ''' </summary>
    Public Function cmdValidate_Click(ByVal dsProductDtls As DataSet) As DataSet
        ' Works on a copy so the added columns and remarks never touch the caller's DataSet. A
        ' sheet column already named ProductTypeID, ProductClassID, UnitID or Remarks makes the
        ' Add calls below throw.
        Dim objDs As DataSet = dsProductDtls.Copy()
        Dim ObjCmd As New SqlCommand
        Dim objCon As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        objCon = DbAccess.dbConnection
        Dim objex As Exception = Nothing
        Dim dr As DataRow
        Dim strRemarks As String
        Try
            With objDs.Tables(0)
                .TableName = "ProductDtls"
                .Columns.Add("ProductTypeID", GetType(String))
                .Columns.Add("ProductClassID", GetType(String))
                .Columns.Add("UnitID", GetType(String))
                .Columns.Add("Remarks", GetType(String))
            End With
            ObjCmd.Connection = objCon
            ObjCmd.CommandType = CommandType.Text
            ' Each row is checked on its own. Two sheet rows with the same new Code or Name both
            ' pass, because only rows already in Product are counted.
            For Each dr In objDs.Tables(0).Rows
                strRemarks = ""
                ' Appending "" turns a DBNull cell into an empty string before Trim, so a missing
                ' value reads as blank.
                If Trim(dr("Code") & "") = "" Then strRemarks &= "Code is blank; "
                If Trim(dr("Name") & "") = "" Then strRemarks &= "Name is blank; "

                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@Code", Trim(dr("Code") & ""))
                ObjCmd.Parameters.AddWithValue("@Name", Trim(dr("Name") & ""))
                ObjCmd.CommandText = "select count(*) from Product where Code = @Code"
                ' ExecuteScalar returns the count as an object. Any match of the trimmed value
                ' adds the remark.
                If ObjCmd.ExecuteScalar > 0 Then strRemarks &= "Code already exists; "
                ObjCmd.CommandText = "select count(*) from Product where Name = @Name"
                If ObjCmd.ExecuteScalar > 0 Then strRemarks &= "Name already exists; "

                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@ProductType", Trim(dr("ProductType") & ""))
                ObjCmd.Parameters.AddWithValue("@ProductClass", Trim(dr("ProductClass") & ""))
                ObjCmd.Parameters.AddWithValue("@Unit", Trim(dr("Unit") & ""))
                ObjCmd.CommandText = "select cast(ProductTypeID as varchar(50)) from ProductType where Name = @ProductType"
                ' ExecuteScalar returns Nothing when no row matches. The If swaps that for DBNull
                ' so the IsDBNull test below catches a missing name. If several rows share the
                ' name, the first row returned supplies the ID.
                dr("ProductTypeID") = If(ObjCmd.ExecuteScalar, DBNull.Value)
                If IsDBNull(dr("ProductTypeID")) Then strRemarks &= "Product Type not found; "
                ObjCmd.CommandText = "select cast(ProductClassID as varchar(50)) from ProductClass where Name = @ProductClass"
                dr("ProductClassID") = If(ObjCmd.ExecuteScalar, DBNull.Value)
                If IsDBNull(dr("ProductClassID")) Then strRemarks &= "Product Class not found; "
                ' Units are not a table of their own. They are the Code rows whose CodeType is
                ' named 'Unit'.
                ObjCmd.CommandText = "select cast(Code.CodeID as varchar(50)) from Code INNER JOIN CodeType ON Code.CodeTypeID = CodeType.CodeTypeID where CodeType.Name = 'Unit' and Code.Name = @Unit"
                dr("UnitID") = If(ObjCmd.ExecuteScalar, DBNull.Value)
                If IsDBNull(dr("UnitID")) Then strRemarks &= "Unit not found; "

                ' Remarks build up in check order. Example: a known Name and an unknown Unit give
                ' "Name already exists; Unit not found; ".
                dr("Remarks") = strRemarks
            Next
            ' The result is set only when every row is checked. On failure objDs is dropped and
            ' the error is rethrown below.
            cmdValidate_Click = objDs
        Catch ex As Exception
            objDs = Nothing
            objex = ex
        End Try
        ' Cleanup runs on both paths, before any rethrow.
        If objCon.State = ConnectionState.Open Then
            objCon.Close()
        End If
        objCon = Nothing
        DbAccess = Nothing
        ObjCmd = Nothing
        If Not (objex Is Nothing) Then
            ' Only the message, the class name and the failing method name are kept. The original
            ' exception is not attached as the inner exception.
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
    End Function

    ''' <summary>
    ''' Checks the rows again and inserts the valid products, each with its plant rows, in one
    ''' transaction. Rows with remarks are left out. Returns how many products were imported.
    ''' </summary>
    Public Function cmdImport_Click(ByVal dsProductData As DataSet, ByVal datasetplant As DataSet) As String
        ' Validation runs again through cmdValidate_Click, on its own connection and outside the
        ' transaction. Its Remarks decide which rows are inserted.
        Dim dsValid As DataSet = cmdValidate_Click(dsProductData)
        Dim objMisc As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        Dim objCon As SqlConnection
        Dim DbAccess As New DataBaseAccessSystem
        objCon = DbAccess.dbConnection
        ' BeginTransaction needs an open connection. Every command below, and each GetNewID call,
        ' runs in this one transaction.
        Dim SqlTrans As SqlTransaction = objCon.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objex As Exception = Nothing
        Dim dr, drPlant As DataRow
        Dim strProductID As String
        Dim objPlantID As Object
        Dim intCount As Integer = 0
        Try
            ObjCmd.Connection = objCon
            ObjCmd.CommandType = CommandType.Text
            ObjCmd.Transaction = SqlTrans
            For Each dr In dsValid.Tables(0).Rows
                ' Rows with any remark are skipped without error and are not counted.
                If dr("Remarks") = "" Then
                    strProductID = objMisc.GetNewID(objCon, SqlTrans)
                    ObjCmd.Parameters.Clear()
                    ObjCmd.Parameters.AddWithValue("@ProductID", strProductID)
                    ObjCmd.Parameters.AddWithValue("@Code", Trim(dr("Code")))
                    ObjCmd.Parameters.AddWithValue("@Name", Trim(dr("Name")))
                    ObjCmd.Parameters.AddWithValue("@StartDate", Today)
                    ' These IDs come from the lookups in cmdValidate_Click, read as varchar text.
                    ObjCmd.Parameters.AddWithValue("@ProductClassID", dr("ProductClassID"))
                    ObjCmd.Parameters.AddWithValue("@ProductTypeID", dr("ProductTypeID"))
                    ObjCmd.Parameters.AddWithValue("@UnitID", dr("UnitID"))
                    ObjCmd.CommandText = "INSERT INTO [Product]([ProductID], [Code], [Name], [StartDate], [ProductClassID], [ProductTypeID], [UnitID], [IsActive])" & _
                        " VALUES(@ProductID, @Code, @Name, @StartDate, @ProductClassID, @ProductTypeID, @UnitID, 1)"
                    ObjCmd.ExecuteNonQuery()

                    ' For each imported product, every plant row is scanned and matched on trimmed
                    ' ProductCode against the product Code. Plant rows that match no imported
                    ' product are never written.
                    For Each drPlant In datasetplant.Tables(0).Rows
                        If Trim(drPlant("ProductCode") & "") = Trim(dr("Code")) Then
                            ObjCmd.Parameters.Clear()
                            ObjCmd.Parameters.AddWithValue("@PlantCode", Trim(drPlant("PlantCode") & ""))
                            ObjCmd.CommandText = "select cast(PlantID as varchar(50)) from Plant where Code = @PlantCode"
                            objPlantID = If(ObjCmd.ExecuteScalar, DBNull.Value)
                            ' An unknown plant code aborts the whole import. The rollback also
                            ' removes products inserted earlier in the loop.
                            If IsDBNull(objPlantID) Then
                                Throw New ApplicationException("Plant " & drPlant("PlantCode") & " not found")
                            End If
                            ' @PlantCode stays in the collection alongside the insert parameters.
                            ' The insert text does not reference it.
                            ObjCmd.Parameters.AddWithValue("@PlantProductID", objMisc.GetNewID(objCon, SqlTrans))
                            ObjCmd.Parameters.AddWithValue("@PlantID", objPlantID)
                            ObjCmd.Parameters.AddWithValue("@SemiProductID", strProductID)
                            ' Val reads the leading number in the text, so a blank BatchSize is
                            ' stored as 0 and "12.5kg" as 12.5.
                            ObjCmd.Parameters.AddWithValue("@BatchSize", Val(drPlant("BatchSize") & ""))
                            ObjCmd.CommandText = "INSERT INTO [ProductPlant]([PlantProductID], [PlantID], [SemiProductID], [BatchSize])" & _
                                " VALUES(@PlantProductID, @PlantID, @SemiProductID, @BatchSize)"
                            ObjCmd.ExecuteNonQuery()
                        End If
                    Next
                    ' Counts products only, not their plant rows.
                    intCount += 1
                End If
            Next
            ' Nothing is committed until every valid row and its plant rows are written.
            SqlTrans.Commit()
            ' Example: three valid rows give "3 Products Imported Successfully".
            cmdImport_Click = intCount & " Products Imported Successfully"
        Catch Ex As Exception
            SqlTrans.Rollback()
            ' This text is never returned, because the exception is rethrown after cleanup.
            cmdImport_Click = "ERROR : " & Ex.Message
            objex = Ex
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        DbAccess = Nothing
        ObjCmd = Nothing
        If Not (objex Is Nothing) Then
            Throw (New ApplicationException(objex.Message & vbCrLf & TypeName(Me) & ":" & objex.TargetSite.Name))
        End If
    End Function
End Class
