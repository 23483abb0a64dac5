Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Reads and writes purchase charge formulas, each made of one PurchaseChargeFormula row tied to a
''' header charge (PurchaseChargeID) and one PurchaseChargeFormulaBase row per base charge, with an
''' IsAdd flag. InsertData, UpdateData and DeleteData each take a connection from
''' DataBaseAccessSystem and run all their statements in one ReadCommitted transaction, so they
''' commit or roll back as a unit. The formula's Name is rebuilt from the grid DataSet as a
''' bracketed expression such as "[ [A] - [B]]". The Open and Fill methods return DataSets whose
''' table is named "ProductType", and CircularReferenceCheck tests whether a charge is already used
''' as a base by any charge in a list. Every method does its work inside Try, then closes the
''' connection if it is still open, then rethrows any caught error as an ApplicationException.
''' </summary>
Public Class dsChargeFormula

    ''' <summary>
    ''' Inserts one formula header and its base rows from the grid and returns "" on success. On
    ''' failure it rolls back, closes the connection and throws, so the message assigned in the
    ''' Catch block never reaches the caller as a return value.
    ''' </summary>
    Public Function InsertData(ByVal cmbChargeHeader As String, _
                                    ByVal txtCode As String, _
                                    ByVal flxChargeFormula As DataSet _
                                    ) As String
        Dim mstrSQLCommand As String
        Dim cmdSQLCommand As New SqlCommand
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection
        ' BeginTransaction needs an open connection, so this relies on dbConnection returning one
        ' that is already opened; every command below must carry this transaction.
        Dim tnxNew_Transaction As SqlTransaction = cnNew_DatabaseConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        ' Holds the caught exception so it can be rethrown only after the connection has been
        ' closed below.
        Dim except As Exception = Nothing
        Try
            InsertData = ""
            Dim clsMiscelleanous As New garsaLor.dsMiscelleanous
            ' The new formula ID is fetched inside the same transaction and reused below as the
            ' PurchaseChargeFormulaID of every base row.
            Dim strChargeFormulaID As String = clsMiscelleanous.GetNewID(cnNew_DatabaseConnection, tnxNew_Transaction)
            mstrSQLCommand = " INSERT INTO [PurchaseChargeFormula]([PurchaseChargeFormulaID], [PurchaseChargeID], [Code],[Name]) " & _
                             " VALUES("
            mstrSQLCommand = mstrSQLCommand & "  '" & strChargeFormulaID & "'"
            ' A blank or whitespace-only header becomes SQL Null, which OpenFormula's inner join
            ' later leaves out. Otherwise single quotes are doubled and the trimmed value is
            ' embedded as a literal.
            mstrSQLCommand = mstrSQLCommand & ",  " & IIf(VB.Trim(cmbChargeHeader) <> "", "'" & VB.Trim(VB.Replace(cmbChargeHeader, "'", "''")) & "'", "Null")
            mstrSQLCommand = mstrSQLCommand & ",  " & IIf(VB.Trim(txtCode) <> "", "'" & VB.Trim(VB.Replace(txtCode, "'", "''")) & "'", "Null")
            Dim i As Integer
            Dim strFormula As String = ""
            ' The loop starts at row index 1, so row 0 of the grid table never contributes. Rows
            ' (ADD, A) then (LESS, B) build " + [A] - [B]".
            For i = 1 To flxChargeFormula.Tables(0).Rows.Count - 1
                If VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(ADD)" Then
                    strFormula = strFormula + " + "
                ElseIf VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(LESS)" Then
                    strFormula = strFormula + " - "
                Else
                    ' Any other Effect adds a single space, so no operator comes before that code.
                    strFormula = strFormula + " "
                End If
                ' A row with an empty ChargeID still adds its operator above but no bracketed
                ' code.
                If flxChargeFormula.Tables(0).Rows(i).Item("ChargeID") <> "" Then
                    strFormula = strFormula + "[" & VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("chargeCode")) & "]"
                End If
            Next
            ' Mid(s, 2, Len - (Len - 1)) reduces to Mid(s, 2, 1), the second character. For " +
            ' [A] - [B]" that is "+", so the text from the third character on is kept: " [A] -
            ' [B]". On an empty string Mid returns "" and nothing changes.
            If VB.Mid(strFormula, 2, Len(strFormula) - (Len(strFormula) - 1)) = "+" Then
                strFormula = VB.Mid(strFormula, 3, Len(strFormula))
            End If
            ' Continuing the example, this gives "[ [A] - [B]]". With no qualifying rows the Name
            ' is "[]".
            strFormula = "[" + strFormula + "]"
            ' Only Name goes in as a parameter; the ID, header and code are already embedded above
            ' as literals.
            mstrSQLCommand = mstrSQLCommand + ", @Name"
            mstrSQLCommand = mstrSQLCommand + " )"
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Parameters.AddWithValue("@Name", strFormula)
                .Connection = cnNew_DatabaseConnection
                .Transaction = tnxNew_Transaction
                .ExecuteNonQuery()
            End With
            ' This second pass over the same rows, again from index 1, writes one base row per
            ' non-empty ChargeID. Each base row gets its own ID from GetNewID.
            For i = 1 To flxChargeFormula.Tables(0).Rows.Count - 1
                If flxChargeFormula.Tables(0).Rows(i).Item("ChargeID") <> "" Then
                    Dim stcChargeBaseSameID As String = clsMiscelleanous.GetNewID(cnNew_DatabaseConnection, tnxNew_Transaction)
                    mstrSQLCommand = " INSERT INTO [PurchaseChargeFormulaBase]([PurchaseChargeFormulaBaseID], " & _
                                     " [PurchaseChargeFormulaID], [BasePurchaseChargeID], [IsAdd]) " & _
                                     " VALUES("
                    mstrSQLCommand = mstrSQLCommand & "  '" & stcChargeBaseSameID & "'"
                    mstrSQLCommand = mstrSQLCommand & ",  '" & strChargeFormulaID & "'"
                    ' A ChargeID of only spaces passes the test above but trims to "", so it is
                    ' stored as Null.
                    mstrSQLCommand = mstrSQLCommand & ",  " & IIf(VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("ChargeID")) <> "", "'" & VB.Trim(VB.Replace(flxChargeFormula.Tables(0).Rows(i).Item("ChargeID"), "'", "''")) & "'", "Null")

                    ' The same three Effect cases that chose the operator in Name set IsAdd here:
                    ' (ADD) gives 1, (LESS) gives 0, and anything else gives Null.
                    If VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(ADD)" Then
                        mstrSQLCommand = mstrSQLCommand + ", 1"
                    ElseIf VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(LESS)" Then
                        mstrSQLCommand = mstrSQLCommand + ", 0"
                    Else
                        mstrSQLCommand = mstrSQLCommand + ", Null"
                    End If
                    mstrSQLCommand = mstrSQLCommand + " )"
                    ' The command is reused and still carries the @Name parameter from the header
                    ' insert, which this text does not reference.
                    With cmdSQLCommand
                        .CommandType = CommandType.Text
                        .CommandText = mstrSQLCommand
                        .Connection = cnNew_DatabaseConnection
                        .Transaction = tnxNew_Transaction
                        .ExecuteNonQuery()
                    End With

                End If

            Next
            ' The commit runs only after the header and every base row have executed, so any
            ' earlier exception leaves no partial formula behind.
            tnxNew_Transaction.Commit()
            InsertData = ""
            clsMiscelleanous = Nothing
            tnxNew_Transaction = Nothing
        Catch ex As Exception
            ' The rollback undoes the header and any base rows that were already inserted.
            tnxNew_Transaction.Rollback()
            InsertData = ex.Message
            tnxNew_Transaction = Nothing
            except = ex
        End Try
        ' This runs on both the success and failure paths, so the connection is closed before any
        ' rethrow.
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing
        If Not except Is Nothing Then
            ' The wrapped message is the original message, a newline, the class name and
            ' TargetSite's name. TargetSite may name a method inside SqlClient rather than in this
            ' class. The original exception is not attached as InnerException.
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing
    End Function

    ''' <summary>
    ''' Rewrites the header fields and Name of the formula whose ID is in txtCodeId. It then deletes
    ''' all of that formula's base rows and reinserts them from the grid, replacing them fully in
    ''' one transaction.
    ''' </summary>
    Public Function UpdateData(ByVal txtCodeId As String, _
                                   ByVal cmbChargeHeader As String, _
                                       ByVal txtCode As String, _
                                       ByVal flxChargeFormula As DataSet _
                                       ) As String
        Dim mstrSQLCommand As String
        Dim cmdSQLCommand As New SqlCommand
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection
        Dim tnxNew_Transaction As SqlTransaction = cnNew_DatabaseConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim clsMiscelleanous As New garsaLor.dsMiscelleanous
        Dim except As Exception = Nothing
        Dim strChargeFormulaID As String
        Try
            strChargeFormulaID = Trim(txtCodeId)
            mstrSQLCommand = "UPDATE [PurchaseChargeFormula] SET "
            ' Unlike InsertData, the stored value is only tested with Trim and is not trimmed
            ' itself, so " X " keeps its spaces.
            mstrSQLCommand = mstrSQLCommand & "  [PurchaseChargeID] = " & IIf(VB.Trim(cmbChargeHeader) <> "", "'" & VB.Replace(cmbChargeHeader, "'", "''") & "'", "Null")
            mstrSQLCommand = mstrSQLCommand & ", [Code] = " & IIf(VB.Trim(txtCode) <> "", "'" & VB.Replace(txtCode, "'", "''") & "'", "Null")
            Dim i As Integer
            Dim strFormula As String = ""
            For i = 1 To flxChargeFormula.Tables(0).Rows.Count - 1
                ' Only rows with both a non-blank ChargeID and a non-blank Effect go into Name.
                ' The base-row loop below takes any non-empty ChargeID, so a row with a blank
                ' Effect gets a base row with IsAdd Null and no term in Name.
                If VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("ChargeID")) <> "" And VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) <> "" Then
                    If VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(ADD)" Then
                        strFormula = strFormula + " + "
                    ElseIf VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(LESS)" Then
                        strFormula = strFormula + " - "
                    Else
                        ' A non-blank Effect other than (ADD) or (LESS) adds two spaces here,
                        ' while InsertData adds one.
                        strFormula = strFormula + "  "
                    End If
                    If Not flxChargeFormula.Tables(0).Rows(i).Item("ChargeID") = "" Then
                        strFormula = strFormula + "[" & VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("ChargeCode")) & "]"
                    End If
                End If
            Next
            ' This is the same second-character check as in InsertData: a leading " + " is cut to
            ' its trailing space.
            If VB.Mid(strFormula, 2, Len(strFormula) - (Len(strFormula) - 1)) = "+" Then
                strFormula = VB.Mid(strFormula, 3, Len(strFormula))
            End If
            strFormula = "[" + strFormula + "]"
            mstrSQLCommand = mstrSQLCommand + ", Name = @Name"
            mstrSQLCommand = mstrSQLCommand + " WHERE [PurchaseChargeFormulaID] = @FormulaID"
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Parameters.AddWithValue("@Name", strFormula)
                ' @FormulaID is added once here. The DELETE and each INSERT below keep this
                ' command's connection, transaction and parameters and only change CommandText.
                .Parameters.AddWithValue("@FormulaID", Trim(txtCodeId))
                .Connection = cnNew_DatabaseConnection
                .Transaction = tnxNew_Transaction
                .ExecuteNonQuery()
            End With

            ' All existing base rows are removed before reinserting; without this, the old rows
            ' would stay alongside the new ones.
            mstrSQLCommand = " DELETE FROM PurchaseChargeFormulaBase"
            mstrSQLCommand = mstrSQLCommand & " WHERE PurchaseChargeFormulaID = @FormulaID"
            With cmdSQLCommand
                .CommandText = mstrSQLCommand
                .ExecuteNonQuery()
            End With
            For i = 1 To flxChargeFormula.Tables(0).Rows.Count - 1
                If Not flxChargeFormula.Tables(0).Rows(i).Item("ChargeID") = "" Then
                    ' GetNewID's result is kept in an Object here and concatenated into the
                    ' statement as a quoted literal.
                    Dim stcChargeBaseSameID As Object = clsMiscelleanous.GetNewID(cnNew_DatabaseConnection, tnxNew_Transaction)
                    mstrSQLCommand = " INSERT INTO [PurchaseChargeFormulaBase]([PurchaseChargeFormulaBaseID], " & _
                                     " [PurchaseChargeFormulaID], [BasePurchaseChargeID], [IsAdd]) " & _
                                     " VALUES("
                    mstrSQLCommand = mstrSQLCommand & "  '" & stcChargeBaseSameID & "'"
                    ' Base rows link to the header through the @FormulaID parameter rather than an
                    ' embedded literal.
                    mstrSQLCommand = mstrSQLCommand & ",  @FormulaID"
                    mstrSQLCommand = mstrSQLCommand & ",  " & IIf(VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("ChargeID")) <> "", "'" & VB.Trim(VB.Replace(flxChargeFormula.Tables(0).Rows(i).Item("ChargeID"), "'", "''")) & "'", "Null")

                    If VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(ADD)" Then
                        mstrSQLCommand = mstrSQLCommand + ", 1"
                    ElseIf VB.Trim(flxChargeFormula.Tables(0).Rows(i).Item("Effect")) = "(LESS)" Then
                        mstrSQLCommand = mstrSQLCommand + ", 0"
                    Else
                        mstrSQLCommand = mstrSQLCommand + ", Null"
                    End If
                    mstrSQLCommand = mstrSQLCommand + " )"
                    With cmdSQLCommand
                        .CommandText = mstrSQLCommand
                        .ExecuteNonQuery()
                    End With

                End If

            Next

            ' The commit covers the header update, the delete and every reinsert together.
            tnxNew_Transaction.Commit()
            UpdateData = ""
            clsMiscelleanous = Nothing
            tnxNew_Transaction = Nothing
        Catch ex As Exception
            tnxNew_Transaction.Rollback()
            UpdateData = ex.Message
            tnxNew_Transaction = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing
        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing
    End Function

    ''' <summary>
    ''' Deletes a formula's base rows and then its header in one transaction. An ID that matches
    ''' nothing deletes no rows, still commits and returns "".
    ''' </summary>
    Public Function DeleteData(ByVal txtCodeId As String) As String

        Dim mstrSQLCommand As String
        Dim cmdSQLCommand As New SqlCommand
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection
        Dim tnxNew_Transaction As SqlTransaction = cnNew_DatabaseConnection.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim except As Exception = Nothing
        Dim strChargeFormulaID As String

        Try
            strChargeFormulaID = Trim(txtCodeId)

            ' The base rows go first, so no PurchaseChargeFormulaBase row is left referring to a
            ' header that has already been removed.
            mstrSQLCommand = "DELETE FROM [PurchaseChargeFormulaBase] "
            mstrSQLCommand = mstrSQLCommand + "WHERE [PurchaseChargeFormulaID] = @FormulaID"
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Parameters.AddWithValue("@FormulaID", Trim(txtCodeId))
                .Connection = cnNew_DatabaseConnection
                .Transaction = tnxNew_Transaction
                .ExecuteNonQuery()
            End With
            mstrSQLCommand = "DELETE FROM [PurchaseChargeFormula] "
            mstrSQLCommand = mstrSQLCommand + "WHERE [PurchaseChargeFormulaID] = @FormulaID"
            ' The second statement reuses the @FormulaID parameter added for the first.
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
                .Transaction = tnxNew_Transaction
                .ExecuteNonQuery()
            End With


            tnxNew_Transaction.Commit()
            DeleteData = ""

            tnxNew_Transaction = Nothing

        Catch ex As Exception

            tnxNew_Transaction.Rollback()
            DeleteData = ex.Message
            tnxNew_Transaction = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing

    End Function

    ''' <summary>
    ''' Lists formulas joined to their header charge. The DetailCharge column holds the header
    ''' charge's name. The inner join leaves out formulas whose PurchaseChargeID is Null or has no
    ''' matching PurchaseCharge.
    ''' </summary>
    Public Function OpenFormula(ByVal mblnIsChargeCowise As Boolean, _
                          ByVal BASIC_CHARGE As String, _
                          ByVal CompanyID As String, _
                          ByVal strClassID As String, _
                          ByVal strFilter As String) As DataSet
        Dim mstrSQLCommand As String
        Dim strAppendString As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim dtsFormula As New DataSet
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection

        Dim except As Exception = Nothing

        Try

            ' IDs are cast to varchar(50) so they come back as strings, which the other methods
            ' compare and embed as text.
            mstrSQLCommand = " SELECT cast(PurchaseChargeFormula.PurchaseChargeFormulaID as varchar(50)) As PurchaseChargeFormulaID, " & _
                             " cast(PurchaseChargeFormula.PurchaseChargeID as varchar(50)) As PurchaseChargeID, PurchaseChargeFormula.Code As FormulaCode, " & _
                             " PurchaseChargeFormula.Name As FormulaName, " & _
                             " PurchaseCharge.Name AS DetailCharge " & _
                             " FROM  PurchaseChargeFormula INNER JOIN " & _
                             " PurchaseCharge PurchaseCharge ON PurchaseChargeFormula.PurchaseChargeID = PurchaseCharge.PurchaseChargeID "
            ' If(CompanyID, "") turns Nothing into an empty string before it is bound.
            If mblnIsChargeCowise Then
                strAppendString = " PurchaseCharge.CompanyID=@CompanyID"
                cmdSQLCommand.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
            End If
            ' strFilter is a raw SQL predicate appended word for word and joined with " And "
            ' after any company condition. strAppendString starts as Nothing, which VB treats as
            ' "" in Trim, concatenation and comparison, so with neither condition no WHERE is
            ' added.
            If Trim(strFilter) <> "" Then
                strAppendString = strAppendString & IIf(Trim(strAppendString) = "", "", " And ") & strFilter
            End If
            If strAppendString <> "" Then
                mstrSQLCommand = mstrSQLCommand & " WHERE " & strAppendString
            End If
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
            End With
            ' Connection is Nothing only if dbConnection returned Nothing; then the fill is
            ' skipped and an empty DataSet is returned. Fill opens a closed connection and closes
            ' it again, but leaves an open one open, which the close below handles.
            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dtsFormula, "ProductType")
            End If
            OpenFormula = dtsFormula
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing
        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing
    End Function

    ''' <summary>
    ''' Returns one row per base row: the header formula fields, the base charge ID as FormulaBase,
    ''' IsAdd, the base charge name as DetailCharge and the header charge name as HeaderCharge. Rows
    ''' are ordered by formula Code. The inner joins drop base rows whose BasePurchaseChargeID is
    ''' Null and formulas with no matching header charge.
    ''' </summary>
    Public Function OpenFormulaDetail(ByVal mblnIsChargeCowise As Boolean, _
                          ByVal BASIC_CHARGE As String, _
                          ByVal CompanyID As String, _
                          ByVal strFilter As String) As DataSet
        Dim mstrSQLCommand As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim dtsFormula As New DataSet
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection

        Dim except As Exception = Nothing

        Try

            mstrSQLCommand = ""

            mstrSQLCommand = " SELECT cast(PurchaseChargeFormula.PurchaseChargeFormulaID as varchar(50)) As PurchaseChargeFormulaID, " & _
                             " cast(PurchaseChargeFormula.PurchaseChargeID as varchar(50)) As PurchaseChargeID, PurchaseChargeFormula.Code As FormulaCode, " & _
                             " PurchaseChargeFormula.Name As FormulaName," & _
                             " cast(PurchaseChargeFormulaBase.PurchaseChargeFormulaBaseID as varchar(50)) as PurchaseChargeFormulaBaseID " & _
                             " , " & _
                             " cast(PurchaseChargeFormulaBase.BasePurchaseChargeID as varchar(50)) As FormulaBase, " & _
                             "PurchaseChargeFormulaBase.IsAdd," & _
                             " PurchaseCharge.Name AS DetailCharge, " & _
                             " PurchaseCharge_1.Name AS HeaderCharge " & _
                             " FROM  PurchaseChargeFormulaBase INNER JOIN " & _
                             " PurchaseChargeFormula ON " & _
                             " PurchaseChargeFormulaBase.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID INNER JOIN " & _
                             " PurchaseCharge ON PurchaseChargeFormulaBase.BasePurchaseChargeID = PurchaseCharge.PurchaseChargeID INNER JOIN " & _
                             " PurchaseCharge PurchaseCharge_1 ON PurchaseChargeFormula.PurchaseChargeID = PurchaseCharge_1.PurchaseChargeID "

            If mblnIsChargeCowise Then
                mstrSQLCommand = mstrSQLCommand + " WHERE PurchaseCharge.CompanyId=@CompanyID"
                cmdSQLCommand.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
            End If

            ' The formula-ID condition is appended with "and", so it attaches to the WHERE opened
            ' by the company condition.
            If strFilter <> "" Then
                mstrSQLCommand = mstrSQLCommand + " and PurchaseChargeFormulaBase.PurchaseChargeFormulaID = @FormulaID"
                cmdSQLCommand.Parameters.AddWithValue("@FormulaID", strFilter)
            End If

            ' Sorting by Code keeps the base rows of each formula next to each other.
            mstrSQLCommand = mstrSQLCommand & " ORDER BY PurchaseChargeFormula.Code"

            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
            End With

            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dtsFormula, "ProductType")
            End If
            OpenFormulaDetail = dtsFormula
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing

    End Function
    ''' <summary>
    ''' Returns every ProductClass row for the given LobID, narrowed by an optional raw SQL
    ''' predicate that is ANDed on word for word.
    ''' </summary>
    Public Function OpenFormulaClass(ByVal strLobID As String, _
                          ByVal strFilter As String) As DataSet
        Dim mstrSQLCommand As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection

        Dim except As Exception = Nothing

        Try

            mstrSQLCommand = "SELECT * FROM [ProductClass] "
            mstrSQLCommand = mstrSQLCommand + "WHERE LobID = @LobID"
            cmdSQLCommand.Parameters.AddWithValue("@LobID", If(strLobID, ""))
            If Trim(strFilter) <> "" Then
                mstrSQLCommand = mstrSQLCommand + " AND " & strFilter
            End If
            Dim dtsFormula As New DataSet
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
            End With
            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dtsFormula, "ProductType")
            End If
            OpenFormulaClass = dtsFormula
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing

    End Function

    ''' <summary>
    ''' Lists header-charge choices: purchase charges whose TaxCatg equals PURCHASE_TAXES and whose
    ''' basis is 'P', optionally limited to one company and sorted by name. The columns are
    ''' purchaseChargeName and a string PurchaseChargeID.
    ''' </summary>
    Public Function FillCombo(ByVal mblnIsChargeCowise As Boolean, ByVal CompanyID As String, ByVal PURCHASE_TAXES As String) As DataSet
        Dim dtsComboFill As New DataSet
        Dim mstrSQLCommand As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection

        Dim except As Exception = Nothing

        Try

            mstrSQLCommand = " Select Name As purchaseChargeName, cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID from purchaseCharge "
            mstrSQLCommand = mstrSQLCommand & " Where TaxCatg = @TaxCatg"
            cmdSQLCommand.Parameters.AddWithValue("@TaxCatg", If(PURCHASE_TAXES, ""))
            mstrSQLCommand = mstrSQLCommand & " AND basis = 'P' "
            If mblnIsChargeCowise Then
                mstrSQLCommand = mstrSQLCommand & " and PurchaseCharge.CompanyID=@CompanyID"
                cmdSQLCommand.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
            End If
            mstrSQLCommand = mstrSQLCommand & " Order by Name"
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
            End With
            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dtsComboFill, "ProductType")
            End If
            FillCombo = dtsComboFill
            ' Clearing the local variable after the assignment does not affect the DataSet already
            ' set as the return value.
            dtsComboFill = Nothing
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing

    End Function
    ''' <summary>
    ''' Lists base-charge choices for a formula: charges in the tax category other than the header
    ''' itself, optionally limited to one company, plus the basic charge. The results are not
    ''' sorted.
    ''' </summary>
    Public Function FillChargeDetailCombo(ByVal mblnIsChargeCowise As Boolean, ByVal cmbChargeHeader As String, ByVal PURCHASE_TAXES As String, ByVal CompanyID As String, ByVal BASIC_CHARGE As String) As DataSet
        Dim dtsComboFill As New DataSet
        Dim mstrSQLCommand As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection

        Dim except As Exception = Nothing

        Try

            mstrSQLCommand = " Select Name As purchaseChargeNameDetail, cast(PurchaseChargeID as varchar(50)) as PurchaseChargeID from purchaseCharge " & _
                              " Where purchaseCharge.PurchaseChargeID <> @ChargeHeader "
            cmdSQLCommand.Parameters.AddWithValue("@ChargeHeader", If(cmbChargeHeader, ""))
            mstrSQLCommand = mstrSQLCommand & " and purchaseCharge.TaxCatg = @TaxCatg "
            cmdSQLCommand.Parameters.AddWithValue("@TaxCatg", If(PURCHASE_TAXES, ""))
            If mblnIsChargeCowise Then
                mstrSQLCommand = mstrSQLCommand & " and PurchaseCharge.CompanyID=@CompanyID"
                cmdSQLCommand.Parameters.AddWithValue("@CompanyID", If(CompanyID, ""))
            End If
            ' AND binds tighter than OR, so the filter reads (ID <> header AND TaxCatg AND
            ' company) OR ID = @BasicCharge. The basic charge is returned whatever its tax
            ' category or company, and even when it is the header itself.
            mstrSQLCommand = mstrSQLCommand & " OR PurchaseCharge.PurchaseChargeID=@BasicCharge"
            cmdSQLCommand.Parameters.AddWithValue("@BasicCharge", If(BASIC_CHARGE, ""))
            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection
            End With
            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dtsComboFill, "ProductType")
            End If
            FillChargeDetailCombo = dtsComboFill
            dtsComboFill = Nothing

            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception
            dtsComboFill = Nothing
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex
        End Try
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If
        except = Nothing

    End Function
    ''' <summary>
    ''' Returns True when some formula whose header charge is in pstrChildList already lists
    ''' pstrParent as a base charge. Otherwise it returns False, the Boolean default, since it is
    ''' only ever assigned True.
    ''' </summary>
    Public Function CircularReferenceCheck(ByVal pstrParent As String, _
                ByVal pstrChildList As String) As Boolean

        Dim mstrSQLCommand As String
        Dim dbaDataBaseAccess As New DataBaseAccessSystem
        Dim cmdSQLCommand As New SqlCommand
        Dim adpSQLAdapter As New SqlDataAdapter
        Dim dstComponents As New DataSet
        Dim cnNew_DatabaseConnection As SqlConnection = dbaDataBaseAccess.dbConnection
        Dim except As Exception = Nothing

        Try
            mstrSQLCommand = "SELECT PurchaseChargeFormula.PurchaseChargeID,PurchaseCharge.Name as ParentName"
            mstrSQLCommand = mstrSQLCommand & " FROM PurchaseChargeFormulaBase INNER JOIN"
            mstrSQLCommand = mstrSQLCommand & " PurchaseChargeFormula ON PurchaseChargeFormulaBase.PurchaseChargeFormulaID = PurchaseChargeFormula.PurchaseChargeFormulaID INNER JOIN"
            mstrSQLCommand = mstrSQLCommand & " PurchaseCharge ON PurchaseChargeFormula.PurchaseChargeID = PurchaseCharge.PurchaseChargeID"
            mstrSQLCommand = mstrSQLCommand + " WHERE (PurchaseChargeFormulaBase.BasePurchaseChargeID = @Parent)"
            cmdSQLCommand.Parameters.AddWithValue("@Parent", If(pstrParent, ""))
            ' pstrChildList is spliced word for word inside IN (...), so it must already be a
            ' comma-separated list of SQL literals such as 'id1','id2'. An empty string yields "IN
            ' ()", which SQL Server rejects, and the error is rethrown as an ApplicationException.
            mstrSQLCommand = mstrSQLCommand + " AND (PurchaseChargeFormula.PurchaseChargeID IN (" + pstrChildList + "))"

            With cmdSQLCommand
                .CommandType = CommandType.Text
                .CommandText = mstrSQLCommand
                .Connection = cnNew_DatabaseConnection

            End With

            If Not IsNothing(cmdSQLCommand.Connection) Then
                adpSQLAdapter.SelectCommand = cmdSQLCommand
                adpSQLAdapter.Fill(dstComponents, "ProductType")
            End If
            ' Fill adds the result table even when no rows match, so Tables(0) exists and a count
            ' of 0 leaves the result False. If the fill was skipped, Tables(0) throws and that
            ' error is rethrown.
            If dstComponents.Tables(0).Rows.Count > 0 Then
                CircularReferenceCheck = True
            End If

            dstComponents = Nothing

            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing

        Catch ex As Exception

            dstComponents = Nothing
            cmdSQLCommand = Nothing
            adpSQLAdapter = Nothing
            except = ex

        End Try

        ' The connection is closed here on both paths, before any wrapped rethrow.
        If cnNew_DatabaseConnection.State = ConnectionState.Open Then
            cnNew_DatabaseConnection.Close()
        End If
        cnNew_DatabaseConnection = Nothing
        dbaDataBaseAccess = Nothing

        If Not except Is Nothing Then
            Throw New ApplicationException(except.Message & vbNewLine & TypeName(Me) & ":" & except.TargetSite.Name)
        End If

        except = Nothing

    End Function


End Class
