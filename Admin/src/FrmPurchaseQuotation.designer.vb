Partial Public Class FrmPurchaseQuotation
    Inherits System.Windows.Forms.Form

    Friend WithEvents CmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents txtInformation As System.Windows.Forms.TextBox
    Friend WithEvents dgfind As System.Windows.Forms.DataGrid
    Friend WithEvents cmbProductCode As IBISComboBox.IBISComboBox
    Friend WithEvents cmbStandard As IBISComboBox.IBISComboBox
    Friend WithEvents cmbInquiryNo As IBISComboBox.IBISComboBox
    Friend WithEvents txtPrice As System.Windows.Forms.TextBox
    Friend WithEvents cmdButton As System.Windows.Forms.Button
    Friend WithEvents flxQuotation As AxMSFlexGridLib.AxMSFlexGrid
    Friend WithEvents cmbStatus As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents CmbVendorCode As IBISComboBox.IBISComboBox

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabDetails = New System.Windows.Forms.TabPage()
        Me.tabList = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.txtDocumentNo = New System.Windows.Forms.TextBox()
        Me.txtReferenceNo = New System.Windows.Forms.TextBox()
        Me.txtQuotationNo = New System.Windows.Forms.TextBox()
        Me.DtpQuotationDate = New System.Windows.Forms.DateTimePicker()
        Me.DtpValidUpto = New System.Windows.Forms.DateTimePicker()
        Me.DtpReferenceDate = New System.Windows.Forms.DateTimePicker()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.txtPayterms = New System.Windows.Forms.TextBox()
        Me.txtDeliveryInstruction = New System.Windows.Forms.TextBox()
        Me.txtSpecialInst = New System.Windows.Forms.TextBox()
        Me.txtFOR = New System.Windows.Forms.TextBox()
        Me.cmdStatusUpdate = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.pctRed = New System.Windows.Forms.PictureBox()
        Me.CmdCancel = New System.Windows.Forms.Button()
        Me.CmdPrint = New System.Windows.Forms.Button()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.CmdSave = New System.Windows.Forms.Button()
        Me.CmdDelete = New System.Windows.Forms.Button()
        Me.CmdEdit = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.txtInformation = New System.Windows.Forms.TextBox()
        Me.dgfind = New System.Windows.Forms.DataGrid()
        Me.cmbProductCode = New IBISComboBox.IBISComboBox()
        Me.cmbStandard = New IBISComboBox.IBISComboBox()
        Me.cmbInquiryNo = New IBISComboBox.IBISComboBox()
        Me.txtPrice = New System.Windows.Forms.TextBox()
        Me.cmdButton = New System.Windows.Forms.Button()
        Me.flxQuotation = New AxMSFlexGridLib.AxMSFlexGrid()
        Me.cmbStatus = New System.Windows.Forms.ComboBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.CmbVendorCode = New IBISComboBox.IBISComboBox()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.TabPages.Add(Me.tabList)
        Me.TabControl1.TabPages.Add(Me.tabDetails)
        Me.TabControl1.Location = New System.Drawing.Point(4, 4)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Size = New System.Drawing.Size(792, 476)
        '
        'tabList
        '
        Me.tabList.Controls.Add(Me.dgfind)
        Me.tabList.Location = New System.Drawing.Point(4, 22)
        Me.tabList.Name = "tabList"
        Me.tabList.Size = New System.Drawing.Size(784, 450)
        Me.tabList.Text = "List"
        '
        'dgfind
        '
        Me.dgfind.Location = New System.Drawing.Point(6, 6)
        Me.dgfind.Name = "dgfind"
        Me.dgfind.Size = New System.Drawing.Size(772, 436)
        '
        'tabDetails
        '
        Me.tabDetails.Controls.Add(Me.Panel1)
        Me.tabDetails.Controls.Add(Me.Panel2)
        Me.tabDetails.Controls.Add(Me.cmdStatusUpdate)
        Me.tabDetails.Controls.Add(Me.cmbProductCode)
        Me.tabDetails.Controls.Add(Me.cmbStandard)
        Me.tabDetails.Controls.Add(Me.txtPrice)
        Me.tabDetails.Controls.Add(Me.cmdButton)
        Me.tabDetails.Controls.Add(Me.flxQuotation)
        Me.tabDetails.Controls.Add(Me.cmbStatus)
        Me.tabDetails.Controls.Add(Me.TextBox2)
        Me.tabDetails.Controls.Add(Me.Button1)
        Me.tabDetails.Location = New System.Drawing.Point(4, 22)
        Me.tabDetails.Name = "tabDetails"
        Me.tabDetails.Size = New System.Drawing.Size(784, 450)
        Me.tabDetails.Text = "Details"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.txtDocumentNo)
        Me.Panel1.Controls.Add(Me.txtReferenceNo)
        Me.Panel1.Controls.Add(Me.txtQuotationNo)
        Me.Panel1.Controls.Add(Me.DtpQuotationDate)
        Me.Panel1.Controls.Add(Me.DtpValidUpto)
        Me.Panel1.Controls.Add(Me.DtpReferenceDate)
        Me.Panel1.Controls.Add(Me.cmbInquiryNo)
        Me.Panel1.Controls.Add(Me.TextBox1)
        Me.Panel1.Controls.Add(Me.CmbVendorCode)
        Me.Panel1.Location = New System.Drawing.Point(6, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(772, 92)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(270, 66)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 20)
        Me.Label7.Text = "Reference Date"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 66)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 20)
        Me.Label6.Text = "Reference No"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(520, 38)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 20)
        Me.Label5.Text = "Inquiry No"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 38)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 20)
        Me.Label4.Text = "Vendor Code"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(520, 10)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 20)
        Me.Label3.Text = "Valid Upto"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(270, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 20)
        Me.Label2.Text = "Quotation Date"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 20)
        Me.Label1.Text = "Quotation No"
        '
        'txtDocumentNo
        '
        Me.txtDocumentNo.Location = New System.Drawing.Point(622, 64)
        Me.txtDocumentNo.Name = "txtDocumentNo"
        Me.txtDocumentNo.Size = New System.Drawing.Size(140, 20)
        '
        'txtReferenceNo
        '
        Me.txtReferenceNo.Location = New System.Drawing.Point(100, 64)
        Me.txtReferenceNo.Name = "txtReferenceNo"
        Me.txtReferenceNo.Size = New System.Drawing.Size(150, 20)
        '
        'txtQuotationNo
        '
        Me.txtQuotationNo.Location = New System.Drawing.Point(100, 8)
        Me.txtQuotationNo.Name = "txtQuotationNo"
        Me.txtQuotationNo.Size = New System.Drawing.Size(150, 20)
        '
        'DtpQuotationDate
        '
        Me.DtpQuotationDate.Location = New System.Drawing.Point(372, 8)
        Me.DtpQuotationDate.Name = "DtpQuotationDate"
        Me.DtpQuotationDate.Size = New System.Drawing.Size(130, 20)
        Me.DtpQuotationDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        '
        'DtpValidUpto
        '
        Me.DtpValidUpto.Location = New System.Drawing.Point(622, 8)
        Me.DtpValidUpto.Name = "DtpValidUpto"
        Me.DtpValidUpto.Size = New System.Drawing.Size(140, 20)
        Me.DtpValidUpto.Format = System.Windows.Forms.DateTimePickerFormat.Short
        '
        'DtpReferenceDate
        '
        Me.DtpReferenceDate.Location = New System.Drawing.Point(372, 64)
        Me.DtpReferenceDate.Name = "DtpReferenceDate"
        Me.DtpReferenceDate.Size = New System.Drawing.Size(130, 20)
        Me.DtpReferenceDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        '
        'cmbInquiryNo
        '
        Me.cmbInquiryNo.Location = New System.Drawing.Point(622, 36)
        Me.cmbInquiryNo.Name = "cmbInquiryNo"
        Me.cmbInquiryNo.Size = New System.Drawing.Size(140, 21)
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(256, 36)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(246, 20)
        '
        'CmbVendorCode
        '
        Me.CmbVendorCode.Location = New System.Drawing.Point(100, 36)
        Me.CmbVendorCode.Name = "CmbVendorCode"
        Me.CmbVendorCode.Size = New System.Drawing.Size(150, 21)
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtPayterms)
        Me.Panel2.Controls.Add(Me.txtDeliveryInstruction)
        Me.Panel2.Controls.Add(Me.txtSpecialInst)
        Me.Panel2.Controls.Add(Me.txtFOR)
        Me.Panel2.Controls.Add(Me.Label8)
        Me.Panel2.Controls.Add(Me.Label9)
        Me.Panel2.Controls.Add(Me.Label10)
        Me.Panel2.Controls.Add(Me.Label11)
        Me.Panel2.Location = New System.Drawing.Point(6, 348)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(772, 64)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'txtPayterms
        '
        Me.txtPayterms.Location = New System.Drawing.Point(120, 8)
        Me.txtPayterms.Name = "txtPayterms"
        Me.txtPayterms.Size = New System.Drawing.Size(260, 20)
        '
        'txtDeliveryInstruction
        '
        Me.txtDeliveryInstruction.Location = New System.Drawing.Point(512, 8)
        Me.txtDeliveryInstruction.Name = "txtDeliveryInstruction"
        Me.txtDeliveryInstruction.Size = New System.Drawing.Size(250, 20)
        '
        'txtSpecialInst
        '
        Me.txtSpecialInst.Location = New System.Drawing.Point(120, 36)
        Me.txtSpecialInst.Name = "txtSpecialInst"
        Me.txtSpecialInst.Size = New System.Drawing.Size(260, 20)
        '
        'txtFOR
        '
        Me.txtFOR.Location = New System.Drawing.Point(512, 36)
        Me.txtFOR.Name = "txtFOR"
        Me.txtFOR.Size = New System.Drawing.Size(250, 20)
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 10)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(110, 20)
        Me.Label8.Text = "Payment Terms"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(390, 10)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(120, 20)
        Me.Label9.Text = "Delivery Instruction"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 38)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(110, 20)
        Me.Label10.Text = "Special Instruction"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(390, 38)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(120, 20)
        Me.Label11.Text = "F.O.R."
        '
        'cmdStatusUpdate
        '
        Me.cmdStatusUpdate.Location = New System.Drawing.Point(162, 416)
        Me.cmdStatusUpdate.Name = "cmdStatusUpdate"
        Me.cmdStatusUpdate.Size = New System.Drawing.Size(100, 24)
        Me.cmdStatusUpdate.Text = "Status Update"
        '
        'cmbProductCode
        '
        Me.cmbProductCode.Location = New System.Drawing.Point(6, 104)
        Me.cmbProductCode.Name = "cmbProductCode"
        Me.cmbProductCode.Size = New System.Drawing.Size(200, 21)
        '
        'cmbStandard
        '
        Me.cmbStandard.Location = New System.Drawing.Point(212, 104)
        Me.cmbStandard.Name = "cmbStandard"
        Me.cmbStandard.Size = New System.Drawing.Size(150, 21)
        '
        'txtPrice
        '
        Me.txtPrice.Location = New System.Drawing.Point(368, 104)
        Me.txtPrice.Name = "txtPrice"
        Me.txtPrice.Size = New System.Drawing.Size(100, 20)
        '
        'cmdButton
        '
        Me.cmdButton.Location = New System.Drawing.Point(474, 102)
        Me.cmdButton.Name = "cmdButton"
        Me.cmdButton.Size = New System.Drawing.Size(30, 24)
        Me.cmdButton.Text = "..."
        '
        'flxQuotation
        '
        Me.flxQuotation.Location = New System.Drawing.Point(6, 132)
        Me.flxQuotation.Name = "flxQuotation"
        Me.flxQuotation.Size = New System.Drawing.Size(772, 210)
        '
        'cmbStatus
        '
        Me.cmbStatus.Location = New System.Drawing.Point(6, 418)
        Me.cmbStatus.Name = "cmbStatus"
        Me.cmbStatus.Size = New System.Drawing.Size(150, 21)
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(268, 418)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(400, 20)
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(674, 416)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(80, 24)
        Me.Button1.Text = "Button1"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.pctRed)
        Me.GroupBox2.Controls.Add(Me.CmdCancel)
        Me.GroupBox2.Controls.Add(Me.CmdPrint)
        Me.GroupBox2.Controls.Add(Me.cmdFind)
        Me.GroupBox2.Controls.Add(Me.CmdSave)
        Me.GroupBox2.Controls.Add(Me.CmdDelete)
        Me.GroupBox2.Controls.Add(Me.CmdEdit)
        Me.GroupBox2.Controls.Add(Me.cmdAdd)
        Me.GroupBox2.Location = New System.Drawing.Point(4, 482)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(792, 50)
        '
        'pctRed
        '
        Me.pctRed.Location = New System.Drawing.Point(766, 20)
        Me.pctRed.Name = "pctRed"
        Me.pctRed.Size = New System.Drawing.Size(16, 16)
        Me.pctRed.BackColor = System.Drawing.Color.Red
        '
        'CmdCancel
        '
        Me.CmdCancel.Location = New System.Drawing.Point(524, 16)
        Me.CmdCancel.Name = "CmdCancel"
        Me.CmdCancel.Size = New System.Drawing.Size(80, 26)
        Me.CmdCancel.Text = "Cancel"
        '
        'CmdPrint
        '
        Me.CmdPrint.Location = New System.Drawing.Point(438, 16)
        Me.CmdPrint.Name = "CmdPrint"
        Me.CmdPrint.Size = New System.Drawing.Size(80, 26)
        Me.CmdPrint.Text = "Print"
        '
        'cmdFind
        '
        Me.cmdFind.Location = New System.Drawing.Point(352, 16)
        Me.cmdFind.Name = "cmdFind"
        Me.cmdFind.Size = New System.Drawing.Size(80, 26)
        Me.cmdFind.Text = "Find"
        '
        'CmdSave
        '
        Me.CmdSave.Location = New System.Drawing.Point(266, 16)
        Me.CmdSave.Name = "CmdSave"
        Me.CmdSave.Size = New System.Drawing.Size(80, 26)
        Me.CmdSave.Text = "Save"
        '
        'CmdDelete
        '
        Me.CmdDelete.Location = New System.Drawing.Point(180, 16)
        Me.CmdDelete.Name = "CmdDelete"
        Me.CmdDelete.Size = New System.Drawing.Size(80, 26)
        Me.CmdDelete.Text = "Delete"
        '
        'CmdEdit
        '
        Me.CmdEdit.Location = New System.Drawing.Point(94, 16)
        Me.CmdEdit.Name = "CmdEdit"
        Me.CmdEdit.Size = New System.Drawing.Size(80, 26)
        Me.CmdEdit.Text = "Edit"
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(8, 16)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(80, 26)
        Me.cmdAdd.Text = "Add"
        '
        'txtInformation
        '
        Me.txtInformation.Location = New System.Drawing.Point(4, 540)
        Me.txtInformation.Name = "txtInformation"
        Me.txtInformation.Size = New System.Drawing.Size(792, 20)
        '
        'FrmPurchaseQuotation
        '
        Me.ClientSize = New System.Drawing.Size(800, 570)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.txtInformation)
        Me.Name = "FrmPurchaseQuotation"
        Me.Text = "Purchase Quotation"
        Me.ResumeLayout(False)
    End Sub
End Class
