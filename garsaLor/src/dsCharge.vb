Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' This class is used to create/Modify Charge Definitions
''' </summary>
Public Class dsCharge

    ''' <summary>
    ''' Adds one PurchaseCharge row inside a single ReadCommitted transaction and returns "" on
    ''' success; on any failure it rolls back and throws an ApplicationException, so the error text
    ''' placed in strRetVal is never returned.
    ''' </summary>
    Public Function InsertData(ByVal StrCompanyID As String, ByVal txtCode As String, ByVal txtName As String, ByVal chkIsTax As String, ByVal cmbTaxCatagory As String, ByVal mskTaxValue As String, ByVal cmbBasis As String, ByVal cmbEffect As String, ByVal chkiscosting As String, ByVal StrChkCenvat As String) As String

        Dim objCom As New SqlClient.SqlCommand
        Dim objDataBaseAccess As New DataBaseAccessSystem

        Dim objCon As SqlClient.SqlConnection = objDataBaseAccess.dbConnection
        ' BeginTransaction needs an open connection, so dbConnection must hand back a connection
        ' that is already open; the command below must be enlisted in this transaction or
        ' SqlClient rejects it.
        Dim objTran As SqlClient.SqlTransaction = objCon.BeginTransaction(System.Data.IsolationLevel.ReadCommitted)

        Dim objException As Exception = Nothing
        Dim strRetVal As String

        Try
            Dim dsMiscelleanous As New dsMiscelleanous
            ' The new key is fetched on the same connection and transaction as the insert, so it
            ' is requested inside the scope that commits or rolls back with the row.
            Dim strPurchaseChargeID As String = dsMiscelleanous.GetNewID(objCon, objTran)
            strRetVal = ""

            ' The column list fixes twelve positions; the VALUES list built below must supply
            ' exactly twelve items in the same order (Basis, IsAdd, IsCosting, AccountID, IsCenvat
            ' last).
            Dim strSQL As String = "INSERT INTO [PurchaseCharge]([PurchaseChargeID], " _
                                & "[CompanyID], [Code], [Name], [isTax], [TaxCatg], [TaxValue], " _
                                & "[Basis], [IsAdd], IsCosting , [AccountID], [IsCenvat]"

            strSQL = strSQL & ") VALUES("
            strSQL = strSQL & "  @PurchaseChargeID"
            ' Trim of Nothing gives "", so a Nothing or blank argument writes a literal Null here.
            ' The matching parameter is still added later but is simply not referenced, leaving
            ' the column NULL.
            strSQL = strSQL & ",  " & IIf(Trim(StrCompanyID) <> "", "@CompanyID", "Null")
            strSQL = strSQL & ",  " & IIf(Trim(txtCode) <> "", "@Code", "Null")
            strSQL = strSQL & ",  " & IIf(Trim(txtName) <> "", "@Name", "Null")
            ' IsTax is always bound, never replaced with Null; a Nothing flag is sent as "".
            strSQL = strSQL & ", " & "@IsTax"
            strSQL = strSQL & ", " & IIf(Trim(cmbTaxCatagory) <> "", "@TaxCatg", "Null")
            strSQL = strSQL & ", " & IIf(Trim(mskTaxValue) <> "", "@TaxValue", "NULL")

            ' cmbBasis must be exactly one of these four captions, the same strings Fillcombos
            ' puts in the Basis table. Any other value appends nothing, the VALUES list falls one
            ' item short of the columns, and the insert fails and is rolled back.
            If cmbBasis = "P-Percent" Then
                strSQL = strSQL & ", " & "'P'"

            ElseIf cmbBasis = "V-Value" Then
                strSQL = strSQL & ", " & "'V'"

            ElseIf cmbBasis = "U-Per Unit" Then
                strSQL = strSQL & ", " & "'U'"

            ElseIf cmbBasis = "A-Actuals" Then
                strSQL = strSQL & ", " & "'A'"

            End If

            ' The effect caption is turned into the IsAdd number: "L-Less" gives 0, "A-Add" gives
            ' 1, "N-No Effect" gives 2. For example "A-Add" appends ", 1". As with Basis, an
            ' unmatched caption leaves a value missing and the insert fails.
            If cmbEffect = "L-Less" Then
                strSQL = strSQL & ", " & 0

            ElseIf cmbEffect = "A-Add" Then
                strSQL = strSQL & ", " & 1

            ElseIf cmbEffect = "N-No Effect" Then
                strSQL = strSQL & ", " & 2

            End If
            ' Only the exact value "N" stores 'N'; anything else, including "", "n" or Nothing,
            ' stores 'Y'.
            If chkiscosting = "N" Then
                strSQL = strSQL & ", " & "'N'"
            Else
                strSQL = strSQL & ", " & "'Y'"
            End If
            ' AccountID is always inserted as NULL.
            strSQL = strSQL & ", " & "Null"
            strSQL = strSQL & ",@IsCenvat) "

            With objCom

                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objCon
                .Transaction = objTran
                ' All values go in as parameters; only the Basis, IsAdd and IsCosting literals are
                ' written into the SQL text, and those come from the fixed branches above.
                .Parameters.AddWithValue("@PurchaseChargeID", If(strPurchaseChargeID, ""))
                .Parameters.AddWithValue("@CompanyID", Trim(StrCompanyID))
                .Parameters.AddWithValue("@Code", Trim(txtCode))
                .Parameters.AddWithValue("@Name", Trim(txtName))
                .Parameters.AddWithValue("@IsTax", If(chkIsTax, ""))
                .Parameters.AddWithValue("@TaxCatg", Trim(cmbTaxCatagory))
                .Parameters.AddWithValue("@TaxValue", Trim(mskTaxValue))
                .Parameters.AddWithValue("@IsCenvat", If(StrChkCenvat, ""))
                .ExecuteNonQuery()

            End With

            ' Commit happens only after ExecuteNonQuery succeeds, so the new ID and the row are
            ' saved together.
            objTran.Commit()
            strRetVal = ""
            dsMiscelleanous = Nothing
            objTran = Nothing

        Catch ex As Exception
            ' Any exception, whether from the ID lookup, SQL building or the insert, lands here
            ' and undoes the whole transaction before the error is rethrown further down.
            objTran.Rollback()
            strRetVal = ex.Message
            objTran = Nothing
            objException = ex
        End Try

        ' Cleanup runs on both the success and failure paths, because the catch block stores the
        ' exception instead of throwing at once.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing

        If Not objException Is Nothing Then
            ' The rethrown message adds the class name and the failing method's name to the
            ' original message; the original exception object is not attached as the inner
            ' exception.
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strRetVal

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the PurchaseCharge row whose ID equals the trimmed
    ''' txtCodeId, in one transaction. It returns "" or throws, just as InsertData does.
    ''' </summary>
    Public Function UpdateData(ByVal StrCompanyID As String, ByVal txtCodeId As String, ByVal txtCode As String, ByVal txtName As String, ByVal chkIsTax As String, ByVal cmbTaxCatagory As String, ByVal mskTaxValue As String, ByVal cmbBasis As String, ByVal cmbEffect As String, ByVal chkiscosting As String, ByVal StrChkCenvat As String) As String

        Dim objCom As New SqlClient.SqlCommand

        Dim objDataBaseAccess As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = objDataBaseAccess.dbConnection
        Dim objTran As SqlClient.SqlTransaction
        objTran = objCon.BeginTransaction(IsolationLevel.ReadCommitted)

        Dim objException As Exception = Nothing
        Dim strRetVal As String

        Try

            'Start Preparing the SQL update statement for current transaction

            Dim strUpdateKeyValue As String = Trim(txtCodeId)
            Dim strSQL As String

            strSQL = "UPDATE [PurchaseCharge] SET "
            ' Blank or whitespace-only values become NULL. Non-blank values are bound further down
            ' without trimming, so " A1 " is stored with its spaces, unlike InsertData, which
            ' trims.
            strSQL = strSQL & "  [Code] = " & IIf(Trim(txtCode) <> "", "@Code", "Null")
            strSQL = strSQL & ", [Name] = " & IIf(Trim(txtName) <> "", "@Name", "Null")
            strSQL = strSQL & ", [isTax] = " & "@IsTax "
            strSQL = strSQL & ", [TaxCatg] = " & IIf(Trim(cmbTaxCatagory) <> "", "@TaxCatg", "Null")
            strSQL = strSQL & ", [TaxValue] = " & IIf(Trim(mskTaxValue) <> "", "@TaxValue", "Null")


            ' Unlike the insert, an unmatched basis caption just leaves Basis out of the SET list,
            ' so the stored value stays as it was.
            If cmbBasis = "P-Percent" Then
                strSQL = strSQL & ", [Basis] = " & " 'P'"

            ElseIf cmbBasis = "V-Value" Then
                strSQL = strSQL & ", [Basis] = " & " 'V'"

            ElseIf cmbBasis = "U-Per Unit" Then
                strSQL = strSQL & ", [Basis] = " & " 'U'"

            ElseIf cmbBasis = "A-Actuals" Then
                strSQL = strSQL & ", [Basis] = " & " 'A'"

            End If

            ' These three tests are independent, but the captions differ, so at most one adds an
            ' IsAdd assignment. If none matches, IsAdd keeps its stored value and the statement
            ' stays valid.
            If cmbEffect = "L-Less" Then
                strSQL = strSQL & ", [IsAdd] = " & 0

            End If

            If cmbEffect = "A-Add" Then
                strSQL = strSQL & ", [IsAdd] = " & 1

            End If

            If cmbEffect = "N-No Effect" Then
                strSQL = strSQL & ", [IsAdd] = " & 2

            End If
            ' Every update resets AccountID to NULL.
            strSQL = strSQL & ", [AccountID] = " & "Null"

            ' IsCosting is stored exactly as passed, with no mapping, whereas InsertData maps the
            ' flag to 'N' or 'Y'.
            strSQL = strSQL & ", IsCosting = " & "@IsCosting"
            strSQL = strSQL & ", IsCenvat = " & "@IsCenvat"
            strSQL = strSQL & " WHERE [PurchaseChargeID] = " & "@PurchaseChargeID"

            'Finished preparing the SQL update statement, now just save it to database
            With objCom
                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objCon
                .Transaction = objTran
                .Parameters.AddWithValue("@Code", If(txtCode, ""))
                .Parameters.AddWithValue("@Name", If(txtName, ""))
                .Parameters.AddWithValue("@IsTax", If(chkIsTax, ""))
                .Parameters.AddWithValue("@TaxCatg", If(cmbTaxCatagory, ""))
                .Parameters.AddWithValue("@TaxValue", If(mskTaxValue, ""))
                .Parameters.AddWithValue("@IsCosting", If(chkiscosting, ""))
                .Parameters.AddWithValue("@IsCenvat", If(StrChkCenvat, ""))
                ' Only this key is trimmed. If it matches no row, ExecuteNonQuery changes nothing,
                ' raises no error, and the method still commits and returns "".
                .Parameters.AddWithValue("@PurchaseChargeID", Trim(txtCodeId))
                .ExecuteNonQuery()
            End With

            objTran.Commit()
            strRetVal = ""
            objTran = Nothing

        Catch ex As Exception
            objTran.Rollback()
            strRetVal = ex.Message
            objTran = Nothing
            objException = ex
        End Try

        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strRetVal

    End Function

    ''' <summary>
    ''' Removes the PurchaseCharge row with the trimmed ID inside a transaction. No error occurs
    ''' when the ID is absent. PurchaseChargeFormula rows are not checked here; formulaExist is the
    ''' separate test for them.
    ''' </summary>
    Public Function DeleteData(ByVal txtCodeId As String) As String

        Dim objCom As New SqlClient.SqlCommand

        Dim objDataBaseAccess As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = objDataBaseAccess.dbConnection
        Dim objTran As SqlClient.SqlTransaction
        objTran = objCon.BeginTransaction(IsolationLevel.ReadCommitted)


        Dim objException As Exception = Nothing
        Dim strRetVal As String

        Try

            'Start Preparing the SQL delete statement for current transaction

            Dim strUpdateKeyValue As String = Trim(txtCodeId)
            Dim strSQL As String

            strSQL = "DELETE FROM [PurchaseCharge] "
            strSQL = strSQL & "WHERE [PurchaseChargeID] = " & "@PurchaseChargeID"

            'Finished preparing the SQL delete statement, now just save it to database
            With objCom

                .CommandType = CommandType.Text
                .CommandText = strSQL
                .Connection = objCon
                .Transaction = objTran
                .Parameters.AddWithValue("@PurchaseChargeID", Trim(txtCodeId))
                .ExecuteNonQuery()

            End With

            objTran.Commit()
            strRetVal = ""
            objTran = Nothing

        Catch ex As Exception
            ' A failed delete, for example one blocked by a constraint, is rolled back and
            ' rethrown as an ApplicationException after the connection is closed.
            objTran.Rollback()
            strRetVal = ex.Message
            objTran = Nothing
            objException = ex
        End Try

        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing

        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return strRetVal

    End Function


#Region "OpenCharges"

    ''' <summary>
    ''' Returns a DataSet whose table "OpenCharges" lists every charge except the one whose ID
    ''' equals BASIC_CHARGE, sorted by Code. The list can optionally be limited to one company and
    ''' narrowed by extra filter text.
    ''' </summary>
    Public Function OpenCharges(ByVal strCompanyID As String, ByVal strFilter As String, ByVal strFilter1 As String, ByVal mblnIsChargeCowise As Boolean, ByVal BASIC_CHARGE As String) As DataSet

        Dim objDataBaseAccess As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = objDataBaseAccess.dbConnection

        Dim dsOpruencharges As New DataSet
        Dim objCom As New SqlClient.SqlCommand
        Dim objDataAdapter As New SqlClient.SqlDataAdapter

        Dim objException As Exception = Nothing

        Try

            Dim strsql As String
            Dim strWhere As String
            ' PurchaseChargeID and TaxCatg are cast to varchar, so the resulting DataTable columns
            ' hold strings whatever their stored types are.
            strsql = " Select Cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID, Code, Name, Basis, TaxValue,"
            strsql = strsql & " IsAdd, IsTax,  Cast(TaxCatg as Varchar(50)) as TaxCatg, IsCosting from PurchaseCharge "
            strsql = strsql & " WHERE PurchaseChargeID <> @BasicCharge"
            ' The company condition is added only when the flag is True. @CompanyID is bound in
            ' every case, and unreferenced parameters are harmless.
            If mblnIsChargeCowise = True Then
                strsql = strsql & " And PurchaseCharge.CompanyID = @CompanyID"
            End If
            ' strFilter is joined verbatim after " AND ", so it must be a complete SQL condition
            ' that can stand alone, over PurchaseCharge columns. When it is blank, nothing is
            ' added.
            If Trim(strFilter) <> "" Then
                strWhere = strWhere & " AND " & strFilter

            End If
            If strWhere <> "" Then
                strsql = strsql & strWhere
            End If
            strsql = strsql & " ORDER BY Code"

            With objCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objCon
                .Parameters.AddWithValue("@BasicCharge", If(BASIC_CHARGE, ""))
                .Parameters.AddWithValue("@CompanyID", If(strCompanyID, ""))

            End With

            ' With a connection present, Fill runs the query. If no rows match, the table is still
            ' created with its columns and no rows.
            If Not IsNothing(objCom.Connection) Then
                objDataAdapter.SelectCommand = objCom
                objDataAdapter.Fill(dsOpruencharges, "OpenCharges")
            End If

            OpenCharges = dsOpruencharges

            objCom = Nothing
            objDataAdapter = Nothing


        Catch ex As Exception
            objCom = Nothing
            objDataAdapter = Nothing
            objException = ex

        End Try

        ' Fill itself only closes a connection it had to open, so the open connection from
        ' dbConnection is closed here.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
        Return dsOpruencharges

    End Function
