' Reads lookup lists and per-year planning rows from SQL Server into DataSets, and writes an
' edited plan back. Every method takes its connection from DataBaseAccessSystem.dbConnection and
' runs its text commands through one reused SqlCommand and SqlDataAdapter. Each method then closes
' the connection if it is still open, and rethrows any failure as an ApplicationException carrying
' the message, the class name and the failing method's name. FillYear supplies the lookup tables,
' and cmdView_Click and cmdAdd_Click return the same three table names (Plan, Plandtls, Plandtls1)
' for an existing or a blank plan. cmdSave_Click replaces all planning rows of a year inside one
' transaction.
Imports System.Data.SqlClient

''' <summary>
''' Holds no state between calls; each public method creates and drops its own connection, command
''' and adapter, so the methods can be called in any order.
''' </summary>
Public Class dsRequisitionPlanning

    ''' <summary>
    ''' Returns five tables named Year, ProductType, Product, Paymentterm and Supplier. Each query
    ''' replaces the CommandText on the same command and is filled into the same DataSet under its
    ''' own table name; when the connection starts closed, the adapter opens and closes it around
    ''' each Fill.
    ''' </summary>
    Public Function FillYear() As DataSet

        Dim dstTemp As New DataSet
        Dim exError As Exception
        Dim dstReturn As DataSet
        Dim cnnDB As SqlClient.SqlConnection
        Dim dapDB As SqlClient.SqlDataAdapter

        Dim dbsData As New DataBaseAccessSystem
        Dim cmmDB As New SqlClient.SqlCommand
        dapDB = New SqlClient.SqlDataAdapter
        cnnDB = dbsData.dbConnection
        exError = Nothing

        Try
            Dim strSQLQuery As String

            'Querry to fetch Year'
            strSQLQuery = "SELECT Distinct CAST(YearID AS VARCHAR(50)) AS YearID FROM Week "

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With


            ' Fill runs only when a connection was obtained; otherwise that table is simply absent
            ' from the result.
            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp, "Year")
            End If

            'Querry to fetch Product Type'
            strSQLQuery = "SELECT Distinct CAST(Name AS VARCHAR(50)) AS ProductType FROM ProductType "

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With


            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp, "ProductType")
            End If

            'Querry to fetch Product

            strSQLQuery = "SELECT Distinct Product.ProductID ,CAST(Product.Name AS VARCHAR(50)) AS ProductName,CAST(ProductType.Name AS VARCHAR(50)) as ProductType"
            ' The inner join keeps only products whose ProductTypeID matches a ProductType row,
            ' and each product row carries its type name alongside its ID.
            strSQLQuery = strSQLQuery & " from Product inner join ProductType ON Product.Producttypeid=ProductType.ProductTypeID "

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp, "Product")
            End If

            ''Querry to fetch Payemt terms

            strSQLQuery = "Select CodeID as PaymentID, Name as Paymentterm from code where codetypeid='CFACEB1F-EB12-4935-A9A2-DADD29B4874B'"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp, "Paymentterm")
            End If

            ''Querry to fetch Supplier

            strSQLQuery = "Select SupplierID , SupplierName as Supplier from comsuppmstr where Approved='Y' Order By SupplierName "

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp, "Supplier")
            End If

            ' dstTemp is cleared only after being handed to dstReturn, which keeps the filled
            ' DataSet alive for the return.
            dstReturn = dstTemp
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing

        Catch exErr As Exception
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing
            exError = exErr
        End Try

        ' Runs after both success and failure, so the connection is closed before any rethrow.
        If cnnDB.State = ConnectionState.Open Then cnnDB.Close()
        cnnDB = Nothing
        dbsData = Nothing

        If Not exError Is Nothing Then

            ' The original exception is not kept as InnerException; only its message, the class
            ' name and the TargetSite name survive. TargetSite names the method where the
            ' exception was thrown, which may be inside the data provider rather than this class.
            Throw New System.ApplicationException(exError.Message() & ControlChars.CrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

        Return dstReturn

    End Function
    ''' <summary>
    ''' Loads the saved plan for one year into three tables: Plan with one row per Planning record,
    ''' Plandtls with one row per plan per week, and Plandtls1 with one empty row per week of the
    ''' year.
    ''' </summary>
    Public Function cmdView_Click(ByVal strYearId As String) As DataSet

        Dim dstTemp As New DataSet
        Dim exError As Exception
        Dim dstReturn As DataSet
        Dim cnnDB As SqlClient.SqlConnection
        Dim dapDB As SqlClient.SqlDataAdapter

        Dim dbsData As New DataBaseAccessSystem
        Dim cmmDB As New SqlClient.SqlCommand
        dapDB = New SqlClient.SqlDataAdapter
        cnnDB = dbsData.dbConnection
        exError = Nothing
        Dim dstTemp1 As New DataSet
        Dim dapDB1 As New SqlClient.SqlDataAdapter
        Try
            Dim strSQLQuery As String

            ' The parameter is added once and stays on the command through all three queries,
            ' since only CommandText changes afterwards. A Nothing year is sent as an empty string
            ' rather than as NULL.
            cmmDB.Parameters.AddWithValue("@YearID", If(strYearId, ""))

            '***********************************************************
            'Querry to fetch Planning'

            strSQLQuery = " Select Planning.PlanID, Planning.YearID,productType.name as productType,  "
            strSQLQuery = strSQLQuery & " Planning.ProductID, Product.name as ProductName, Planning.Landedrate, comSuppmstr.SupplierID,ComSuppmstr.Suppliername as Supplier, Planning.PaymentID, Code.Name as PaymentTerm "
            strSQLQuery = strSQLQuery & " from  planning inner join Product on Product.ProductID=Planning.ProductID "
            strSQLQuery = strSQLQuery & " inner join ProductType on Product.ProductTypeID=Producttype.ProductTypeID"
            strSQLQuery = strSQLQuery & " inner join Code on Code.Codeid=Planning.PaymentID   "
            ' All joins are inner, so a plan whose product, product type, payment code or supplier
            ' row is missing does not appear in Plan.
            strSQLQuery = strSQLQuery & " inner join comsuppmstr on comsuppmstr.SupplierID=planning.Supplier"

            strSQLQuery = strSQLQuery & " where Planning.yearid=@YearID"


            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plan")
            End If

            '**************************************************************************

            'Querry to fetch Planning Details'

            strSQLQuery = " Select Planning.yearID,Product.ProductID,comSuppmstr.SupplierID,ComSuppmstr.Suppliername as Supplier, Planning.Landedrate, Planning.PaymentID, Week.WeekID,"
            strSQLQuery = strSQLQuery & " Week.Week_month, PlanningDtls.Qty, PlanningDtls.POdate"
            strSQLQuery = strSQLQuery & " from Planning inner join week on planning.yearid=week.yearID  "
            strSQLQuery = strSQLQuery & " inner join Product on Product.ProductID=Planning.productID  "
            ' Joining Planning to every Week of its year and then left-joining PlanningDtls gives
            ' each plan a row for every week even when no detail exists; those rows carry NULL Qty
            ' and POdate. For example, two plans in a year with 52 Week rows give 104 rows.
            strSQLQuery = strSQLQuery & " left outer join PlanningDtls on PlanningDtls.planid=Planning.PlanID and PlanningDtls.WeekID=Week.WeekID  "
            strSQLQuery = strSQLQuery & " inner join Code on Planning.PaymentID=Code.CodeID"
            strSQLQuery = strSQLQuery & " inner join comsuppmstr on comsuppmstr.SupplierID=planning.Supplier"
            strSQLQuery = strSQLQuery & " where week.yearid=@YearID"
            ' Ordering by Monthid and then Week_month places the rows of different plans for the
            ' same week next to each other.
            strSQLQuery = strSQLQuery & " order by Week.Monthid, Week.Week_month"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plandtls")
            End If

            ' Plandtls1 is a per-week template holding the year plus each Week row's WeekID and
            ' Week_month. The other columns are NULL, but they get explicit types, so the
            ' DataTable columns are typed rather than inferred from NULL.
            strSQLQuery = "Select CAST(@YearID as varchar(50)) as yearID, CAST(NULL as Uniqueidentifier) as ProductID,CAST(NULL as varchar(50)) as Supplier,"
            strSQLQuery = strSQLQuery & " CAST(NULL as Decimal(18,2)) as Landedrate, CAST(NULL as uniqueidentifier) as PaymentID,"
            strSQLQuery = strSQLQuery & " WeekID, Week_month,CAST(NULL as Decimal(18,2)) as qty, CAST(NULL as Datetime) as PODATE   "
            strSQLQuery = strSQLQuery & " from WEEK where Yearid=@YearID"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strSQLQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plandtls1")
            End If

            ' Only dstTemp1 is returned; dstTemp and dapDB1 are never filled.
            dstReturn = dstTemp1
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing

        Catch exErr As Exception
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing
            exError = exErr
        End Try

        If cnnDB.State = ConnectionState.Open Then cnnDB.Close()
        cnnDB = Nothing
        dbsData = Nothing

        If Not exError Is Nothing Then

            Throw New System.ApplicationException(exError.Message() & ControlChars.CrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

        Return dstReturn

    End Function
    ''' <summary>
    ''' Returns the same three table names as cmdView_Click for starting a new plan. Plan holds one
    ''' all-NULL row, Plandtls holds one row carrying only the year, and Plandtls1 is the same
    ''' per-week template that cmdView_Click builds.
    ''' </summary>
    Public Function cmdAdd_Click(ByVal strYearId As String) As DataSet

        Dim dstTemp As New DataSet
        Dim exError As Exception
        Dim dstReturn As DataSet
        Dim cnnDB As SqlClient.SqlConnection
        Dim dapDB As SqlClient.SqlDataAdapter

        Dim dbsData As New DataBaseAccessSystem
        Dim cmmDB As New SqlClient.SqlCommand
        dapDB = New SqlClient.SqlDataAdapter
        cnnDB = dbsData.dbConnection
        exError = Nothing
        Dim dstTemp1 As New DataSet
        Dim dapDB1 As New SqlClient.SqlDataAdapter

        Try
            Dim strInsertQuery As String

            cmmDB.Parameters.AddWithValue("@YearID", If(strYearId, ""))

            'Cmd = Add Selection

            'Querry to fetch Planning'

            strInsertQuery = "  Select Cast(NULL as varchar(50)) as PlanID, CAST(NULL as varchar(50)) as yearID, "
            strInsertQuery = strInsertQuery & " CAST(NULL as varchar(50)) as productType,CAST(NULL as varchar(50)) as ProductID, "
            strInsertQuery = strInsertQuery & " CAST(NULL as varchar(50)) ProductName, Cast(NULL as Decimal(18,2)) as Landedrate, "
            strInsertQuery = strInsertQuery & " CAST(NULL as varchar(50)) as SupplierID, CAST(NULL as varchar(50)) as Supplier,Cast(NULL as varchar(50)) as PaymentID, Cast(NULL as varchar(50)) as PaymentTerm"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strInsertQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plan")
            End If


            ' @YearID is selected without a CAST, so the YearID column type follows the parameter,
            ' which AddWithValue makes a string type.
            strInsertQuery = " Select @YearID as YearID,CAST(NULL as Uniqueidentifier) as ProductID,CAST(NULL as varchar(50)) as SupplierID,CAST(NULL as varchar(50)) as Supplier, "
            strInsertQuery = strInsertQuery & " CAST(NULL as Decimal(18,2)) as Landedrate,CAST(NULL as Uniqueidentifier) as PaymentID,CAST(NULL as varchar(50)) as WeekID,   "
            strInsertQuery = strInsertQuery & " CAST(NULL as varchar(50)) as Week_month,cast(NULL as decimal(18,2)) as Qty,"
            strInsertQuery = strInsertQuery & " cast(NULL as datetime) as  POdate"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strInsertQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plandtls")

            End If

            strInsertQuery = "Select CAST(@YearID as varchar(50)) as YearID, CAST(NULL as Uniqueidentifier) as ProductID,CAST(NULL as varchar(50)) as Supplier,"
            strInsertQuery = strInsertQuery & " CAST(NULL as Decimal(18,2)) as Landedrate, CAST(NULL as uniqueidentifier) as PaymentID,"
            strInsertQuery = strInsertQuery & " WeekID, Week_month,CAST(NULL as Decimal(18,2)) as qty, CAST(NULL as Datetime) as PODATE   "
            strInsertQuery = strInsertQuery & " from WEEK where Yearid=@YearID"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strInsertQuery
                .Connection = cnnDB
            End With

            If Not IsNothing(cmmDB.Connection) Then
                dapDB.SelectCommand = cmmDB
                dapDB.Fill(dstTemp1, "Plandtls1")
            End If

            dstReturn = dstTemp1
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing

        Catch exErr As Exception
            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing
            exError = exErr
        End Try

        If cnnDB.State = ConnectionState.Open Then cnnDB.Close()
        cnnDB = Nothing
        dbsData = Nothing

        If Not exError Is Nothing Then

            Throw New System.ApplicationException(exError.Message() & ControlChars.CrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

        Return dstReturn

    End Function

    ''' <summary>
    ''' Replaces every planning row of one year with the contents of dstData's Plan table inside one
    ''' transaction, and returns a confirmation message. Plan is read as flat rows, each carrying
    ''' ProductID, Supplier, yearID, Landedrate, PaymentID, WeekID, Qty and podate; other tables in
    ''' dstData are not read.
    ''' </summary>
    Public Function cmdSave_Click(ByVal dstData As DataSet) As String

        Dim dstTemp As New DataSet
        Dim exError As Exception
        Dim strReturn As String
        Dim cnnDB As SqlClient.SqlConnection
        Dim dapDB As SqlClient.SqlDataAdapter

        Dim dbsData As New DataBaseAccessSystem
        Dim trsDB As SqlTransaction
        Dim cmmDB As New SqlClient.SqlCommand
        dapDB = New SqlClient.SqlDataAdapter
        cnnDB = dbsData.dbConnection
        exError = Nothing
        Dim dapDB1 As New SqlClient.SqlDataAdapter

        Dim strQuery As String
        Dim PreProduct As String = ""
        Dim PreSupplier As String = ""
        Dim PlanID As String = ""

        ' BeginTransaction sits outside the Try and needs the connection to be open already, so a
        ' failure here propagates unwrapped and there is nothing to roll back.
        trsDB = cnnDB.BeginTransaction

        Try

            ' Details are deleted first because they are found by joining to Planning on the year;
            ' once the Planning rows are gone, this join would match nothing.
            strQuery = "delete Planningdtls from planning inner join Planningdtls on planning.PlanID=PlanningDtls.PlanID"
            strQuery = strQuery & " where yearID=@YearID"

            With cmmDB

                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = cnnDB
                .Transaction = trsDB
                ' The delete uses the year from the first Plan row only, so an empty Plan table
                ' throws here and the save rolls back. Later inserts use each row's own yearID.
                ' The parameter stays on the command for the Planning delete below.
                .Parameters.AddWithValue("@YearID", dstData.Tables("Plan").Rows(0)("yearID").ToString)
                .ExecuteNonQuery()
            End With

            strQuery = "Delete Planning where yearID=@YearID"

            With cmmDB
                .CommandType = CommandType.Text
                .CommandText = strQuery
                .Connection = cnnDB
                .Transaction = trsDB
                .ExecuteNonQuery()
            End With

            For i As Integer = 0 To dstData.Tables("Plan").Rows.Count - 1
                With dstData.Tables("Plan").Rows(i)
                    'Productid and supplier should not repeat'
                    If PreProduct = .Item("ProductID").ToString() And PreSupplier = .Item("Supplier").ToString() Then
                        ''''Productid can be repeted but Product and supplier id should not''

                    Else

                        PreProduct = .Item("ProductID").ToString
                        PreSupplier = .Item("Supplier").ToString

                        'for get the newid
                        With cmmDB
                            .CommandType = CommandType.Text
                            .CommandText = "Select NewID()"
                            .Connection = cnnDB
                            .Transaction = trsDB
                            ' The new key comes from NEWID() inside the same transaction, and it
                            ' is reused for the Planning row and all of its PlanningDtls rows.
                            PlanID = .ExecuteScalar.ToString
                        End With

                        ' The INSERT lists no columns, so values bind by position and must follow
                        ' the Planning table's column order. Parameters are cleared first to drop
                        ' @YearID and any earlier values; every value is passed as a string and
                        ' converted by SQL Server.
                        strQuery = " Insert into Planning values(@PlanID , @YearID, @ProductID , @Landedrate , @Supplier , @PaymentID )"
                        cmmDB.Parameters.Clear()
                        cmmDB.Parameters.AddWithValue("@PlanID", PlanID)
                        cmmDB.Parameters.AddWithValue("@YearID", .Item("yearID").ToString)
                        cmmDB.Parameters.AddWithValue("@ProductID", PreProduct)
                        cmmDB.Parameters.AddWithValue("@Landedrate", .Item("Landedrate").ToString)
                        cmmDB.Parameters.AddWithValue("@Supplier", PreSupplier)
                        cmmDB.Parameters.AddWithValue("@PaymentID", .Item("PaymentID").ToString)
                        With cmmDB

                            .CommandType = CommandType.Text
                            .CommandText = strQuery
                            .Connection = cnnDB
                            .Transaction = trsDB
                            .ExecuteNonQuery()

                        End With


                        'Save row into Plandtls where same and Qty now empty
                        For j As Integer = 0 To dstData.Tables("Plan").Rows.Count - 1
                            ' Scans the whole Plan table again, not just from row i, and inserts
                            ' one detail row for every row that matches the current product and
                            ' supplier.
                            With dstData.Tables("Plan").Rows(j)
                                If PreProduct = .Item("ProductID").ToString And PreSupplier = .Item("Supplier").ToString() Then
                                    strQuery = " Insert into PlanningDtls values(newid(),@PlanID , @WeekID,@Qty,@PODate )"
                                    cmmDB.Parameters.Clear()
                                    cmmDB.Parameters.AddWithValue("@PlanID", PlanID)
                                    cmmDB.Parameters.AddWithValue("@WeekID", .Item("WeekID").ToString)
                                    cmmDB.Parameters.AddWithValue("@Qty", .Item("Qty").ToString)
                                    ' A DBNull podate makes CType throw, which rolls back the
                                    ' entire save; the date is sent as MM/dd/yyyy text. Qty goes
                                    ' through ToString, so a DBNull Qty is sent as an empty
                                    ' string.
                                    cmmDB.Parameters.AddWithValue("@PODate", CType(.Item("podate"), Date).ToString("MM/dd/yyyy"))

                                    With cmmDB
                                        .CommandType = CommandType.Text
                                        .CommandText = strQuery
                                        .Connection = cnnDB
                                        .Transaction = trsDB
                                        .ExecuteNonQuery()
                                    End With
                                End If
                            End With
                        Next
                    End If
                End With

            Next
            ' The commit runs only after every delete and insert has succeeded. Any exception
            ' before it is caught and rolled back, which leaves the year's previous plan in place.
            trsDB.Commit()
            strReturn = "Plan Saved Successfully"


            dstTemp = Nothing
            cmmDB = Nothing
            dapDB = Nothing


        Catch exErr As Exception
            dstTemp = Nothing
            ' Rollback undoes both deletes and every insert made so far in this call.
            trsDB.Rollback()
            cmmDB = Nothing
            dapDB = Nothing
            exError = exErr
        End Try

        If cnnDB.State = ConnectionState.Open Then cnnDB.Close()
        cnnDB = Nothing
        dbsData = Nothing

        If Not exError Is Nothing Then

            Throw New System.ApplicationException(exError.Message() & ControlChars.CrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
        End If
        exError = Nothing

        Return strReturn


    End Function

End Class
