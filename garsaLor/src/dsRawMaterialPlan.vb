' Reads and writes RM and PM material plans in SQL Server, where each plan is a Document row plus
' a SnopVersion row plus its detail rows. IsBulkPlanExists and IsProductionPlanExists each return,
' through a ByRef argument, the SnopVerID of the newest approved BULK or PACK plan for a month.
' ExplodeBOM and PM_ExplodeBOM take that SnopVerID and turn its planned batches into summed
' component quantities, using the fixed work tables TMPBOMPRODUCT and TmpBOMITEM. InsertRM saves
' plan rows, and ListRawPlan and RMPlanDetails read them back. Each data method opens its own
' DataBaseAccessSystem connection, closes it in Finally and rethrows any failure as an
' ApplicationException.
Imports System.Data.SqlClient
''' <summary>
''' The class keeps no fields, so every call stands alone and nothing carries over between calls on
''' the same instance.
''' </summary>
Public Class dsRawMaterialPlan
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Turns Nothing and DBNull into an empty string so that AddWithValue always receives a value.
    ''' A missing input therefore reaches SQL as '' rather than NULL, and queries then compare
    ''' against an empty string. InsertRM works around this for PharmaID by writing a literal NULL
    ''' instead.
    ''' </summary>
    Private Function SqlValue(ByVal objValue As Object) As Object
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return ""
        Return objValue
    End Function

    ''' <summary>
    ''' Fills three lookup tables into one DataSet for the caller's pick lists: "Location" for the
    ''' company, "Month" for the financial year and "Status" from the code table. One command and
    ''' one adapter are reused for all three, so each step resets the text and clears the parameters
    ''' before filling.
    ''' </summary>
    Public Function FillCombo(ByVal gStrCompanyID As String, _
                              ByVal gStrFinancialyearID As String) As DataSet

        Dim StrSelect As String = ""
        Dim objDs As New DataSet
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlConnection = objDalSystem.dbConnection
        Dim objCommand As New SqlCommand
        Dim objDa As New SqlClient.SqlDataAdapter

        Try


            '-----------Get Location
            StrSelect = "select cast(LocationID as varchar(100)) as LocationID, name as LocationName from comlocmstr where companyid = @CompanyID"
            With objCommand
                .Connection = objConnection
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@CompanyID", SqlValue(gStrCompanyID))
            End With
            objDa.SelectCommand = objCommand
            objDa.Fill(objDs, "Location")


            '-----------Get Month Name
            StrSelect = "select cast(YearPeriodID as varchar(100)) as MonthID, name as Month,LocationId from commonthmstr where yearpk = @YearPK "
            With objCommand
                .Connection = objConnection
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@YearPK", SqlValue(gStrFinancialyearID))
            End With
            objDa.SelectCommand = objCommand
            objDa.Fill(objDs, "Month")

            ' The inner select must return at most one codetype row named 'SNOP Status', because
            ' '=' against a subquery that yields several rows raises an error. If no row matches,
            ' the "Status" table is empty.
            StrSelect = " select code as StatusID, name as Status from code "
            StrSelect &= " where codetypeid = (select codetypeid from codetype where name = 'SNOP Status')"
            With objCommand
                .Connection = objConnection
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                ' Clearing here matters: this query has no parameters, and a leftover @YearPK from
                ' the month step would otherwise be sent with it.
                .Parameters.Clear()
            End With
            objDa.SelectCommand = objCommand
            objDa.Fill(objDs, "Status")

            ' The DataSet reference is fixed as the return value before Finally runs, so setting
            ' objDs to Nothing there does not empty what the caller receives.
            Return objDs
        Catch ex As Exception
            objDs = Nothing
            objException = ex
            Return Nothing
        Finally
            ' Runs on every exit, including Exit Function and the rethrow path, so the connection
            ' is closed whatever happens.
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objConnection = Nothing
            objDalSystem = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDa = Nothing
            If Not objException Is Nothing Then
                ' The wrapper message is the original message, a line break, this class's name, a
                ' colon and the TargetSite name. TargetSite is the method where the exception was
                ' raised, which can be a framework method such as a SqlClient call rather than
                ' this one. Only that text is passed on; the original exception object is not
                ' attached.
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True when at least one Document of the given type exists for the location with a
    ''' SnopVersion in the given month. It does not look at status or version. Both joins to
    ''' location and month masters are inner joins, so a document whose location or month is missing
    ''' from those masters is not counted.
    ''' </summary>
    Public Function IsRawPlanExists(ByVal StrDocumentType As String, _
                                   ByVal StrMonthId As String, _
                                   ByVal strLocationId As String) As Boolean
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect As String
            StrSelect = "SELECT     Document.UserDocumentNumber AS UsrDocNum, Document.DocumentType AS DocType, Document.DocumentDate AS DocDate, "
            StrSelect &= " Document.Status AS DocStat, SnopVersion.Version, Document.DocumentID AS DocID, comMonthMstr.name AS [Month],"
            StrSelect &= " comLocMstr.Name AS LocName, SnopVersion.SnopVerID, SnopVersion.YearPeriodID, Document.CompanyID,"
            StrSelect &= " SnopVersion.PlanningMonth, Document.LocationID, Document.LOBID  as LOBID"
            StrSelect &= " FROM         Document INNER JOIN      "
            StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN"
            StrSelect &= " comLocMstr  ON Document.LocationID = comLocMstr.LocationID  INNER JOIN"
            StrSelect &= " comMonthMstr ON SnopVersion.YearPeriodID = comMonthMstr.YearPeriodID "
            StrSelect &= " Where Document.LocationID=@LocationID AND"
            StrSelect &= " SnopVersion.YearPeriodID=@MonthID AND"
            StrSelect &= " Document.DocumentType=@DocumentType"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                .Parameters.AddWithValue("@MonthID", SqlValue(StrMonthId))
                .Parameters.AddWithValue("@DocumentType", SqlValue(StrDocumentType))
            End With
            objAdapter.SelectCommand = objCommand
            ' Fill without a table name puts the rows in Tables(0), which the row count below
            ' reads.
            objAdapter.Fill(objDs)
            If objDs.Tables(0).Rows.Count > 0 Then
                IsRawPlanExists = True
            Else
                IsRawPlanExists = False
            End If
        Catch ex As Exception
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks a month's BULK plans in three steps and returns a String in every case. With no BULK
    ''' document that has BulkProduction rows, it returns the "Not Defined" message. With such
    ''' documents but none at status 'A', it returns the "Not Approved" message. Otherwise it sets
    ''' StrSNOPVersionId to the SnopVerID of the highest approved version and returns "True",
    ''' because the Boolean True is converted to its String form. If the last lookup finds no row,
    ''' the ByRef argument is left unchanged and the function returns Nothing.
    ''' </summary>
    Public Function IsBulkPlanExists(ByVal strMonthId As String, ByRef StrSNOPVersionId As String) As String
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect As String
            ' The join to BulkProduction means a BULK document counts only once it has at least
            ' one production row for its version.
            StrSelect = "SELECT Distinct YearPeriodID As AllYearPeriods FROM Document INNER JOIN"
            StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN"
            StrSelect &= " BulkProduction ON SnopVersion.SnopVerID = BulkProduction.SnopVerID"
            StrSelect &= " WHERE Document.DocumentType ='BULK'"
            StrSelect &= " and YearPeriodID=@MonthID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@MonthID", SqlValue(strMonthId))
            End With
            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDs)
            Dim blnExists As Boolean
            If objDs.Tables(0).Rows.Count > 0 Then
                blnExists = True
            Else
                blnExists = False
            End If
            If Not blnExists Then
                IsBulkPlanExists = "Yet Bulk Planning For Specified Month is Not Defined"
                ' Exit Function inside Try still runs Finally, so the connection is closed on this
                ' early return too.
                Exit Function
            End If
            Dim intMaxVer As Integer
            ' MAX over zero matching rows still returns one row holding NULL. That is why the NULL
            ' check below, not the row count, is what detects "none approved".
            StrSelect = "Select Max(ISNULL(Version,NULL)) As MaxVer FROM Document INNER JOIN"
            StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN"
            StrSelect &= " BulkProduction ON SnopVersion.SnopVerID = BulkProduction.SnopVerID"
            StrSelect &= " WHERE Document.DocumentType ='BULK' And YearPeriodID=@MonthID"
            StrSelect &= " AND Document.Status ='A'"
            objCommand.CommandText = StrSelect
            objAdapter.SelectCommand = objCommand
            ' The first Fill created an unnamed table at index 0, so "Bulk" is Tables(1). Later
            ' code reads it both by name and by that index.
            objAdapter.Fill(objDs, "Bulk")
            If objDs.Tables(1).Rows.Count > 0 Then
                If IsDBNull(objDs.Tables("Bulk").Rows(0).Item("MaxVer")) Then
                    IsBulkPlanExists = "Yet Bulk Planning For Specified Month is Not Approved"
                    Exit Function
                End If
                ' For example, approved versions 1, 2 and 3 give intMaxVer = 3, and the next query
                ' looks for the version 3 row.
                intMaxVer = CType(objDs.Tables(1).Rows(0).Item("MaxVer"), Integer)
                StrSelect = "Select SnopVerID FROM Document INNER JOIN"
                StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID "
                StrSelect &= " WHERE Document.DocumentType ='BULK' And SnopVersion.YearPeriodID=@MonthID"
                ' The version number is written into the SQL text as an integer literal. It comes
                ' from MAX on the server, not from caller input.
                StrSelect &= " And SnopVersion.Version=" & intMaxVer & ""
                ' Unlike the earlier steps, this query does not join BulkProduction. If several
                ' approved BULK versions for the month share the maximum number, the first row the
                ' server returns is the one used.
                StrSelect &= " AND Document.Status ='A'"
                objCommand.CommandText = StrSelect
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "Version")
                If objDs.Tables("Version").Rows.Count > 0 Then
                    StrSNOPVersionId = objDs.Tables("Version").Rows(0).Item("SnopVerID").ToString
                    ' The Boolean True becomes the String "True" here, which is the success value
                    ' callers receive.
                    IsBulkPlanExists = True
                End If
            Else
                IsBulkPlanExists = "Yet Bulk Planning For Specified Month is Not Approved"
                Exit Function
            End If
        Catch ex As Exception
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Explodes the bills of material for every BulkProduction line of one SnopVerID at one
    ''' location and returns four tables through dsBOMProducts. "BOMPRODUCTS1" holds the planned
    ''' products, "BOMPRODUCTS" the summed component quantities, "CNUOM" the cover norms and units
    ''' for the location, and "ProductStandard" the product standard names. It returns True once at
    ''' least one product has been exploded, and all steps share one transaction.
    ''' </summary>
    Public Function ExplodeBOM(ByVal StrSNOPVersionId As String, ByVal strLocationId As String, ByRef dsBOMProducts As DataSet) As Boolean
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        ' BeginTransaction needs an already open connection, so this depends on dbConnection
        ' handing one back open. The call sits outside the Try, so a failure here escapes without
        ' the ApplicationException wrapping.
        Dim objTran As SqlClient.SqlTransaction = objConnection.BeginTransaction
        Try
            ExplodeBOM = False
            Dim StrSelect As String

            ' SELECT INTO creates TMPBOMPRODUCT as a real dbo table, so any previous copy must be
            ' dropped first, which the command below does. NoOfBatches is renamed BatchSize, and
            ' the later per-component multiplication reads it under that name.
            StrSelect = "SELECT BulkProduction.NoOfBatches as BatchSize, BulkProduction.PlanQty, cast(BulkProduction.ProductID as varchar(100)) as ProductID , BulkProduction.SnopVerID, "
            StrSelect &= " CAST(BulkProduction.MonthID AS VARCHAR(100)) AS MonthID, Document.DocumentID, SnopVersion.Version, SnopVersion.PlanningMonth, "
            StrSelect &= " Document.LocationID, ProductMaterial.BagSize INTO TMPBOMPRODUCT FROM BulkProduction "
            StrSelect &= " INNER JOIN SnopVersion ON BulkProduction.SnopVerID = SnopVersion.SnopVerID INNER JOIN Document "
            StrSelect &= " ON SnopVersion.DocumentID = Document.DocumentID "
            ' This is an inner join to ProductMaterial, so a product without a ProductMaterial row
            ' is left out of the explosion entirely.
            StrSelect &= " INNER JOIN ProductMaterial ON BulkProduction.ProductID = ProductMaterial.ProductID "
            StrSelect &= " Where SnopVersion.SnopVerID=@SnopVerID And Document.LocationID=@LocationID"
            StrSelect &= " Order By BulkProduction.ProductID"
            With objCommand
                .CommandType = CommandType.Text
                ' The drop uses the old sysobjects and OBJECTPROPERTY check so it runs only when a
                ' user table of that name exists. Without the drop, the SELECT INTO that follows
                ' would fail because the table already exists.
                .CommandText = "If Exists (Select * From Sysobjects Where id = object_id(N'[dbo].[TMPBOMPRODUCT]') And OBJECTPROPERTY(id, N'IsUserTable') = 1) Drop Table [dbo].[TMPBOMPRODUCT]"
                .Connection = objConnection
                .Transaction = objTran
                .ExecuteNonQuery()
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@SnopVerID", SqlValue(StrSNOPVersionId))
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                ' Every command from here on carries objTran. SqlClient rejects a command on a
                ' connection with an open transaction unless the command is enlisted in it.
                .ExecuteNonQuery()
                StrSelect = "SELECT * From TMPBOMPRODUCT Order By ProductID"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                ' The products are read back into memory because the loop below issues one command
                ' per product row.
                objAdapter.Fill(objDs, "BOMPRODUCTS1")
                ' TmpBOMITEM is dropped before the loop because the first iteration recreates it
                ' with SELECT INTO.
                .CommandText = "If Exists (Select * From Sysobjects Where id = object_id(N'[dbo].[TMPBOMITEM]') And OBJECTPROPERTY(id, N'IsUserTable') = 1) Drop Table [dbo].[TMPBOMITEM]"
                .ExecuteNonQuery()
                ' At least one product row is needed, because TmpBOMITEM only comes into existence
                ' on the first pass and the summary query after the loop reads it.
                For i As Integer = 0 To objDs.Tables("BOMPRODUCTS1").Rows.Count - 1
                    ' The first pass creates TmpBOMITEM with SELECT INTO, taking its shape from
                    ' BomStageProduct plus five added columns. Later passes append with INSERT ...
                    ' SELECT, whose columns line up with that shape by position, which is why the
                    ' last column needs no alias there. Only input lines whose IngredientState is
                    ' not 'wip item' are taken from every stage of every BOM of the product.
                    If i = 0 Then
                        StrSelect = "Select *, @BatchSize As BATCHSIZE, "
                        ' TOTALQTY is the batch count times the component quantity per batch. For
                        ' example, 4 batches of a BOM line with Quantity 2.5 give a TOTALQTY of
                        ' 10.
                        StrSelect &= " (@BatchSize * Quantity) As TOTALQTY, "
                        StrSelect &= " (@MonthID) As MONTHID, "
                        StrSelect &= " (@BagSize) As LotSize, "
                        ' The exploded parent goes into SemiFinishedProduct, while ProductID in
                        ' TmpBOMITEM stays the component's own ID from BomStageProduct.
                        StrSelect &= " @ProductID As SemiFinishedProduct INTO TmpBOMITEM "
                        StrSelect &= " From BomStageProduct Where BomStageID IN "
                        StrSelect &= " ( Select BomStageID From BOMStage Where BOMID IN "
                        StrSelect &= " ( Select BOMID From BOM Where ProductID=@ProductID "
                        StrSelect &= " ) ) And ISNULL(IngredientState,'') <> 'wip item' AND ISNULL(MovementType,'') = 'input' "
                        StrSelect &= " Order By ExplosionOrder"
                    Else
                        ' This text must produce exactly the column count and order that the first
                        ' pass created. Adding or moving a column in one branch but not the other
                        ' breaks the INSERT.
                        StrSelect = "INSERT INTO TmpBOMITEM Select *, (@BatchSize) As BATCHSIZE,"
                        StrSelect &= " (@BatchSize * Quantity) As TOTALQTY, "
                        StrSelect &= " (@MonthID) As MONTHID, "
                        StrSelect &= " (@BagSize) As LotSize, "
                        StrSelect &= " @ProductID From BomStageProduct "
                        StrSelect &= " Where BomStageID IN "
                        StrSelect &= " ( Select BomStageID From BOMStage Where BOMID IN "
                        StrSelect &= " ( Select BOMID From BOM Where ProductID=@ProductID "
                        StrSelect &= " ) ) And ISNULL(IngredientState,'') <> 'wip item' AND ISNULL(MovementType,'') = 'input' "
                        StrSelect &= " Order By ExplosionOrder "
                    End If
                    .CommandText = StrSelect
                    .Parameters.Clear()
                    ' Values go through SqlValue, so a NULL BatchSize or BagSize is sent as an
                    ' empty string.
                    .Parameters.AddWithValue("@BatchSize", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("BatchSize")))
                    .Parameters.AddWithValue("@MonthID", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("MonthID")))
                    .Parameters.AddWithValue("@BagSize", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("BagSize")))
                    .Parameters.AddWithValue("@ProductID", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("ProductID")))
                    .ExecuteNonQuery()
                    ' The flag is set after each product, so the method returns True only when at
                    ' least one explosion statement has run.
                    ExplodeBOM = True
                Next
                ' Sums TOTALQTY per component and month across all exploded parents. For example,
                ' a component that gets 10 from one product and 6 from another shows TotQty 16.
                ' LotSize falls back to 1 when the component has no ProductMaterial row, and the
                ' inner join to Product drops components missing from Product.
                StrSelect = "SELECT Sum(BOM.TotalQty) As TotQty, cast(BOM.ProductID as varchar(100)) as ProductID, BOM.MonthID, isnull(PM.BagSize,1) as LotSize, P.Name From TMPBOMITEM BOM "
                StrSelect &= " Inner join Product p on BOM.ProductID = P.ProductID"
                StrSelect &= " Left outer join ProductMaterial PM on BOM.ProductID = PM.ProductID"
                StrSelect &= " Group By BOM.ProductID, BOM.MonthID, PM.BagSize, P.Name"
                StrSelect &= " ORDER By P.Name"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "BOMPRODUCTS")

                ' Cover norms and unit names for the location only. Products with no ProductLocCN
                ' row at this location get no row here.
                StrSelect = "SELECT Location.LocationID, Location.LocShortName, ProductLocCN.CoverNorm As CoverNorm,Product.UnitID, Code.Name as UOM,"
                StrSelect &= " Product.Name, Product.Code, Product.ProductID"
                StrSelect &= " FROM comlocmstr Location INNER JOIN ProductLocCN "
                StrSelect &= " ON Location.LocationID = ProductLocCN.LocationID INNER JOIN"
                StrSelect &= " Product ON ProductLocCN.ProductID = Product.ProductID INNER JOIN CODE on Product.UnitID=Code.Codeid"
                StrSelect &= " Where ProductLocCN.LocationID =@LocationID"
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "CNUOM")

                ' This lookup has no filter and returns every product standard mapping, not just
                ' those of the exploded products.
                StrSelect = "SELECT Code.CodeID, Code.Name As PGName, ProductStandard.ProductID FROM Code "
                StrSelect &= " INNER JOIN ProductStandard ON Code.CodeID = ProductStandard.StandardID"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "ProductStandard")
                ' The caller receives the same DataSet object. Setting objDs to Nothing in Finally
                ' only drops the local reference.
                dsBOMProducts = objDs
                ' The commit makes the dropped and recreated work tables permanent until the next
                ' run of either explode method, which drops them again.
                objTran.Commit()
            End With
        Catch ex As Exception
            ' Rollback undoes the drops and creations above, so on failure the work tables keep
            ' whatever they held before this call.
            objTran.Rollback()
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()

            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns two tables for one product, location and month. "OPSTOCK" holds the opening balance,
    ''' read from a column whose name is the location's short name. "PendPO" holds the approved
    ''' purchase order lines still open for delivery to that location within the month.
    ''' </summary>
    Public Function GetOpStock(ByVal strLocationId As String, ByVal strProductId As String, ByVal StrMonthId As String) As DataSet
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect, StrShortName As String
            ' ExecuteScalar takes the first column of the first row. With no mapping row it
            ' returns Nothing, which the column name built below then depends on.
            StrSelect = "Select LocShortName from SnopLocMapping where Locationid=@LocationID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                StrShortName = .ExecuteScalar
            End With
            StrSelect = "SELECT   SnopOpBal.SnopOpBalID, SnopOpBal.LocationId, SnopOpBal.YearID, SnopOpBal.SnopYearPeriodID,   "
            ' The short name becomes a column name, so it cannot be passed as a parameter. It is
            ' trimmed, wrapped in brackets, and any ']' inside is doubled so the name stays one
            ' quoted identifier. The value is cast to decimal(18,4) and named Quantity.
            StrSelect &= " SnopOpBalProduct.SnopOpBalProductID, SnopOpBalProduct.ProductID, cast(SnopOpBalProduct. [" & Replace(Trim(StrShortName), "]", "]]") & "] as decimal(18,4)) as Quantity, ProductType.Name,   "
            StrSelect &= " Product.ProductTypeID, comlineofbusiness.LOBID, comlineofbusiness.LOBName AS LOBName, Product.UnitID,   "
            StrSelect &= " Code.Name AS UOM  FROM SnopOpBal INNER JOIN  "
            StrSelect &= " SnopOpBalProduct ON SnopOpBal.SnopOpBalID = SnopOpBalProduct.SnopOpBalID INNER JOIN  "
            StrSelect &= " Product ON SnopOpBalProduct.ProductID = Product.ProductID INNER JOIN  "
            StrSelect &= " ProductType ON Product.ProductTypeID = ProductType.ProductTypeID INNER JOIN  "
            StrSelect &= " ProductClass ON Product.ProductClassID = ProductClass.ProductClassID INNER JOIN  "
            StrSelect &= " comlineofbusiness ON ProductClass.LobID = comlineofbusiness.LOBID INNER JOIN  "
            StrSelect &= " Code ON Product.UnitID = Code.CodeID "
            StrSelect &= " Where "
            StrSelect &= " SnopOpBalProduct.ProductID=@ProductID AND "
            ' This query filters on product and month only. The @LocationID parameter added
            ' earlier is still on the command but is not referenced in this text.
            StrSelect &= " SnopOpBalProduct.YearPeriodID=@MonthID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@ProductID", SqlValue(strProductId))
                .Parameters.AddWithValue("@MonthID", SqlValue(StrMonthId))
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "OPSTOCK")
            End With
            ' The outstanding quantity is ordered minus received. For example, 100 ordered and 60
            ' received gives 40, and fully received lines are excluded by Quantity >
            ' ReceivedQuantity. The month's FROMDATE to UPTO_DATE range from commonthmstr sets the
            ' delivery date window.
            StrSelect = "select pop.*,(Quantity-ReceivedQuantity) as Quantity from  purchaseorder PO inner join purchaseorderproduct POP"
            StrSelect &= " on PO.PurchaseOrderID =POP.PurchaseOrderID  and "
            StrSelect &= " pop.deliveryto =@LocationID and pop.ProductID=@ProductID"
            StrSelect &= " and Quantity >ReceivedQuantity  and pop.status='approved'"
            StrSelect &= " inner join commonthmstr on "
            StrSelect &= " commonthmstr.yearperiodid=@MonthID"
            StrSelect &= " where pop.DeliveryDate between commonthmstr.FROMDATE and comMonthMstr.UPTO_DATE "
            ' Parameters are not cleared here on purpose: @LocationID, @ProductID and @MonthID
            ' from the two earlier steps are all reused by this query.
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "PendPO")
            End With
            Return objDs

        Catch ex As Exception
            objException = ex
            ' As in the other methods, Finally throws when objException is set, so this Return
            ' Nothing does not reach the caller.
            Return Nothing
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()

            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves a plan in one of three modes inside one transaction. With blnEdit False it creates a
    ''' new Document and SnopVersion and then inserts detail rows. With blnEdit and blnApprove both
    ''' True it only sets the version, marks the Document approved and skips the detail rows. With
    ''' blnEdit True and blnApprove False it deletes the version's existing detail rows and inserts
    ''' them again. Header values come from the first row of dsDetails.Tables(0) and detail rows
    ''' from dsDetails.Tables(1).
    ''' </summary>
    Public Function InsertRM(ByVal strDoc_id As String, ByVal strVersionNo As String, _
                             ByVal strVersionId As String, ByVal dsDetails As DataSet, _
                             ByVal blnEdit As Boolean, ByVal blnApprove As Boolean, _
                             ByVal strApprovalDate As String, ByVal strDoc_type As String) As String
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        ' The transaction is opened before the Try, so it needs an open connection from
        ' dbConnection, and a failure here is not wrapped.
        Dim objTran As SqlClient.SqlTransaction = objConnection.BeginTransaction
        Dim objMis As New dsMiscelleanous
        Dim StrDocumentId, StrVerId, StrRMPlanId, StrDoc_no, StrUserDocNo As String
        Dim StrInsert, StrSelect As String
        Dim intVersion As Integer
        Try
            If Not blnEdit Then
                ' Val reads the leading number and gives 0 for non-numeric text. For example, "2"
                ' becomes 2, and with blnApprove it becomes 3, so a plan created already approved
                ' gets the next version number.
                intVersion = Val(dsDetails.Tables(0).Rows(0).Item("Version_No"))
                If blnApprove Then intVersion = intVersion + 1
                With objCommand
                    StrSelect = "select newid()"
                    .CommandType = CommandType.Text
                    .CommandText = StrSelect
                    .Connection = objConnection
                    .Transaction = objTran
                    ' Each ExecuteScalar runs newid() again, so the two calls give two different
                    ' GUIDs: one for the Document and one for the SnopVersion.
                    StrDocumentId = .ExecuteScalar.ToString
                    StrVerId = .ExecuteScalar.ToString
                    ' The document number comes from objMis.Get_Doc_ID, called on this connection
                    ' and transaction so its work commits or rolls back with this save.
                    StrDoc_no = objMis.Get_Doc_ID(objConnection, objTran, dsDetails.Tables(0).Rows(0).Item("Com_ID"), _
                                                  dsDetails.Tables(0).Rows(0).Item("Loc_ID"), dsDetails.Tables(0).Rows(0).Item("Doc_Type"), _
                                                  dsDetails.Tables(0).Rows(0).Item("Year_ID"), dsDetails.Tables(0).Rows(0).Item("Doc_Date"), _
                                                  "", "", "")
                    ' The conversion through Integer drops leading zeros and fails on non-numeric
                    ' text. For example, "0007" becomes 7 and is then stored back as the string
                    ' "7".
                    StrDoc_no = CType(StrDoc_no, Integer)
                    ' The user document number is the trimmed type followed by the number, so type
                    ' "RM" with number 7 gives "RM7".
                    StrUserDocNo = Trim(dsDetails.Tables(0).Rows(0).Item("DOC_TYPE")) & StrDoc_no
                    StrInsert = "INSERT INTO DOCUMENT (DocumentID,DocumentType,CompanyID,LocationID,LOBID,DocumentDate,DocumentNumber,"
                    StrInsert &= "UserDocumentNumber,YearID,CurrencyID,ExchangeRate,Status) VALUES "
                    StrInsert &= " (@DocumentID,@DocumentType,@CompanyID,"
                    StrInsert &= "@LocationID,@LOBID,@DocumentDate,"
                    StrInsert &= "@DocumentNumber,@UserDocumentNumber,@YearID,"
                    StrInsert &= "@CurrencyID,@ExchangeRate,@Status)"
                    .CommandText = StrInsert
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@DocumentID", SqlValue(Trim(StrDocumentId)))
                    .Parameters.AddWithValue("@DocumentType", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("DOC_TYPE"))))
                    .Parameters.AddWithValue("@CompanyID", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("COM_ID"))))
                    .Parameters.AddWithValue("@LocationID", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("LOC_ID"))))
                    .Parameters.AddWithValue("@LOBID", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("LOB_ID"))))
                    .Parameters.AddWithValue("@DocumentDate", SqlValue(dsDetails.Tables(0).Rows(0).Item("DOC_DATE")))
                    .Parameters.AddWithValue("@DocumentNumber", SqlValue(Trim(StrDoc_no)))
                    .Parameters.AddWithValue("@UserDocumentNumber", SqlValue(Trim(StrUserDocNo)))
                    .Parameters.AddWithValue("@YearID", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("Year_ID"))))
                    .Parameters.AddWithValue("@CurrencyID", SqlValue(dsDetails.Tables(0).Rows(0).Item("CurrencyId")))
                    .Parameters.AddWithValue("@ExchangeRate", SqlValue(dsDetails.Tables(0).Rows(0).Item("ExchangeRate")))
                    .Parameters.AddWithValue("@Status", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("Status"))))
                    .ExecuteNonQuery()
                    ' The SnopVersion row links to the Document by the GUID made above, and its ID
                    ' is what the detail rows and the return value use.
                    StrInsert = "INSERT INTO SNOPVERSION (SnopVerID,DocumentID,Version,YearPeriodID,PlanningMonth) VALUES "
                    StrInsert &= " (@SnopVerID,@DocumentID,@Version"
                    StrInsert &= ",@YearPeriodID,@PlanningMonth)"
                    .CommandText = StrInsert
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@SnopVerID", SqlValue(Trim(StrVerId)))
                    .Parameters.AddWithValue("@DocumentID", SqlValue(Trim(StrDocumentId)))
                    ' Version is passed as an Integer and not through SqlValue, because intVersion
                    ' is never Nothing.
                    .Parameters.AddWithValue("@Version", intVersion)
                    .Parameters.AddWithValue("@YearPeriodID", SqlValue(Trim(dsDetails.Tables(0).Rows(0).Item("MONTH_ID"))))
                    .Parameters.AddWithValue("@PlanningMonth", SqlValue(dsDetails.Tables(0).Rows(0).Item("Plan_Months")))
                    .ExecuteNonQuery()
                End With
            Else
                ' Approving an existing plan writes the caller's version number and sets the
                ' Document to status 'A' with the approval date. The detail rows are left
                ' untouched.
                If blnApprove Then
                    StrInsert = "UPDATE SnopVersion SET"
                    StrInsert &= " Version = @Version "
                    StrInsert &= " WHERE SnopVerID=@SnopVerID "

                    With objCommand
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = objConnection
                        .Transaction = objTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@Version", SqlValue(strVersionNo))
                        .Parameters.AddWithValue("@SnopVerID", SqlValue(strVersionId))
                        .ExecuteNonQuery()
                    End With
                    StrInsert = "UPDATE Document"
                    StrInsert &= " SET ApprovedDate= @ApprovedDate ,"
                    StrInsert &= " Status='A'"
                    StrInsert &= " WHERE DocumentID=@DocumentID"
                    With objCommand
                        .CommandType = CommandType.Text
                        .CommandText = StrInsert
                        .Connection = objConnection
                        .Transaction = objTran
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@ApprovedDate", SqlValue(strApprovalDate))
                        .Parameters.AddWithValue("@DocumentID", SqlValue(strDoc_id))
                        .ExecuteNonQuery()
                    End With
                    ' The jump goes straight to choosing the return text and committing, so the
                    ' delete and insert of detail rows below are skipped.
                    GoTo AA
                End If
                ' When editing, detail rows attach to the existing SnopVersion, so its ID is taken
                ' from the caller instead of being generated.
                StrVerId = strVersionId
            End If
            ' Edits replace detail rows wholesale: all rows of this version are deleted, then the
            ' loop below reinserts every row in dsDetails.Tables(1). strDoc_type must be "RM" or
            ' "PM" to select which table to clear.
            If blnEdit And (Not blnApprove) Then
                If strDoc_type = "RM" Then
                    StrInsert = "Delete from RMPlan where SnopVerID=@SnopVerID"
                ElseIf strDoc_type = "PM" Then
                    StrInsert = "Delete from PMPlan where SnopVerID=@SnopVerID"
                End If
                With objCommand
                    .CommandType = CommandType.Text
                    .CommandText = StrInsert
                    .Connection = objConnection
                    .Transaction = objTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@SnopVerID", SqlValue(strVersionId))
                    .ExecuteNonQuery()
                End With
            End If

            Dim i As Integer
            Dim j As Integer = 1
            ' Each detail row gets a fresh GUID as its plan ID and a serial number j that starts
            ' at 1 and follows row order. For example, three rows get SrNo 1, 2 and 3, whatever
            ' SrNo values they held before.
            For i = 0 To dsDetails.Tables(1).Rows.Count - 1
                With objCommand
                    StrSelect = "select newid()"
                    .CommandType = CommandType.Text
                    .CommandText = StrSelect
                    .Connection = objConnection
                    .Transaction = objTran
                    .Parameters.Clear()
                    StrRMPlanId = .ExecuteScalar.ToString
                End With
                ' Any type other than "RM" is written to PMPLAN. The two tables take the same
                ' columns apart from the name of the ID column.
                If strDoc_type = "RM" Then
                    StrInsert = "INSERT INTO RMPLAN (RMPlanID,SnopVerID,ItemID,MonthID,SrNo,CN,PharmaID"
                Else
                    StrInsert = "INSERT INTO PMPLAN (PMPlanID,SnopVerID,ItemID,MonthID,SrNo,CN,PharmaID"
                End If

                StrInsert &= ",UOM,OpStk,ReqQty,"
                StrInsert &= " CloStk,POQty,Shortage,AgainstWhichPlan) "
                StrInsert &= " Values ( "
                StrInsert &= "@PlanID"
                StrInsert &= ",@SnopVerID"
                StrInsert &= ",@ItemID"
                StrInsert &= ",@MonthID"
                StrInsert &= ",@SrNo"
                StrInsert &= ",@CN"
                ' SqlValue would turn a DBNull PHARMA_ID into '', so a missing PharmaID is written
                ' as a literal NULL instead. The matching parameter is then left off the command.
                If IsDBNull(dsDetails.Tables(1).Rows(i).Item("PHARMA_ID")) Then
                    StrInsert &= ",NULL"
                Else
                    StrInsert &= ",@PharmaID"
                End If
                StrInsert &= ",@UOM"
                StrInsert &= ",@OpStk"
                StrInsert &= ",@ReqQty"
                StrInsert &= ",@CloStk"
                StrInsert &= ",@POQty"
                StrInsert &= ",@Shortage"
                StrInsert &= ",@AgainstWhichPlan)"
                With objCommand
                    .CommandType = CommandType.Text
                    .CommandText = StrInsert
                    .Connection = objConnection
                    .Transaction = objTran
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PlanID", SqlValue(StrRMPlanId))
                    .Parameters.AddWithValue("@SnopVerID", SqlValue(StrVerId))
                    .Parameters.AddWithValue("@ItemID", SqlValue(dsDetails.Tables(1).Rows(i).Item("ITEM_ID")))
                    .Parameters.AddWithValue("@MonthID", SqlValue(dsDetails.Tables(1).Rows(i).Item("MONTH_ID")))
                    .Parameters.AddWithValue("@SrNo", j)
                    .Parameters.AddWithValue("@CN", SqlValue(dsDetails.Tables(1).Rows(i).Item("CN")))
                    If Not IsDBNull(dsDetails.Tables(1).Rows(i).Item("PHARMA_ID")) Then
                        .Parameters.AddWithValue("@PharmaID", SqlValue(dsDetails.Tables(1).Rows(i).Item("PHARMA_ID")))
                    End If
                    .Parameters.AddWithValue("@UOM", SqlValue(dsDetails.Tables(1).Rows(i).Item("UOM")))
                    .Parameters.AddWithValue("@OpStk", SqlValue(dsDetails.Tables(1).Rows(i).Item("OP_STCK")))
                    .Parameters.AddWithValue("@ReqQty", SqlValue(dsDetails.Tables(1).Rows(i).Item("REQ_QTY")))
                    .Parameters.AddWithValue("@CloStk", SqlValue(dsDetails.Tables(1).Rows(i).Item("CLS_STCK")))
                    .Parameters.AddWithValue("@POQty", SqlValue(dsDetails.Tables(1).Rows(i).Item("PO_QTY")))
                    .Parameters.AddWithValue("@Shortage", SqlValue(dsDetails.Tables(1).Rows(i).Item("SHORTAGE")))
                    .Parameters.AddWithValue("@AgainstWhichPlan", SqlValue(dsDetails.Tables(1).Rows(i).Item("PlanId")))
                    ' ExecuteNonQuery returns the affected row count, which is stored in
                    ' StrRMPlanId. The next pass replaces it with a new GUID before it is used
                    ' again.
                    StrRMPlanId = .ExecuteNonQuery()
                End With
                j = j + 1
            Next