#End Region

#Region "Fillcombos"
    ''' <summary>
    ''' Returns a DataSet with table "Category", which holds the Code rows whose CodeTypeID equals
    ''' TAX_CATAGORY. It also adds fixed "Basis" and "Effect" tables to the two caller-supplied
    ''' DataSets, which is why they are ByRef.
    ''' </summary>
    Public Function Fillcombos(ByVal TAX_CATAGORY As String, ByRef cmbBasis As DataSet, ByRef cmbEffect As DataSet) As DataSet
        Dim dsFillcombo As New DataSet
        Dim strsql As String
        Dim objCon As SqlClient.SqlConnection
        Dim objDataBaseAccess As New DataBaseAccessSystem
        Dim objCom As New SqlClient.SqlCommand
        Dim objDataAdapter As New SqlClient.SqlDataAdapter
        objCon = objDataBaseAccess.dbConnection
        Dim objException As Exception = Nothing

        Try

            strsql = " SELECT Cast(Code.CodeID as Varchar(50)) as CodeID,Code.Name FROM CodeType INNER JOIN Code "
            strsql = strsql & " ON CodeType.CodeTypeID = Code.CodeTypeID "
            strsql = strsql & " WHERE CodeType.CodeTypeID = @CodeTypeID"

            With objCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objCon
                .Parameters.AddWithValue("@CodeTypeID", If(TAX_CATAGORY, ""))
            End With

            If Not IsNothing(objCom.Connection) Then
                objDataAdapter.SelectCommand = objCom
                objDataAdapter.Fill(dsFillcombo, "Category")
            End If

            ' The function result is set here. The later dsFillcombo = Nothing only clears the
            ' local variable, so the caller still receives the filled DataSet.
            Fillcombos = dsFillcombo

            '---Added for Basis------------------------------------------
            Dim drBasis As DataRow
            Dim drEffect As DataRow
            Dim drWeighted As DataRow
            Dim dtBasis As DataTable
            Dim dcBasis As DataColumnCollection
            Dim dtEffect As DataTable
            Dim dcEffect As DataColumnCollection
            dtBasis = New DataTable
            dcBasis = dtBasis.Columns
            dcBasis.Add("BasisName", Type.GetType("System.String"))
            dcBasis.Add("BasisCode", Type.GetType("System.String"))
            dcBasis.Add("NoofBasis", Type.GetType("System.String"))
            dtBasis.TableName = "Basis"
            ' cmbBasis must be a non-Nothing DataSet without a table named "Basis"; a second call
            ' with the same DataSet throws a DuplicateNameException. Rows are added through
            ' Tables(0), so this table also needs to be the first one in the DataSet.
            cmbBasis.Tables.Add(dtBasis)

            drBasis = cmbBasis.Tables("Basis").NewRow
            ' Name and code are both the full caption, because InsertData and UpdateData compare
            ' these exact strings to choose the stored Basis letter.
            drBasis("BasisName") = "P-Percent"
            drBasis("BasisCode") = "P-Percent"
            ' The integer goes into a String column, so it is stored as "3".
            drBasis("NoofBasis") = 3
            cmbBasis.Tables(0).Rows.Add(drBasis)

            drWeighted = cmbBasis.Tables("Basis").NewRow
            drWeighted("BasisName") = "U-Per Unit"
            drWeighted("BasisCode") = "U-Per Unit"
            drWeighted("NoofBasis") = 3
            cmbBasis.Tables(0).Rows.Add(drWeighted)

            drBasis = cmbBasis.Tables("Basis").NewRow
            drBasis("BasisName") = "V-Value"
            drBasis("BasisCode") = "V-Value"
            drBasis("NoofBasis") = 3
            cmbBasis.Tables(0).Rows.Add(drBasis)

            drBasis = cmbBasis.Tables("Basis").NewRow
            drBasis("BasisName") = "A-Actuals"
            drBasis("BasisCode") = "A-Actuals"
            drBasis("NoofBasis") = 3
            cmbBasis.Tables(0).Rows.Add(drBasis)

            dtEffect = New DataTable
            dcEffect = dtEffect.Columns
            dcEffect.Add("EffectName", Type.GetType("System.String"))
            dcEffect.Add("EffectCode", Type.GetType("System.String"))
            dcEffect.Add("NoofBasis", Type.GetType("System.String"))
            dtEffect.TableName = "Effect"
            ' Here too cmbEffect must be empty before the call: the "Effect" name must be unused
            ' and Tables(0) must be this table.
            cmbEffect.Tables.Add(dtEffect)

            drEffect = cmbEffect.Tables("Effect").NewRow
            ' These captions are the strings InsertData and UpdateData turn into IsAdd values:
            ' A-Add gives 1, L-Less gives 0, N-No Effect gives 2. NoofBasis is stored as "2".
            drEffect("EffectName") = "A-Add"
            drEffect("EffectCode") = "A-Add"
            drEffect("NoofBasis") = 2
            cmbEffect.Tables(0).Rows.Add(drEffect)

            drEffect = cmbEffect.Tables("Effect").NewRow
            drEffect("EffectName") = "L-Less"
            drEffect("EffectCode") = "L-Less"
            drEffect("NoofBasis") = 2
            cmbEffect.Tables(0).Rows.Add(drEffect)

            drEffect = cmbEffect.Tables("Effect").NewRow
            drEffect("EffectName") = "N-No Effect"
            drEffect("EffectCode") = "N-No Effect"
            drEffect("NoofBasis") = 2
            cmbEffect.Tables(0).Rows.Add(drEffect)


            dsFillcombo = Nothing
            objCom = Nothing
            objDataAdapter = Nothing


        Catch ex As Exception
            ' Any failure, in the query or while building the fixed tables, is rethrown after
            ' cleanup. By then the caller's DataSets may already contain some tables or rows.
            dsFillcombo = Nothing
            objCom = Nothing
            objDataAdapter = Nothing
            objException = ex

        End Try

        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing

    End Function
#End Region

    ''' <summary>
    ''' Returns True when at least one PurchaseChargeFormula row references the given charge ID, and
    ''' otherwise False. A failure is rethrown as an ApplicationException rather than reported as
    ''' False.
    ''' </summary>
    Public Function formulaExist(ByVal mstrChargeID As String) As Boolean
        Dim strsql As String
        Dim objCon As SqlClient.SqlConnection
        Dim objDataBaseAccess As New DataBaseAccessSystem
        objCon = objDataBaseAccess.dbConnection
        Dim objException As Exception = Nothing
        Dim objCom As New SqlClient.SqlCommand
        Dim objDataAdapter As New SqlClient.SqlDataAdapter
        Dim dsProductType As New DataSet

        Try
            formulaExist = False
            ' An aggregate count with no GROUP BY always gives exactly one row, so the row check
            ' below guards only against an empty table. For example, a count of 2 gives True and a
            ' count of 0 gives False.
            strsql = "SELECT count(*) FROM PurchaseChargeFormula "

            strsql = strsql & " WHERE PurchaseChargeID = @PurchaseChargeID"

            With objCom
                .CommandType = CommandType.Text
                .CommandText = strsql
                .Connection = objCon
                .Parameters.AddWithValue("@PurchaseChargeID", If(mstrChargeID, ""))
            End With

            If Not IsNothing(objCom.Connection) Then
                objDataAdapter.SelectCommand = objCom
                objDataAdapter.Fill(dsProductType, "ProductType")
            End If

            If dsProductType.Tables(0).Rows.Count > 0 AndAlso CInt(dsProductType.Tables(0).Rows(0).Item(0)) > 0 Then
                formulaExist = True
            End If

            objCom = Nothing
            objDataAdapter = Nothing
            dsProductType = Nothing

        Catch ex As Exception
            objCom = Nothing
            objDataAdapter = Nothing
            dsProductType = Nothing
            objException = ex

        End Try

        ' As in the other methods, the connection is closed here whether or not the query
        ' succeeded.
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objDataBaseAccess = Nothing


        If Not objException Is Nothing Then
            Throw New ApplicationException(objException.Message & vbCrLf & TypeName(Me) & ":" & objException.TargetSite.Name)
        End If
        objException = Nothing
    End Function

End Class
