' Copies a bill of materials, with its nested stage, stage-product and alternate-product rows,
' into new rows with fresh IDs, and checks whether a BOM code or name is already stored.
' InsertData reads each level of the source BOM by its old ID and inserts a copy pointing at the
' new parent ID. Inside the same loop iteration it reads the level below that old row, so the copy
' keeps the source's tree shape. All reads and writes of one copy share one connection, one
' ReadCommitted transaction, and one reused SqlCommand and data adapter, and they are committed
' together at the end. Each method closes the connection it got from DataBaseAccessSystem and
' turns any failure into an ApplicationException that names the class and the failing method.
Option Explicit On
Option Strict Off

Imports System.Data.SqlClient
''' <summary>
''' Has no fields; each call builds its own DataBaseAccessSystem, connection and command, so calls
''' share no state.
''' </summary>
Public Class dsBOMCopy
    ''' <summary>
    ''' Looks for BOM rows whose Code matches StrCode. Returns True when at least one such row
    ''' exists and False when none does, so "ab-1" matches a stored "AB-1" and gives True.
    ''' </summary>
    Public Function IsCodeUnique(ByVal StrCode As String) As Boolean
        Dim SqlDtAdp As New SqlDataAdapter
        Dim DsAccess As DataBaseAccessSystem
        DsAccess = New DataBaseAccessSystem
        Dim ConnObj As SqlConnection = DsAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim rs As SqlDataReader = Nothing
        Dim ExObj As Exception = Nothing
        Try
            IsCodeUnique = False
            ' The rows are only tested with HasRows; no column values are read.
            Dim TxtSql As String = "Select * From BOM Where  Upper(Code) = @Code"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = TxtSql
                .Connection = ConnObj
                ' Upper on the column and UCase on the argument together make the match
                ' case-insensitive, and the value goes in as a parameter rather than into the SQL
                ' text.
                .Parameters.AddWithValue("@Code", UCase(StrCode))
            End With
            rs = sqlCmd.ExecuteReader(CommandBehavior.Default)
            If rs.HasRows Then
                IsCodeUnique = True
            Else
                IsCodeUnique = False
            End If
            rs.Close()
        Catch ex As Exception
            ' The result is set to True here, but the ApplicationException thrown after cleanup
            ' means no value reaches the caller on this path.
            IsCodeUnique = True
            ExObj = ex
        End Try
        ' This cleanup sits after the Try and the Catch swallows the error first, so the
        ' connection is closed in both outcomes before any rethrow.
        If ConnObj.State = ConnectionState.Open Then
            ConnObj.Close()
        End If
        ConnObj = Nothing
        DsAccess = Nothing
        If Not ExObj Is Nothing Then
            ' The new message is the original message, a line break, then "dsBOMCopy:" and the
            ' name of the method where the error was raised.
            Throw New ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
    End Function
    ''' <summary>
    ''' Same lookup and result rule as IsCodeUnique, but against the Name column; here StrCode
    ''' carries the name to compare.
    ''' </summary>
    Public Function IsNameUnique(ByVal StrCode As String) As Boolean
        Dim SqlDtAdp As New SqlDataAdapter
        Dim DsAccess As DataBaseAccessSystem
        DsAccess = New DataBaseAccessSystem
        Dim ConnObj As SqlConnection = DsAccess.dbConnection
        Dim sqlCmd As New SqlCommand
        Dim rs As SqlDataReader = Nothing
        Dim ExObj As Exception = Nothing
        Try
            IsNameUnique = False
            Dim TxtSql As String = "Select * From BOM Where  Upper(Name) = @Name"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = TxtSql
                .Connection = ConnObj
                .Parameters.AddWithValue("@Name", UCase(StrCode))
            End With
            rs = sqlCmd.ExecuteReader(CommandBehavior.Default)
            ' True means a BOM with this name already exists, whatever its case.
            If rs.HasRows Then
                IsNameUnique = True
            Else
                IsNameUnique = False
            End If
            rs.Close()
        Catch ex As Exception
            IsNameUnique = True
            ExObj = ex
        End Try
        If ConnObj.State = ConnectionState.Open Then
            ConnObj.Close()
        End If
        ConnObj = Nothing
        DsAccess = Nothing
        If Not ExObj Is Nothing Then
            Throw New ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
    End Function

    ''' <summary>
    ''' Copies the BOM whose BOMID is in the first row of DsInsert's Hdr table. The new header's
    ''' code, name, product, type, plant, yield, RnD fields and remark come from that Hdr row;
    ''' version, start and end dates and the variant flag come from the stored source row. Returns a
    ''' success message after commit; on failure it rolls back and throws.
    ''' </summary>
    Public Function InsertData(ByVal DsInsert As DataSet) As String
        Dim SqlDtAdp As New SqlDataAdapter
        Dim DsAccess As DataBaseAccessSystem
        Dim DsMiscellaneous As dsMiscelleanous
        DsAccess = New DataBaseAccessSystem
        DsMiscellaneous = New dsMiscelleanous
        Dim sqlCmd As New SqlCommand
        Dim ConnObj As SqlConnection
        ConnObj = DsAccess.dbConnection
        ' One transaction is opened up front and set on every command, so the new header and all
        ' its children are committed or rolled back as a unit.
        Dim SqlTran As SqlTransaction = ConnObj.BeginTransaction(IsolationLevel.ReadCommitted)
        Dim ExObj As Exception = Nothing
        Dim DsRes As New DataSet
        Try
            Dim HdrNewID As String = ""
            Dim BomStageNewID As String = ""
            Dim BomStageProductNewID As String = ""
            Dim BomStageAlternateProductNewID As String = ""
            ' Reads the stored source header; only its Version, StartDate, EndDate and isVariant
            ' feed the copy, the other values come from Hdr.
            Dim TxtSql As String = "Select * From BOM Where BOMID = @BOMID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = TxtSql
                .Connection = ConnObj
                .Transaction = SqlTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@BOMID", DsInsert.Tables("Hdr").Rows(0)("BOMID"))
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                SqlDtAdp.SelectCommand = sqlCmd
                SqlDtAdp.Fill(DsRes, "BOM")
            End If
            ' The header insert runs only when the source BOM row was found.
            If Not IsNothing(DsRes.Tables("BOM")) Then
                If DsRes.Tables("BOM").Rows.Count > 0 Then
                    ' GetNewID is given the same connection and transaction, so it runs inside the
                    ' copy's transaction.
                    HdrNewID = DsMiscellaneous.GetNewID(ConnObj, SqlTran)
                    ' The same SqlCommand is reused for every statement and names such as @BomID
                    ' and @ProductID recur, so the old parameters must be cleared before each
                    ' rebuild.
                    sqlCmd.Parameters.Clear()
                    TxtSql = ""
                    TxtSql = "INSERT INTO [Bom]([BomID], [ProductID], [BomTypeID], [PlantID], [Code], [Version],"
                    TxtSql &= " [Name], [StartDate], [EndDate], [StandardYeild], [RnDNumber], [RndDate],"
                    TxtSql &= " [Remark], [Status],[isVariant]) VALUES("
                    TxtSql &= "@BomID"
                    sqlCmd.Parameters.AddWithValue("@BomID", HdrNewID)
                    TxtSql &= ",@ProductID"
                    ' Blank or whitespace-only IDs are stored as NULL rather than as an empty
                    ' string: "  " trims to "" and becomes DBNull, while " P1 " is stored as "P1".
                    sqlCmd.Parameters.AddWithValue("@ProductID", IIf(Trim(DsInsert.Tables("Hdr").Rows(0)("ProductID")) = "", DBNull.Value, Trim(DsInsert.Tables("Hdr").Rows(0)("ProductID"))))
                    TxtSql &= ",@BomTypeID"
                    sqlCmd.Parameters.AddWithValue("@BomTypeID", IIf(Trim(DsInsert.Tables("Hdr").Rows(0)("BomTypeID")) = "", DBNull.Value, Trim(DsInsert.Tables("Hdr").Rows(0)("BomTypeID"))))
                    TxtSql &= ",@PlantID"
                    sqlCmd.Parameters.AddWithValue("@PlantID", IIf(Trim(DsInsert.Tables("Hdr").Rows(0)("PlantID")) = "", DBNull.Value, Trim(DsInsert.Tables("Hdr").Rows(0)("PlantID"))))
                    TxtSql &= ",@Code"
                    ' The code and name come from Hdr, so the copy can carry a different code and
                    ' name from its source.
                    sqlCmd.Parameters.AddWithValue("@Code", Trim(DsInsert.Tables("Hdr").Rows(0)("BomCode")))
                    TxtSql &= ",@Version"
                    sqlCmd.Parameters.AddWithValue("@Version", DsRes.Tables("BOM").Rows(0)("Version"))
                    TxtSql &= ",@Name"
                    sqlCmd.Parameters.AddWithValue("@Name", Trim(DsInsert.Tables("Hdr").Rows(0)("BomName")))
                    TxtSql &= ",@StartDate"
                    ' Only the date part is kept, so a stored value with a time of day is sent as
                    ' midnight of that day; CObj lets If choose between a Date and DBNull.Value.
                    sqlCmd.Parameters.AddWithValue("@StartDate", If(Not IsDBNull(DsRes.Tables("BOM").Rows(0)("StartDate")), CObj(CDate(DsRes.Tables("BOM").Rows(0)("StartDate")).Date), DBNull.Value))
                    TxtSql &= ",@EndDate"
                    If Not IsDBNull(DsRes.Tables("BOM").Rows(0)("EndDate")) Then
                        sqlCmd.Parameters.AddWithValue("@EndDate", CDate(DsRes.Tables("BOM").Rows(0)("EndDate")).Date)
                    Else
                        sqlCmd.Parameters.AddWithValue("@EndDate", DBNull.Value)
                    End If
                    TxtSql &= ",@StandardYeild"
                    ' Val reads the leading number of the value, so "95.5" becomes 95.5 and text
                    ' with no leading digits becomes 0.
                    sqlCmd.Parameters.AddWithValue("@StandardYeild", Val(DsInsert.Tables("Hdr").Rows(0)("StandardYeild")))
                    TxtSql &= ",@RnDNumber"
                    sqlCmd.Parameters.AddWithValue("@RnDNumber", If(IsDBNull(DsInsert.Tables("Hdr").Rows(0)("RnDNumber")), DBNull.Value, CObj(Trim(DsInsert.Tables("Hdr").Rows(0)("RnDNumber")))))
                    TxtSql &= ",@RndDate"
                    If Not IsDBNull(DsInsert.Tables("Hdr").Rows(0)("RndDate")) Then
                        sqlCmd.Parameters.AddWithValue("@RndDate", CDate(DsInsert.Tables("Hdr").Rows(0)("RndDate")).Date)
                    Else
                        sqlCmd.Parameters.AddWithValue("@RndDate", DBNull.Value)
                    End If
                    TxtSql &= ",@Remark"
                    sqlCmd.Parameters.AddWithValue("@Remark", Trim(DsInsert.Tables("Hdr").Rows(0)("Remarks")))
                    ' Status is written as the literal 'Active' without a parameter, so every copy
                    ' starts active whatever the source's status.
                    TxtSql &= ",'Active'"
                    TxtSql &= ",@isVariant"
                    ' The source's boolean flag is stored as 1 or 0.
                    sqlCmd.Parameters.AddWithValue("@isVariant", IIf(DsRes.Tables("BOM").Rows(0)("isVariant"), 1, 0))
                    TxtSql &= ")"
                    With sqlCmd
                        .Connection = ConnObj
                        .CommandType = CommandType.Text
                        .CommandText = TxtSql
                        .Transaction = SqlTran
                        .ExecuteNonQuery()
                    End With
                End If
            End If
            TxtSql = ""
            ' IDs are cast to varchar(50) so they come back as strings, which the Trim calls and
            ' the quoted RowFilter comparisons below work on.
            TxtSql = "select cast(BomStageID as varchar(50)) as BomStageID ,cast(BomID as varchar(50)) as BomID,"
            TxtSql &= " cast(StageID as varchar(50)) as StageID ,StageOrder,cast(ProductID as varchar(50)) as ProductID,"
            TxtSql &= " StageInQty, StageOutQty, StageYeild, CycleTime, Remark, fillvolume, StandardPotency "
            TxtSql &= " From BOMStage Where BOMID = @BOMID"
            With sqlCmd
                .CommandType = CommandType.Text
                .CommandText = TxtSql
                .Connection = ConnObj
                .Transaction = SqlTran
                .Parameters.Clear()
                .Parameters.AddWithValue("@BOMID", DsInsert.Tables("Hdr").Rows(0)("BOMID"))
            End With
            If Not IsNothing(sqlCmd.Connection) Then
                SqlDtAdp.SelectCommand = sqlCmd
                ' Fill adds the stage rows as a BOMStage table in DsRes, next to the BOM table
                ' already there.
                SqlDtAdp.Fill(DsRes, "BOMStage")
            End If
            If Not IsNothing(DsRes.Tables("BOMStage")) Then
                If DsRes.Tables("BOMStage").Rows.Count > 0 Then
                    DsRes.Tables("BOMStage").DefaultView.RowFilter = ""
                    ' The view, indexed by Rc below, lists the source stages for this BOMID; each
                    ' one produces one new BomStage row.
                    DsRes.Tables("BOMStage").DefaultView.RowFilter = "BOMID ='" & DsInsert.Tables("Hdr").Rows(0)("BOMID") & "'"
                    If DsRes.Tables("BOMStage").DefaultView.Count > 0 Then
                        For Rc As Integer = 0 To DsRes.Tables("BOMStage").DefaultView.Count - 1
                            ' A fresh ID for each stage is kept in BomStageNewID so that the
                            ' stage-product copies made in this same iteration point to it.
                            BomStageNewID = DsMiscellaneous.GetNewID(ConnObj, SqlTran)
                            sqlCmd.Parameters.Clear()
                            TxtSql = ""
                            TxtSql = "INSERT INTO [BomStage]([BomStageID], [BomID], [StageID], [StageOrder],"
                            TxtSql &= " [ProductID], [StageInQty], [StageOutQty], [StageYeild], [CycleTime],"
                            TxtSql &= " [Remark],[FillVolume],[StandardPotency]) VALUES ("
                            TxtSql &= " @BomStageID"
                            sqlCmd.Parameters.AddWithValue("@BomStageID", BomStageNewID)
                            TxtSql &= ",@BomID"
                            ' Links the new stage to the new header, not to the source BOM.
                            sqlCmd.Parameters.AddWithValue("@BomID", HdrNewID)
                            TxtSql &= ",@StageID"
                            sqlCmd.Parameters.AddWithValue("@StageID", IIf(Trim(DsRes.Tables("BOMStage").DefaultView(Rc)("StageID")) = "", DBNull.Value, Trim(DsRes.Tables("BOMStage").Rows(Rc)("StageID"))))
                            TxtSql &= ",@StageOrder"
                            sqlCmd.Parameters.AddWithValue("@StageOrder", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("StageOrder")))
                            ' The stage's ProductID is written as a literal NULL, so copied stages
                            ' never carry the source stage's product.
                            TxtSql &= ",Null"
                            TxtSql &= ",@StageInQty"
                            If Not IsDBNull(DsRes.Tables("BOMStage").DefaultView(Rc)("StageInQty")) Then
                                sqlCmd.Parameters.AddWithValue("@StageInQty", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("StageInQty")))
                            Else
                                sqlCmd.Parameters.AddWithValue("@StageInQty", DBNull.Value)
                            End If
                            TxtSql &= ",@StageOutQty"
                            If Not IsDBNull(DsRes.Tables("BOMStage").DefaultView(Rc)("StageOutQty")) Then
                                sqlCmd.Parameters.AddWithValue("@StageOutQty", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("StageOutQty")))
                            Else
                                sqlCmd.Parameters.AddWithValue("@StageOutQty", DBNull.Value)
                            End If
                            TxtSql &= ",@StageYeild"
                            sqlCmd.Parameters.AddWithValue("@StageYeild", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("StageYeild")))
                            TxtSql &= ",@CycleTime"
                            sqlCmd.Parameters.AddWithValue("@CycleTime", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("CycleTime")))
                            TxtSql &= ",@Remark"
                            ' Appending "" turns a DBNull remark into an empty string, so Remark
                            ' is never NULL in the copy.
                            sqlCmd.Parameters.AddWithValue("@Remark", DsRes.Tables("BOMStage").DefaultView(Rc).Item("Remark") & "")
                            TxtSql &= ",@FillVolume"
                            ' StageYeild and CycleTime always go through Val, but FillVolume and
                            ' StandardPotency stay NULL when the source value is NULL.
                            If IsDBNull(DsRes.Tables("BOMStage").DefaultView(Rc)("FillVolume")) Then
                                sqlCmd.Parameters.AddWithValue("@FillVolume", DBNull.Value)
                            Else
                                sqlCmd.Parameters.AddWithValue("@FillVolume", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("FillVolume")))
                            End If
                            TxtSql &= ",@StandardPotency"
                            If IsDBNull(DsRes.Tables("BOMStage").DefaultView(Rc)("StandardPotency")) Then
                                sqlCmd.Parameters.AddWithValue("@StandardPotency", DBNull.Value)
                            Else
                                sqlCmd.Parameters.AddWithValue("@StandardPotency", Val(DsRes.Tables("BOMStage").DefaultView(Rc)("StandardPotency")))
                            End If

                            TxtSql &= ")"
                            With sqlCmd
                                .Connection = ConnObj
                                .CommandType = CommandType.Text
                                .CommandText = TxtSql
                                .Transaction = SqlTran
                                .ExecuteNonQuery()
                            End With
                            TxtSql = ""
                            ' Reads the products of the source stage just copied, keyed by its old
                            ' BOMStageID, while BomStageNewID holds the new parent for the
                            ' inserts.
                            TxtSql = " select cast(BomStageProductID as varchar(50)) as BomStageProductID,cast(BomStageID as varchar(50)) as BomStageID,"
                            TxtSql &= " MovementType,cast(ProductID as varchar(50)) as ProductID,cast(StandardID as varchar(50)) as StandardID, "
                            TxtSql &= " ExplosionOrder,Quantity,cast(FormulaID as varchar(50)) as FormulaID,IsMain,IngredientState, IsReqQCCal,AdjustedFrom,Stages, isBuffercalc "
                            TxtSql &= " From BOMStageProduct Where BOMStageID = @BOMStageID"
                            With sqlCmd
                                .CommandType = CommandType.Text
                                .CommandText = TxtSql
                                .Connection = ConnObj
                                .Transaction = SqlTran
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@BOMStageID", DsRes.Tables("BOMStage").Rows(Rc)("BOMStageID"))
                            End With
                            If Not IsNothing(sqlCmd.Connection) Then
                                SqlDtAdp.SelectCommand = sqlCmd
                                ' Each stage iteration fills the same BOMStageProduct table, so
                                ' its rows build up across stages, and the RowFilter below narrows
                                ' the view to the current stage. If stage A has 3 products and
                                ' stage B has 2, then after B's fill the table holds 5 rows and
                                ' the view shows 2.
                                SqlDtAdp.Fill(DsRes, "BOMStageProduct")
                            End If
                            If Not IsNothing(DsRes.Tables("BOMStageProduct")) Then
                                If DsRes.Tables("BOMStageProduct").Rows.Count > 0 Then
                                    DsRes.Tables("BOMStageProduct").DefaultView.RowFilter = ""
                                    DsRes.Tables("BOMStageProduct").DefaultView.RowFilter = "BOMStageID='" & DsRes.Tables("BOMStage").Rows(Rc)("BOMStageID") & "'"
                                    If DsRes.Tables("BOMStageProduct").DefaultView.Count > 0 Then
                                        For Rp As Integer = 0 To DsRes.Tables("BOMStageProduct").DefaultView.Count - 1
                                            BomStageProductNewID = DsMiscellaneous.GetNewID(ConnObj, SqlTran)
                                            sqlCmd.Parameters.Clear()
                                            TxtSql = ""
                                            TxtSql = "INSERT INTO [BomStageProduct]([BomStageProductID], [BomStageID],"
                                            TxtSql &= " [MovementType], [ProductID], [StandardID], [ExplosionOrder],"
                                            TxtSql &= " [Quantity], [FormulaID], [IsMain], [IngredientState],[IsReqQCCal], [AdjustedFrom],[Stages],[isBuffercalc]) VALUES ("
                                            TxtSql &= " @BomStageProductID"
                                            sqlCmd.Parameters.AddWithValue("@BomStageProductID", BomStageProductNewID)
                                            TxtSql &= ",@BomStageID"
                                            ' Each copied product is linked to the new stage ID
                                            ' from the enclosing loop.
                                            sqlCmd.Parameters.AddWithValue("@BomStageID", BomStageNewID)
                                            TxtSql &= ",@MovementType"
                                            sqlCmd.Parameters.AddWithValue("@MovementType", IIf(Trim(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("MovementType")) = "", DBNull.Value, Trim(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("MovementType"))))
                                            TxtSql &= ",@ProductID"
                                            sqlCmd.Parameters.AddWithValue("@ProductID", IIf(Trim(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("ProductID")) = "", DBNull.Value, Trim(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("ProductID"))))
                                            TxtSql &= ",@StandardID"
                                            sqlCmd.Parameters.AddWithValue("@StandardID", DsRes.Tables("BOMStageProduct").DefaultView(Rp)("StandardID"))
                                            TxtSql &= ",@ExplosionOrder"
                                            sqlCmd.Parameters.AddWithValue("@ExplosionOrder", Val(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("ExplosionOrder")))
                                            TxtSql &= ",@Quantity"
                                            sqlCmd.Parameters.AddWithValue("@Quantity", Val(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("Quantity")))
                                            TxtSql &= ",@FormulaID"
                                            sqlCmd.Parameters.AddWithValue("@FormulaID", DsRes.Tables("BOMStageProduct").DefaultView(Rp)("FormulaID"))
                                            TxtSql &= ",@IsMain"
                                            ' IsMain, IsReqQCCal, AdjustedFrom and isBuffercalc
                                            ' are stored as 1 or 0. StandardID, FormulaID,
                                            ' IngredientState and Stages are passed through
                                            ' unchanged.
                                            sqlCmd.Parameters.AddWithValue("@IsMain", IIf(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("IsMain"), 1, 0))
                                            TxtSql &= ",@IngredientState"
                                            sqlCmd.Parameters.AddWithValue("@IngredientState", DsRes.Tables("BOMStageProduct").DefaultView(Rp)("IngredientState"))
                                            TxtSql &= ",@IsReqQCCal"
                                            sqlCmd.Parameters.AddWithValue("@IsReqQCCal", IIf(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("IsReqQCCal"), 1, 0))
                                            TxtSql &= ",@AdjustedFrom"
                                            sqlCmd.Parameters.AddWithValue("@AdjustedFrom", IIf(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("AdjustedFrom"), 1, 0))
                                            TxtSql &= ",@Stages"
                                            sqlCmd.Parameters.AddWithValue("@Stages", DsRes.Tables("BOMStageProduct").DefaultView(Rp)("Stages"))
                                            TxtSql &= ",@isBuffercalc"
                                            sqlCmd.Parameters.AddWithValue("@isBuffercalc", IIf(DsRes.Tables("BOMStageProduct").DefaultView(Rp)("isBuffercalc"), 1, 0))
                                            TxtSql &= ")"
                                            With sqlCmd
                                                .Connection = ConnObj
                                                .CommandType = CommandType.Text
                                                .CommandText = TxtSql
                                                .Transaction = SqlTran
                                                .ExecuteNonQuery()
                                            End With
                                            TxtSql = ""
                                            ' Reads the alternates of the source product by its
                                            ' old ID. This runs after the product insert, so
                                            ' BomStageProductNewID already holds the new parent
                                            ' ID.
                                            TxtSql = "select cast(BomStageAlternateProductID as varchar(50)) as BomStageAlternateProductID,"
                                            TxtSql &= " cast(BomStageProductID as varchar(50)) as BomStageProductID,cast(ProductID as varchar(50)) as ProductID,"
                                            TxtSql &= " cast(StandardID as varchar(50)) as StandardID,Quantity,Priority"
                                            TxtSql &= " From BOMStageAlternateProduct Where BOMStageProductID = @BOMStageProductID"
                                            With sqlCmd
                                                .CommandType = CommandType.Text
                                                .CommandText = TxtSql
                                                .Connection = ConnObj
                                                .Transaction = SqlTran
                                                .Parameters.Clear()
                                                .Parameters.AddWithValue("@BOMStageProductID", DsRes.Tables("BOMStageProduct").DefaultView(Rp)("BomStageProductID"))
                                            End With
                                            If Not IsNothing(sqlCmd.Connection) Then
                                                SqlDtAdp.SelectCommand = sqlCmd
                                                ' Like BOMStageProduct, the AltProduct table keeps
                                                ' growing across iterations, so only the RowFilter
                                                ' by source BomStageProductID limits this loop to
                                                ' the current product's alternates.
                                                SqlDtAdp.Fill(DsRes, "AltProduct")
                                            End If
                                            If Not IsNothing(DsRes.Tables("AltProduct")) Then
                                                If DsRes.Tables("AltProduct").Rows.Count > 0 Then
                                                    DsRes.Tables("AltProduct").DefaultView.RowFilter = ""
                                                    DsRes.Tables("AltProduct").DefaultView.RowFilter = "BOMStageProductID='" & DsRes.Tables("BOMStageProduct").DefaultView(Rp)("BomStageProductID") & "'"
                                                    If DsRes.Tables("AltProduct").DefaultView.Count > 0 Then
                                                        For Cp As Integer = 0 To DsRes.Tables("AltProduct").DefaultView.Count - 1
                                                            ' Each alternate gets its own new ID and points at
                                                            ' the new stage product; product, standard, quantity
                                                            ' and priority are copied.
                                                            BomStageAlternateProductNewID = DsMiscellaneous.GetNewID(ConnObj, SqlTran)
                                                            sqlCmd.Parameters.Clear()
                                                            TxtSql = ""
                                                            TxtSql = "INSERT INTO [BOMStageAlternateProduct]([BomStageAlternateProductID], [BomStageProductID],"
                                                            TxtSql &= " [ProductID], [StandardID], [Quantity], [Priority]) VALUES("
                                                            TxtSql &= "@BomStageAlternateProductID"
                                                            sqlCmd.Parameters.AddWithValue("@BomStageAlternateProductID", BomStageAlternateProductNewID)
                                                            TxtSql &= ",@BomStageProductID"
                                                            sqlCmd.Parameters.AddWithValue("@BomStageProductID", BomStageProductNewID)
                                                            TxtSql &= ",@ProductID"
                                                            sqlCmd.Parameters.AddWithValue("@ProductID", IIf(Trim(DsRes.Tables("AltProduct").DefaultView(Cp)("ProductID")) = "", DBNull.Value, Trim(DsRes.Tables("AltProduct").DefaultView(Cp)("ProductID"))))
                                                            TxtSql &= ",@StandardID"
                                                            sqlCmd.Parameters.AddWithValue("@StandardID", IIf(Trim(DsRes.Tables("AltProduct").DefaultView(Cp)("StandardID")) = "", DBNull.Value, Trim(DsRes.Tables("AltProduct").DefaultView(Cp)("StandardID"))))
                                                            TxtSql &= ",@Quantity"
                                                            sqlCmd.Parameters.AddWithValue("@Quantity", Val(DsRes.Tables("AltProduct").DefaultView(Cp)("Quantity")))
                                                            TxtSql &= ",@Priority"
                                                            sqlCmd.Parameters.AddWithValue("@Priority", Val(DsRes.Tables("AltProduct").DefaultView(Cp)("Priority")))
                                                            TxtSql &= ")"
                                                            With sqlCmd
                                                                .Connection = ConnObj
                                                                .CommandType = CommandType.Text
                                                                .CommandText = TxtSql
                                                                .Transaction = SqlTran
                                                                .ExecuteNonQuery()
                                                            End With
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Commit is reached only after every level has been copied; any earlier failure jumps
            ' to the Catch with nothing committed.
            SqlTran.Commit()
            ' The message uses the BomCode from Hdr, which is the code given to the new copy.
            InsertData = "BOM Code: " & DsInsert.Tables("Hdr").Rows(0)("BomCode") & " Copyed Successfully"
        Catch ex As Exception
            ' Callers do not receive this text, because the method throws after cleanup.
            InsertData = "ERROR : " & ex.Message
            ExObj = ex
            Try
                ' Rollback has its own Try so that a failing rollback cannot replace the original
                ' exception, which is rethrown below.
                SqlTran.Rollback()
            Catch
            End Try
        End Try
        ' Runs on both the success and the failure path, so the connection is closed before any
        ' rethrow.
        If ConnObj.State = ConnectionState.Open Then
            ConnObj.Close()
        End If
        ConnObj = Nothing
        DsAccess = Nothing
        If Not ExObj Is Nothing Then
            ' Same message format as the lookups: the original message, a line break, then
            ' "dsBOMCopy:" and the failing method's name.
            Throw New ApplicationException(ExObj.Message & vbCrLf & TypeName(Me) & ":" & ExObj.TargetSite.Name)
        End If
        ExObj = Nothing
    End Function
End Class