AA:
            ' Not binds tighter than And, so this is true only for a new, unapproved plan. Only
            ' that case returns the new SnopVerID. Every other completed path returns the fixed
            ' success message.
            If Not blnEdit And Not blnApprove Then
                InsertRM = StrVerId
            Else
                InsertRM = "Document Saved Successfully"
            End If
            ' Commit is reached only when every statement has succeeded, and any exception rolls
            ' back the whole save, including the header rows.
            objTran.Commit()

        Catch ex As Exception
            objTran.Rollback()
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists plan headers of one document type for one company. Each of location, month, document
    ''' number and version is an optional filter: passing "%" leaves that condition out completely
    ''' rather than using LIKE. For example, strLOC_ID "%" with strYearPeriod_ID "X" lists plans of
    ''' every location for month X. Rows come back in the "Header" table.
    ''' </summary>
    Public Function ListRawPlan(ByVal strCOM_ID As String, ByVal strLOC_ID As String, ByVal strDocumentType As String, _
                              ByVal strYearPeriod_ID As String, ByVal strDocumentNo As String, _
                              ByVal strVersionNo As String) As DataSet
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect As String

            StrSelect = "SELECT     Document.UserDocumentNumber AS [DocNo], Document.DocumentType AS DocType, Document.DocumentDate AS [DocDate],       "
            StrSelect &= " Document.Status AS DocStat, SnopVersion.Version, Document.DocumentID AS DocID, commonthmstr.Name AS [Month],       "
            StrSelect &= " comlocmstr.Name AS [PlantName], SnopVersion.SnopVerID, SnopVersion.YearPeriodID, Document.CompanyID,       "
            StrSelect &= " SnopVersion.PlanningMonth, Document.LocationID, Document.LOBID  as LOBID "
            StrSelect &= " FROM Document INNER JOIN SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN      "
            StrSelect &= " comlocmstr ON Document.LocationID = comlocmstr.LocationID  INNER JOIN "
            StrSelect &= " commonthmstr ON SnopVersion.YearPeriodID = commonthmstr.YearPeriodID "
            StrSelect &= " where Document.CompanyID=@CompanyID and Document.DocumentType=@DocumentType"
            ' Parameters are added while the text is being built, and each one is added only when
            ' its condition is appended, so the command never carries a parameter its text does
            ' not use.
            objCommand.Parameters.AddWithValue("@CompanyID", SqlValue(strCOM_ID))
            objCommand.Parameters.AddWithValue("@DocumentType", SqlValue(strDocumentType))
            If strLOC_ID <> "%" Then
                StrSelect &= " AND Document.LocationID=@LocationID"
                objCommand.Parameters.AddWithValue("@LocationID", SqlValue(strLOC_ID))
            End If
            If strYearPeriod_ID <> "%" Then
                StrSelect &= " AND SnopVersion.YearPeriodID=@YearPeriodID"
                objCommand.Parameters.AddWithValue("@YearPeriodID", SqlValue(strYearPeriod_ID))
            End If
            If strDocumentNo <> "%" Then
                StrSelect &= " AND Document.UserDocumentNumber=@DocumentNo"
                objCommand.Parameters.AddWithValue("@DocumentNo", SqlValue(strDocumentNo))
            End If
            If strVersionNo <> "%" Then
                StrSelect &= " AND SnopVersion.Version=@Version"
                objCommand.Parameters.AddWithValue("@Version", SqlValue(strVersionNo))
            End If

            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection

                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "Header")

            End With
            ' The return value is set by assignment to the function name. Finally then clears only
            ' the local reference.
            ListRawPlan = objDs

        Catch ex As Exception
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the saved detail rows of one SnopVersion in a "Details" table, together with product
    ''' names. LotSize is 1 when the item has no ProductMaterial row. strDocType must be "RM" or
    ''' "PM", since no query text is built for any other value.
    ''' </summary>
    Public Function RMPlanDetails(ByVal strVersionId As String, ByVal strDocType As String) As DataSet
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect As String
            If strDocType = "RM" Then
                ' Only the RM query returns PharmaID, so code reading "Details" must not expect
                ' that column for PM plans.
                StrSelect = "SELECT Product.ProductID, RMPlan.RMPlanID, RMPlan.SnopVerID, RMPlan.ITemID, Product.Name, RMPlan.MonthID,   "
                StrSelect &= " RMPlan.Srno, RMPlan.CN, RMPlan.UOM, RMPlan.OpStk, RMPlan.ReqQty, RMPlan.CloStk, RMPlan.POQty,   "
                StrSelect &= " RMPlan.Shortage, RMPlan.PharmaID, RMPlan.AgainstWhichPlan,isnull(PM.BagSize,1) as LotSize"
                StrSelect &= " FROM Product INNER JOIN RMPlan ON Product.ProductID = RMPlan.ITemID"
                StrSelect &= " Left outer join ProductMaterial PM on RMPlan.ITemID = PM.ProductID"
                StrSelect &= " WHERE RMPlan.SnopVerID=@SnopVerID"
            ElseIf strDocType = "PM" Then
                StrSelect = "SELECT Product.ProductID, Product.Name, PMPlan.PMPlanID, PMPlan.SnopVerID, PMPlan.ITemID, PMPlan.MonthID,   "
                StrSelect &= " PMPlan.Srno, PMPlan.CN, PMPlan.UOM, PMPlan.OpStk, PMPlan.ReqQty, PMPlan.CloStk, PMPlan.POQty,   "
                StrSelect &= " PMPlan.Shortage, PMPlan.AgainstWhichPlan,isnull(PM.BagSize,1) as LotSize"
                StrSelect &= " FROM PMPlan INNER JOIN  "
                StrSelect &= " Product ON PMPlan.ITemID = Product.ProductID  "
                StrSelect &= " Left outer join ProductMaterial PM on PMPlan.ITemID = PM.ProductID"
                StrSelect &= " WHERE PMPlan.SnopVerID=@SnopVerID"
            End If
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@SnopVerID", SqlValue(strVersionId))

                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "Details")
            End With
            Return objDs
        Catch ex As Exception
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same three steps and return values as IsBulkPlanExists, for PACK documents with
    ''' ProductionPlan rows. It returns the "Not Defined" message, the "Not Approved" message, or
    ''' "True" with StrSNOPVersionId set to the SnopVerID of the highest approved version. If the
    ''' final lookup finds no row, it returns Nothing.
    ''' </summary>
    Public Function IsProductionPlanExists(ByVal strMonthId As String, ByRef StrSNOPVersionId As String) As String
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        Try
            Dim StrSelect As String
            StrSelect = "SELECT Distinct YearPeriodID As AllYearPeriods FROM Document INNER JOIN"
            StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN"
            StrSelect &= " ProductionPlan ON SnopVersion.SnopVerID = ProductionPlan.SnopVerID"
            StrSelect &= " WHERE Document.DocumentType ='PACK'"
            StrSelect &= " and YearPeriodID=@MonthID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = objConnection
                .Parameters.AddWithValue("@MonthID", SqlValue(strMonthId))
            End With
            objAdapter.SelectCommand = objCommand
            objAdapter.Fill(objDs)
            Dim blnExists As Boolean
            If objDs.Tables(0).Rows.Count > 0 Then
                blnExists = True
            Else
                blnExists = False
            End If
            If Not blnExists Then
                IsProductionPlanExists = "Yet Pack Planning For Specified Month is Not Defined"
                Exit Function
            End If
            Dim intMaxVer As Integer
            ' MAX over no approved rows still gives one NULL row, which the IsDBNull check below
            ' turns into the "Not Approved" message.
            StrSelect = "Select Max(ISNULL(Version,NULL)) As MaxVer FROM Document INNER JOIN"
            StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID INNER JOIN"
            StrSelect &= " ProductionPlan ON SnopVersion.SnopVerID = ProductionPlan.SnopVerID"
            StrSelect &= " WHERE Document.DocumentType ='PACK' And YearPeriodID=@MonthID"
            StrSelect &= " AND Document.Status ='A'"
            objCommand.CommandText = StrSelect
            objAdapter.SelectCommand = objCommand
            ' The first Fill took index 0, so "Production" is Tables(1). The code reads it both by
            ' index and by name.
            objAdapter.Fill(objDs, "Production")
            If objDs.Tables(1).Rows.Count > 0 Then
                If IsDBNull(objDs.Tables("Production").Rows(0).Item("MaxVer")) Then
                    IsProductionPlanExists = "Yet Pack Planning For Specified Month is Not Approved"
                    Exit Function
                End If
                intMaxVer = CType(objDs.Tables(1).Rows(0).Item("MaxVer"), Integer)
                StrSelect = "Select SnopVerID FROM Document INNER JOIN"
                StrSelect &= " SnopVersion ON Document.DocumentID = SnopVersion.DocumentID "
                StrSelect &= " WHERE Document.DocumentType ='PACK' And SnopVersion.YearPeriodID=@MonthID"
                ' The version is written into the SQL text as a server-computed integer. This
                ' query has no join to ProductionPlan, so it takes the first approved PACK row
                ' that has that version number.
                StrSelect &= " And SnopVersion.Version=" & intMaxVer & ""
                StrSelect &= " AND Document.Status ='A'"
                objCommand.CommandText = StrSelect
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "Version")
                If objDs.Tables("Version").Rows.Count > 0 Then
                    StrSNOPVersionId = objDs.Tables("Version").Rows(0).Item("SnopVerID").ToString
                    ' The Boolean True is converted to the String "True" as the success value.
                    IsProductionPlanExists = True
                End If
            Else
                IsProductionPlanExists = "Yet Pack Planning For Specified Month is Not Approved"
                Exit Function
            End If
        Catch ex As Exception
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()
            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the same work as ExplodeBOM but reads its planned lines from ProductionPlan, and it
    ''' drops and rebuilds the same TMPBOMPRODUCT and TmpBOMITEM tables. The two methods therefore
    ''' overwrite each other's work tables. dsBOMProducts receives the same four tables, and the
    ''' method returns True once at least one product has been exploded.
    ''' </summary>
    Public Function PM_ExplodeBOM(ByVal StrSNOPVersionId As String, ByVal strLocationId As String, ByRef dsBOMProducts As DataSet) As Boolean
        Dim objAdapter As New SqlClient.SqlDataAdapter
        Dim objDs As New DataSet
        Dim objCommand As New SqlClient.SqlCommand
        Dim objException As Exception = Nothing
        Dim objDalSystem As New DataBaseAccessSystem
        Dim objConnection As SqlClient.SqlConnection = objDalSystem.dbConnection
        ' BeginTransaction here likewise needs dbConnection to return an open connection, and it
        ' runs outside the Try.
        Dim objTran As SqlClient.SqlTransaction = objConnection.BeginTransaction
        Try
            PM_ExplodeBOM = False
            Dim StrSelect As String

            ' A NULL BatchSize counts as one batch here. For example, a line with no batch size
            ' and a BOM line Quantity of 3 gives a TOTALQTY of 3. Lines without a ProductMaterial
            ' row are still dropped by the inner join.
            StrSelect = "SELECT isnull(ProductionPlan.BatchSize,1) as BatchSize, ProductionPlan.PlanQty, cast(ProductionPlan.ProductID as varchar(100)) as ProductID , ProductionPlan.SnopVerID, "
            StrSelect &= " CAST(ProductionPlan.MonthID AS VARCHAR(100)) AS MonthID, Document.DocumentID, SnopVersion.Version, SnopVersion.PlanningMonth, "
            StrSelect &= " Document.LocationID, ProductMaterial.BagSize INTO TMPBOMPRODUCT FROM ProductionPlan "
            StrSelect &= " INNER JOIN SnopVersion ON ProductionPlan.SnopVerID = SnopVersion.SnopVerID INNER JOIN Document "
            StrSelect &= " ON SnopVersion.DocumentID = Document.DocumentID "
            StrSelect &= " INNER JOIN ProductMaterial ON ProductionPlan.ProductID = ProductMaterial.ProductID "
            StrSelect &= " Where SnopVersion.SnopVerID=@SnopVerID And Document.LocationID=@LocationID"
            StrSelect &= " Order By ProductionPlan.ProductID"
            With objCommand
                .CommandType = CommandType.Text
                .CommandText = "If Exists (Select * From Sysobjects Where id = object_id(N'[dbo].[TMPBOMPRODUCT]') And OBJECTPROPERTY(id, N'IsUserTable') = 1) Drop Table [dbo].[TMPBOMPRODUCT]"
                .Connection = objConnection
                .Transaction = objTran
                .ExecuteNonQuery()
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@SnopVerID", SqlValue(StrSNOPVersionId))
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                .ExecuteNonQuery()
                StrSelect = "SELECT * From TMPBOMPRODUCT Order By ProductID"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "BOMPRODUCTS1")
                .CommandText = "If Exists (Select * From Sysobjects Where id = object_id(N'[dbo].[TMPBOMITEM]') And OBJECTPROPERTY(id, N'IsUserTable') = 1) Drop Table [dbo].[TMPBOMITEM]"
                .ExecuteNonQuery()
                ' As in ExplodeBOM, the first product creates TmpBOMITEM and later products append
                ' to it by column position. At least one product row is needed before the summary
                ' query can read the table.
                For i As Integer = 0 To objDs.Tables("BOMPRODUCTS1").Rows.Count - 1
                    If i = 0 Then
                        StrSelect = "Select *, @BatchSize As BATCHSIZE, "
                        StrSelect &= " (@BatchSize * Quantity) As TOTALQTY, "
                        StrSelect &= " (@MonthID) As MONTHID, "
                        StrSelect &= " (@BagSize) As LotSize, "
                        StrSelect &= " @ProductID As SemiFinishedProduct INTO TmpBOMITEM "
                        StrSelect &= " From BomStageProduct Where BomStageID IN "
                        StrSelect &= " ( Select BomStageID From BOMStage Where BOMID IN "
                        StrSelect &= " ( Select BOMID From BOM Where ProductID=@ProductID "
                        StrSelect &= " ) ) And ISNULL(IngredientState,'') <> 'wip item' AND ISNULL(MovementType,'') = 'input' "
                        StrSelect &= " Order By ExplosionOrder"
                    Else
                        StrSelect = "INSERT INTO TmpBOMITEM Select *, (@BatchSize) As BATCHSIZE,"
                        StrSelect &= " (@BatchSize * Quantity) As TOTALQTY, "
                        StrSelect &= " (@MonthID) As MONTHID, "
                        StrSelect &= " (@BagSize) As LotSize, "
                        StrSelect &= " @ProductID From BomStageProduct "
                        StrSelect &= " Where BomStageID IN "
                        StrSelect &= " ( Select BomStageID From BOMStage Where BOMID IN "
                        StrSelect &= " ( Select BOMID From BOM Where ProductID=@ProductID "
                        StrSelect &= " ) ) And ISNULL(IngredientState,'') <> 'wip item' AND ISNULL(MovementType,'') = 'input' "
                        StrSelect &= " Order By ExplosionOrder "
                    End If
                    .CommandText = StrSelect
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@BatchSize", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("BatchSize")))
                    .Parameters.AddWithValue("@MonthID", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("MonthID")))
                    .Parameters.AddWithValue("@BagSize", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("BagSize")))
                    .Parameters.AddWithValue("@ProductID", SqlValue(objDs.Tables("BOMPRODUCTS1").Rows(i).Item("ProductID")))
                    .ExecuteNonQuery()
                    PM_ExplodeBOM = True
                Next
                ' Components are summed across all parents per product and month, with LotSize
                ' defaulting to 1 when ProductMaterial has no row.
                StrSelect = "SELECT Sum(BOM.TotalQty) As TotQty, cast(BOM.ProductID as varchar(100)) as ProductID, BOM.MonthID, isnull(PM.BagSize,1) as LotSize, P.Name From TMPBOMITEM BOM "
                StrSelect &= " Inner join Product p on BOM.ProductID = P.ProductID"
                StrSelect &= " Left outer join ProductMaterial PM on BOM.ProductID = PM.ProductID"
                StrSelect &= " Group By BOM.ProductID, BOM.MonthID, PM.BagSize, P.Name"
                StrSelect &= " ORDER By P.Name"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "BOMPRODUCTS")

                StrSelect = "SELECT Location.LocationID, Location.LocShortName, ProductLocCN.CoverNorm As CoverNorm,Product.UnitID, Code.Name as UOM,"
                StrSelect &= " Product.Name, Product.Code, Product.ProductID"
                StrSelect &= " FROM comlocmstr Location INNER JOIN ProductLocCN "
                StrSelect &= " ON Location.LocationID = ProductLocCN.LocationID INNER JOIN"
                StrSelect &= " Product ON ProductLocCN.ProductID = Product.ProductID INNER JOIN CODE on Product.UnitID=Code.Codeid"
                StrSelect &= " Where ProductLocCN.LocationID =@LocationID"
                .CommandText = StrSelect
                .Parameters.Clear()
                .Parameters.AddWithValue("@LocationID", SqlValue(strLocationId))
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "CNUOM")

                StrSelect = "SELECT Code.CodeID, Code.Name As PGName, ProductStandard.ProductID FROM Code "
                StrSelect &= " INNER JOIN ProductStandard ON Code.CodeID = ProductStandard.StandardID"
                .CommandText = StrSelect
                .Parameters.Clear()
                objAdapter.SelectCommand = objCommand
                objAdapter.Fill(objDs, "ProductStandard")
                ' The four tables reach the caller through the ByRef argument before the commit.
                ' If the commit throws, the Catch rolls back and the exception is rethrown, so the
                ' method does not return normally.
                dsBOMProducts = objDs
                objTran.Commit()
            End With
        Catch ex As Exception
            objTran.Rollback()
            objException = ex
        Finally
            If objConnection.State = ConnectionState.Open Then objConnection.Close()

            objAdapter = Nothing
            objCommand = Nothing
            objDs = Nothing
            objDalSystem = Nothing
            If Not objException Is Nothing Then
                Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
            End If
            objException = Nothing
        End Try
    End Function

End Class
