' Loads product and attribute lists from SQL Server into DataSets, and builds the next sequential
' code for a table by reading the existing codes that share a prefix. The two fill functions each
' open their own connection through DataBaseAccessSystem and run one fixed SELECT. They close that
' connection afterwards and rewrap any error as an ApplicationException that carries the class
' name and the failing method name. mGenerateID instead runs on a connection and transaction the
' caller passes in, so it sees rows that transaction has already written, and it leaves that
' connection open.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class dsProduct

    Public Function fillCombiProduct() As DataSet
        ' Descrition :: this is use for fill combi product to combi attribute form
        Dim objConnection As SqlConnection = Nothing
        Dim objDs As New DataSet
        Dim objException As Exception = Nothing
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter

        Dim objDA As New DataBaseAccessSystem
        Dim strSql As String
        objConnection = Nothing
        Try
            'connect db
            objConnection = objDA.dbConnection()

            ' The inner join drops SndHoProduct rows that have no product row whose snd_prod_id
            ' matches. Because NULL <> 'Y' is not true in SQL, rows with NULL in COMPOSITE or
            ' BATCH_ITEM are excluded as well.
            strSql = "SELECT SndHoProduct.*  FROM SndHoProduct inner join product on product.snd_prod_id = SndHoProduct.prod_id"
            strSql = strSql + " WHERE SndHoProduct.COMPOSITE <> 'Y' AND SndHoProduct.BATCH_ITEM <> 'Y' AND "
            strSql = strSql + " SndHoProduct.ISCOMBI_PACK='N' AND SndHoProduct.ISACTIVE = 'Y' " & _
                    "ORDER BY SndHoProduct.PROD_NAME "

            With objCommand
                .CommandType = CommandType.Text
                .Connection = objConnection
                .CommandText = strSql
            End With
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(objDs)
            ' If Fill throws, the return value stays Nothing, but the deferred throw below still
            ' fires. Setting objDs to Nothing afterwards only clears the local variable, not the
            ' DataSet the caller receives.
            fillCombiProduct = objDs
        Catch ex As Exception
            objException = ex
        End Try

        ' The Catch only stores the exception, so this close runs on both success and failure
        ' before any error is raised.
        If objConnection IsNot Nothing AndAlso objConnection.State = ConnectionState.Open Then
            objConnection.Close()
        End If
        objConnection = Nothing
        objDs = Nothing
        objDA = Nothing
        objDataAdapter = Nothing
        If Not objException Is Nothing Then
            ' Callers get only the message plus the class and method name, not the original
            ' exception object or its stack.
            Throw New ApplicationException(objException.Message + vbCrLf + TypeName(Me) + ":" + objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    Public Function FillAttributeSave() As DataSet
        ' Descrition :: this is use for fill attribute to attribute form
        Dim objConnection As SqlConnection = Nothing
        Dim objDs As New DataSet
        Dim objException As Exception = Nothing
        Dim objCommand As New SqlCommand
        Dim objDataAdapter As New SqlDataAdapter

        Dim objDA As New DataBaseAccessSystem
        Dim strSql As String
        objConnection = Nothing
        Try
            'connect db
            objConnection = objDA.dbConnection()

            ' Every attribute row is returned unfiltered, sorted by name.
            strSql = "SELECT * FROM SndIBISProductAttribute ORDER BY PROD_ATTB_NAME"
            With objCommand
                .CommandType = CommandType.Text
                .Connection = objConnection
                .CommandText = strSql
            End With
            objDataAdapter.SelectCommand = objCommand
            objDataAdapter.Fill(objDs)
            FillAttributeSave = objDs

        Catch ex As Exception
            objException = ex
        End Try

        If objConnection IsNot Nothing AndAlso objConnection.State = ConnectionState.Open Then
            objConnection.Close()
        End If
        objConnection = Nothing
        objDs = Nothing
        objDA = Nothing
        objDataAdapter = Nothing
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message + vbCrLf + TypeName(Me) + ":" + objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function

    ''' <summary>
    ''' strCode is ByVal, so assigning it never reaches the caller; the generated code comes back
    ''' only as the return value. That value is Nothing whenever a mismatch message is shown.
    ''' </summary>
    Friend Function mGenerateID(ByVal Conn As SqlConnection, ByVal objtran As SqlTransaction, ByVal strCode As String, _
                                ByVal FieldName As String, ByVal TableName As String, _
                                ByVal Prefix As String, ByVal CodeLength As Integer, _
                                Optional ByVal intIsSystem As Integer = 0) As String

        Dim InitialPrefixLen As Integer
        Dim NewCodeVal As Long
        Dim LastPrefix As Integer
        Dim objException As Exception = Nothing
        Dim objDS As New DataSet
        Dim objDatatable As New DataSet
        Dim Str1 As String
        Dim objCommand As New SqlCommand
        Dim objda As New SqlDataAdapter
        Try

            Dim strSql As String

            ' With intIsSystem = 1, rows whose ISSYSTEM is 1 are ignored, so they never raise the
            ' next number. Rows where ISSYSTEM is NULL still count.
            If intIsSystem <> 1 Then
                ' Casting the text after the prefix to INTEGER sorts the codes numerically, so P10
                ' comes after P9. A matching row with a non-numeric suffix makes the CAST, and so
                ' the whole query, fail.
                strSql = "SELECT [" & FieldName & "], " & _
                            "CAST(SUBSTRING([" & FieldName & "], LEN(@Prefix) + 1, LEN(@Prefix) + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE " & _
                         "FROM " & TableName & " " & _
                         "WHERE " & _
                            "SUBSTRING(" & FieldName & ",1,LEN(@Prefix)) = @Prefix " & _
                         "ORDER BY  " & _
                             "CAST(SUBSTRING([" & FieldName & "], LEN(@Prefix) + 1, LEN(@Prefix) + " & CodeLength & ") AS INTEGER)"
            Else
                strSql = "SELECT [" & FieldName & "], " & _
                         "CAST(SUBSTRING([" & FieldName & "], LEN(@Prefix) + 1, LEN(@Prefix) + " & CodeLength & ") AS INTEGER) AS FIELD_VALUE " & _
                            "FROM " & TableName & " " & _
                         "WHERE " & _
                            "SUBSTRING(" & FieldName & ",1,LEN(@Prefix)) = @Prefix AND (ISSYSTEM <> 1 OR ISSYSTEM IS NULL) " & _
                         "ORDER BY  " & _
                             "CAST(SUBSTRING([" & FieldName & "], LEN(@Prefix) + 1, LEN(@Prefix) + " & CodeLength & ") AS INTEGER)"
            End If


            With objCommand
                .CommandType = CommandType.Text
                .Connection = Conn
                .CommandText = strSql
                .Transaction = objtran
                ' A Nothing prefix is sent as an empty string rather than DBNull.
                .Parameters.AddWithValue("@Prefix", If(Prefix, ""))
            End With

            objda.SelectCommand = objCommand
            objda.Fill(objDatatable)
            Str1 = ""
            ' Because of the ORDER BY, the last row in the view holds the highest numeric suffix.
            If objDatatable.Tables(0).DefaultView.Count > 0 Then
                LastPrefix = objDatatable.Tables(0).DefaultView.Count
                Str1 = Trim(objDatatable.Tables(0).DefaultView.Item(LastPrefix - 1)(0))
                ' Example: with Prefix "PR", CodeLength 6 and a highest code of "PR0041", Right
                ' takes "0041". That gives 41, which becomes 42 and is padded to "PR0042".
                If Len(Trim(Str1)) <> CodeLength Then
                    ' The caller receives Nothing here and has to handle it.
                    MsgBox("Code Length is not matching", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Message")
                    Exit Function
                Else
                    InitialPrefixLen = Len(Prefix)
                    ' This check ignores case, while the SQL WHERE compares according to the
                    ' database collation.
                    If UCase(Left(Trim(Str1), InitialPrefixLen)) = UCase(Prefix) Then
                        Dim Var_Code_Len As Integer
                        Var_Code_Len = CodeLength - InitialPrefixLen
                        NewCodeVal = CLng(Right(Trim(Str1), Var_Code_Len))
                        NewCodeVal = NewCodeVal + 1
                        Str1 = CStr(NewCodeVal)
                        ' When the number outgrows its width, for example PR9999 becoming 10000,
                        ' Space gets -1 and throws. That error is caught and rewrapped below.
                        Str1 = Replace((Space(CodeLength - Len(Prefix) - Len(Str1))), " ", "0") & Str1
                        Str1 = Prefix & Str1
                        strCode = Str1
                        mGenerateID = strCode
                        Exit Function
                    Else
                        MsgBox("Code Prefix is not matching", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Message")
                        Exit Function
                    End If
                End If
            Else
                ' With no matching rows, numbering starts at 1; under Option Strict Off the
                ' integer becomes "1", so PR with length 6 gives PR0001.
                Str1 = 1
                Str1 = Replace((Space(CodeLength - Len(Prefix) - Len(Str1))), " ", "0") & Str1
                Str1 = Prefix & Str1
                strCode = Str1
                mGenerateID = strCode
            End If

        Catch ex As Exception
            objException = ex
        End Try

        ' No connection cleanup happens here, because the caller owns Conn and objtran.
        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message + vbCrLf + TypeName(Me) + ":" + objException.TargetSite.Name)
        Else
            objException = Nothing
        End If
    End Function
End Class
