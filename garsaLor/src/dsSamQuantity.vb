Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
''' <summary>
''' Data-access methods for stock adjustment documents of type 'SAQ'. The Fill methods and OpenSam
''' read lookups and existing documents into DataSets. InsertData writes a new document, its count
''' lines and its stock movements in one transaction. Validate looks for an open count on the same
''' AR, and GetDocDat reads the latest counter date. Each public method gets its own connection from
''' DataBaseAccessSystem and closes it before returning. Any failure becomes an ApplicationException
''' carrying the original message, the class name and the name of the failing method.
''' </summary>
Public Class dsSamQuantity
    Const StrUnitTypeID As String = "6D16B89E-0A36-11D6-B36B-0050BA899FDD"
    ''' <summary>
    ''' Code-type key spliced as a literal into the reason queries of FillProNReaNAR and FillAR.
    ''' Only Code rows of this type are offered as reasons.
    ''' </summary>
    Const StrReaTypeID As String = "C013FA3B-3FA9-11D6-B3AE-0050BA899FDD"

    ''' <summary>
    ''' Returns a DataSet with one table, Store, listing the stores of one location as string ID,
    ''' name and code, sorted by name. The join to ComLocmstr keeps a store only when its location
    ''' belongs to the given company, so a location and company that don't belong together give an
    ''' empty table rather than an error. Null arguments are sent as empty strings.
    ''' </summary>
    Public Function FillStore(ByVal StrLocID As String, ByVal StrComID As String) As DataSet
        Dim DtsStore As New DataSet
        Dim err As Exception
        Dim Ds As DataSet
        Dim Dba As SqlDataAdapter
        Dba = New SqlDataAdapter
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        Dim DbConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        DBAccess = New DataBaseAccessSystem
        ' The connection is obtained before the Try so the closing code after the Try can always
        ' reach it. If dbConnection itself throws, that exception leaves the method unwrapped.
        DbConn = DBAccess.dbConnection()
        err = Nothing
        Try
            Dim StrSelect As String
            StrSelect = "Select Cast(Store.StoreID as Varchar(50)) as StoreID,Store.Name as StoreName,"
            StrSelect = StrSelect & "Store.Code as StoreCode From Store Inner Join ComLocmstr ON"
            StrSelect = StrSelect & " Store.LocationID=ComLocmstr.LocationID Where Store.LocationID=@LocID And"
            StrSelect = StrSelect & " ComLocmstr.CompanyID=@ComID Order By Store.Name"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
                .Parameters.AddWithValue("@LocID", If(StrLocID, ""))
                .Parameters.AddWithValue("@ComID", If(StrComID, ""))
            End With
            ' Connection was set just above, so this guard only skips the fill when dbConnection
            ' returned Nothing. Fill opens a closed connection itself and leaves it in the state
            ' it found it.
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsStore, "Store")
            End If
            ' The result moves to Ds before the local references are dropped. On failure Ds stays
            ' unset and the exception thrown below takes the place of the return.
            Ds = DtsStore
            DtsStore = Nothing
            Dba = Nothing
            DbCom = Nothing

        Catch ex As Exception
            DtsStore = Nothing
            Dba = Nothing
            DbCom = Nothing
            err = ex
        End Try
        ' The connection is closed only if it is open, because Fill may already have closed a
        ' connection it opened itself.
        If DbConn.State = ConnectionState.Open Then
            DbConn.Close()
        End If
        DbConn = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            ' The caller receives an ApplicationException whose message is the original text, a
            ' line break, then 'dsSamQuantity:' and the name of the method that raised the error.
            ' That method may lie inside the data library rather than this class. The original
            ' exception is not attached as the inner exception.
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Ds
    End Function
    ''' <summary>
    ''' Builds the DataSet for a store's count screen with four fills on one reused command and
    ''' connection, in this order. Product holds the products with AR lots in the store, SAM is an
    ''' empty typed table, Reason holds the reason codes, and Validate holds the comparameter rows
    ''' for the duplicate-AR setting. A failure in any fill discards the whole DataSet.
    ''' </summary>
    Public Function FillProNReaNAR(ByVal strStoreid As String) As DataSet
        Dim DtsProNRea As New DataSet
        Dim err As Exception
        Dim Ds As DataSet
        Dim Dba As SqlDataAdapter
        Dba = New SqlDataAdapter
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        Dim DbConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        DBAccess = New DataBaseAccessSystem
        DbConn = DBAccess.dbConnection()
        err = Nothing
        Try
            Dim StrSelect As String
            StrSelect = "Select Cast(Product.ProductID as varchar(50)) as ProductID,Product.Code as ProductCode,"
            StrSelect = StrSelect & "Product.Name as ProductName,Code.Name as UOM,Cast(Store.StoreID as Varchar(50)) as SStoreID,Cast(ProductAr.StoreID as Varchar(50)) as PStoreID From Product INNER JOIN Code ON"
            StrSelect = StrSelect & " Product.UnitID=Code.CodeID INNER JOIN CodeType ON Code.CodeTypeID=CodeType.CodeTypeID"
            StrSelect = StrSelect & " INNER JOIN ProductAr ON Product.ProductID=ProductAr.ProductID"
            StrSelect = StrSelect & " INNER JOIN Store ON ProductAr.StoreID=Store.StoreID "
            ' Only units whose Code belongs to the code type coded 'Unit' qualify. A product whose
            ' UnitID points at a code of another type drops out through the inner joins.
            StrSelect = StrSelect & " Where CodeType.CodeTypeID = (select codetypeid from codetype where code = 'Unit') and Store.Storeid=@StoreID"
            ' Grouping collapses the several ProductAr lots of one product in this store into a
            ' single row. For example, three lots of one product give one Product row, with
            ' SStoreID and PStoreID equal because of the join.
            StrSelect = StrSelect & " Group By Product.ProductID,Product.Code,"
            StrSelect = StrSelect & "Product.Name,Code.Name,Store.StoreID,ProductAr.StoreID Order By Product.Name"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
                .Parameters.AddWithValue("@StoreID", If(strStoreid, ""))
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsProNRea, "Product")
            End If
            ' TOP 0 returns no rows but gives the SAM table its columns and SQL types: quantities
            ' as decimals with four places, Qty with two. The caller gets an empty typed table
            ' ready for rows.
            StrSelect = "Select top 0 Cast(NULL as varchar(50)) as ProductID,Cast(NULL as varchar(50)) as ProductCode,"
            StrSelect = StrSelect & " Cast(NULL as varchar(200)) as ProductName,Cast(NULL as UniqueIdentifier) as ARID, Cast(NULL as Varchar(50)) as ARNo, Cast(NULL as UniqueIdentifier)PharmaID"
            StrSelect = StrSelect & " ,Cast(NULL as Varchar(50)) as Pharma,Cast(NULL as UniqueIdentifier) as UnitID, Cast(NULL as varchar(10)) as Unit,Cast(NULL as Decimal(18,4)) as BalQty,"
            StrSelect = StrSelect & " Cast(NULL as Decimal(18,2)) as Qty,Cast(NULL as Decimal(18,4))as LandedRate,Cast(NULL as Decimal(18,4)) as ExcessQty, Cast(NULL as Decimal(18,4))as ShortQty,"
            StrSelect = StrSelect & "Cast(NULL as Varchar(50)) as ReasonID, Cast(NULL as varchar(50)) as Reason,Cast(NULL as Varchar(50)) as DocID, Cast(NULL as Decimal(18,4)) as AppQty"
            StrSelect = StrSelect & " ,Cast(NULL as Varchar(50)) as Status"
            ' The @StoreID parameter added for the first query stays on the reused command. This
            ' query and the next two don't reference it.
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsProNRea, "SAM")
            End If
            ' Reason list of ID and name, filtered by the reason code type and sorted by name.
            StrSelect = "Select Cast(Code.CodeID as Varchar(50)) as ReasonID,Code.Name as ReasonName"
            StrSelect = StrSelect & " From Code Where Code.CodeTypeID='" & StrReaTypeID & "'"
            StrSelect = StrSelect & " Order By Name"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsProNRea, "Reason")
            End If
            ' Loads every column of the comparameter rows with this parameter name into Validate.
            ' If no such row exists, the Validate table has no rows.
            strSelect = "Select * from comparameter where paramname='SaqValidateonDuplicateARNo'"
            With dbcom
                .commandtype = commandtype.Text
                .Commandtext = strselect
                .Connection = dbconn
            End With
            If Not IsNothing(dbcom.connection) Then
                dba.selectcommand = dbcom
                dba.Fill(dtsPronRea, "Validate")
            End If
            Ds = DtsProNRea
            DtsProNRea = Nothing
            Dba = Nothing
            DbCom = Nothing
        Catch ex As Exception
            DtsProNRea = Nothing
            Dba = Nothing
            DbCom = Nothing
            err = ex
        End Try
        If DbConn.State = ConnectionState.Open Then
            DbConn.Close()
        End If
        DbConn = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Ds
    End Function
    ''' <summary>
    ''' Returns two tables for one product in one store. Reason holds the reason codes with ID, name
    ''' and code. AR holds every ProductAr lot of that product in that store, sorted by AR number,
    ''' with landed rate, balance and approved quantities, standard and store unit.
    ''' </summary>
    Public Function FillAR(ByVal StrStoreID As String, ByVal strProductID As String) As DataSet
        Dim DtsAR As New DataSet
        Dim err As Exception
        Dim Ds As DataSet
        Dim Dba As SqlDataAdapter
        Dba = New SqlDataAdapter
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        Dim DbConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        DBAccess = New DataBaseAccessSystem
        DbConn = DBAccess.dbConnection()
        err = Nothing
        Try
            Dim StrSelect As String
            ' This version of the reason list also carries Code.Code as ReasonCode, which
            ' FillProNReaNAR does not load.
            StrSelect = "Select Cast(Code.CodeID as Varchar(50)) as ReasonID,Code.Name as ReasonName,Code.Code as ReasonCode"
            StrSelect = StrSelect & " From Code Where Code.CodeTypeID='" & StrReaTypeID & "'"
            StrSelect = StrSelect & " Order By Name"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsAr, "Reason")
            End If
            StrSelect = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSelect = StrSelect & " ProductAr.ArNumber, Code.Name as Pharma,"
            StrSelect = StrSelect & " Cast(Code.CodeID as Varchar(50)) as PharmaID,ProductAr.LandedRate,ProductAr.BalanceQty,"
            ' The left outer join to Code keeps lots with no matching StandardID and leaves Pharma
            ' and PharmaID null. The inner joins that follow, to Product and to the unit code on
            ' Product.StoreUOM, drop a lot whose product or store unit has no match.
            StrSelect = StrSelect & " ProductAr.ApprovedQty,Cast(ProductAr.StoreID as Varchar(50)) as StoreID, UOM.CodeID as UnitID, UOM.Name as Unit From ProductAr Left Outer Join Code ON"
            StrSelect = StrSelect & " ProductAr.StandardID = Code.CodeID  "
            StrSelect = StrSelect & " inner join Product on Product.ProductID=Productar.ProductID inner join Code UOM on UOM.CodeID=Product.StoreUOM"
            StrSelect = StrSelect & " where Productar.StoreID=@StoreID and Productar.PRoductID=@ProductID Order By ArNumber"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
                ' Parameters are added only now, so the earlier Reason query ran on a command
                ' without parameters.
                .Parameters.AddWithValue("@StoreID", If(StrStoreID, ""))
                .Parameters.AddWithValue("@ProductID", If(strProductID, ""))
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsAr, "AR")
            End If
            Ds = DtsAr
            DtsAr = Nothing
            Dba = Nothing
            DbCom = Nothing
        Catch ex As Exception
            DtsAr = Nothing
            Dba = Nothing
            DbCom = Nothing
            err = ex
        End Try
        If DbConn.State = ConnectionState.Open Then
            DbConn.Close()
        End If
        DbConn = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Ds
    End Function
    ''' <summary>
    ''' Returns the same AR columns as FillAR for one store and product, narrowed by AR number. When
    ''' strSender is exactly 'EQUAL' the number must match in full. Any other value, Nothing
    ''' included, gives a contains match: a search for '12' finds both 'AR-0123' and '12'.
    ''' </summary>
    Public Function FillDetail(ByVal StrArNo As String, ByVal strProductID As String, ByVal strStoreID As String, ByVal strSender As String) As DataSet
        Dim DtsAr As New DataSet
        Dim err As Exception
        Dim Ds As DataSet
        Dim Dba As SqlDataAdapter
        Dba = New SqlDataAdapter
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        Dim DbConn As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        DBAccess = New DataBaseAccessSystem
        DbConn = DBAccess.dbConnection()
        err = Nothing
        Try
            Dim StrSelect As String
            StrSelect = "Select Cast(ProductAr.ProductArID as Varchar(50)) as ProductArID,Cast(ProductAr.ProductID as Varchar(50)) as ProductID,"
            StrSelect = StrSelect & " ProductAr.ArNumber, Code.Name as Pharma,"
            StrSelect = StrSelect & " Cast(Code.CodeID as Varchar(50)) as PharmaID,ProductAr.LandedRate,ProductAr.BalanceQty,"
            StrSelect = StrSelect & " ProductAr.ApprovedQty,Cast(ProductAr.StoreID as Varchar(50)) as StoreID, UOM.CodeID as UnitID, UOM.Name as Unit From ProductAr Left Outer Join Code ON"
            StrSelect = StrSelect & " ProductAr.StandardID = Code.CodeID  "
            StrSelect = StrSelect & " inner join Product on Product.ProductID=Productar.ProductID inner join Code UOM on UOM.CodeID=Product.StoreUOM"
            StrSelect = StrSelect & " where Productar.StoreID=@StoreID and Productar.PRoductID=@ProductID "
            If strSender = "EQUAL" Then
                StrSelect = StrSelect & " and Productar.Arnumber=@ArNo Order By ArNumber"
            Else
                ' The value stays a parameter, but % and _ inside it still act as LIKE wildcards.
                ' A null or empty AR number in this mode lists every lot with a non-null number.
                StrSelect = StrSelect & " and Productar.Arnumber like '%' + @ArNo + '%' Order By ArNumber"
            End If

            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbConn
                .Parameters.AddWithValue("@StoreID", If(strStoreID, ""))
                .Parameters.AddWithValue("@ProductID", If(strProductID, ""))
                .Parameters.AddWithValue("@ArNo", If(StrArNo, ""))
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsAr, "AR")
            End If
            Ds = DtsAr
            DtsAr = Nothing
            Dba = Nothing
            DbCom = Nothing
        Catch ex As Exception
            DtsAr = Nothing
            Dba = Nothing
            DbCom = Nothing
            err = ex
        End Try
        If DbConn.State = ConnectionState.Open Then
            DbConn.Close()
        End If
        DbConn = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Ds
    End Function

    ''' <summary>
    ''' Returns two tables. Document holds the headers of SAQ documents with store code, plant code
    ''' and production batch number. Product holds the lines of SAQ documents with product, AR
    ''' number, book and available quantities, rate, unit, standard and reason.
    ''' </summary>
    Public Function OpenSam(ByVal StrFilter As String) As DataSet
        Dim DtsSam As New DataSet
        Dim err As Exception
        Dim DbCon As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        Dim Ds As DataSet
        Dim Dba As SqlDataAdapter
        Dba = New SqlDataAdapter
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        DBAccess = New DataBaseAccessSystem
        DbCon = DBAccess.dbConnection()
        err = Nothing
        Try
            Dim StrSelect As String
            StrSelect = "Select ProductionDocument.RefNo,ProductionDocument.RefDate, Cast(Document.DocumentID as Varchar(50)) as DocumentID,Document.DocumentNumber,"
            StrSelect = StrSelect & "Document.DocumentDate,Store.Code as Code,Plant.Code as Plant,ProductionOrder.BatchNo,"
            StrSelect = StrSelect & "ProductionDocument.Status, Cast(ProductionDocument.PlantID as Varchar(50)) as PlantID,Cast(ProductionDocument.FromStoreID as Varchar(50)) as FromStoreID,"
            StrSelect = StrSelect & "Cast(ProductionDocument.ProductID as Varchar(50)) as ProductID,"
            StrSelect = StrSelect & "Cast(ProductionDocument.ProductionOrderID as Varchar(50)) as ProductionOrderID,Document.Remarks From ProductionDocument INNER JOIN Document ON"
            StrSelect = StrSelect & " ProductionDocument.DocumentID = Document.DocumentID LEFT OUTER JOIN Store ON Store.StoreID = ProductionDocument.FromStoreID"
            StrSelect = StrSelect & " LEFT OUTER JOIN Plant ON Plant.PlantID = ProductionDocument.PlantID"
            StrSelect = StrSelect & " LEFT OUTER JOIN ProductionOrder ON ProductionOrder.ProductionOrderID = ProductionDocument.ProductionOrderID"
            StrSelect = StrSelect & " WHERE Document.DocumentType = 'SAQ' "
            ' StrFilter is appended verbatim as SQL after And. It must therefore be a valid
            ' predicate over the joined header tables, e.g. "Document.DocumentNumber = 12". A
            ' blank, all-space or Nothing filter adds nothing.
            If Trim(StrFilter) <> "" Then StrSelect = StrSelect & " And " & StrFilter
            ' Newest document date comes first, and within one date the highest document number
            ' comes first.
            If Trim(StrSelect) <> "" Then StrSelect = StrSelect & " Order By Document.DocumentDate Desc,Document.DocumentNumber Desc"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbCon
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsSam, "Document")
            End If
            ' This query doesn't apply StrFilter, so it returns lines of every SAQ document. The
            ' two tables share DocumentID as their link.
            StrSelect = "Select Product.Code as ProductCode,Cast(Product.ProductID as Varchar(50)) as ProductID,Cast(SamData.ProductArID as Varchar(50)) as ProductArID,"
            StrSelect = StrSelect & "Product.Name as ProductName,ArNumber as ARNO ,Cast(SamData.DocumentID as Varchar(50)) as DocumentID,"
            StrSelect = StrSelect & "BookQty,AvailableQty,Rate,C.Name as UOM,Cast(B.CodeiD as Varchar(50)) as PharmaID,B.Name,Cast(SamData.ReasonID as Varchar(50)) as ReasonID,A.Name as ReasonName "
            StrSelect = StrSelect & " From SamData Inner Join document on document.DocumentID = SamData.DocumentID"
            StrSelect = StrSelect & " Inner Join Product on Product.ProductID = SamData.ProductID LEFT OUTER JOIN "
            ' Left joins keep a line whose AR, reason, standard or unit code is missing, with
            ' those columns null. The inner join to Product drops a line whose product no longer
            ' exists.
            StrSelect = StrSelect & " ProductAr on ProductAr.ProductArID = SamData.ProductArID LEFT OUTER JOIN Code A on A.CodeID = SamData.ReasonID "
            StrSelect = StrSelect & " LEFT OUTER JOIN Code B on B.CodeID = ProductAr.StandardID LEFT OUTER JOIN Code C on C.CodeID = Product.UnitID  "
            StrSelect = StrSelect & " Where   document.documenttype = 'SAQ'"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = StrSelect
                .Connection = DbCon
            End With
            If Not IsNothing(DbCom.Connection) Then
                Dba.SelectCommand = DbCom
                Dba.Fill(DtsSam, "Product")
            End If
            Ds = DtsSam
            DtsSam = Nothing
            Dba = Nothing
            DbCom = Nothing
        Catch ex As Exception
            DtsSam = Nothing
            Dba = Nothing
            DbCom = Nothing
            err = ex
        End Try
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Ds
    End Function

    ''' <summary>
    ''' Saves one count document from DsDetails, which must hold a Document table whose first row is
    ''' the header and a Sam table with one row per counted lot. Inside one ReadCommitted
    ''' transaction it reserves a document number and inserts Document and ProductionDocument. It
    ''' then inserts one SamData row per Sam row, then one Stock row per Sam row that has both
    ''' ItemID and ArID. On success it commits and returns a message containing the document number.
    ''' On any error everything is rolled back and an ApplicationException is thrown, so the 'ERROR
    ''' :' text is never returned.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbMis As New dsMiscelleanous
        Dim i As Integer
        Dim Dba As New SqlDataAdapter
        Dim Conn As SqlConnection
        Dim k As Integer
        Conn = DbAccess.dbConnection()
        Dim DbCommand As New SqlCommand
        Dim DbReader As SqlDataReader = Nothing
        ' SqlConnection.BeginTransaction needs an open connection, so this depends on dbConnection
        ' returning one already open. The call sits outside the Try, so a failure here escapes
        ' without the wrapping below.
        Dim DbTran As SqlTransaction = Conn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim err As Exception = Nothing
        Dim strInsert As String
        Dim strReturn As String
        Dim dblDocID As Double
        Dim strDocID As String
        Dim StrSamCodeID As String
        Try
            If DsDetails.Tables("Document").Rows.Count > 0 Then
                ' Get_Doc_ID receives the connection, the transaction and the header's company,
                ' location, type, year and date, and its result becomes the document number.
                dblDocID = DbMis.Get_Doc_ID(Conn, DbTran, DsDetails.Tables("Document").Rows(0)("CompanyID"), DsDetails.Tables("Document").Rows(0)("LocationID"), DsDetails.Tables("Document").Rows(0)("DocumentType"), DsDetails.Tables("Document").Rows(0)("YearID"), DsDetails.Tables("Document").Rows(0)("DocumentDate"), "", "", "")
                ' CInt rounds to a whole number, with halves going to the even neighbour. The
                ' result is stored back in a Double, so it prints without decimals in the SQL and
                ' in the return message, e.g. 1045.
                dblDocID = CInt(dblDocID)
                strDocID = DbMis.GetNewID(Conn, DbTran)
                strInsert = " INSERT INTO [Document]([DocumentID], [CompanyID], [LocationID], [LOBID], [YearID],"
                strInsert = strInsert & " [DocumentType], [BookID], [DocumentDate], [DocumentNumber], [UserDocumentNumber],"
                strInsert = strInsert & " [DueDate], [ReconcilationDate], [CurrencyID], [ExchangeRate], [Remarks],"
                strInsert = strInsert & " [ReferenceID], [IsRecurring],[Preparedby],[PreparedDate]) VALUES("
                strInsert = strInsert & " @DocumentID, @CompanyID, @LocationID, @LOBID, @YearID, @DocumentType,"
                strInsert = strInsert & " NULL, "
                strInsert = strInsert & " @DocumentDate,"
                ' The number is written twice: as a numeric DocumentNumber and as the quoted text
                ' UserDocumentNumber, e.g. 1045 and '1045'.
                strInsert = strInsert & dblDocID & ","
                strInsert = strInsert & " '" & dblDocID & "', "
                strInsert = strInsert & " NULL, "
                strInsert = strInsert & " NULL, "
                strInsert = strInsert & " @CurrencyID, "
                strInsert = strInsert & " @ExchangeRate"
                strInsert = strInsert & ", @Remarks"
                strInsert = strInsert & " ,NULL,NULL,NULL,NULL "
                strInsert = strInsert & " ) "
                With DsDetails.Tables("Document").Rows(0)
                    ' One SqlCommand carries every statement of the transaction, so the parameters
                    ' are cleared before each statement and each one sends only its own.
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@DocumentID", strDocID)
                    DbCommand.Parameters.AddWithValue("@CompanyID", "" & .Item("CompanyID"))
                    DbCommand.Parameters.AddWithValue("@LocationID", "" & .Item("LocationID"))
                    DbCommand.Parameters.AddWithValue("@LOBID", "" & .Item("LOBID"))
                    DbCommand.Parameters.AddWithValue("@YearID", "" & .Item("YearID"))
                    DbCommand.Parameters.AddWithValue("@DocumentType", "" & .Item("DocumentType"))
                    ' Only the date part is stored; any time of day on DocumentDate is dropped.
                    DbCommand.Parameters.AddWithValue("@DocumentDate", CDate(.Item("DocumentDate")).Date)
                    DbCommand.Parameters.AddWithValue("@CurrencyID", "" & .Item("CurrencyID"))
                    ' A blank or all-space exchange rate or remark is stored as NULL; otherwise
                    ' the trimmed text is sent.
                    DbCommand.Parameters.AddWithValue("@ExchangeRate", If(Trim(.Item("ExchangeRate")) <> "", CObj(Trim(.Item("ExchangeRate"))), DBNull.Value))
                    DbCommand.Parameters.AddWithValue("@Remarks", If(Trim(.Item("Remarks")) <> "", CObj(Trim(.Item("Remarks"))), DBNull.Value))
                End With
                With DbCommand
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = strInsert
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With
                ' Looks up the code 'SAM-Qty', whose ID becomes the TypeID of the
                ' ProductionDocument. Only the first returned row is read.
                strInsert = "Select Cast(Code.CodeID as Varchar(50)) as CodeID from Code Where Code = 'SAM-Qty'"
                DbCommand.Parameters.Clear()
                With DbCommand
                    .CommandText = strInsert
                    DbReader = DbCommand.ExecuteReader(CommandBehavior.Default)
                End With
                Do While DbReader.Read()
                    ' The ID is read as text because the query casts it to varchar.
                    StrSamCodeID = DbReader("CodeID")
                    Exit Do
                Loop
                ' The reader must be closed before the command runs again on this connection. The
                ' Catch also closes it in case an error struck while it was open.
                DbReader.Close()
                Dim strProID As String
                ' GetNewID gets the open transaction too, and its value becomes the
                ' ProductionDocument key.
                strProID = DbMis.GetNewID(Conn, DbTran)
                With DsDetails.Tables("Document").Rows(0)
                    strInsert = " INSERT INTO ProductionDocument([ProductionDocumentID], [DocumentID], [TypeID], [FromStoreID], RefNo, RefDate, [PlantID], [ProductID], [ProductionOrderID] ,[Status]) VALUES("
                    strInsert = strInsert & "  '" & strProID & "'"
                    strInsert = strInsert & ", '" & strDocID & "'"
                    strInsert = strInsert & ", '" & StrSamCodeID & "'"
                    strInsert = strInsert & ",  @FromStoreID"
                    strInsert = strInsert & ",  @RefNo"
                    DbCommand.Parameters.Clear()
                    DbCommand.Parameters.AddWithValue("@FromStoreID", "" & .Item("FromStoreID"))
                    DbCommand.Parameters.AddWithValue("@RefNo", "" & .Item("RefNo"))
                    ' A RefDate equal to gConstMinimumDate is stored as NULL; any other value
                    ' keeps only its date part.
                    If .Item("RefDate") <> gConstMinimumDate Then
                        strInsert = strInsert & ",  @RefDate"
                        DbCommand.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).Date)
                    Else
                        strInsert = strInsert & ",  NULL "
                    End If
                    ' PlantID, ProductID and ProductionOrderID stay NULL, and each new document
                    ' starts with Status 'NEW'.
                    strInsert = strInsert & ",  Null "
                    strInsert = strInsert & ",  Null "
                    strInsert = strInsert & ",  Null "
                    strInsert = strInsert & ",  'NEW'"
                    strInsert = strInsert & ")"
                End With
                With DbCommand
                    .Connection = Conn
                    .CommandType = CommandType.Text
                    .CommandText = strInsert
                    .Transaction = DbTran
                    .ExecuteNonQuery()
                End With
            End If
            ' Each Sam row becomes one SamData line, with BalQty going to BookQty, Qty to
            ' AvailableQty and LandedRate to Rate. A blank ItemID, ArID or ReasonID becomes NULL,
            ' while the quantities and rate are sent as text.
            If DsDetails.Tables("Sam").Rows.Count > 0 Then
                For i = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    Dim strSamId As String
                    ' Each line gets its own new key, requested inside the same transaction.
                    strSamId = DbMis.GetNewID(Conn, DbTran)
                    strInsert = "INSERT INTO [SamData]([SamDataID], [DocumentID], [ProductID], [ProductArID], [BookQty],  [AvailableQty], [Rate], [TransferToArID], [TransferQty], [NewValue],  [NewRate], [ReasonID], [Remarks]) VALUES( "
                    strInsert = strInsert & " '" & strSamId & "' "
                    strInsert = strInsert & ", '" & strDocID & "' "
                    strInsert = strInsert & ", @ItemID"
                    strInsert = strInsert & ",  @ArID"
                    strInsert = strInsert & ",  @BalQty"
                    strInsert = strInsert & ",  @Qty"
                    strInsert = strInsert & ",  @LandedRate"
                    strInsert = strInsert & ", Null,Null,Null,Null "
                    strInsert = strInsert & ",  @ReasonID"
                    strInsert = strInsert & ", Null "
                    strInsert = strInsert & " )"
                    With DsDetails.Tables("Sam").Rows(i)
                        DbCommand.Parameters.Clear()
                        DbCommand.Parameters.AddWithValue("@ItemID", If(Trim(.Item("ItemID")) <> "", CObj("" & .Item("ItemID")), DBNull.Value))
                        DbCommand.Parameters.AddWithValue("@ArID", If(Trim(.Item("ArID")) <> "", CObj("" & .Item("ArID")), DBNull.Value))
                        DbCommand.Parameters.AddWithValue("@BalQty", "" & .Item("BalQty"))
                        DbCommand.Parameters.AddWithValue("@Qty", "" & .Item("Qty"))
                        DbCommand.Parameters.AddWithValue("@LandedRate", "" & .Item("LandedRate"))
                        DbCommand.Parameters.AddWithValue("@ReasonID", If(Trim(.Item("ReasonID")) <> "", CObj("" & .Item("ReasonID")), DBNull.Value))
                    End With
                    With DbCommand
                        .Connection = Conn
                        .CommandType = CommandType.Text
                        .CommandText = strInsert
                        .Transaction = DbTran
                        .ExecuteNonQuery()
                    End With
                Next
                ' A second pass writes the stock movements. A row lacking either ArID or ItemID
                ' still got its SamData line above but gets no Stock row.
                For k = 0 To DsDetails.Tables("Sam").Rows.Count - 1
                    Dim strStkId As String
                    strStkId = DbMis.GetNewID(Conn, DbTran)
                    With DsDetails.Tables("Sam").Rows(k)
                        If Len(Trim(.Item("ArID"))) > 0 And Len(Trim(.Item("ItemID"))) > 0 Then
                            ' ISNULL turns a null batch into the marker '*NULL*'. This keeps a lot
                            ' without a batch distinguishable once ExecuteScalar's result is
                            ' assigned to a string.
                            strInsert = "select isnull(BatchNo,'*NULL*') from productar where productarid =" & _
            "@ArID"
                            DbCommand.Parameters.Clear()
                            DbCommand.Parameters.AddWithValue("@ArID", "" & .Item("ArID"))
                            Dim StrBatchNO As String
                            With DbCommand
                                    .Connection = Conn
                                    .CommandType = CommandType.Text
                                    .CommandText = strInsert
                                    .Transaction = DbTran
                                    StrBatchNO = .ExecuteScalar
                                End With
                            strInsert = " INSERT INTO Stock([StockID], [DocumentID], [ProductID],[ProductArID], [StandardID], [Batch], [StoreID], [AccountID], [InQuantity], [OutQuantity], [Source], [Cost], [ReasonID], [Status], [IsPosted]) VALUES("
                            strInsert = strInsert & "  '" & strStkId & "'"
                            strInsert = strInsert & ",  '" & strDocID & "'"
                            DbCommand.Parameters.Clear()
                            strInsert = strInsert & ",  @ItemID"
                            DbCommand.Parameters.AddWithValue("@ItemID", If(Trim(.Item("ItemID")) <> "", CObj("" & .Item("ItemID")), DBNull.Value))
                            strInsert = strInsert & ",  @ArID"
                            DbCommand.Parameters.AddWithValue("@ArID", If(Trim(.Item("ArID")) <> "", CObj("" & .Item("ArID")), DBNull.Value))
                            If Not IsDBNull(.Item("Pharma")) Then
                                strInsert = strInsert & ",  @Pharma"
                                DbCommand.Parameters.AddWithValue("@Pharma", If(Trim(.Item("Pharma")) <> "", CObj("" & .Item("Pharma")), DBNull.Value))
                            Else
                                strInsert = strInsert & ", Null "
                            End If
                            ' The marker means the lot has no batch, so NULL is written; otherwise
                            ' the lot's batch is copied into Stock.
                            If StrBatchNO = "*NULL*" Then
                                strInsert = strInsert & ",  Null "
                            Else
                                strInsert = strInsert & ",  @Batch "
                                DbCommand.Parameters.AddWithValue("@Batch", "" & StrBatchNO)
                            End If
                            strInsert = strInsert & ",  @StoreID"
                            ' StoreID comes from the header's FromStoreID and AccountID from its
                            ' LocationID, the same for every line of the document.
                            DbCommand.Parameters.AddWithValue("@StoreID", "" & DsDetails.Tables("Document").Rows(0)("FromStoreID"))
                            strInsert = strInsert & ", @AccountID"
                            DbCommand.Parameters.AddWithValue("@AccountID", "" & DsDetails.Tables("Document").Rows(0)("LocationID"))
                            ' Val reads the quantities with '.' as the decimal separator and gives
                            ' 0 for non-numeric text. A counted quantity above book becomes
                            ' InQuantity: BalQty 10 and Qty 12 give 2 in and 0 out.
                            If Val(.Item("BalQty")) < Val(.Item("Qty")) Then
                                ' Numbers are built into the SQL with the invariant culture, so
                                ' the decimal point is always '.' whatever the machine's regional
                                ' settings.
                                strInsert = strInsert & ",  " & (Val(.Item("Qty")) - Val(.Item("BalQty"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ""
                            Else
                                strInsert = strInsert & ", 0 "
                            End If
                            ' A book quantity above the counted one becomes OutQuantity: BalQty 10
                            ' and Qty 7 give 0 in and 3 out. Equal quantities still insert a Stock
                            ' row, with 0 in, 0 out and cost 0.
                            If Val(.Item("BalQty")) > Val(.Item("Qty")) Then
                                strInsert = strInsert & ",  " & Val(.Item("BalQty") - Val(.Item("Qty"))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ""
                            Else
                                strInsert = strInsert & ", 0 "
                            End If
                            strInsert = strInsert & ", 'S' "
                            ' Cost is the landed rate times the absolute difference. A 3-unit
                            ' shortage at rate 2.5 costs 7.5, just as a 3-unit excess does.
                            strInsert = strInsert & ", " & GetStkCost(Val(.Item("LandedRate")), Math.Abs(Val(.Item("Qty")) - Val(.Item("BalQty")))).ToString(System.Globalization.CultureInfo.InvariantCulture) & ""
                            strInsert = strInsert & ",  @ReasonID"
                            DbCommand.Parameters.AddWithValue("@ReasonID", If(Trim(.Item("ReasonID")) <> "", CObj("" & .Item("ReasonID")), DBNull.Value))
                            ' Status 'NEW' and IsPosted 0 leave the movement unposted.
                            strInsert = strInsert & ", 'NEW' "
                            strInsert = strInsert & ",  0"
                            strInsert = strInsert & " )"
                            With DbCommand
                                .Connection = Conn
                                .CommandType = CommandType.Text
                                .CommandText = strInsert
                                .Transaction = DbTran
                                .ExecuteNonQuery()
                            End With
                        End If
                    End With
                Next
            End If
            ' The commit comes only after every statement has succeeded, so the document, its
            ' lines and its stock rows appear together or not at all.
            DbTran.Commit()
            strReturn = "Document No.  " & dblDocID & " Inserted Successfully"
            DbReader = Nothing
            Dba = Nothing
            DbMis = Nothing
            DbTran = Nothing
            DbCommand = Nothing
        Catch ex As Exception
            strReturn = "ERROR : " & ex.Message
            If DbReader IsNot Nothing AndAlso Not DbReader.IsClosed Then
                DbReader.Close()
            End If
            ' Errors from the rollback itself are swallowed so that the original exception is the
            ' one reported.
            Try
                DbTran.Rollback()
            Catch
            End Try
            DbReader = Nothing
            Dba = Nothing
            DbMis = Nothing
            DbTran = Nothing
            DbCommand = Nothing
            err = ex
        End Try
        ' The connection is closed on both paths before any error is rethrown.
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return strReturn
    End Function
    ''' <summary>
    ''' Returns False when some SamData line for this product and AR belongs to a ProductionDocument
    ''' with Status 'New', and True when none does. Null arguments are sent as empty strings. On a
    ''' database error it throws instead of returning a value.
    ''' </summary>
    Public Function Validate(ByVal Productid As String, ByVal ProductArid As String) As Boolean
        Dim DbAccess As New DataBaseAccessSystem
        Dim DbMis As New dsMiscelleanous
        Dim Dba As New SqlDataAdapter
        Dim Conn As SqlConnection = DbAccess.dbConnection()
        Dim DbCommand As New SqlCommand
        Dim DsCheck As New DataSet
        Dim err As Exception = Nothing
        Dim StrSelect As String
        Dim Protocheck As Boolean
        Try
            strSelect = " Select * from  samdata inner join productiondocument on samdata.documentid=ProductionDocument.DocumentID where samdata.productid=@ProductID "
            strSelect = strSelect & " and samdata.PRoductarid=@ProductArID and ProductionDocument.Status='New'"
            With DbCommand
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = Conn
                .Parameters.AddWithValue("@ProductID", If(Productid, ""))
                .Parameters.AddWithValue("@ProductArID", If(ProductArid, ""))
            End With
            If Not IsNothing(DbCommand.Connection) Then
                Dba.SelectCommand = DbCommand
                ' The result table is named Store here, and only its row count is used.
                Dba.Fill(DsCheck, "Store")
            End If
            If DsCheck.Tables("Store").Rows.Count > 0 Then
                Protocheck = False
            Else
                Protocheck = True
            End If
        Catch ex As Exception
            DsCheck = Nothing
            Dba = Nothing
            DbCommand = Nothing
            err = ex
        End Try
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        Conn = Nothing
        DbAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return Protocheck
    End Function
    ''' <summary>
    ''' Stock cost is rate times quantity, e.g. 2.5 × 4 = 10. InsertData passes the absolute
    ''' quantity difference, so the quantity is never negative.
    ''' </summary>
    Private Function GetStkCost(ByVal tLRate As Double, ByVal tQty As Double) As Double
        Return (tLRate * (tQty))
    End Function

    ''' <summary>
    ''' Returns the latest DocumentDate among the Counters rows of one company and location. MAX
    ''' always yields one row. When no rows match or every date is null, the value is null and the
    ''' method returns DateTime's default value, DateTime.MinValue.
    ''' </summary>
    Public Function GetDocDat(ByVal strCompanyID As String, ByVal strLocationID As String) As DateTime
        Dim DatDocDat As DateTime
        Dim err As Exception
        Dim DbCon As SqlConnection
        Dim DBAccess As DataBaseAccessSystem
        Dim DbCom As SqlCommand
        DbCom = New SqlCommand
        DBAccess = New DataBaseAccessSystem
        DbCon = DBAccess.dbConnection()
        Dim dbRead As SqlDataReader = Nothing
        err = Nothing
        Try
            Dim strSelect As String
            strSelect = " Select max(DocumentDate) as DocumentDate from Counters where"
            strSelect = strSelect & " Counters.CompanyID = @CompanyID"
            strSelect = strSelect & " And Counters.LocationID = @LocationID"
            With DbCom
                .CommandType = CommandType.Text
                .CommandText = strSelect
                .Connection = DbCon
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            ' Unlike Fill, ExecuteReader doesn't open the connection itself, so this depends on
            ' dbConnection returning an open one.
            dbRead = DbCom.ExecuteReader()
            Do While dbRead.Read()
                If Not IsDBNull(dbRead("DocumentDate")) Then
                    DatDocDat = dbRead("DocumentDate")
                End If
                ' Only the first row is needed, since the aggregate query returns exactly one.
                Exit Do
            Loop
            dbRead.Close()
            DbCom = Nothing
        Catch ex As Exception
            ' The reader is closed here as well, so an error while reading doesn't leave it open
            ' on the connection.
            If Not dbRead Is Nothing Then
                dbRead.Close()
            End If
            DbCom = Nothing
            err = ex
        End Try

        'Close Connection
        If DbCon.State = ConnectionState.Open Then
            DbCon.Close()
        End If
        DbCon = Nothing
        DBAccess = Nothing
        If Not (err Is Nothing) Then
            Throw New ApplicationException(err.Message & vbCrLf & TypeName(Me) & ":" & err.TargetSite.Name)
        End If
        err = Nothing
        Return DatDocDat
    End Function

End Class
