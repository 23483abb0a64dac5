' Loads and saves the alternate products recorded for an input product of a BOM stage, plus the
' product and standard lists used to choose them. Each public function opens its own connection
' from DataBaseAccessSystem and closes it after the Try block. Any failure is caught, cleanup
' runs, and the error is rethrown as an ApplicationException with the class and failing method
' appended. OpenAlt and UpdateAlternateProducts both find the BomStageProduct row by stage and
' product, taking the first match. Rows read by OpenAlt into the "AltProduct" table have the
' column names that UpdateAlternateProducts reads back when it saves.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Public Class dsAlternateProduct

    ''' <summary>
    ''' Returns a DataSet with two tables: "Product", holding every product sorted by name, and
    ''' "Std", which links each ProductID to the names of its standards through ProductStandard. IDs
    ''' are cast to varchar(50), so callers get them as strings.
    ''' </summary>
    Public Function FillCombo() As DataSet

        Dim AdForm As New SqlDataAdapter()
        Dim CmdForm As New SqlCommand()

        Dim StrSQL As String

        Dim DbAccess As New DataBaseAccessSystem
        Dim CnProduct As SqlConnection

        Dim DsForm As DataSet

        'Open Data Connection
        DsForm = New DataSet()
        CnProduct = DbAccess.dbConnection()
        Dim objErr As System.Exception = Nothing

        Try
            StrSQL = "Select cast(Product.ProductID as varchar(50))as ProductID, Product.Code,Product.OldCode, Product.Name From Product Order by Name"

            With CmdForm
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = CnProduct
            End With
            ' The fill is skipped when no connection was obtained, which leaves the "Product"
            ' table absent from the DataSet.
            If Not IsNothing(CmdForm.Connection) Then
                AdForm.SelectCommand = CmdForm
                AdForm.Fill(DsForm, "Product")
            End If

            StrSQL = "select Code.Name AS PharmaName,cast(Code.CodeID as varchar(50)) As ProductStandardID,cast(Productstandard.ProductID as varchar(50)) as ProductID From Code INNER JOIN "
            StrSQL = StrSQL + " ProductStandard ON ProductStandard.StandardID = Code.CodeID"

            ' The same command and adapter are reused, so the second Fill adds a separate "Std"
            ' table to the same DataSet rather than replacing "Product".
            With CmdForm
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = CnProduct
            End With
            If Not IsNothing(CmdForm.Connection) Then
                AdForm.SelectCommand = CmdForm
                AdForm.Fill(DsForm, "Std")
            End If

            FillCombo = DsForm
            DsForm = Nothing
            AdForm = Nothing
            CmdForm = Nothing
        Catch e As Exception
            DsForm = Nothing
            AdForm = Nothing
            CmdForm = Nothing
            objErr = e
        End Try
        ' Runs after both success and failure, so the connection is closed whether or not a query
        ' threw.
        If CnProduct.State = ConnectionState.Open Then CnProduct.Close()
        CnProduct = Nothing
        DbAccess = Nothing

        'if Error then Throw it to the interface
        If Not objErr Is Nothing Then
            ' The message is the original text, a newline, the class name, ":" and the name of the
            ' method where the exception was raised. The original stack trace is not carried over.
            Throw New ApplicationException(objErr.Message & _
                vbNewLine & TypeName(Me) & _
                ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If

    End Function
    ''' <summary>
    ''' Finds the INPUT BomStageProduct row for the given stage, product and standard, then loads
    ''' its alternates into an "AltProduct" table. If no stage product matches, an empty DataSet
    ''' with no tables is returned.
    ''' </summary>
    Public Function OpenAlt(ByVal StrStageID As String, ByVal strStageProductID As String, ByVal strPharmaGroupID As String) As DataSet

        Dim DsForm As New DataSet
        Dim DbAccess As New DataBaseAccessSystem
        Dim DsMisc As New dsMiscelleanous
        Dim AdForm As New SqlDataAdapter
        Dim CnProduct As SqlConnection = DbAccess.dbConnection()
        Dim CmdForm As New SqlCommand
        Dim DrStageProduct As SqlDataReader = Nothing
        Dim objErr As System.Exception = Nothing
        Dim strStageProduct As String
        Try
            '--- Selecting Stage Product ID ----
            Dim StrSQL As String
            StrSQL = "SELECT cast(BomStageProductID as varchar(50)) as BomStageProductID, cast(BomStageID as varchar(50)) as BomStageID, cast(ProductID as varchar(50)) as ProductID, cast(StandardID as varchar(50)) as StandardID, MovementType"
            StrSQL = StrSQL + " From BomStageProduct"
            ' An empty stage ID puts the literal NULL into the comparison in place of the
            ' @BomStageID parameter.
            StrSQL = StrSQL + " WHERE(BomStageID =" & IIf(StrStageID = "", "NULL", "@BomStageID") & ")"
            StrSQL = StrSQL + " AND (ProductID = @ProductID)"
            ' An empty pharma group ID means the stage product must have no standard. Otherwise it
            ' must match the given standard.
            If strPharmaGroupID <> "" Then
                StrSQL = StrSQL + " AND (StandardID = @StandardID) "
            Else
                StrSQL = StrSQL + " AND (StandardID IS Null) "
            End If
            StrSQL = StrSQL + " AND (MovementType = 'INPUT')"
            With CmdForm
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = CnProduct
                .Parameters.AddWithValue("@BomStageID", If(StrStageID, ""))
                .Parameters.AddWithValue("@ProductID", If(strStageProductID, ""))
                ' @StandardID is added in both cases. When the query uses IS Null, it is sent but
                ' not referenced.
                .Parameters.AddWithValue("@StandardID", If(strPharmaGroupID, ""))
                DrStageProduct = CmdForm.ExecuteReader(CommandBehavior.Default)
            End With
            ' Only the first matching row is read. Any later rows with the same stage, product and
            ' standard are ignored.
            If DrStageProduct.HasRows Then
                Do While DrStageProduct.Read
                    strStageProduct = DrStageProduct.Item("BomStageProductID")
                    Exit Do
                Loop
            End If
            DrStageProduct.Close()
            ' strStageProduct is still Nothing when no row matched. Trim(Nothing) gives "", so Len
            ' is 0 and the alternates query is skipped.
            If Len(Trim(strStageProduct)) <> 0 Then
                ''' Selecting Alternate Products for Bom Stage Product
                StrSQL = "SELECT cast(BomStageAlternateProduct.BomStageAlternateProductID as varchar(50)) as BomStageAlternateProductID, cast(BomStageAlternateProduct.BomStageProductID as varchar(50)) as BomStageProductID, cast(BomStageAlternateProduct.ProductID as varchar(50)) as ProductID,"
                StrSQL = StrSQL + " cast(BomStageAlternateProduct.StandardID as varchar(50)) as StandardID, BomStageAlternateProduct.Quantity, BomStageAlternateProduct.Priority, Code.Code AS PharmaGroupCode,"
                StrSQL = StrSQL + " Code.Name AS PharmaGroupName, Product.Code AS ProductCode, Product.Name AS ProductName"
                StrSQL = StrSQL + " FROM BomStageAlternateProduct INNER JOIN"
                ' The INNER JOIN drops alternates whose ProductID has no Product row. The LEFT
                ' JOIN on Code keeps alternates without a standard, leaving PharmaGroupCode and
                ' PharmaGroupName null.
                StrSQL = StrSQL + " Product ON BomStageAlternateProduct.ProductID = Product.ProductID LEFT JOIN"
                StrSQL = StrSQL + " Code ON BomStageAlternateProduct.StandardID = Code.CodeID"
                StrSQL = StrSQL + " Where BOMStageProductID=@BomStageProductID"

                With CmdForm
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Connection = CnProduct
                    ' The three earlier parameters remain on the command. Only @BomStageProductID
                    ' is referenced by this query.
                    .Parameters.AddWithValue("@BomStageProductID", strStageProduct)
                End With
                If Not IsNothing(CmdForm.Connection) Then
                    AdForm.SelectCommand = CmdForm
                    AdForm.Fill(DsForm, "AltProduct")
                End If
            End If
            OpenAlt = DsForm
            DsForm = Nothing
            AdForm = Nothing
            CmdForm = Nothing
        Catch ex As Exception
            'return the error if any
            DsForm = Nothing
            AdForm = Nothing
            CmdForm = Nothing
            objErr = ex

        End Try

        If CnProduct.State = ConnectionState.Open Then CnProduct.Close()
        CnProduct = Nothing
        DbAccess = Nothing


        'if Error then Throw it to the interface
        If Not objErr Is Nothing Then
            Throw New ApplicationException(objErr.Message & _
                vbNewLine & TypeName(Me) & _
                ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If

    End Function

    ''' <summary>
    ''' Replaces all alternates of one stage product inside a single ReadCommitted transaction. It
    ''' deletes the existing rows, then inserts one row per record of DsInsert's "AltProduct" table.
    ''' On success it returns "Updated Successfully". On any error the transaction is rolled back,
    ''' so the old alternates remain.
    ''' </summary>
    Public Function UpdateAlternateProducts(ByVal DsInsert As DataSet, ByVal StageProductid As String, ByVal BOMID As String) As String
        Dim DbAccess As New DataBaseAccessSystem
        Dim DsMisc As New dsMiscelleanous
        Dim AdProductStandard As New SqlDataAdapter
        Dim CnProduct As SqlConnection = DbAccess.dbConnection()
        Dim CmdProductStandard As New SqlCommand
        Dim DrProductStandard As SqlDataReader = Nothing
        ' The transaction is started on the connection returned by dbConnection, so that
        ' connection must already be open at this point.
        Dim TxnProduct As SqlTransaction = CnProduct.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objErr As System.Exception = Nothing
        Dim strStageProduct As String
        Dim strNewID As String

        Try
            '--- Delete the Existing Alt Products ---
            Dim StrSQL As String
            ' BOMID is matched against BomStageID, so the BOMStage subquery only confirms that the
            ' stage exists.
            StrSQL = " Delete From BOMStageAlternateProduct Where BOMStageProductID IN ( "
            StrSQL = StrSQL & " Select BOMStageProductID From BOMStageProduct Where ProductID = @ProductID And BOMStageID IN ( "
            StrSQL = StrSQL & " Select BOMStageID From BOMStage Where BomStageID = @BomStageID))"
            With CmdProductStandard
                .Connection = CnProduct
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Transaction = TxnProduct
                .Parameters.AddWithValue("@ProductID", If(StageProductid, ""))
                .Parameters.AddWithValue("@BomStageID", If(BOMID, ""))
                .ExecuteNonQuery()
            End With
            '--- Selecting Stage Product ID ----
            StrSQL = "SELECT cast(BomStageProductID as varchar(50)) as BomStageProductID, cast(BomStageID as varchar(50)) as BomStageID, cast(ProductID as varchar(50)) as ProductID, cast(StandardID as varchar(50)) as StandardID, MovementType"
            StrSQL = StrSQL + " From BomStageProduct"
            StrSQL = StrSQL + " WHERE(BomStageID = @BomStageID)"
            StrSQL = StrSQL + " AND (ProductID = @ProductID)"
            StrSQL = StrSQL + " AND (MovementType = 'INPUT')"
            ' The select reuses the command's @ProductID, @BomStageID and Transaction from the
            ' delete. Clearing the parameters here would break this query.
            With CmdProductStandard
                .CommandType = CommandType.Text
                .CommandText = StrSQL
                .Connection = CnProduct
                DrProductStandard = CmdProductStandard.ExecuteReader(CommandBehavior.Default)
            End With
            ' Unlike OpenAlt, this lookup does not filter on StandardID, so the first INPUT row
            ' for the product in this stage is used.
            If DrProductStandard.HasRows Then
                Do While DrProductStandard.Read
                    strStageProduct = DrProductStandard.Item("BomStageProductID")
                    Exit Do
                Loop
            End If
            DrProductStandard.Close()
            '---- Insert Into BOMProductStandard Table ----
            StrSQL = ""
            ' Zero rows in "AltProduct" leaves the stage product with no alternates after the
            ' delete. A missing "AltProduct" table throws and the delete is rolled back.
            Dim I As Integer
            For I = 0 To DsInsert.Tables("AltProduct").Rows.Count - 1
                '---Getting a New ID---
                strNewID = DsMisc.GetNewID(CnProduct, TxnProduct)
                StrSQL = " Insert into BOMStageAlternateProduct ([BOMStageAlternateProductID], [BomStageProductID],"
                StrSQL = StrSQL + " [ProductID] , [StandardID], [Quantity], [Priority]) VALUES ( "
                StrSQL = StrSQL + " @BOMStageAlternateProductID"
                StrSQL = StrSQL + ",@BomStageProductID"
                StrSQL = StrSQL + ",@AltProductID"
                StrSQL = StrSQL + ",@StandardID"
                StrSQL = StrSQL + ",@Quantity"
                StrSQL = StrSQL + ",@Priority"
                StrSQL = StrSQL + ")"
                With CmdProductStandard
                    .Connection = CnProduct
                    .CommandType = CommandType.Text
                    .CommandText = StrSQL
                    .Transaction = TxnProduct
                    ' Clearing stops parameters from the earlier queries and the previous row from
                    ' piling up on the reused command.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@BOMStageAlternateProductID", If(strNewID, ""))
                    ' If no stage product was found, the inserts use "" as BomStageProductID.
                    .Parameters.AddWithValue("@BomStageProductID", If(strStageProduct, ""))
                    .Parameters.AddWithValue("@AltProductID", If(Not IsDBNull(DsInsert.Tables("AltProduct").Rows(I).Item("ProductID")), CObj(Trim(DsInsert.Tables("AltProduct").Rows(I).Item("ProductID"))), DBNull.Value))
                    ' An empty or null StandardID is stored as NULL. Other values are trimmed.
                    .Parameters.AddWithValue("@StandardID", If(Not IsDBNull(DsInsert.Tables("AltProduct").Rows(I).Item("StandardID")) AndAlso Not DsInsert.Tables("AltProduct").Rows(I).Item("StandardID") = "", CObj(Trim(DsInsert.Tables("AltProduct").Rows(I).Item("StandardID"))), DBNull.Value))
                    ' Val reads the leading number from the text form, for example "12.5 kg"
                    ' becomes 12.5 and "abc" becomes 0. DBNull stays NULL.
                    .Parameters.AddWithValue("@Quantity", If(Not IsDBNull(DsInsert.Tables("AltProduct").Rows(I).Item("Quantity")), CObj(Val(DsInsert.Tables("AltProduct").Rows(I).Item("Quantity"))), DBNull.Value))
                    .Parameters.AddWithValue("@Priority", If(Not IsDBNull(DsInsert.Tables("AltProduct").Rows(I).Item("Priority")), CObj(Val(DsInsert.Tables("AltProduct").Rows(I).Item("Priority"))), DBNull.Value))
                    .ExecuteNonQuery()
                End With

            Next

            ' Commit is reached only after the delete and every insert succeed. Any exception
            ' before it jumps to the Rollback below.
            TxnProduct.Commit()
            UpdateAlternateProducts = "Updated Successfully"
            AdProductStandard = Nothing
            CmdProductStandard = Nothing
        Catch ex As Exception
            'return the error if any
            AdProductStandard = Nothing
            CmdProductStandard = Nothing
            ' Rolls back the delete as well, restoring the previous alternates.
            TxnProduct.Rollback()
            objErr = ex

        End Try

        If CnProduct.State = ConnectionState.Open Then CnProduct.Close()
        CnProduct = Nothing
        DbAccess = Nothing

        'If Error then Throw it to the interface
        If Not objErr Is Nothing Then
            Throw New ApplicationException(objErr.Message &
                    vbNewLine & TypeName(Me) &
                    ":" & objErr.TargetSite.Name)
        Else
            objErr = Nothing
        End If

    End Function

End Class
