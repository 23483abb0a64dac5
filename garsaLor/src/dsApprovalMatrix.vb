Imports System.Data.SqlClient

''' <summary>
''' Data-access class for the approval-matrix screen. Each public method builds its own database
''' helper, connection and command, does its work, closes the connection in Finally, and rethrows
''' any failure as an ApplicationException.
''' </summary>
Public Class dsApprovalMatrix

    ''' <summary>
    ''' Returns one DataSet with two tables: "Location" holds every row of comlocmstr, and "DocType"
    ''' holds only the document types flagged IsAppreq=1. One adapter and one command are reused for
    ''' both queries, so the second SELECT replaces the first command text before the second Fill.
    ''' </summary>
    Public Function FrmApprovalMatrix_Load() As DataSet
        Dim DsList As New DataSet
        Dim exError As Exception = Nothing
        Dim dbConnect As SqlConnection
        Dim strsql As String
        Dim oDataAdapt As SqlDataAdapter
        Dim oDataBase As New DataBaseAccessSystem
        Dim oCmd As New SqlCommand

        ' The connection comes from the helper's dbConnection property. Fill leaves the connection
        ' in the state it found it, which is why Finally closes it only when it is still open.
        oDataAdapt = New SqlDataAdapter
        dbConnect = oDataBase.dbConnection
        Try
            strsql = "SELECT *  FROM comlocmstr "
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "Location")
            End If
            strsql = "  Select DocumentType, Description from documentType where IsAppreq=1 "
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "DocType")
            End If
            ' The return value is set before DsList is cleared. The function result keeps its own
            ' reference to the DataSet, so setting the local to Nothing does not empty what the
            ' caller receives.
            FrmApprovalMatrix_Load = DsList

            Dslist = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
        Catch ex As Exception
            Dslist = Nothing
            ' This Nothing is never seen by callers, because Finally rethrows whenever exError is
            ' set.
            FrmApprovalMatrix_Load = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
            exError = ex
        Finally

            If dbConnect.State = ConnectionState.Open Then dbConnect.Close()
            dbConnect = Nothing
            oDataBase = Nothing
            If exError IsNot Nothing Then
                ' The rethrown message is the original text, a line break, then
                ' "dsApprovalMatrix:" and the name of the method where the original exception
                ' arose. That method may be a SqlClient method rather than this one, and the
                ' original stack and inner exception are dropped.
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a "User" table of userid and FullName (aliased Username) for users who have at least
    ''' one ComUserGroupLocation row at the given location. DISTINCT in the subquery plus IN means a
    ''' user with several group rows there still appears once.
    ''' </summary>
    Public Function fillUser(ByVal strLocationID As String) As DataSet
        Dim DsList As New DataSet
        Dim exError As Exception = Nothing
        Dim dbConnect As SqlConnection
        Dim strsql As String
        Dim oDataAdapt As SqlDataAdapter
        Dim oDataBase As New DataBaseAccessSystem
        Dim oCmd As New SqlCommand
        oDataAdapt = New SqlDataAdapter
        dbConnect = oDataBase.dbConnection
        Try
            strsql = "Select userid, FullName as Username  from comusermstr where userid in ("
            strsql = strsql & " Select distinct userid from ComUserGroupLocation "
            strsql = strsql & " where locationID=@LocationID)"
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
                ' A Nothing location is sent as an empty string, so it matches only rows whose
                ' locationID is empty, not rows where it is NULL.
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "User")
            End If
            fillUser = DsList

            Dslist = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
        Catch ex As Exception
            Dslist = Nothing
            fillUser = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
            exError = ex
        Finally

            If dbConnect.State = ConnectionState.Open Then dbConnect.Close()
            dbConnect = Nothing
            oDataBase = Nothing
            If exError IsNot Nothing Then
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True when ApprovalMatrix already has at least one row for this location, document
    ''' type and creating user (cruserid). All three must match, so the same location and type
    ''' entered by another user does not count.
    ''' </summary>
    Public Function checkApprovalMatrxExist(ByVal StrLocationID As String, ByVal StrDocType As String, ByVal StrUserID As String) As Boolean
        Dim strsql As String
        Dim DsList As New DataSet
        Dim exError As Exception = Nothing
        Dim dbConnect As SqlConnection
        Dim oDataAdapt As SqlDataAdapter
        Dim oDataBase As New DataBaseAccessSystem
        Dim oCmd As New SqlCommand
        oDataAdapt = New SqlDataAdapter
        dbConnect = oDataBase.dbConnection
        Try
            strsql = "SELECT * FROM ApprovalMatrix "
            strsql = strsql & " Where Approvalmatrix.LocationID=@LocationID and Approvalmatrix.DocumentType=@DocType and Approvalmatrix.cruserid=@UserID"
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
                .Parameters.AddWithValue("@LocationID", If(StrLocationID, ""))
                .Parameters.AddWithValue("@DocType", If(StrDocType, ""))
                .Parameters.AddWithValue("@UserID", If(StrUserID, ""))
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "ApprovalMatrix")
            End If
            ' Any row count above zero is treated as existing; duplicates are not distinguished
            ' from a single match.
            If DsList.Tables("ApprovalMatrix").Rows.Count > 0 Then
                checkApprovalMatrxExist = True
            Else
                checkApprovalMatrxExist = False
            End If

            Dslist = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
        Catch ex As Exception
            Dslist = Nothing
            ' Nothing assigned to a Boolean result becomes False, but the rethrow in Finally means
            ' callers get the exception, not False.
            checkApprovalMatrxExist = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
            exError = ex
        Finally

            If dbConnect.State = ConnectionState.Open Then dbConnect.Close()
            dbConnect = Nothing
            oDataBase = Nothing
            If exError IsNot Nothing Then
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills two tables from the same filter. "Approvalmatrix" holds one row per header joined to
    ''' its location name. "Approvalmatrixdtls" holds one row per approval level joined to the
    ''' approver's name.
    ''' </summary>
    Public Function FindData(ByVal StrFilter As String) As DataSet
        Dim DsList As New DataSet
        Dim exError As Exception = Nothing
        Dim dbConnect As SqlConnection
        Dim strsql As String
        Dim oDataAdapt As SqlDataAdapter
        Dim oDataBase As New DataBaseAccessSystem
        Dim oCmd As New SqlCommand
        oDataAdapt = New SqlDataAdapter
        dbConnect = oDataBase.dbConnection
        Try
            strsql = "Select Approvalmatrix.matrixID, Approvalmatrix.LocationID, comlocmstr.locname , DocumentType, NoOfApprovals,Approvalmatrix.CRUserid "
            strsql = strsql & " from Approvalmatrix inner join comLocMstr on comlocmstr.LocationID=Approvalmatrix.LocationID"
            ' StrFilter is appended verbatim to both queries, so it must begin with a space and a
            ' WHERE (or further JOIN) clause valid for both. Both queries join comLocMstr, and
            ' LocationID exists in two of the joined tables, so filter columns must be
            ' table-qualified. For example, " where Approvalmatrix.LocationID='L1'" works for both
            ' queries.
            If StrFilter <> "" Then
                strsql = strsql & StrFilter
            End If
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "Approvalmatrix")
            End If
            ' App_Level is cast to varchar(10) and exposed as Level, so callers receive it as
            ' text. The inner join on comusermstr drops any detail row whose App_UserID has no
            ' matching user, so this table can have fewer levels than are stored.
            strsql = "Select Approvalmatrix.matrixID,Approvalmatrix.LocationID,Approvalmatrix.CRUserid,DocumentType as DocType, NoOFApprovals,cast(Approvalmatrixdtls.App_Level as varchar(10)) as Level, Approvalmatrixdtls.App_UserID as userID , Min, Max, comUsermstr.FullName as AppUserName "
            strsql = strsql & " from Approvalmatrix "
            strsql = strsql & " inner join Approvalmatrixdtls "
            strsql = strsql & " on Approvalmatrix.MatrixID=Approvalmatrixdtls.MatrixID"
            strsql = strsql & " inner join comusermstr on comusermstr.UserID=Approvalmatrixdtls.App_UserID"
            strsql = strsql & " inner join comLocMstr on comlocmstr.LocationID=Approvalmatrix.LocationID"
            If StrFilter <> "" Then
                strsql = strsql & StrFilter
            End If
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnect
            End With
            If Not IsNothing(oCmd.Connection) Then
                oDataAdapt.SelectCommand = oCmd
                oDataAdapt.Fill(DsList, "Approvalmatrixdtls")
            End If
            FindData = DsList

            Dslist = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing

        Catch ex As Exception
            Dslist = Nothing
            FindData = Nothing
            oCmd = Nothing
            oDataAdapt = Nothing
            exError = ex
        Finally

            If dbConnect.State = ConnectionState.Open Then dbConnect.Close()
            dbConnect = Nothing
            oDataBase = Nothing
            If exError IsNot Nothing Then
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Saves a new approval matrix in one transaction. It reads row 0 of table "ApprovalMatrix"
    ''' (LocationID, DocType, CrUserID, NoOfApprovals) and every row of "ApprovalMatrixDTLS" (Level,
    ''' AppUserID, Min, Max). It returns a success message once committed.
    ''' </summary>
    Public Function InsertData(ByVal DsDetails As DataSet) As String

        Dim exError As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim oCmd As SqlCommand
        Dim oData As DataBaseAccessSystem
        Dim oMatrixid As String
        Dim strsql As String
        Dim trans As SqlTransaction
        oCmd = New SqlCommand
        oData = New DataBaseAccessSystem
        dbConnection = oData.dbConnection
        ' BeginTransaction needs an already open connection, so this relies on the helper
        ' returning dbConnection open. Every command below must carry this transaction, or
        ' SqlClient rejects it.
        trans = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim i As Integer
        Try
            InsertData = ""
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = "Select NewID()"
                .Connection = dbConnection
                .Transaction = trans
            End With
            ' A fresh GUID is fetched from the server first so that the header and each detail row
            ' share the same MatrixID.
            oMatrixid = oCmd.ExecuteScalar.ToString
            With oCmd
                ' Each value is quoted, with single quotes doubled and then trimmed, while an
                ' empty string becomes the SQL keyword Null. For example, " A'B " becomes 'A''B',
                ' and "" becomes Null. NoOfApprovals is also sent as a quoted literal.
                .CommandText = " INSERT INTO ApprovalMatrix(" & _
                                " [MatrixID], [LocationID], [DocumentType],[CrUserID],[NoOfApprovals])" & _
                                " VALUES(" & _
                                "  '" & oMatrixid & "'" & _
                                 ",  " & IIf(DsDetails.Tables("ApprovalMatrix").Rows(0)("LocationID") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrix").Rows(0)("LocationID"), "'", "''")) & "'", "Null") & _
                                 ",  " & IIf(DsDetails.Tables("ApprovalMatrix").Rows(0)("DocType") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrix").Rows(0)("DocType"), "'", "''")) & "'", "Null") & _
                                 ",  " & IIf(DsDetails.Tables("ApprovalMatrix").Rows(0)("CrUserID") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrix").Rows(0)("CrUserID"), "'", "''")) & "'", "Null") & _
                                 ",  " & IIf(DsDetails.Tables("ApprovalMatrix").Rows(0)("NoOfApprovals") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrix").Rows(0)("NoOfApprovals"), "'", "''")) & "'", "Null") & _
                                 " )"
                .CommandType = CommandType.Text
                .Connection = dbConnection
                .Transaction = trans
                .ExecuteNonQuery()
            End With
            'insert into  Approval matrix detail table
            For i = 0 To DsDetails.Tables("ApprovalMatrixDTLS").Rows.Count - 1
                ' One INSERT per detail row, all linked by oMatrixid. With zero detail rows only
                ' the header is written and committed.
                strsql = " INSERT INTO ApprovalMatrixdtls (" & _
                            " [MatrixID],[App_Level], [App_UserID], [Min], [Max])" & _
                            " VALUES(" & _
                            "  '" & oMatrixid & "'" & _
                             ",  " & IIf(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Level") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Level"), "'", "''")) & "'", "Null") & _
                             ",  " & IIf(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("AppUserID") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("AppUserID"), "'", "''")) & "'", "Null") & _
                             ",  " & IIf(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Min") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Min"), "'", "''")) & "'", "Null") & _
                             ",  " & IIf(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Max") <> "", "'" & Trim(Replace(DsDetails.Tables("ApprovalMatrixdtls").Rows(i)("Max"), "'", "''")) & "'", "Null") & _
                             " )"
                With oCmd
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Connection = dbConnection
                    .Transaction = trans
                    .ExecuteNonQuery()
                End With
            Next 'Execute all STATEMENT
            ' Commit happens only after the header and every detail row succeed. Any failure above
            ' jumps to the Catch, which rolls back all of them.
            trans.Commit()
            InsertData = "ApprovalMatrix Saved Successfully"
            trans = Nothing
        Catch ex As Exception
            'if error occurs then Transaction is Roll backed
            trans.Rollback()
            ' The error text assigned here never reaches the caller, because Finally rethrows the
            ' exception.
            InsertData = ex.Message
            trans = Nothing
            exError = ex
        Finally

            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            oCmd = Nothing
            oData = Nothing
            If exError IsNot Nothing Then
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Despite its name, this updates payment terms. It updates one PaymentTerms header from row 0
    ''' of table "Payment" (Code, Name, keyed by PaymentID), then one PaymentTermsDTLS row for each
    ''' row of "PaymentDTLS", all in a single transaction. It returns an empty string on success.
    ''' </summary>
    Public Function UpdateData(ByVal DsDetails As DataSet) As String
        Dim exError As Exception = Nothing
        Dim dbConnection As SqlConnection
        Dim oCmd As SqlCommand
        Dim oData As DataBaseAccessSystem
        Dim strsql As String
        Dim trans As SqlTransaction
        Dim i As Integer
        oCmd = New SqlCommand
        oData = New DataBaseAccessSystem
        dbConnection = oData.dbConnection
        trans = dbConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Try
            UpdateData = ""
            strsql = "Update PaymentTerms Set Code=@Code"
            strsql = strsql & " , Name=@Name"
            strsql = strsql & " where PaymentID=@PaymentID"
            With oCmd
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = dbConnection
                .Transaction = trans
                ' The "" & prefix turns each cell into a string before it is passed as a
                ' parameter.
                .Parameters.AddWithValue("@Code", "" & DsDetails.Tables("Payment").Rows(0)("Code"))
                .Parameters.AddWithValue("@Name", "" & DsDetails.Tables("Payment").Rows(0)("Name"))
                .Parameters.AddWithValue("@PaymentID", "" & DsDetails.Tables("Payment").Rows(0)("PaymentID"))
                .ExecuteNonQuery()
            End With
            ' Each detail row is matched by PaymentDTLSID, and rows with no matching ID are
            ' updated silently as zero rows. SNo, BasedOn, After_days and Percentage are inlined
            ' with the same quote-doubling, trim and empty-to-Null rule as InsertData.
            For i = 0 To DsDetails.Tables("PaymentDTLS").Rows.Count - 1
                strsql = "UPDATE PaymentTermsDTLS SET "
                strsql = strsql & "  [SNo] = " & IIf(DsDetails.Tables("PaymentDTLS").Rows(i)("SNo") <> "", "'" & Trim(Replace(DsDetails.Tables("PaymentDTLS").Rows(i)("SNo"), "'", "''")) & "'", "Null")
                strsql = strsql & ", [BasedOn] = " & IIf(DsDetails.Tables("PaymentDTLS").Rows(i)("BasedOn") <> "", "'" & Trim(Replace(DsDetails.Tables("PaymentDTLS").Rows(i)("BasedOn"), "'", "''")) & "'", "Null")
                strsql = strsql & ", [After_days] = " & IIf(DsDetails.Tables("PaymentDTLS").Rows(i)("After_days") <> "", "'" & Trim(Replace(DsDetails.Tables("PaymentDTLS").Rows(i)("After_days"), "'", "''")) & "'", "Null")
                strsql = strsql & ", [Percentage] = " & IIf(DsDetails.Tables("PaymentDTLS").Rows(i)("Percentage") <> "", "'" & Trim(Replace(DsDetails.Tables("PaymentDTLS").Rows(i)("Percentage"), "'", "''")) & "'", "Null")
                strsql = strsql & " WHERE [PaymentDTLSID] = @PaymentDTLSID"
                With oCmd
                    .CommandType = CommandType.Text
                    .CommandText = strsql
                    .Connection = dbConnection
                    .Transaction = trans
                    ' The command still carries @Code, @Name and @PaymentID from the header
                    ' update, and would get a second @PaymentDTLSID on the next pass. Clearing
                    ' leaves exactly the one parameter this statement uses.
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@PaymentDTLSID", "" & DsDetails.Tables("PaymentDTLS").Rows(i)("PaymentDTLSID"))
                    .ExecuteNonQuery()
                End With
            Next 'Execute all STATEMENT
            ' The header and all detail updates become visible together. Any failure rolls them
            ' all back in the Catch.
            trans.Commit()
            UpdateData = ""
            trans = Nothing
        Catch ex As Exception
            'if error occurs then Transaction is Roll backed
            trans.Rollback()
            UpdateData = ex.Message
            trans = Nothing
            exError = ex
        Finally

            If dbConnection.State = ConnectionState.Open Then dbConnection.Close()
            dbConnection = Nothing
            oCmd = Nothing
            oData = Nothing
            If exError IsNot Nothing Then
                Throw New ApplicationException(exError.Message & vbCrLf & TypeName(Me) & ":" & exError.TargetSite.Name)
            End If
            exError = Nothing
        End Try
    End Function

End Class
