''' <summary>
''' Moves the open accounting period forward in comMonthMstr and comYearMstr for a location and
''' module; LOCKED = 'N' marks a period as open. CheckDate reads the open period and returns either
''' a prompt to confirm a month close or a message naming the date to log in with. ChangeMonth then
''' locks the open period and unlocks the next one. When the next period number would pass 12, it
''' moves the year forward instead. GetMonthsDetails, FillLoc and FillYear supply lists of periods,
''' locations and years, and updateData writes edited LOCKED flags back by YearPeriodID. Each method
''' opens its own connection, closes it after the Try, and rethrows any failure as an
''' ApplicationException with the class and method names.
''' </summary>
Public Class dsMonthClose
    ''' <summary>
    ''' Builds a message from the first unlocked period (lowest PERIODID) matching the module,
    ''' location, year and year-period. If that period's Upto_Date equals the login date, the
    ''' message asks for confirmation of a month close and names the period. Otherwise it says the
    ''' login date is not the last day and names Upto_Date. Both values are compared in full,
    ''' including any time part.
    ''' </summary>
    Public Function CheckDate(ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date, ByVal gstrYearPeriodID As String) As String
        Dim StrSql As String = ""
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDadapter As New SqlClient.SqlDataAdapter
        Dim StrMsg As String = ""
        Try

            StrSql = "SELECT distinct comMonthMstr.NAME, cast(comMonthMstr.YearPeriodID as varchar(50)) as YearPeriodID ,"
            StrSql = StrSql & " comMonthMstr.FROMDATE, comMonthMstr.UPTO_DATE, comMonthMstr.PERIODID, "
            StrSql = StrSql & " cast(comMonthMstr.YearPK as varchar(50)) as YearPK FROM comMonthMstr"
            StrSql = StrSql & " INNER JOIN comYearMstr ON  comMonthMstr.YearPK = comYearMstr.YearPK  "
            StrSql = StrSql & " where (comMonthMstr.LOCKED = 'N')  AND (comMonthMstr.ModuleID = @ModuleID) "
            StrSql = StrSql & " AND  (comMonthMstr.LocationID = @LocationID) "
            StrSql = StrSql & " AND  (comMonthMstr.YearPK  = @YearPK) and (comMonthMstr.YearPeriodID = @YearPeriodID) ORDER BY comMonthMstr.PERIODID "


            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Parameters.AddWithValue("@ModuleID", If(gStrModuleID, ""))
                .Parameters.AddWithValue("@LocationID", If(gstrLocationID, ""))
                .Parameters.AddWithValue("@YearPK", If(gstrYearID, ""))
                .Parameters.AddWithValue("@YearPeriodID", If(gstrYearPeriodID, ""))
            End With
            ObjDadapter.SelectCommand = objCmd
            ObjDadapter.Fill(ds, "CheckMonthClose")

            ' With no matching unlocked period, Rows(0) throws. The catch sets "Error", but the
            ' exception is rethrown below, so the caller sees the exception and not that string.
            If ds.Tables("CheckMonthClose").Rows(0)("Upto_Date") = gdtLoginDate Then
                StrMsg = "Do you want to do a month close operation? This would change the current month " & ds.Tables("CheckMonthClose").Rows(0)("name") & " to the next month"
            Else
                StrMsg = "Sorry " & gdtLoginDate & " is not the last day of this accounting month. Please login again with the date  " & ds.Tables("CheckMonthClose").Rows(0)("Upto_Date") & ""
            End If
            CheckDate = StrMsg
        Catch Ex2 As Exception
            CheckDate = "Error"
            ds = Nothing
            ex = Ex2
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        ds = Nothing
        ObjDadapter = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Inside one transaction, closes the open period for a location, year and module and opens the
    ''' next one. At the end of a year it also moves the year lock forward. It returns a success or
    ''' refusal message, and any SQL failure rolls everything back and is rethrown.
    ''' </summary>
    Public Function ChangeMonth(ByVal gstrCompanyID As String, ByVal gStrModuleID As String, ByVal gstrLocationID As String, ByVal gstrYearID As String, ByVal gdtLoginDate As Date) As String
        Dim StrSql As String = ""
        Dim ex As Exception = Nothing

        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objTran As SqlClient.SqlTransaction = objCon.BeginTransaction
        Dim intPeriodid As Integer
        Dim objCmd As New SqlClient.SqlCommand
        Try
            ' One command carries the transaction and the three key parameters for every statement
            ' below; only CommandText changes. @NextYearID is added later, and only on the
            ' year-end path.
            With objCmd
                StrSql = ""
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Transaction = objTran
                .Parameters.AddWithValue("@LocationID", If(gstrLocationID, ""))
                .Parameters.AddWithValue("@YearPK", If(gstrYearID, ""))
                .Parameters.AddWithValue("@ModuleID", If(gStrModuleID, ""))
            End With
            StrSql = " select periodID + 1 from commonthmstr where LocationID = @LocationID" & _
                                   " AND  comMonthMstr.YearPK  = @YearPK" & _
                                   " AND comMonthMstr.ModuleID = @ModuleID and locked = 'N'"

            objCmd.CommandText = StrSql

            ' ExecuteScalar returns the next period number taken from the first unlocked row. If
            ' no row is unlocked it returns Nothing, which converts to 0, so the month path runs.
            intPeriodid = objCmd.ExecuteScalar

            ' For example, open period 5 gives 6 and takes this path, while open period 12 gives
            ' 13 and takes the year-end path.
            If intPeriodid <= 12 Then
                ' Locking must come first. This statement locks every unlocked row of the year, so
                ' if it ran after the next statement it would relock the period just opened. With
                ' period 5 open, 5 is locked here and then 6 is unlocked.
                StrSql = " update commonthmstr set locked = 'Y' where LocationID = @LocationID" & _
                                      " AND  comMonthMstr.YearPK  = @YearPK" & _
                                     " AND comMonthMstr.ModuleID = @ModuleID and locked = 'N'"
                objCmd.CommandText = StrSql
                objCmd.ExecuteNonQuery()

                ' The next period number is joined into the text, and only the row of this same
                ' year with that number is reopened.
                StrSql = " update commonthmstr set locked = 'N' where LocationID = @LocationID" & _
                                     " AND  comMonthMstr.YearPK  = @YearPK" & _
                                     " AND comMonthMstr.ModuleID = @ModuleID and periodid = '" & intPeriodid & "'"

                objCmd.CommandText = StrSql
                objCmd.ExecuteNonQuery()

                objTran.Commit()

                ChangeMonth = "Month end applied Successfully. Please log in with the next accounting month the next time"
            Else

                ' The next year number is the YearID of the first unlocked month row plus one; for
                ' example, 3 gives 4.
                StrSql = " select YearID + 1 from commonthmstr where LocationID = @LocationID" & _
                                       " AND  comMonthMstr.YearPK  = @YearPK" & _
                                       " AND comMonthMstr.ModuleID = @ModuleID and locked = 'N'"

                objCmd.CommandText = StrSql

                Dim intYearid As Integer

                intYearid = objCmd.ExecuteScalar

                ' The year end goes ahead only when the next year's year row and period 1 exist.
                StrSql = " select case when exists (select 1 from comYearMstr where LocationID = @LocationID" & _
                                " AND comYearMstr.ModuleID = @ModuleID and yearid = @NextYearID)" & _
                                " and exists (select 1 from commonthmstr where periodid = '1' and LocationID = @LocationID" & _
                                " AND comMonthMstr.ModuleID = @ModuleID and yearid = @NextYearID) then 1 else 0 end"
                objCmd.CommandText = StrSql
                objCmd.Parameters.AddWithValue("@NextYearID", intYearid)
                ' This check runs before any write, so a refused year end leaves both tables as
                ' they were, and the rollback below only ends the transaction.
                Dim intNextYearFound As Integer = objCmd.ExecuteScalar

                If intNextYearFound = 1 Then

                    ' The two year-level statements filter only by location and module, not
                    ' YearPK. Every unlocked year of that location and module is locked, and then
                    ' only the year with the next number is unlocked.
                    StrSql = " update comYearMstr set locked = 'Y' where LocationID = @LocationID" & _
                                    " AND comYearMstr.ModuleID = @ModuleID and locked = 'N'"

                    objCmd.CommandText = StrSql
                    objCmd.ExecuteNonQuery()

                    StrSql = " update comYearMstr set locked = 'N' where LocationID = @LocationID" & _
                                    " AND comYearMstr.ModuleID = @ModuleID and yearid = " & intYearid & ""
                    objCmd.CommandText = StrSql
                    objCmd.ExecuteNonQuery()


                    ' Locks the open months of the current YearPK, closing the last period of the
                    ' old year.
                    StrSql = " update commonthmstr set locked = 'Y' where LocationID = @LocationID" & _
                                           " AND  comMonthMstr.YearPK  = @YearPK" & _
                                           " AND comMonthMstr.ModuleID = @ModuleID and locked = 'N' "
                    objCmd.CommandText = StrSql
                    objCmd.ExecuteNonQuery()

                    ' Period 1 of the next year is found by yearid rather than YearPK, because
                    ' only the next year number is known at this point.
                    StrSql = " update commonthmstr set locked = 'N' where periodid = '1' and LocationID = @LocationID" & _
                                         " AND comMonthMstr.ModuleID = @ModuleID and yearid = " & intYearid & ""


                    objCmd.CommandText = StrSql
                    objCmd.ExecuteNonQuery()
                    objTran.Commit()

                    ChangeMonth = "Month end and Year end applied Successfully. Please log in with the next accounting year the next time"
                Else

                    objTran.Rollback()
                    ChangeMonth = "Sorry we have no more accounting periods after this year"
                End If
            End If

        Catch Ex1 As Exception
            ' Undoes every lock change made in this call, so after a failure the previous open
            ' period stays open.
            objTran.Rollback()
            ChangeMonth = "Error"
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objTran = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
        ex = Nothing
    End Function
    ''' <summary>
    ''' Lists the periods of comMonthMstr for one location and year, by module and PERIODID, with
    ''' their LOCKED state. updateData takes the table back.
    ''' </summary>
    Public Function GetMonthsDetails(ByVal strLocationID As String, ByVal strYearID As String) As DataSet
        Dim StrSql As String = ""
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDadapter As New SqlClient.SqlDataAdapter
        Try
            ' YearPeriodID and ModuleID are cast to strings. YearPeriodID is the key updateData
            ' uses to write each row's LOCKED flag back.
            StrSql = "SELECT cast(comMonthMstr.YearPeriodID as varchar(50)) as YearPeriodID, cast(comMonthMstr.ModuleID as varchar(50)) as ModuleID,"
            StrSql = StrSql & " comMonthMstr.NAME, comMonthMstr.FROMDATE, comMonthMstr.UPTO_DATE, comMonthMstr.PERIODID, comMonthMstr.LOCKED FROM comMonthMstr"
            StrSql = StrSql & " where (comMonthMstr.LocationID = @LocationID) AND (comMonthMstr.YearPK = @YearPK)"
            StrSql = StrSql & " ORDER BY comMonthMstr.ModuleID, comMonthMstr.PERIODID"
            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = StrSql
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@YearPK", If(strYearID, ""))
            End With
            ObjDadapter.SelectCommand = objCmd
            ObjDadapter.Fill(ds, "MonthDetails")
            GetMonthsDetails = ds
        Catch Ex2 As Exception
            ds = Nothing
            ex = Ex2
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        ObjDadapter = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
    End Function
    ''' <summary>
    ''' Returns the location of comLocMstr that has both the given LocationID and Code.
    ''' </summary>
    Public Function FillLoc(ByVal strLocationID As String, ByVal StrLocCode As String) As DataSet
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDadapter As New SqlClient.SqlDataAdapter
        Try
            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                ' Both LocationID and Code must match, so a code that belongs to another location
                ' gives an empty Location table rather than an error.
                .CommandText = "SELECT cast(LocationID as varchar(50)) as LocationID, Code, Name FROM comLocMstr where LocationID = @LocationID AND Code = @LocCode"
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
                .Parameters.AddWithValue("@LocCode", If(StrLocCode, ""))
            End With
            ObjDadapter.SelectCommand = objCmd
            ObjDadapter.Fill(ds, "Location")
            FillLoc = ds
        Catch Ex2 As Exception
            ds = Nothing
            ex = Ex2
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        ObjDadapter = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
    End Function
    ''' <summary>
    ''' Lists the years of comYearMstr for one location, by YearID.
    ''' </summary>
    Public Function FillYear(ByVal strLocationID As String) As DataSet
        Dim ds As New DataSet
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objCmd As New SqlClient.SqlCommand
        Dim ObjDadapter As New SqlClient.SqlDataAdapter
        Try
            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                ' Returns YearPK and ModuleID as strings, with YearID, Name and LOCKED, in table
                ' Year. Years of every module of the location are included.
                .CommandText = "SELECT cast(YearPK as varchar(50)) as YearPK, cast(ModuleID as varchar(50)) as ModuleID, YearID, Name, LOCKED FROM comYearMstr where LocationID = @LocationID ORDER BY YearID"
                .Parameters.AddWithValue("@LocationID", If(strLocationID, ""))
            End With
            ObjDadapter.SelectCommand = objCmd
            ObjDadapter.Fill(ds, "Year")
            FillYear = ds
        Catch Ex2 As Exception
            ds = Nothing
            ex = Ex2
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        ObjDadapter = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
    End Function
    ''' <summary>
    ''' Writes back the LOCKED state of each period in the table (as GetMonthsDetails gives it), keyed
    ''' by YearPeriodID, all inside one transaction.
    ''' </summary>
    Public Function updateData(ByVal dsMonthClosing As DataTable) As String
        Dim ex As Exception = Nothing
        Dim ObjDatabase As New DataBaseAccessSystem
        Dim objCon As SqlClient.SqlConnection = ObjDatabase.dbConnection
        Dim objTran As SqlClient.SqlTransaction = objCon.BeginTransaction
        Dim objCmd As New SqlClient.SqlCommand
        Dim dr As DataRow
        Try
            With objCmd
                .Connection = objCon
                .CommandType = CommandType.Text
                .CommandText = " update comMonthMstr set LOCKED = @Locked where YearPeriodID = @YearPeriodID"
                .Transaction = objTran
            End With
            For Each dr In dsMonthClosing.Rows
                ' Parameters are cleared and added again for each row, so each execution carries
                ' only that row's values. Appending "" turns DBNull into an empty string.
                objCmd.Parameters.Clear()
                objCmd.Parameters.AddWithValue("@Locked", dr("LOCKED") & "")
                objCmd.Parameters.AddWithValue("@YearPeriodID", dr("YearPeriodID") & "")
                objCmd.ExecuteNonQuery()
            Next
            ' There is only one commit, after the loop, so a failure on any row also rolls back
            ' every earlier row.
            objTran.Commit()
            updateData = "Saved Successfully"
        Catch Ex1 As Exception
            objTran.Rollback()
            updateData = "Error"
            ex = Ex1
        End Try
        If objCon.State = ConnectionState.Open Then objCon.Close()
        objCon = Nothing
        objTran = Nothing
        ObjDatabase = Nothing
        objCmd = Nothing
        If Not ex Is Nothing Then
            Throw New System.ApplicationException(ex.Message & vbNewLine & TypeName(Me) & ":" & ex.TargetSite.Name)
        End If
    End Function
End Class
