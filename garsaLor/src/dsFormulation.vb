Imports System.Data.SqlClient
Public Class dsFormulation

    ''' <summary>
    ''' Loads the lookup lists for the formulation screen into one DataSet with three tables:
    ''' "Product", "Type" and "Plant". All three queries run in turn on the same command, adapter
    ''' and connection. IDs are cast to varchar so the tables hold them as strings. Any failure is
    ''' rethrown as an ApplicationException after the connection is closed.
    ''' </summary>
    Public Function FillCombo(ByVal LocationId As String, ByVal LocCode As String) As DataSet
        Dim ExObj As System.Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim Str As String
        Dim DsCombos As DataSet
        Dim ObjConn As New SqlConnection

        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim DsCodes As New DataSet

        Try
            ' The connection comes from DataBaseAccessSystem and is reused for all three fills.
            ' The adapter's Fill uses it as it is, or opens and closes it itself if it is closed.
            ObjConn = objDBA.dbConnection
            Str = ""

            Str = "Select Cast(ProductId as varchar(50))as ProductId,Product.Name as Name,Product.Code, Cast(product.producttypeid as varchar(50)) as producttypeid,ProductTypeDefination From Product INNER JOIN ProductType ON ProductType.ProductTypeID=Product.ProductTypeID "
            ' Only products whose type definition is SP, FG or RM are listed, sorted by name, so
            ' the combo follows alphabetical order.
            Str = Str & " Where ProductTypeDefination IN ('SP','FG','RM')  Order By Product.Name "
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
            End With

            If IsNothing(SqlCmd.Connection) = False Then
                SqlDa.SelectCommand = SqlCmd
                SqlDa.Fill(DsCodes, "Product")
            End If

            Str = ""
            ' The "Type" list is the set of Code rows for one fixed CodeTypeID, sorted by name.
            Str = "Select cast(CodeId as varchar(50))as CodeId,Name  From Code WHERE CodeTypeID = '{9D5FF1C5-2F27-11D6-B39C-0050BA899FDD}' Order By Name "
            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
            End With
            If IsNothing(SqlCmd.Connection) = False Then
                SqlDa.SelectCommand = SqlCmd
                SqlDa.Fill(DsCodes, "Type")
            End If

            Str = ""
            Str = "Select cast(PlantId as varchar(50))as PlantId,Name,Code From Plant "
            ' When LocCode is "HDOF" every plant is returned. Any other code, including an empty
            ' one, limits the list to plants of LocationId.
            If LocCode <> "HDOF" Then
                Str = Str & " WHERE LocationID = @LocationID"
            End If
            Str = Str & " order by name"

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
                ' The earlier commands added no parameters, but clearing them first means the
                ' command carries only @LocationID, or nothing when the filter is skipped.
                .Parameters.Clear()
                ' Appending "" turns a Nothing LocationId into an empty string, so the parameter
                ' always has a value.
                If LocCode <> "HDOF" Then .Parameters.AddWithValue("@LocationID", LocationId & "")
            End With
            If IsNothing(SqlCmd.Connection) = False Then
                SqlDa.SelectCommand = SqlCmd
                SqlDa.Fill(DsCodes, "Plant")
            End If

            ' DsCombos keeps a reference to the filled DataSet, so setting DsCodes to Nothing
            ' below does not affect what is returned.
            DsCombos = DsCodes

        Catch e As Exception
            ExObj = e
        End Try

        SqlDa = Nothing
        SqlCmd = Nothing
        DsCodes = Nothing
        ' The connection is closed here only if it is still open. This runs on both the success
        ' and failure paths, before any exception is rethrown.
        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        objDBA = Nothing
        If Not ExObj Is Nothing Then
            ' The wrapped message joins the original message, this class's name and the name of
            ' the method that raised the exception. The original exception object itself is not
            ' passed on.
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return DsCombos
    End Function

    ''' <summary>
    ''' Reports whether no Formulation row already has exactly this name. It runs on the caller's
    ''' connection and transaction, so it sees that transaction's uncommitted work. An empty name
    ''' skips the query and counts as unique.
    ''' </summary>
    Private Function FormulationisUnique(ByVal StrName As String, ByVal ObjConn As SqlConnection, ByVal SqlTrans As SqlTransaction) As Boolean
        Dim ExObj As Exception = Nothing
        Dim Str As String
        Dim IsUnique As Boolean
        Dim SqlCmd As New SqlCommand
        Dim SqlDr As SqlDataReader = Nothing
        Dim SqlDa As New SqlDataAdapter
        Dim DsFind As New DataSet


        Try
            IsUnique = False
            If StrName <> "" Then

                'Name is not Null
                Str = "Select Name From Formulation Where Name = '" & Replace(StrName, "'", "''") & "'"

                With SqlCmd
                    .CommandType = CommandType.Text
                    .CommandText = Str
                    .Connection = ObjConn
                    ' A command on a connection with a pending local transaction must be given
                    ' that transaction, or ExecuteReader throws.
                    .Transaction = SqlTrans
                End With

                SqlDr = SqlCmd.ExecuteReader

                ' If any row matches, Exit Try jumps past the line that sets IsUnique to True, so
                ' the function returns False.
                If SqlDr.HasRows Then Exit Try

            End If
            IsUnique = True
            If Not SqlDr Is Nothing Then SqlDr.Close()
            SqlCmd = Nothing

        Catch e As Exception
            If Not SqlDr Is Nothing Then SqlDr.Close()
            SqlCmd = Nothing
            ExObj = e
        End Try

        If Not ExObj Is Nothing Then
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return IsUnique
    End Function

    ''' <summary>
    ''' Creates a new formulation from the "Hdr" table of DsInsert: one Formulation header from row
    ''' 0, then one FormulationDetails row per row of the same table. Everything runs in one
    ''' ReadCommitted transaction. If the name already exists, it returns a message and inserts
    ''' nothing. Other failures roll back and are rethrown.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet) As String

        Dim ExObj As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        Dim MsgString As String
        Dim strSql As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim DsHdr As New DataSet
        Dim DaHdr As New SqlClient.SqlDataAdapter
        Dim ObjConn As SqlClient.SqlConnection = objDBA.dbConnection
        ' BeginTransaction needs an already open connection, so this relies on dbConnection
        ' returning one. Because it sits outside the Try, a failure here reaches the caller
        ' directly.
        Dim ObjTrans As SqlClient.SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim FormulationID As String
        Dim strCode As String
        Dim i As Integer

        Try

            ' The name check runs inside the same transaction before any ID or code is allocated.
            ' A duplicate returns the "Already Exists" message instead of throwing.
            If FormulationisUnique(DsInsert.Tables("Hdr").Rows(0)("Name"), ObjConn, ObjTrans) = False Then
                MsgString = "Formulation with Name : " & DsInsert.Tables("Hdr").Rows(0)("Name") & " Already Exists"
                Exit Try
            End If

            ' The new FormulationID comes from dsMiscelleanous.GetNewID, on the same connection
            ' and transaction.
            FormulationID = ObjMisc.GetNewID(ObjConn, ObjTrans)

            ' check formaula for code

            With ObjCmd

                ' The next code is the current maximum plus one. An empty table starts at 10000000
                ' + 1 = 10000001, and a maximum of 10000042 gives 10000043. UPDLOCK and HOLDLOCK
                ' keep the range locked until commit, so concurrent inserts cannot read the same
                ' maximum.
                strSql = " select (isnull(Max(Code),10000000)+1) as Code from Formulation WITH (UPDLOCK, HOLDLOCK)"

                .CommandText = strSql
                .Transaction = ObjTrans
                .Connection = ObjConn
                strCode = ObjCmd.ExecuteScalar
            End With


            ' insert into Hdr table

            With DsInsert.Tables("Hdr").Rows(0)

                strSql = "INSERT INTO [Formulation]([FormulationID],[TypeID], [PlantID],[ProductID], [Code], [Name], [RefNumber], [RefDate], [Remark],[Status]) VALUES("
                strSql = strSql & "@FormulationID"
                strSql = strSql & ",@TypeID"
                strSql = strSql & ",@PlantID"
                strSql = strSql & ",@ProductID"
                strSql = strSql & ",@Code"
                strSql = strSql & ",@Name"
                strSql = strSql & ",@RefNumber"
                strSql = strSql & ",@RefDate"
                strSql = strSql & ",@Remarks"
                strSql = strSql & ",@Status)"
                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@FormulationID", FormulationID)
                ' Blank TypeID, PlantID and ProductID values are stored as database NULL rather
                ' than as empty strings.
                ObjCmd.Parameters.AddWithValue("@TypeID", IIf(Trim(.Item("TypeID")) <> "", .Item("TypeID"), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@PlantID", IIf(Trim(.Item("PlantID")) <> "", .Item("PlantID"), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@ProductID", IIf(Trim(.Item("ProductID")) <> "", .Item("ProductID"), DBNull.Value))
                ' strCode comes from the scalar query above, so it is normally not blank.
                ObjCmd.Parameters.AddWithValue("@Code", IIf(Trim(strCode) <> "", Trim(strCode), "Null"))
                ObjCmd.Parameters.AddWithValue("@Name", IIf(Trim(.Item("Name")) <> "", Trim(.Item("Name")), DBNull.Value))
                ' Concatenating with "" turns DBNull or Nothing into an empty string, so
                ' RefNumber, Remarks and Status are never NULL.
                ObjCmd.Parameters.AddWithValue("@RefNumber", "" & .Item("RefNumber"))
                ' Only the date part of RefDate is kept, so 14:30 on a given day is stored as
                ' midnight of that day. A RefDate that cannot convert throws and rolls the whole
                ' insert back.
                ObjCmd.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).Date)
                ObjCmd.Parameters.AddWithValue("@Remarks", "" & .Item("Remarks"))
                ObjCmd.Parameters.AddWithValue("@Status", "" & .Item("Status"))
            End With

            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With

            ' insert into Dtl table

            For i = 0 To DsInsert.Tables("Hdr").Rows.Count - 1

                ' Each detail row is read from the same "Hdr" table as the header. Its RMProductId
                ' and Qty columns supply the raw-material product and quantity.
                strSql = "INSERT INTO [FormulationDetails]([FormulationID], [ProductID],[Qty]) "

                strSql = strSql & " VALUES("

                strSql = strSql & "@FormulationID"

                strSql = strSql & ",@ProductID"

                strSql = strSql & ",@Qty"

                strSql = strSql & ")"

                With ObjCmd
                    ' Parameters are cleared on every pass because the command is reused from the
                    ' header insert and from earlier rows.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@FormulationID", FormulationID)
                    .Parameters.AddWithValue("@ProductID", Trim(DsInsert.Tables("Hdr").Rows(i)("RMProductId")))
                    ' A blank Qty is stored as 0. Otherwise the trimmed text is sent and converted
                    ' by the server.
                    .Parameters.AddWithValue("@Qty", IIf(Trim(DsInsert.Tables("Hdr").Rows(i)("Qty")) <> "", Trim(DsInsert.Tables("Hdr").Rows(i)("Qty")), 0))
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = ObjTrans
                    .ExecuteNonQuery()
                End With
            Next

            ' The commit happens only after the header and every detail row succeed. Any failure
            ' before this point leaves none of them stored.
            ObjTrans.Commit()
            MsgString = "Formulation: " & DsInsert.Tables("Hdr").Rows(0)("Name") & " Inserted Successfully"

        Catch ex As Exception

            ' This message is not what the caller sees. Because ExObj is set, the method throws
            ' the wrapped exception below instead of returning a string.
            MsgString = "ERROR : " & ex.Message
            ObjTrans.Rollback()
            ExObj = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBA = Nothing

        If Not ExObj Is Nothing Then
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return MsgString
    End Function

    ''' <summary>
    ''' Saves changes to an existing formulation by replacing it. The method deletes its details and
    ''' header, then reinserts both from DsInsert under the same FormulationID and Code. All steps
    ''' share one transaction, so a failure restores the previous rows. Unlike InsertData, it does
    ''' not check whether the name is unique.
    ''' </summary>
    Public Function UpdateData(ByVal DsInsert As DataSet) As String

        Dim ExObj As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim ObjMisc As New dsMiscelleanous
        Dim MsgString As String
        Dim strSql As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim DsHdr As New DataSet
        Dim DaHdr As New SqlClient.SqlDataAdapter
        Dim ObjConn As SqlClient.SqlConnection = objDBA.dbConnection
        Dim ObjTrans As SqlClient.SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim FormulationID As String
        Dim strCode As String
        Dim i As Integer

        Try

            ' The ID and Code are taken from the DataSet, not generated, so the rewritten
            ' formulation keeps its identity and code number.
            FormulationID = DsInsert.Tables("Hdr").Rows(0)("FormulationID")
            strCode = DsInsert.Tables("Hdr").Rows(0)("Code")

            ' remove all entries from table FormulationDetails

            With ObjCmd
                ' Detail rows are deleted before the header they belong to, and they are
                ' reinserted after it.
                strSql = " delete from FormulationDetails where FormulationID=@FormulationID "

                .Parameters.Clear()
                .Parameters.AddWithValue("@FormulationID", FormulationID)
                .CommandText = strSql
                .Transaction = ObjTrans
                .Connection = ObjConn
                .ExecuteNonQuery()
            End With

            ' remove all entries from table Formulation

            With ObjCmd
                strSql = " delete from Formulation where FormulationID=@FormulationID "

                .Parameters.Clear()
                .Parameters.AddWithValue("@FormulationID", FormulationID)
                .CommandText = strSql
                .Transaction = ObjTrans
                .Connection = ObjConn
                .ExecuteNonQuery()
            End With


            ' insert into Hdr table

            With DsInsert.Tables("Hdr").Rows(0)

                strSql = "INSERT INTO [Formulation]([FormulationID],[TypeID], [PlantID],[ProductID], [Code], [Name], [RefNumber], [RefDate], [Remark],[Status]) VALUES("
                strSql = strSql & "@FormulationID"
                strSql = strSql & ",@TypeID"
                strSql = strSql & ",@PlantID"
                strSql = strSql & ",@ProductID"
                strSql = strSql & ",@Code"
                strSql = strSql & ",@Name"
                strSql = strSql & ",@RefNumber"
                strSql = strSql & ",@RefDate"
                strSql = strSql & ",@Remarks"
                strSql = strSql & ",@Status)"
                ObjCmd.Parameters.Clear()
                ObjCmd.Parameters.AddWithValue("@FormulationID", FormulationID)
                ObjCmd.Parameters.AddWithValue("@TypeID", IIf(Trim(.Item("TypeID")) <> "", .Item("TypeID"), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@PlantID", IIf(Trim(.Item("PlantID")) <> "", .Item("PlantID"), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@ProductID", IIf(Trim(.Item("ProductID")) <> "", .Item("ProductID"), DBNull.Value))
                ' A blank Code in the DataSet is sent as the four-letter text "Null", not as a
                ' database NULL.
                ObjCmd.Parameters.AddWithValue("@Code", IIf(Trim(strCode) <> "", Trim(strCode), "Null"))
                ObjCmd.Parameters.AddWithValue("@Name", IIf(Trim(.Item("Name")) <> "", Trim(.Item("Name")), DBNull.Value))
                ObjCmd.Parameters.AddWithValue("@RefNumber", "" & .Item("RefNumber"))
                ' As in InsertData, RefDate is cut to its date part, and a value that cannot
                ' convert aborts the whole update.
                ObjCmd.Parameters.AddWithValue("@RefDate", CDate(.Item("RefDate")).Date)
                ObjCmd.Parameters.AddWithValue("@Remarks", "" & .Item("Remarks"))
                ObjCmd.Parameters.AddWithValue("@Status", "" & .Item("Status"))
            End With
            With ObjCmd
                .Connection = ObjConn
                .CommandType = CommandType.Text
                .CommandText = strSql
                .Transaction = ObjTrans
                .ExecuteNonQuery()
            End With


            ' insert into Dtl table

            For i = 0 To DsInsert.Tables("Hdr").Rows.Count - 1

                ' The details are rebuilt from every row of "Hdr", so the stored list ends up
                ' matching the DataSet exactly. Rows removed on screen disappear because of the
                ' delete above.
                strSql = "INSERT INTO [FormulationDetails]([FormulationID], [ProductID],[Qty]) "

                strSql = strSql & " VALUES("

                strSql = strSql & "@FormulationID"

                strSql = strSql & ",@ProductID"

                strSql = strSql & ",@Qty"

                strSql = strSql & ")"

                With ObjCmd
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@FormulationID", FormulationID)
                    .Parameters.AddWithValue("@ProductID", Trim(DsInsert.Tables("Hdr").Rows(i)("RMProductId")))
                    .Parameters.AddWithValue("@Qty", IIf(Trim(DsInsert.Tables("Hdr").Rows(i)("Qty")) <> "", Trim(DsInsert.Tables("Hdr").Rows(i)("Qty")), 0))
                    .Connection = ObjConn
                    .CommandType = CommandType.Text
                    .CommandText = strSql
                    .Transaction = ObjTrans
                    .ExecuteNonQuery()
                End With
            Next

            ObjTrans.Commit()
            MsgString = "Formulation: " & DsInsert.Tables("Hdr").Rows(0)("Name") & " Updated Successfully"

        Catch ex As Exception

            MsgString = "ERROR : " & ex.Message
            ObjTrans.Rollback()
            ExObj = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBA = Nothing

        If Not ExObj Is Nothing Then
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return MsgString
    End Function

    ''' <summary>
    ''' Returns a DataSet with a "Header" table and a "Details" table for the formulations matched
    ''' by strFilter. The same filter text is appended as the WHERE clause of both queries. It must
    ''' therefore use only column names valid in both joins, such as Formulation.FormulationID =
    ''' '...'. An empty filter returns every formulation.
    ''' </summary>
    Public Function OpenFormulation(ByVal strFilter As String) As DataSet
        Dim ExObj As System.Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim Str As String
        Dim DsHeaderInfo As DataSet
        Dim ObjConn As New SqlConnection

        Dim SqlDa As New SqlDataAdapter
        Dim SqlCmd As New SqlCommand
        Dim DsHeader As New DataSet


        Try
            Str = "SELECT Formulation.FormulationID, Formulation.Name, Formulation.Code, Formulation.TypeID, Code.Code AS TypeCode, Code.Name AS [Type Name], "
            Str = Str & " Formulation.PlantID, Plant.Code AS PlantCode, Plant.Name AS [Plant Name], Formulation.ProductId, Product.Code AS ProductCode, "
            Str = Str & " Product.Name AS [Product Name], Formulation.RefNumber, Formulation.RefDate, Formulation.Remark as Remarks, Formulation.Status"
            ' Inner joins mean a formulation appears in "Header" only if its TypeID, PlantID and
            ' ProductId all match rows in Code, Plant and Product.
            Str = Str & " FROM Formulation INNER JOIN"
            Str = Str & " Code ON Formulation.TypeID = Code.CodeID INNER JOIN"
            Str = Str & " Plant ON Formulation.PlantID = Plant.PlantID INNER JOIN"
            Str = Str & " Product ON Formulation.ProductId = Product.ProductID"
            If strFilter <> "" Then Str = Str & " WHERE " & strFilter

            ObjConn = objDBA.dbConnection

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
                SqlDa.SelectCommand = SqlCmd
                SqlDa.Fill(DsHeader, "Header")
            End With

            Str = ""
            ' In "Details", the IDs are cast to varchar(150) so they come back as strings. Each
            ' row repeats the formulation's Name and Code next to one product and quantity.
            Str = "SELECT  cast(Formulation.FormulationID as varchar(150)) as FormulationID , Formulation.Name, Formulation.Code, cast(FormulationDetails.ProductID as varchar(150)) as ProductID, Product.Code AS ProductCode, "
            Str = Str & " Product.Name AS ProductName, FormulationDetails.Qty"
            Str = Str & " FROM Formulation INNER JOIN"
            Str = Str & " FormulationDetails ON Formulation.FormulationID = FormulationDetails.FormulationID INNER JOIN"
            Str = Str & " Product ON FormulationDetails.ProductID = Product.ProductID"

            If strFilter <> "" Then Str = Str & " WHERE " & strFilter

            With SqlCmd
                .CommandType = CommandType.Text
                .CommandText = Str
                .Connection = ObjConn
                SqlDa.SelectCommand = SqlCmd
                ' Both fills go into the same DataSet through one adapter, so a caller can read
                ' header and detail rows from a single returned object.
                SqlDa.Fill(DsHeader, "Details")
            End With

            DsHeaderInfo = DsHeader

            SqlCmd = Nothing

        Catch e As Exception
            ' The connection is closed before the failure is recorded. The wrapped exception is
            ' then thrown below.
            ObjConn.Close()
            SqlCmd = Nothing
            ExObj = e

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If

        If Not ExObj Is Nothing Then
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return DsHeaderInfo
    End Function


    ''' <summary>
    ''' Sets the Status of one formulation to 'Approve' inside a transaction. The affected-row count
    ''' is not checked, so an ID with no matching row still commits and returns the success message.
    ''' Failures roll back and are rethrown as an ApplicationException.
    ''' </summary>
    Public Function ApproveFormulation(ByVal strFormulationID As String) As String

        Dim ExObj As Exception = Nothing
        Dim objDBA As New DataBaseAccessSystem
        Dim MsgString As String
        Dim strSql As String
        Dim ObjCmd As New SqlClient.SqlCommand
        Dim ObjConn As SqlClient.SqlConnection = objDBA.dbConnection
        Dim ObjTrans As SqlClient.SqlTransaction = ObjConn.BeginTransaction(IsolationLevel.ReadCommitted)

        Try

            ' Approve a Formulation

            With ObjCmd

                strSql = " Update Formulation set Status='Approve' where FormulationID=@FormulationID "

                ' The command is newly created, so no earlier parameters need clearing. Appending
                ' "" sends an empty string when the ID is Nothing.
                .Parameters.AddWithValue("@FormulationID", strFormulationID & "")
                .CommandText = strSql
                .Transaction = ObjTrans
                .Connection = ObjConn
                .ExecuteNonQuery()
            End With

            ' The commit makes the status change visible to other connections. Before this point,
            ' the Formulation row stays locked under ReadCommitted.
            ObjTrans.Commit()
            MsgString = "Formulation Approved Successfully"

        Catch ex As Exception

            MsgString = "ERROR : " & ex.Message
            ObjTrans.Rollback()
            ExObj = ex

        End Try

        If ObjConn.State = ConnectionState.Open Then
            ObjConn.Close()
        End If
        ObjConn = Nothing
        objDBA = Nothing

        If Not ExObj Is Nothing Then
            Throw New System.ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
        Return MsgString
    End Function

End Class
