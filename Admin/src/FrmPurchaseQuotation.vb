' Holds the field side of a purchase quotation window: designer-generated tab pages, text boxes,
' date pickers and buttons, plus private state such as mode flags, permission booleans, datasets
' and business objects. The constructor builds the controls through InitializeComponent and then
' sets the frm flag, and Dispose checks that flag before releasing anything. A details form and
' two purchase quotation business objects are created as field initializers, so each new form
' instance gets its own copies before the constructor body runs.
Imports System.data.sqlclient
Imports renleNo.clsQuotation
Imports utAdmin.modUtility
Imports Microsoft.Office.Interop

Partial Public Class FrmPurchaseQuotation
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Only the constructor sets this to True. Dispose releases components and calls the base
    ''' Dispose only while it is True, so an instance where it stays False skips all cleanup here.
    ''' </summary>
    Dim frm As Boolean

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabDetails As System.Windows.Forms.TabPage
    Friend WithEvents tabList As System.Windows.Forms.TabPage
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents txtDocumentNo As System.Windows.Forms.TextBox
    Friend WithEvents txtReferenceNo As System.Windows.Forms.TextBox
    Friend WithEvents txtQuotationNo As System.Windows.Forms.TextBox
    Friend WithEvents DtpQuotationDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents DtpValidUpto As System.Windows.Forms.DateTimePicker
    Friend WithEvents DtpReferenceDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents txtPayterms As System.Windows.Forms.TextBox
    Friend WithEvents txtDeliveryInstruction As System.Windows.Forms.TextBox
    Friend WithEvents txtSpecialInst As System.Windows.Forms.TextBox
    Friend WithEvents txtFOR As System.Windows.Forms.TextBox
    Friend WithEvents cmdStatusUpdate As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents pctRed As System.Windows.Forms.PictureBox
    Friend WithEvents CmdCancel As System.Windows.Forms.Button
    Friend WithEvents CmdPrint As System.Windows.Forms.Button
    Friend WithEvents cmdFind As System.Windows.Forms.Button
    Friend WithEvents CmdSave As System.Windows.Forms.Button
    Friend WithEvents CmdDelete As System.Windows.Forms.Button

    Private SetMode As String
    Private blnIsInEnterCell As Boolean
    Private mblnADDFlag As Boolean
    Private mblnEDITFlag As Boolean
    Private mIsOK As Boolean
    ''' <summary>
    ''' Created once for each form instance when the form is constructed, not shared between forms.
    ''' </summary>
    Private FrmQuotationcharges As New FrmQuotationDetails
    Private mstrDeleteRow As String
    Private mstrDeleteRow1 As String
    ''' <summary>
    ''' bspurchase and bsSearch are two separate instances of the same business class, so state held
    ''' in one does not appear in the other.
    ''' </summary>
    Private bspurchase As New renleNo.bsPurchaseQuotation
    Private bsSearch As New renleNo.bsPurchaseQuotation
    Private dstOpenQuotation As New DataSet
    Private flx_Row As Integer
    Private IsStausUpdate As Boolean
    Private dtLastTransactDate As Date
    Private dstStandard As New DataSet
    Private strname As String
    ''' <summary>
    ''' These permission booleans start False by language default until something assigns them.
    ''' </summary>
    Private mblnCanAdd As Boolean
    Private mblnCanEdit As Boolean
    Private mblnCanSave As Boolean
    Private mblnCanFind As Boolean
    Private mblnCanDelete As Boolean
    Private mblnCanRefresh As Boolean
    Private mblnCanPrint As Boolean
    Private mblnCanSubmit As Boolean
    Private mblnCanAprove As Boolean
    Private mblnCanVoucher As Boolean
    Private mblnCanReverse As Boolean
    Private mblnCanReject As Boolean
    Private mblnCanEmail As Boolean
    Public strMnuItem As String

    Private mblnCanEditQuotationAfterUse As Boolean

    Public Sub New()
        InitializeComponent()
        ' Set only after InitializeComponent returns, so if building the controls throws, the flag
        ' stays False.
        frm = True
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If frm = True Then
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            ' Sits inside the flag check, so base disposal also depends on frm being True.
            MyBase.Dispose(disposing)
        End If
    End Sub

End Class
