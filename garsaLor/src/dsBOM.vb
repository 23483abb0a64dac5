Imports System.Data.SqlClient
''' <summary>
''' Data access for bills of materials. Each public method opens its own connection through
''' DataBaseAccessSystem, runs its SQL, and closes the connection in Finally. Any error is rethrown
''' as an ApplicationException whose message ends with the class and the failing method name. Writes
''' go through a ReadCommitted transaction, so a header, its stages, their lines and alternates are
''' saved or discarded together.
''' </summary>
Public Class dsBOM

    ''' <summary>
    ''' Fills four lookup tables into one DataSet: Product, BOMType, Plant and Stage. One command
    ''' and one adapter are reused, so each block resets CommandText before its fill.
    ''' </summary>
    Public Function FillCombo(ByVal LocationId As String, ByVal LocCode As String) As DataSet

        Dim dsTM As DataSet
        Dim objException As Exception = Nothing
        Dim ObjDataAdapter As New SqlDataAdapter
        Dim objCmd As New SqlCommand
        Dim strSql As String
        Dim ObjConn As SqlConnection
        Dim objdbAccess As New DataBaseAccessSystem
        ' Each call gets its own connection, which Finally closes whether or not the fills
        ' succeed.
        ObjConn = objdbAccess.dbConnection
        dsTM = New DataSet
        Try

            ''Fill Product
            strSql = ""
            ' Only products whose type definition is SP or FG are listed. The display name carries
            ' the type in braces after three spaces; for example, a product Tablet of type FG
            ' shows as Tablet   {FG}.
            strSql = "Select Cast(ProductId as varchar(50))as ProductId,(Product.Name + '   {' + ProductType.ProductTypeDefination + '}') as Name,Product.Code, Cast(product.producttypeid as varchar(50)) as producttypeid From Product INNER JOIN ProductType ON ProductType.ProductTypeID=Product.ProductTypeID "
            strSql += " Where ProductTypeDefination IN ('SP','FG')  Order By Product.Name "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            ' If the connection is closed, the adapter opens it for the fill and leaves it as it
            ' found it.
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Product")
            End If

            ''Fill BOMType 
            strSql = ""
            ' BOM types are the Code rows of one fixed code type. CodeId is cast to text like
            ' every ID this class returns.
            strSql = "Select cast(CodeId as varchar(50))as CodeId,Name  From Code WHERE CodeTypeID = '{9D5FF1C5-2F27-11D6-B39C-0050BA899FDD}' Order By Name "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "BOMType")
            End If

            ''Fill Plant(Location)
            strSql = ""
            strSql = "Select cast(PlantId as varchar(50))as PlantId,Name,Code From Plant "
            ' Any location code other than HDOF sees only its own plants; HDOF sees every plant.
            ' The parameter stays on the shared command during the Stage query, where nothing
            ' refers to it.
            If Not LocCode = "HDOF" Then
                strSql &= " WHERE LocationID = @LocationID"
                objCmd.Parameters.AddWithValue("@LocationID", If(LocationId, ""))
            End If
            strSql &= " order by name"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Plant")
            End If

            ''Fill Stage 
            strSql = ""
            ' Stages are the Code rows of another fixed code type, sorted by name.
            strSql = " Select cast(CodeId as varchar(50))as CodeId,Name  from Code WHERE CodeTypeID = '{1F30245F-37C3-11D6-B3A7-0050BA899FDD}' Order By Name "
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Stage")
            End If

            ' The return value keeps its reference to the DataSet, so clearing dsTM afterwards
            ' does not lose it.
            FillCombo = dsTM

            dsTM = Nothing
            ObjDataAdapter = Nothing
            objCmd = Nothing

        Catch Exp As Exception
            dsTM = Nothing
            ObjDataAdapter = Nothing
            objCmd = Nothing
            objException = Exp
        Finally
            ' This runs on success and failure alike. The wrapped exception is thrown only after
            ' the connection is closed.
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            objdbAccess = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Loads a BOM with its stages, stage lines and alternate products into Hdr, Stages,
    ''' StageProduct and Altproduct. strFilter is one condition applied to all four queries. The
    ''' header query prefixes it with Bom. and the others with BomStage., so it must name a column
    ''' found in both tables, such as BomID. An empty filter loads every BOM.
    ''' </summary>
    Public Function OpenBOM(Optional ByVal strFilter As String = "") As DataSet

        Dim dsTM As DataSet
        Dim objException As Exception = Nothing
        Dim ObjDataAdapter As New SqlDataAdapter
        Dim objCmd As New SqlCommand
        Dim strSql As String
        Dim ObjConn As SqlConnection
        Dim objdbAccess As New DataBaseAccessSystem
        ObjConn = objdbAccess.dbConnection
        dsTM = New DataSet
        Try


            ' IDs are cast to varchar(50) so the DataTables hold them as strings, which is how
            ' InsertData, UpdateData and their RowFilter expressions compare them.
            strSql = "SELECT cast(BOM.BomID as varchar(50))as BomID, cast(BOM.ProductID as varchar(50))as ProductID, Product.Code AS ProductCode, Product.Name AS ProductName, cast(BOM.BomTypeID as varchar(50))as BomTypeID, "
            strSql &= " Code.Code AS BomTypeCode, Code.Name AS BomTypeName, cast(BOM.PlantID as varchar(50))as PlantID,"
            strSql &= " Plant.Code AS PlantCode, Plant.Name AS PlantName, BOM.Code AS BOMCode,"
            strSql &= " BOM.Name AS BOMName, BOM.StartDate, BOM.EndDate, BOM.StandardYeild,BOM.IsVariant,"
            strSql &= " BOM.RnDNumber, BOM.RndDate, BOM.Remark as Remarks,Bom.Status as Status, cast(Product.ProducttypeID as varchar(50)) as ProducttypeID,ControlNo, recordNo, RecordDate, SuperRecordNo "
            ' These are old-style comma joins, so a BOM without a matching product, BOM type code
            ' or plant is left out.
            strSql &= " From BOM, Product, Code, Plant"
            strSql &= " Where BOM.ProductID = Product.ProductID"
            strSql &= " AND BOM.BomTypeID = Code.CodeID"
            strSql &= " AND BOM.PlantID = Plant.PlantID "
            ' A non-blank filter is appended as text after the Bom. prefix; a blank or all-space
            ' filter adds no condition.
            If Not Trim(strFilter) = "" Then
                strSql &= " AND Bom." & strFilter
            End If
            strSql &= "Order By BomTypeName, ProductName, BOMName"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Hdr")
            End If

            ' The product is a left join, so stages without a product still appear, with empty
            ' product columns.
            strSql = "SELECT cast(BomStage.BomID as varchar(50))as BomID, cast(BomStage.BomStageID as varchar(50))as BomStageID, cast(BomStage.StageID as varchar(50))as StageID, Code.Code AS StageCode,"
            strSql &= " Code.Name AS StageName, BomStage.StageOrder, cast(BomStage.ProductID as varchar(50))as ProductID, Product.Code AS ProductCode,"
            strSql &= " Product.Name AS ProductName, BomStage.StageInQty, BomStage.StageOutQty,BomStage.StageYeild,"
            strSql &= " BomStage.CycleTime, BomStage.Remark, BomStage.FillVolume, BomStage.StandardPotency FROM BomStage INNER JOIN Code ON BomStage.StageID = Code.CodeID"
            strSql &= " LEFT OUTER JOIN Product ON BomStage.ProductID = Product.ProductID "
            If Not Trim(strFilter) = "" Then
                strSql &= " Where BomStage." & strFilter
            End If
            strSql &= " Order By StageOrder"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Stages")
            End If

            strSql = "SELECT cast(BomStage.BomID as varchar(50))as BOMID, cast(BomStageProduct.BomStageID as varchar(50))as BOMStageID, cast(BomStage.StageID as varchar(50))as StageID,"
            strSql &= " BomStageProduct.MovementType, cast(BomStageProduct.ProductID as varchar(50))as ProductID, Product.Code AS ProductCode,Product.OldCode AS oldCode,"
            strSql &= " Product.Name AS ProductName, cast(Product.UnitID as varchar(50))as UnitID, Code.Name AS UnitName,"
            ' ISNULL turns a missing pharma group into empty strings, which InsertData and
            ' UpdateData test with = "" to decide whether StandardID is stored as NULL.
            strSql &= " ISNULL(cast(BomStageProduct.StandardID as varchar(50)), '')as PharmaGroupID, ISNULL(Code_1.Code, '') AS PharmaGroupCode,"
            strSql &= " ISNULL(Code_1.Name, '') AS PharmaGroupName, BomStageProduct.ExplosionOrder,BomStageProduct.isbufferCalc,"
            strSql &= " BomStageProduct.Quantity, cast(BomStageProduct.FormulaID as varchar(50))as FormulaID,BomStageProduct.IsReqQCCal,BomStageProduct.AdjustedFrom ,BomStageProduct.IsMain,"
            strSql &= " BomStageProduct.IngredientState, cast(BomStageProduct.BomStageProductID as varchar(50))as BomStageProductID, BomStageProduct.Stages as Stages,BomStageProduct.LabelClaim, BomStageProduct.Overages  FROM BomStageProduct"
            strSql &= " INNER JOIN BomStage ON BomStageProduct.BomStageID = BomStage.BomStageID INNER JOIN Product ON"
            strSql &= " BomStageProduct.ProductID = Product.ProductID INNER JOIN Code ON"
            strSql &= " Product.UnitID = Code.CodeID LEFT OUTER JOIN"
            strSql &= " Code Code_1 ON BomStageProduct.StandardID = Code_1.CodeID "
            If Not Trim(strFilter) = "" Then
                strSql &= " Where BomStage." & strFilter
            End If
            ' Each stage's lines come back together, with Input sorting before Output and each
            ' group in explosion order.
            strSql &= " Order By BOMID,BomStageID,StageID,MovementType,ExplosionOrder"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "StageProduct")
            End If

            ' The aliases cross over. BStageProductID is the alternate's parent line ID, while
            ' BOMStageProductID holds the parent line's ProductID. UpdateData relies on this,
            ' matching alternates to a line by stage and product rather than by line ID.
            strSql = "SELECT cast(BomStageAlternateProduct.BomStageAlternateProductID as varchar(50)) as BomStageAlternateProductID,cast(BomStageAlternateProduct.BomStageProductID as varchar(50)) as BStageProductID,cast(BomStageAlternateProduct.ProductID as varchar(50)) as ProductID,"
            strSql &= " cast(BomStageAlternateProduct.StandardID as varchar(50)) as StandardID,BomStageAlternateProduct.Quantity,"
            strSql &= " BomStageAlternateProduct.Priority,cast(BomStageProduct.BOMStageID as varchar(50)) as BOMStageID ,cast(BomStageProduct.ProductID as varchar(50)) as  BOMStageProductID"
            strSql &= " ,Product.Code as ProductCode,Product.Name as ProductName , isnull(Code.Name,'') as  PharmaGroupName "
            strSql &= " FROM BomStageAlternateProduct INNER JOIN BomStageProduct"
            strSql &= " ON BomStageAlternateProduct.BomStageProductID = BomStageProduct.BomStageProductID"
            strSql &= " inner join BomStage On BomStage.BomStageID=BomStageProduct.BomStageID "
            strSql &= " inner join Product On BomStageAlternateProduct.ProductID=Product.ProductID "
            strSql &= " Left Outer Join Code On Code.CodeID=BomStageAlternateProduct.StandardID "
            If Not Trim(strFilter) = "" Then
                strSql &= " Where BomStage." & strFilter
            End If
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Altproduct")
            End If

            OpenBOM = dsTM

            dsTM = Nothing

            ObjDataAdapter = Nothing
            objCmd = Nothing

        Catch Exp As Exception
            dsTM = Nothing
            ObjDataAdapter = Nothing
            objCmd = Nothing
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            objdbAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Header-only search that returns distinct rows. Only the Hdr table is filled.
    ''' </summary>
    Public Function OpenBOMFind(Optional ByVal strFilter As String = "") As DataSet

        Dim dsTM As DataSet
        Dim objException As Exception = Nothing
        Dim ObjDataAdapter As New SqlDataAdapter
        Dim objCmd As New SqlCommand
        Dim strSql As String
        Dim ObjConn As SqlConnection
        Dim objdbAccess As New DataBaseAccessSystem
        ObjConn = objdbAccess.dbConnection
        dsTM = New DataSet
        Try


            strSql = "SELECT Distinct cast(BOM.BomID as varchar(50))as BomID, cast(BOM.ProductID as varchar(50))as ProductID, Product.Code AS ProductCode, Product.Name AS ProductName, cast(BOM.BomTypeID as varchar(50))as BomTypeID, "
            strSql &= " Code.Code AS BomTypeCode, Code.Name AS BomTypeName, cast(BOM.PlantID as varchar(50))as PlantID,"
            strSql &= " Plant.Code AS PlantCode, Plant.Name AS PlantName, BOM.Code AS BOMCode,"
            strSql &= " BOM.Name AS BOMName, BOM.StartDate, BOM.EndDate, BOM.StandardYeild,BOM.IsVariant,ControlNo, recordNo, RecordDate, SuperRecordNo, "
            strSql &= " BOM.RnDNumber, BOM.RndDate, BOM.Remark as Remarks,Bom.Status as Status, cast(Product.ProducttypeID as varchar(50)) as ProducttypeID"
            strSql &= " From BOM inner join Product on bom.productid=product.productid inner join Code on bom.bomtypeid=code.codeid "
            strSql &= " inner join Plant on bom.plantid=Plant.plantid  "
            If Not Trim(strFilter) = "" Then
                ' The filter is appended with AND after the Plant join's ON clause, so it becomes
                ' part of that inner join and drops rows as a WHERE would. It may use any joined
                ' table, qualified where column names clash.
                strSql &= " AND " & strFilter
            End If
            strSql &= "Order By BomTypeName, ProductName, BOMName"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = ObjConn
            End With
            If Not IsNothing(objCmd.Connection) Then
                ObjDataAdapter.SelectCommand = objCmd
                ObjDataAdapter.Fill(dsTM, "Hdr")
            End If


            OpenBOMFind = dsTM

            dsTM = Nothing

            ObjDataAdapter = Nothing
            objCmd = Nothing

        Catch Exp As Exception
            dsTM = Nothing
            ObjDataAdapter = Nothing
            objCmd = Nothing
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            objdbAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the BOM exists with Status 'Approve', the value ApproveData writes.
    ''' It returns False for any other status or an unknown ID. Errors are rethrown wrapped, never
    ''' returned as False.
    ''' </summary>
    Public Function AllowEdit(ByVal BOMid As String) As Boolean
        Dim ObjdbAccess As New DataBaseAccessSystem
        Dim ObjConn As SqlConnection
        Dim ObjDataAdapter As New SqlDataAdapter
        Dim strsql As String
        ObjConn = ObjdbAccess.dbConnection
        Dim ObjCmd As New SqlCommand
        Dim ObjDataReader As SqlDataReader = Nothing
        Dim objException As Exception = Nothing

        Try

            strsql = " Select * from Bom where BomID = @BomID and Status='Approve'"
            With ObjCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = ObjConn
                ' A Nothing ID is sent as an empty string.
                .Parameters.AddWithValue("@BomID", If(BOMid, ""))
                ObjDataReader = .ExecuteReader(CommandBehavior.Default)
            End With
            If ObjDataReader.HasRows Then
                AllowEdit = True
            Else
                AllowEdit = False
            End If
            ObjDataReader.Close()
        Catch Exp As Exception
            ObjDataReader = Nothing
            ObjDataAdapter = Nothing
            ObjCmd = Nothing
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            ObjdbAccess = Nothing
            If (Not objException Is Nothing) Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)

            End If
            objException = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Saves a new BOM in one transaction: the header, then, for each qualifying Details row, one
    ''' BomStage and its BomStageProduct lines. No alternate products are written here. If the code
    ''' or name is already taken, it returns that bare value. On commit it returns 'BOM:
    ''' &lt;name&gt; Inserted Successfully'. On any error it rolls back and throws, so the 'ERROR :'
    ''' text set in the Catch never reaches the caller.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet, ByVal dsStageDetails As DataSet) As String

        Dim ObjdbAccess As New DataBaseAccessSystem
        Dim ObjdsMiscelleanous As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        Dim ds As New DataSet
        Dim ObjDA As New SqlDataAdapter
        Dim ObjConn As SqlConnection
        ObjConn = ObjdbAccess.dbConnection
        ' The transaction starts before the duplicate checks so that they and every insert share
        ' it.
        Dim ObjTrans As SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing
        Try
            ' The duplicate checks run inside the transaction before any insert. Returning here
            ' leaves the transaction uncommitted; Finally then closes the connection, and closing
            ' rolls the transaction back.
            If Not BOMisUnique(DsInsert.Tables("Hdr").Rows(0)("BomCode"), "", ObjConn, ObjTrans) Then
                InsertData = DsInsert.Tables("Hdr").Rows(0)("BomCode")
                Exit Function
            End If
            If Not BOMisUnique("", DsInsert.Tables("Hdr").Rows(0)("BomName"), ObjConn, ObjTrans) Then
                InsertData = DsInsert.Tables("Hdr").Rows(0)("BomName")
                Exit Function
            End If

            Dim strTrnNo As String
            Dim strHdrID As String
            Dim strDtlID As String
            Dim strDtlID1 As String

            ' The header ID is generated first so every stage row can point at it.
            strHdrID = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)


            ' The typed code is used unless the isBomCodeAuto parameter reads TRUE, in any letter
            ' case.
            strTrnNo = DsInsert.Tables("Hdr").Rows(0)("BomCode")
            Dim strsql As String
            strsql = " select paramvalue from comparameter where paramname = 'isBomCodeAuto' "
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
            End With
            If UCase(ObjCmd.ExecuteScalar) = "TRUE" Then
                ' The auto code is the highest existing code plus one. With no BOMs yet, ISNULL
                ' supplies 10000000 and the first code is 10000001.
                strsql = " select (isnull(Max(Code),10000000)+1) as BomCode from BOM"
                ObjCmd.CommandText = strsql
                ObjCmd.Transaction = ObjTrans
                strTrnNo = ObjCmd.ExecuteScalar
            End If
            With DsInsert.Tables("Hdr").Rows(0)
                'Insert data in the Header table 
                strsql = "INSERT INTO [BOM]([BomID], [ProductID], [BomTypeID], [PlantID], [Code], [Version], [Name], [StartDate], [EndDate], [StandardYeild], [RnDNumber], [RndDate], [Remark],[Status],[ControlNo], [RecordNo],[RecordDate],[SuperRecordNo],[IsVariant]) VALUES("
                ' A new BOM always gets Version 0 and a NULL EndDate; StartDate and RndDate both
                ' take the login date.
                strsql &= "@BomID, @ProductID, @BomTypeID, @PlantID, @Code, 0, @Name, @StartDate, Null, @StandardYeild, @RnDNumber, @RndDate, @Remark, @Status, @ControlNo, @RecordNo, @RecordDate, @SuperRecordNo, @IsVariant)"

                ' Parameters are cleared before each statement because one command object carries
                ' every insert in this method.
                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@BomID", strHdrID)
                ObjCmd.Parameters.AddWithValue("@ProductID", AsText(.Item("ProductID")))
                ObjCmd.Parameters.AddWithValue("@BomTypeID", IIf(Not Trim(.Item("BomTypeID")) = "", AsText(.Item("BomTypeID")), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@PlantID", IIf(Not Trim(.Item("PlantID")) = "", AsText(.Item("PlantID")), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@Code", IIf(Not Trim(strTrnNo) = "", Trim(strTrnNo), "Null"))
                ObjCmd.Parameters.AddWithValue("@Name", IIf(Not Trim(.Item("BOMName")) = "", Trim(AsText(.Item("BOMName"))), "Null"))
                ' Dates are sent as MM/dd/yyyy text and converted by the server.
                ObjCmd.Parameters.AddWithValue("@StartDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
                ObjCmd.Parameters.AddWithValue("@StandardYeild", IIf(Not Trim(.Item("StandardYeild")) = "", .Item("StandardYeild"), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@RnDNumber", AsText(.Item("RnDNumber")))
                ObjCmd.Parameters.AddWithValue("@RndDate", CDate(.Item("LoginDate")).ToString("MM/dd/yyyy"))
                ObjCmd.Parameters.AddWithValue("@Remark", AsText(.Item("Remarks")))
                ObjCmd.Parameters.AddWithValue("@Status", AsText(.Item("Status")))
                ObjCmd.Parameters.AddWithValue("@ControlNo", AsText(.Item("ControlNo")))
                ObjCmd.Parameters.AddWithValue("@RecordNo", AsText(.Item("RecordNo")))
                ObjCmd.Parameters.AddWithValue("@RecordDate", CDate(.Item("RecordDate")).ToString("MM/dd/yyyy"))
                ObjCmd.Parameters.AddWithValue("@SuperRecordNo", AsText(.Item("SuperRecordNo")))
                ' CBool turns IsVariant into a 1 or 0 bit; a DBNull there throws and the whole
                ' save is rolled back.
                ObjCmd.Parameters.AddWithValue("@IsVariant", IIf(CBool(.Item("IsVariant")), 1, 0))

            End With

            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                ' The header is inserted before any stage so that stage rows can reference its new
                ' ID.
                .ExecuteNonQuery()
            End With
            Dim i As Integer
            With DsInsert.Tables("Details")
                For i = 0 To .Rows.Count - 1
                    ' A Details row is saved only when StageID, StageCode and StageName are
                    ' non-blank and IsDetails is Y; other rows are skipped without notice. VB's
                    ' And does not short-circuit, so every one of these columns is read for every
                    ' row.
                    If Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageID")) = "" And Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageCode")) = "" And Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageName")) = "" And Trim(DsInsert.Tables("Details").Rows(i).Item("IsDetails")) = "Y" Then
                        ''Insert Into Stage Table        

                        'Insert Stage Details

                        If Not IsNothing(dsStageDetails) Then
                            If Not IsNothing(dsStageDetails.Tables("Stages")) Then
                                If dsStageDetails.Tables("Stages").Rows.Count > 0 Then
                                    dsStageDetails.Tables("Stages").DefaultView.RowFilter = ""
                                    ' The stage's own values come from dsStageDetails.Stages,
                                    ' matched by DetailStageID. Only the first match is used. With
                                    ' no match, neither the stage nor its lines are written.
                                    dsStageDetails.Tables("Stages").DefaultView.RowFilter = "DetailStageID = '" & DsInsert.Tables("Details").Rows(i).Item("StageID") & "'"
                                    If dsStageDetails.Tables("Stages").DefaultView.Count > 0 Then

                                        ' The new BomStage ID is kept in strDtlID so the line
                                        ' inserts below can point at it.
                                        strDtlID = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)

                                        strsql = "INSERT INTO [BomStage]([BomStageID], [BomID], [StageID], [StageOrder],"
                                        strsql &= "[ProductID], [StageInQty], [StageOutQty], [StageYeild], [CycleTime],"
                                        strsql &= "[Remark], [StandardPotency], [FillVolume]) VALUES("

                                        ' The stage's own ProductID is always written as NULL.
                                        strsql &= "@BomStageID, @BomID, @StageID, @StageOrder, Null, @StageInQty, @StageOutQty, @StageYeild, @CycleTime, @Remark, @StandardPotency, @FillVolume)"
                                        With dsStageDetails.Tables("Stages").DefaultView(0)
                                            ObjCmd.Parameters.Clear()
                                            ObjCmd.Parameters.AddWithValue("@BomStageID", strDtlID)
                                            ObjCmd.Parameters.AddWithValue("@BomID", strHdrID)
                                            ObjCmd.Parameters.AddWithValue("@StageID", IIf(Not Trim(.Item("DetailStageID")) = "", Trim(AsText(.Item("DetailStageID"))), DBNull.Value))
                                            ObjCmd.Parameters.AddWithValue("@StageOrder", IIf(Not Trim(.Item("DetailStageOrder")) = "", Trim(AsText(.Item("DetailStageOrder"))), DBNull.Value))
                                            ' Blank in and out quantities are stored as 0; the
                                            ' other blank stage fields are stored as NULL.
                                            ObjCmd.Parameters.AddWithValue("@StageInQty", IIf(Not Trim(.Item("InQty")) = "", Trim(AsText(.Item("InQty"))), 0))
                                            ObjCmd.Parameters.AddWithValue("@StageOutQty", IIf(Not Trim(.Item("OutQty")) = "", Trim(AsText(.Item("OutQty"))), 0))
                                            ObjCmd.Parameters.AddWithValue("@StageYeild", IIf(Not Trim(.Item("Yeild")) = "", Trim(AsText(.Item("Yeild"))), DBNull.Value))
                                            ObjCmd.Parameters.AddWithValue("@CycleTime", IIf(Not Trim(.Item("CycleTime")) = "", Trim(AsText(.Item("CycleTime"))), DBNull.Value))
                                            ObjCmd.Parameters.AddWithValue("@Remark", IIf(Not Trim(.Item("Remarks")) = "", Trim(AsText(.Item("Remarks"))), DBNull.Value))
                                            ObjCmd.Parameters.AddWithValue("@StandardPotency", IIf(Not Trim(.Item("StandardPotency")) = "", Trim(AsText(.Item("StandardPotency"))), DBNull.Value))
                                            ObjCmd.Parameters.AddWithValue("@FillVolume", IIf(Not Trim(.Item("FillVolume")) = "", Trim(AsText(.Item("FillVolume"))), DBNull.Value))
                                        End With
                                        'now insert data in details table
                                        With ObjCmd
                                            .Connection = ObjConn
                                            .CommandType = CommandType.Text
                                            .CommandText = strsql
                                            .Transaction = ObjTrans
                                            .ExecuteNonQuery()
                                        End With


                                        'Insert StagesProduct
                                        If Not IsNothing(dsStageDetails) Then
                                            If Not IsNothing(dsStageDetails.Tables("StagesProd")) Then
                                                If dsStageDetails.Tables("StagesProd").Rows.Count > 0 Then
                                                    dsStageDetails.Tables("StagesProd").DefaultView.RowFilter = ""
                                                    ' Lines for this stage are picked from StagesProd by
                                                    ' the Details row's StageID. Each line gets its own
                                                    ' new ID and points at strDtlID.
                                                    dsStageDetails.Tables("StagesProd").DefaultView.RowFilter = " StageID = '" & Trim(DsInsert.Tables("Details").Rows(i).Item("StageID")) & "' "
                                                    If dsStageDetails.Tables("StagesProd").DefaultView.Count > 0 Then
                                                        Dim j As Integer
                                                        ''Insert Data into StageProduct
                                                        For j = 0 To dsStageDetails.Tables("StagesProd").DefaultView.Count - 1
                                                            ' A new line ID is drawn for every line inside the
                                                            ' same transaction.
                                                            strDtlID1 = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)
                                                            strsql = "INSERT INTO [BomStageProduct]([BomStageProductID], [BomStageID],"
                                                            strsql &= "[MovementType], [ProductID], [StandardID], [ExplosionOrder],"
                                                            strsql &= "[Quantity], [FormulaID], [IsMain], [IngredientState], [IsReqQCCal], [AdjustedFrom],[Stages],[isbufferCalc],[LabelClaim],[Overages]) VALUES("
                                                            strsql &= "@BomStageProductID, @BomStageID, @MovementType, @ProductID, @StandardID, @ExplosionOrder, @Quantity, @FormulaID, @IsMain, @IngredientState, @IsReqQCCal, @AdjustedFrom, @Stages, @isbufferCalc, @LabelClaim, @Overages)"
                                                            With dsStageDetails.Tables("StagesProd").DefaultView(j)
                                                                ObjCmd.Parameters.Clear()
                                                                ObjCmd.Parameters.AddWithValue("@BomStageProductID", strDtlID1)
                                                                ObjCmd.Parameters.AddWithValue("@BomStageID", strDtlID)
                                                                ObjCmd.Parameters.AddWithValue("@MovementType", IIf(Not IsDBNull(.Item("MovementType")), Trim(AsText(.Item("MovementType"))), DBNull.Value))
                                                                ObjCmd.Parameters.AddWithValue("@ProductID", IIf(Not IsDBNull(.Item("ProductID")), Trim(AsText(.Item("ProductID"))), DBNull.Value))
                                                                ' PharmaGroupID, FormulaID, IngredientState, Stages,
                                                                ' LabelClaim and Overages use an empty string to
                                                                ' mean no value, which is stored as NULL.
                                                                ObjCmd.Parameters.AddWithValue("@StandardID", IIf(Not .Item("PharmaGroupID") = "", AsText(.Item("PharmaGroupID")), DBNull.Value))
                                                                ' Val reads the leading number of the text, so
                                                                ' '3.75' gives 3.75 and a blank gives 0.
                                                                ObjCmd.Parameters.AddWithValue("@ExplosionOrder", Val(.Item("ExplosionOrder")))
                                                                ObjCmd.Parameters.AddWithValue("@Quantity", Val(.Item("Quantity")))
                                                                ObjCmd.Parameters.AddWithValue("@FormulaID", IIf(Not .Item("FormulaID") = "", AsText(.Item("FormulaID")), DBNull.Value))
                                                                ObjCmd.Parameters.AddWithValue("@IsMain", IIf(CBool(.Item("IsMain")), 1, 0))
                                                                ObjCmd.Parameters.AddWithValue("@IngredientState", IIf(Not .Item("IngredientState") = "", AsText(.Item("IngredientState")), DBNull.Value))
                                                                ObjCmd.Parameters.AddWithValue("@IsReqQCCal", IIf(CBool(.Item("IsReqQCCal")), 1, 0))
                                                                ObjCmd.Parameters.AddWithValue("@AdjustedFrom", IIf(CBool(.Item("AdjustedFrom")), 1, 0))
                                                                ObjCmd.Parameters.AddWithValue("@Stages", IIf(Not .Item("Stages") = "", AsText(.Item("Stages")), DBNull.Value))
                                                                ' A NULL isbufferCalc is saved as 0 instead of being
                                                                ' passed to CBool.
                                                                If Not IsDBNull(.Item("isbufferCalc")) Then
                                                                    ObjCmd.Parameters.AddWithValue("@isbufferCalc", IIf(CBool(.Item("isbufferCalc")), 1, 0))
                                                                Else
                                                                    ObjCmd.Parameters.AddWithValue("@isbufferCalc", 0)
                                                                End If
                                                                ObjCmd.Parameters.AddWithValue("@LabelClaim", IIf(Not .Item("LabelClaim") = "", AsText(.Item("LabelClaim")), DBNull.Value))
                                                                ObjCmd.Parameters.AddWithValue("@Overages", IIf(Not .Item("Overages") = "", AsText(.Item("Overages")), DBNull.Value))
                                                            End With
                                                            'now insert data in details table
                                                            With ObjCmd
                                                                .Connection = ObjConn
                                                                .CommandType = CommandType.Text
                                                                .CommandText = strsql
                                                                .Transaction = ObjTrans
                                                                .ExecuteNonQuery()
                                                            End With
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End With

            ' The commit happens once, after every stage and line is inserted, so a failure in any
            ' insert discards the header as well.
            ObjTrans.Commit()
            InsertData = "BOM: " & DsInsert.Tables("Hdr").Rows(0)("BOMName") & " Inserted Successfully"

        Catch Exp As Exception
            ' Finally rethrows the exception, so callers never receive this text as a return
            ' value.
            InsertData = "ERROR : " & Exp.Message
            ObjTrans.Rollback()
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            ObjdbAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Saves edits to an existing BOM in one transaction. It updates header columns in place,
    ''' deletes all the BOM's alternates, lines and stages, then inserts them again from the
    ''' DataSets with new IDs. Code, name, product, plant, type and status are not changed here. On
    ''' commit it returns 'BOM Code: &lt;code&gt; Updated Successfully'; errors roll back and are
    ''' rethrown wrapped.
    ''' </summary>
    Public Function UpdateData(ByVal DsInsert As DataSet, ByVal dsStageDetails As DataSet) As String


        Dim ObjdbAccess As New DataBaseAccessSystem
        Dim ObjdsMiscelleanous As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        Dim ObjConn As SqlConnection
        ObjConn = ObjdbAccess.dbConnection
        Dim ObjTrans As SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing
        Try
            Dim strHdrID As String
            Dim strDtlID As String
            Dim strDtlID1 As String
            Dim strDtlID2 As String
            Dim strsql As String
            strsql = ""
            ' Only these header fields are edited. An empty ControlNo, RecordNo or SuperRecordNo
            ' is saved as an empty string, an empty StandardYeild as 0, and an empty RecordDate as
            ' NULL.
            strsql = "UPDATE BOM SET "
            strsql = strsql & " ControlNo = @ControlNo "
            strsql = strsql & " ,RecordNo = @RecordNo "
            strsql = strsql & " ,RecordDate = @RecordDate "
            strsql = strsql & " ,SuperRecordNo = @SuperRecordNo "
            strsql = strsql & " ,StandardYeild = @StandardYeild "
            strsql = strsql & ", RnDNumber = @RnDNumber"
            strsql = strsql & ", Remark = @Remark"
            strsql = strsql & " Where BOM.BomID = @BomID"
            With DsInsert.Tables("Hdr").Rows(0)
                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@ControlNo", IIf(Not Trim(.Item("ControlNo")) = "", AsText(.Item("ControlNo")), ""))
                ObjCmd.Parameters.AddWithValue("@RecordNo", IIf(Not Trim(.Item("RecordNo")) = "", AsText(.Item("RecordNo")), ""))
                ' If is used instead of IIf so CDate runs only for a non-blank RecordDate. IIf
                ' evaluates both branches, and CDate of a blank string throws.
                ObjCmd.Parameters.AddWithValue("@RecordDate", If(Not Trim(.Item("RecordDate")) = "", CObj(CDate(.Item("RecordDate")).ToString("MM/dd/yyyy")), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@SuperRecordNo", IIf(Not Trim(.Item("SuperRecordNo")) = "", AsText(.Item("SuperRecordNo")), ""))
                ObjCmd.Parameters.AddWithValue("@StandardYeild", IIf(Not Trim(.Item("StandardYeild")) = "", AsText(.Item("StandardYeild")), "0"))
                ObjCmd.Parameters.AddWithValue("@RnDNumber", AsText(.Item("RnDNumber")))
                ObjCmd.Parameters.AddWithValue("@Remark", IIf(IsDBNull(.Item("Remarks")), DBNull.Value, AsText(.Item("Remarks"))))
                ObjCmd.Parameters.AddWithValue("@BomID", AsText(.Item("BOMID")))
            End With
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With
            ''Other Related Table
            strsql = ""
            ' Children are removed from the bottom up. Alternates are found through lines and
            ' lines through stages, so deleting stages first would leave these subqueries empty
            ' and the older rows in place.
            strsql = " Delete From BomStageAlternateProduct "
            strsql = strsql & " Where BomStageProductID IN ( "
            strsql = strsql & " Select BomStageProductID From BomStageProduct "
            strsql = strsql & " Where BomStageID IN ( "
            strsql = strsql & " Select BomStageID From BomStage "
            strsql = strsql & " Where BomID = @BomID)) "
            ObjCmd.Parameters.Clear()
            ObjCmd.Parameters.AddWithValue("@BomID", AsText(DsInsert.Tables("Hdr").Rows(0).Item("BOMID")))
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With


            strsql = ""
            strsql = "DELETE FROM BomStageProduct "
            strsql = strsql & " WHERE BomStageID IN (SELECT BomStageID FROM BomStage "
            strsql = strsql & " WHERE BomID = @BomID) "
            ObjCmd.Parameters.Clear()
            ObjCmd.Parameters.AddWithValue("@BomID", AsText(DsInsert.Tables("Hdr").Rows(0).Item("BOMID")))

            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With


            strsql = ""
            ' Stages go last, once no lines or alternates refer to them.
            strsql = "DELETE FROM BomStage "
            strsql = strsql & " WHERE BomID = @BomID"
            ObjCmd.Parameters.Clear()
            ObjCmd.Parameters.AddWithValue("@BomID", AsText(DsInsert.Tables("Hdr").Rows(0).Item("BOMID")))

            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With

            Dim i As Integer
            Dim j As Integer
            With DsInsert.Tables("Details")
                For i = 0 To .Rows.Count - 1
                    ' Details rows qualify under the same rule as in InsertData.
                    If Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageID")) = "" And Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageCode")) = "" And Not Trim(DsInsert.Tables("Details").Rows(i).Item("StageName")) = "" And Trim(DsInsert.Tables("Details").Rows(i).Item("IsDetails")) = "Y" Then
                        ''Insert into Stage Table

                        'Insert Stage Details

                        dsStageDetails.Tables("Stages").DefaultView.RowFilter = ""
                        ' The stage is matched on both the Hdr BOMID and the stage ID, so rows for
                        ' other BOMs in dsStageDetails are ignored.
                        dsStageDetails.Tables("Stages").DefaultView.RowFilter = "DetailBOMID = '" & DsInsert.Tables("Hdr").Rows(0).Item("BOMID") & "' AND DetailStageID = '" & DsInsert.Tables("Details").Rows(i).Item("StageID") & "'"
                        If dsStageDetails.Tables("Stages").DefaultView.Count > 0 Then

                            ' Stages get fresh IDs on every save, so IDs read before this call no
                            ' longer exist afterwards.
                            strDtlID = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)
                            strsql = ""
                            strsql = "INSERT INTO [BomStage]([BomStageID], [BomID], [StageID], [StageOrder],"
                            strsql &= " [ProductID], [StageInQty], [StageOutQty], [StageYeild], [CycleTime],"
                            strsql &= " [Remark], [StandardPotency], [FillVolume]) VALUES ("
                            strsql = strsql & " @BomStageID, @BomID, @StageID, @StageOrder, Null, @StageInQty, @StageOutQty, @StageYeild, @CycleTime, @Remark, @StandardPotency, @FillVolume"
                            With dsStageDetails.Tables("Stages").DefaultView(0)
                                ObjCmd.Parameters.Clear()
                                ObjCmd.Parameters.AddWithValue("@BomStageID", strDtlID)
                                ObjCmd.Parameters.AddWithValue("@BomID", AsText(DsInsert.Tables("Hdr").Rows(0).Item("BOMID")))
                                ObjCmd.Parameters.AddWithValue("@StageID", IIf(Not Trim(.Item("DetailStageID")) = "", Trim(AsText(.Item("DetailStageID"))), DBNull.Value))
                                ObjCmd.Parameters.AddWithValue("@StageOrder", IIf(Not Trim(.Item("DetailStageOrder")) = "", Trim(AsText(.Item("DetailStageOrder"))), DBNull.Value))
                                ' Unlike InsertData, a missing in or out quantity is stored as
                                ' NULL, not 0.
                                If Not IsDBNull(.Item("InQty")) Then
                                    ObjCmd.Parameters.AddWithValue("@StageInQty", IIf(Not Trim(.Item("InQty")) = "", Trim(AsText(.Item("InQty"))), DBNull.Value))
                                Else
                                    ObjCmd.Parameters.AddWithValue("@StageInQty", DBNull.Value)
                                End If
                                If Not IsDBNull(.Item("OutQty")) Then
                                    ObjCmd.Parameters.AddWithValue("@StageOutQty", IIf(Not Trim(.Item("OutQty")) = "", Trim(AsText(.Item("OutQty"))), DBNull.Value))
                                Else
                                    ObjCmd.Parameters.AddWithValue("@StageOutQty", DBNull.Value)
                                End If
                                ObjCmd.Parameters.AddWithValue("@StageYeild", IIf(Not Trim(.Item("Yeild")) = "", Trim(AsText(.Item("Yeild"))), DBNull.Value))
                                ObjCmd.Parameters.AddWithValue("@CycleTime", IIf(Not Trim(.Item("CycleTime")) = "", Trim(AsText(.Item("CycleTime"))), DBNull.Value))
                                ' Remark is stored as text even when it is empty, where InsertData
                                ' stores NULL.
                                ObjCmd.Parameters.AddWithValue("@Remark", AsText(.Item("Remarks")))
                                ObjCmd.Parameters.AddWithValue("@StandardPotency", IIf(Not Trim(.Item("StandardPotency")) = "", Trim(AsText(.Item("StandardPotency"))), DBNull.Value))
                                ObjCmd.Parameters.AddWithValue("@FillVolume", IIf(Not Trim(.Item("FillVolume")) = "", Trim(AsText(.Item("FillVolume"))), DBNull.Value))
                            End With
                            ' The VALUES list is closed here, after its parameters were added and
                            ' before the command runs.
                            strsql = strsql & ")"
                            'now insert data in details table
                            With ObjCmd
                                .Connection = ObjConn
                                .CommandType = CommandType.Text
                                .CommandText = strsql
                                .Transaction = ObjTrans
                                .ExecuteNonQuery()
                            End With

                            'Insert StagesProduct
                            dsStageDetails.Tables("StagesProd").DefaultView.RowFilter = ""
                            ' Lines are matched on BOMID and stage ID; a stage with no matching
                            ' lines simply gets none.
                            dsStageDetails.Tables("StagesProd").DefaultView.RowFilter = "BOMID = '" & DsInsert.Tables("Hdr").Rows(0).Item("BOMID") & "' AND StageID = '" & Trim(DsInsert.Tables("Details").Rows(i).Item("StageID")) & "' "


                            For j = 0 To dsStageDetails.Tables("StagesProd").DefaultView.Count - 1

                                ''Insert Data into StageProduct
                                strDtlID1 = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)
                                strsql = ""
                                strsql = "INSERT INTO [BomStageProduct]([BomStageProductID], [BomStageID],"
                                strsql &= " [MovementType], [ProductID], [StandardID], [ExplosionOrder],"
                                strsql &= " [Quantity], [FormulaID], [IsMain], [IngredientState], [IsReqQCCal], [AdjustedFrom],[Stages],[isbufferCalc],[LabelClaim],[Overages]) VALUES("
                                strsql &= "@BomStageProductID, @BomStageID, @MovementType, @ProductID, @StandardID, @ExplosionOrder, @Quantity, @FormulaID, @IsMain, @IngredientState, @IsReqQCCal, @AdjustedFrom, @Stages, @isbufferCalc, @LabelClaim, @Overages)"
                                With dsStageDetails.Tables("StagesProd").DefaultView(j)
                                    ObjCmd.Parameters.Clear()
                                    ObjCmd.Parameters.AddWithValue("@BomStageProductID", strDtlID1)
                                    ObjCmd.Parameters.AddWithValue("@BomStageID", strDtlID)
                                    ObjCmd.Parameters.AddWithValue("@MovementType", IIf(Not IsDBNull(.Item("MovementType")), Trim(AsText(.Item("MovementType"))), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@ProductID", IIf(Not IsDBNull(.Item("ProductID")), Trim(AsText(.Item("ProductID"))), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@StandardID", IIf(Not .Item("PharmaGroupID") = "", AsText(.Item("PharmaGroupID")), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@ExplosionOrder", Val(.Item("ExplosionOrder")))
                                    ObjCmd.Parameters.AddWithValue("@Quantity", Val(.Item("Quantity")))
                                    ObjCmd.Parameters.AddWithValue("@FormulaID", IIf(Not .Item("FormulaID") = "", AsText(.Item("FormulaID")), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@IsMain", IIf(CBool(.Item("IsMain")), 1, 0))
                                    ObjCmd.Parameters.AddWithValue("@IngredientState", IIf(Not IsDBNull(.Item("IngredientState")), AsText(.Item("IngredientState")), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@IsReqQCCal", IIf(CBool(.Item("IsReqQCCal")), 1, 0))
                                    ObjCmd.Parameters.AddWithValue("@AdjustedFrom", IIf(CBool(.Item("AdjustedFrom")), 1, 0))
                                    ObjCmd.Parameters.AddWithValue("@Stages", IIf(Not .Item("Stages") = "", AsText(.Item("Stages")), DBNull.Value))

                                    If Not IsDBNull(.Item("isbufferCalc")) Then
                                        ObjCmd.Parameters.AddWithValue("@isbufferCalc", IIf(CBool(.Item("isbufferCalc")), 1, 0))
                                    Else
                                        ObjCmd.Parameters.AddWithValue("@isbufferCalc", 0)
                                    End If
                                    ObjCmd.Parameters.AddWithValue("@LabelClaim", IIf(Not .Item("LabelClaim") = "", AsText(.Item("LabelClaim")), DBNull.Value))
                                    ObjCmd.Parameters.AddWithValue("@Overages", IIf(Not .Item("Overages") = "", AsText(.Item("Overages")), DBNull.Value))
                                End With
                                'now insert data in details table
                                With ObjCmd
                                    .Connection = ObjConn
                                    .CommandType = CommandType.Text
                                    .CommandText = strsql
                                    .Transaction = ObjTrans
                                    .ExecuteNonQuery()
                                End With
                                ''Insert Alternate Product
                                dsStageDetails.Tables("Altproduct").DefaultView.RowFilter = ""
                                ' Alternates are matched by the Details row's BomStageID from
                                ' before the delete and by the parent line's ProductID, which
                                ' Altproduct holds under BOMStageProductID. Each match is
                                ' re-linked to the line just inserted through strDtlID1. Example:
                                ' a line for product P in stage S picks up every Altproduct row
                                ' with BOMStageID S and BOMStageProductID P.
                                dsStageDetails.Tables("Altproduct").DefaultView.RowFilter = " BOMStageID = '" & DsInsert.Tables("Details").Rows(i).Item("BomStageID") & "' AND BOMStageProductID ='" & dsStageDetails.Tables("StagesProd").DefaultView(j)("ProductID") & "'"

                                If dsStageDetails.Tables("Altproduct").DefaultView.Count > 0 Then
                                    Dim c As Integer
                                    For c = 0 To dsStageDetails.Tables("Altproduct").DefaultView.Count - 1
                                        ' Each alternate gets a new ID and points at the new line
                                        ' ID held in strDtlID1.
                                        strDtlID2 = ObjdsMiscelleanous.GetNewID(ObjConn, ObjTrans)
                                        strsql = ""
                                        strsql = "INSERT INTO [BOMStageAlternateProduct]([BomStageAlternateProductID],[BomStageProductID],[ProductID],[StandardID],[Quantity],[Priority]) Values ("
                                        strsql = strsql & "@BomStageAlternateProductID, @BomStageProductID, @ProductID, @StandardID, @Quantity, @Priority"
                                        ObjCmd.Parameters.Clear()
                                        ObjCmd.Parameters.AddWithValue("@BomStageAlternateProductID", strDtlID2)
                                        ObjCmd.Parameters.AddWithValue("@BomStageProductID", strDtlID1)

                                        With dsStageDetails.Tables("Altproduct").DefaultView(c)
                                            ObjCmd.Parameters.AddWithValue("@ProductID", Trim(AsText(.Item("ProductID"))))
                                            ' An empty or NULL StandardID is stored as NULL;
                                            ' OrElse keeps the string comparison from running on
                                            ' DBNull.
                                            If IsDBNull(.Item("StandardID")) OrElse .Item("StandardID") = "" Then
                                                ObjCmd.Parameters.AddWithValue("@StandardID", DBNull.Value)
                                            Else
                                                ObjCmd.Parameters.AddWithValue("@StandardID", Trim(AsText(.Item("StandardID"))))
                                            End If
                                            ObjCmd.Parameters.AddWithValue("@Quantity", Val(.Item("Quantity")))
                                            ' Priority is passed exactly as stored in the row,
                                            ' with no conversion.
                                            ObjCmd.Parameters.AddWithValue("@Priority", .Item("Priority"))
                                        End With
                                        strsql = strsql & ")"
                                        With ObjCmd
                                            .Connection = ObjConn
                                            .CommandType = CommandType.Text
                                            .CommandText = strsql
                                            .Transaction = ObjTrans
                                            .ExecuteNonQuery()
                                        End With
                                    Next
                                End If
                            Next
                        End If

                    End If
                Next
            End With
            ' The single commit covers the header update, all the deletes and every re-insert.
            ObjTrans.Commit()
            UpdateData = "BOM Code: " & DsInsert.Tables("Hdr").Rows(0).Item("BomCode") & " Updated Successfully"

        Catch Exp As Exception
            UpdateData = "ERROR : " & Exp.Message
            ObjTrans.Rollback()
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            ObjdbAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Marks a BOM approved by setting Status to 'Approve', the value AllowEdit checks. An unknown
    ''' ID updates no rows and still reports success. Bomcode is used only in the returned message.
    ''' </summary>
    Public Function ApproveData(ByVal Bomid As String, ByVal Bomcode As String) As String
        Dim ObjdbAccess As New DataBaseAccessSystem
        Dim ObjdsMiscelleanous As New dsMiscelleanous
        Dim ObjCmd As New SqlCommand
        Dim ObjConn As SqlConnection
        ObjConn = ObjdbAccess.dbConnection
        Dim ObjTrans As SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim objException As Exception = Nothing
        Try
            Dim strsql As String
            strsql = ""
            strsql = "UPDATE BOM SET "
            strsql = strsql & " Status = 'Approve'"
            strsql = strsql & " Where BOM.BomID = @BomID"
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Transaction = ObjTrans
                ' A Nothing ID is sent as an empty string.
                .Parameters.AddWithValue("@BomID", If(Bomid, ""))
                .ExecuteNonQuery()
            End With
            ObjTrans.Commit()
            ApproveData = "BOM Code: " & Bomcode & " Approved Successfully"

        Catch Exp As Exception
            ApproveData = "ERROR : " & Exp.Message
            ObjTrans.Rollback()
            objException = Exp
        Finally
            If ObjConn.State = ConnectionState.Open Then
                ObjConn.Close()
            End If
            ObjConn = Nothing
            ObjdbAccess = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Converts a cell to text: Nothing and DBNull become an empty string, anything else its
    ''' ToString. Parameters built from it therefore are never NULL.
    ''' </summary>
    Private Shared Function AsText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Returns False when a BOM already has the given code or the given name. An empty argument
    ''' skips that check, which is why InsertData calls it once per field. It uses the caller's
    ''' connection and transaction, so the check sees the same data as the insert that follows.
    ''' </summary>
    Private Function BOMisUnique(ByVal StrCode As String, ByVal StrName As String, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction) As Boolean
        Dim objCmd As New SqlCommand
        Dim objDR As SqlDataReader = Nothing
        Dim ObjDataAdapter As New SqlDataAdapter
        Dim dsTM As New DataSet
        Dim objException As Exception = Nothing

        Try

            Dim strSql As String

            ' False is set first so each early Exit Function below reports a duplicate.
            BOMisUnique = False
            'Check for Duplicate Code 
            If Not StrCode = "" Then
                ' Only existence matters, so the reader is tested with HasRows and never read.
                strSql = "Select Code From BOM Where Code = @Code"
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@Code", StrCode)
                    objDR = .ExecuteReader
                End With

                If objDR.HasRows Then
                    Exit Function
                End If
            End If

            'Check for Duplicate Name 
            If Not StrName = "" Then
                strSql = "Select Name From BOM Where Name = @Name"
                With objCmd
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Connection = ObjConn
                    .Transaction = SqlTrans
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@Name", StrName)
                    objDR = .ExecuteReader
                End With

                If objDR.HasRows Then
                    Exit Function
                End If
            End If
            BOMisUnique = True

            ' The reader is closed here on the unique path. After a duplicate, it stays open until
            ' InsertData closes the connection.
            If Not objDR Is Nothing Then objDR.Close()
            objCmd = Nothing
        Catch Exp As Exception
            If Not objDR Is Nothing Then objDR.Close()
            objCmd = Nothing
            objException = Exp

        Finally

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Cancels rather than deletes: it sets the BOM's status to 'Cancel' and removes no rows. An
    ''' unknown ID changes nothing and raises no error.
    ''' </summary>
    Public Sub CmdDelete_Click(ByVal strBOMid As String)
        Dim objCmd As New SqlCommand
        Dim objException As Exception = Nothing
        Dim ObjdbAccess As New DataBaseAccessSystem
        Dim objConn As SqlConnection
        objConn = ObjdbAccess.dbConnection
        Dim objTran As SqlTransaction = objConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            Dim strSql As String

            strSql = "Update BOM set status = 'Cancel' Where BOMID = @BomID"
            With objCmd
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Connection = objConn
                .Transaction = objTran
                .Parameters.AddWithValue("@BomID", If(strBOMid, ""))
                .ExecuteNonQuery()

            End With

            objTran.Commit()

            ' Cleared once the commit succeeds, so nothing later tries to roll back a committed
            ' transaction.
            objTran = Nothing

        Catch Exp As Exception
            objCmd = Nothing
            objException = Exp

            ' This is skipped once objTran has been cleared after a successful commit.
            If Not objTran Is Nothing Then
                objTran.Rollback()
            End If
        Finally
            If objConn.State = ConnectionState.Open Then
                objConn.Close()
            End If
            objConn = Nothing
            objTran = Nothing
            objCmd = Nothing
            ObjdbAccess = Nothing

            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & ControlChars.CrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Sub

End Class
