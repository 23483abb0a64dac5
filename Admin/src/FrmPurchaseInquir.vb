Imports System.Data.SqlClient
Imports DataTable = System.Data.DataTable
Imports DataRow = System.Data.DataRow
Imports DataColumn = System.Data.DataColumn
Imports bsCommon.CommonUtils

Partial Public Class FrmPurchaseInquir
    Inherits System.Windows.Forms.Form

#Region "Variable Declaration"

    Dim frm As Boolean
#End Region

#Region "Controls"

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tabInquiry As System.Windows.Forms.TabControl
    Friend WithEvents tabLists As System.Windows.Forms.TabPage
    Friend WithEvents tabDetails As System.Windows.Forms.TabPage
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents flxInquiry As AxMSFlexGridLib.AxMSFlexGrid
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtMinOrdQuantity As System.Windows.Forms.TextBox
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents cmbStandard As IBISComboBox.IBISComboBox
    Friend WithEvents txtDocumentRemarks As System.Windows.Forms.TextBox
    Friend WithEvents cmdStatusUpdate As System.Windows.Forms.Button
    Friend WithEvents FlxList As AxMSFlexGridLib.AxMSFlexGrid
    Friend WithEvents txtDocumentNo As System.Windows.Forms.TextBox
    Friend WithEvents txtReferenceNo As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents CmdCancel As System.Windows.Forms.Button
    Friend WithEvents CmdPrint As System.Windows.Forms.Button
    Friend WithEvents cmdFind As System.Windows.Forms.Button
    Friend WithEvents CmdSave As System.Windows.Forms.Button
    Friend WithEvents CmdDelete As System.Windows.Forms.Button
    Friend WithEvents CmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents txtInformation As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cmbVendorCode As IBISComboBox.IBISComboBox
    Friend WithEvents txtInquiryNo As System.Windows.Forms.TextBox
    Friend WithEvents cmbStatus As System.Windows.Forms.ComboBox
    Friend WithEvents DtpInquiryDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmbProductCode As IBISComboBox.IBISComboBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

#End Region

#Region "Procedure Form and Record Resize"

    ''' <summary>
    ''' Builds the inquiry form; the fields below are set before InitializeComponent runs rather
    ''' than after it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Set before InitializeComponent so that any grid cell events raised while the designer
        ' builds the controls already see this flag set.
        blnIsInEnterCell = True
        ' Created before the controls exist, so it is never Nothing once construction finishes.
        dstStandard = New DataSet
        'Windows Form Designer
        InitializeComponent()
        frm = True
        'Windows Form Designer
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If frm Then
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End If
    End Sub

#End Region

#Region "Variable Declaration"

    Private flx_Row As Integer
    Private mblnAddFlag As Boolean 'To Check Wether Add or Edit Mode
    Private mblnEditFlag As Boolean 'To Check Wether Add or Edit Mode
    Private blnIsInEnterCell As Boolean 'To check whether cell flx_Rowment events are to be executed
    Private mblnIsValidData As Boolean 'To Find out if there is Validation error
    Private IsStausUpdate As Boolean 'To Find out wether the Status update 
    Private dtLastTransactDate As Date
    Private mstrDeleteRow As String  'Used to Identify which Row is to be deleted while user selected Ctrl + Delete 
    Private dstStandard As DataSet  'For Grid
    Private mblnCanAdd As Boolean 'Role base add right
    Private mblnCanEdit As Boolean 'Role base Edit right
    Private mblnCanSave As Boolean 'Role base Save right
    Private mblnCanFind As Boolean 'Role base Find right
    Private mblnCanDelete As Boolean 'Role base Delete right
    Private mblnCanRefresh As Boolean 'Role base Refresh right
    Private mblnCanPrint As Boolean 'Role base Print right
    Private mblnCanSubmit As Boolean 'Role base Submit right
    Private mblnCanAprove As Boolean 'Role base Approv right
    Private mblnCanVoucher As Boolean 'Role base Voucher right
    Private mblnCanReverse As Boolean 'Role base Reverse right
    Private mblnCanReject As Boolean 'Role base Reject right
    Private mblnCanEmail As Boolean 'Role base Email right

#End Region

#Region "filling properties menu item"

    Public strMnuItem As String

#End Region

End Class
