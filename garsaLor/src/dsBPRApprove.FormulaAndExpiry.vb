' Computes a numeric factor from the QC parameter values stored for an analysis record, and checks
' an item's expiry date against a product's expiry date. The factor function reads its LOD and
' ASSAY rows through the caller's connection and transaction, so that transaction must still be
' open when it is called. The expiry check is pure logic and touches no database state.
Imports System
Imports System.Data
Imports System.Math
Imports System.Data.SqlClient

Imports VB = Microsoft.VisualBasic

Partial Public Class dsBPRApprove

    ''' <summary>
    ''' Returns the assay factor (100 divided by assay) plus the LOD fraction. For example, ASSAY 98
    ''' and LOD 2 give 100/98 ≈ 1.0204 plus 0.02, which is about 1.0404. Rows are read in order, so
    ''' a later duplicate code overwrites an earlier one.
    ''' </summary>
    Private Function FormulaCalculation_IBIS(ByVal StrArID As String, ByVal sItemID As String, ByVal sBOMStageID As String, ByVal StrArNo As String, ByVal dReqQty As Double, ByVal ObjConn As SqlConnection, ByVal sqlTran As SqlTransaction, ByVal i As Integer) As Double
        Dim dblAssay_fld As Double
        Dim dblLOD_fld As Double
        Dim dblRet As Double
        Dim objCMDtmp As New SqlCommand
        Dim objDTAdptTmp As New SqlDataAdapter
        Dim objDStmp As New DataSet
        Dim objSQLEx As Exception = Nothing

        Try
            Dim strSQLString As String
            strSQLString = ""
            strSQLString = ""
            strSQLString = "Select Cast(ProductArQCParameterValue.ProductArQCParameterValueID as Varchar(50)) as ProductArQCParameterValueID,"
            strSQLString = strSQLString & "Cast(ProductArQCParameterValue.ProductArID as varchar(50)) as ProductArID,Cast(ProductArQCParameterValue.ProductQCParameterID as Varchar(50)) as ParameterID,"
            strSQLString = strSQLString & "ProductArQCParameterValue.QCParameterValue as param_value, Parameter.Code param_code, Parameter.Name as param_name "
            strSQLString = strSQLString & "FROM ProductArQCParameterValue INNER JOIN Parameter ON ProductArQCParameterValue.ProductQCParameterID = Parameter.ParameterID "
            strSQLString = strSQLString & "WHERE (ProductArID = @ProductArID)"

            With objCMDtmp
                .CommandType = CommandType.Text
                .CommandText = strSQLString
                .Connection = ObjConn
                .Transaction = sqlTran
                ' A Nothing record ID is sent as an empty string rather than as a null parameter.
                .Parameters.AddWithValue("@ProductArID", If(StrArID, String.Empty))
            End With

            If Not IsNothing(ObjConn) Then
                objDTAdptTmp.SelectCommand = objCMDtmp
                objDTAdptTmp.Fill(objDStmp, "QCParameter")
            End If

            ' With no rows, both fields keep their default of 0, and the check further down then
            ' returns 1.
            If objDStmp.Tables("QCParameter").Rows.Count > 0 Then
                dblLOD_fld = 0
                ' Starting at 1 leaves the quantity unscaled when no usable assay is found.
                dblAssay_fld = 1
                For i = 0 To (objDStmp.Tables("QCParameter").Rows.Count - 1)
                    If UCase(objDStmp.Tables("QCParameter").Rows(i).Item("param_code")) = "LOD" Then
                        ' Turns the LOD percentage into a fraction, so 2 becomes 0.02.
                        dblLOD_fld = objDStmp.Tables("QCParameter").Rows(i).Item("param_value") / 100
                    End If
                    If UCase(objDStmp.Tables("QCParameter").Rows(i).Item("param_code")) = "ASSAY" Then
                        ' Val skips zero, negative or non-numeric assay values, which avoids a
                        ' division by zero and leaves the assay at 1.
                        If Val(objDStmp.Tables("QCParameter").Rows(i).Item("param_value")) > 0 Then
                            dblAssay_fld = 100 / objDStmp.Tables("QCParameter").Rows(i).Item("param_value")
                        End If
                    End If
                Next
            End If

            ' A sum of zero only arises when no rows were found, so 1 is returned as a neutral
            ' factor.
            If dblAssay_fld + dblLOD_fld = 0 Then
                dblRet = 1
            Else
                dblRet = dblAssay_fld + dblLOD_fld
            End If

        Catch Excep As Exception
            objSQLEx = Excep

        End Try

        ' Any error is rethrown as an ApplicationException carrying the message, the class name
        ' and the name of the failing method.
        If Not objSQLEx Is Nothing Then
            Throw New ApplicationException(objSQLEx.Message & vbNewLine & TypeName(Me) & ":" & objSQLEx.TargetSite.Name)
        Else
            Return dblRet
        End If
        objSQLEx = Nothing
    End Function

    ''' <summary>
    ''' Returns True only when the item expires strictly after the product, so equal dates fail.
    ''' When the flag is set, only ingredients whose state is ACTIVE (matched case-insensitively)
    ''' are checked, and all others pass.
    ''' </summary>
    Private Function ValidateExpiryDate(ByVal blnCheckExpDateForActiveProdOnly As Boolean, _
                                        ByVal dtProductExpDate As Date, _
                                        ByVal dtItemExpDate As Date, _
                                        ByVal strIngredientState As String) As Boolean

        Dim blnRet As Boolean = False

        If blnCheckExpDateForActiveProdOnly = True Then
            If UCase(strIngredientState) = "ACTIVE" Then
                If dtItemExpDate > dtProductExpDate Then
                    blnRet = True
                Else
                    blnRet = False
                End If
            Else
                blnRet = True
            End If
        Else
            If dtItemExpDate > dtProductExpDate Then
                blnRet = True
            Else
                blnRet = False
            End If
        End If

        Return blnRet

    End Function

End Class
