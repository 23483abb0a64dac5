Partial Public Class FrmPurchaseInquir

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tabInquiry = New System.Windows.Forms.TabControl()
        Me.tabLists = New System.Windows.Forms.TabPage()
        Me.tabDetails = New System.Windows.Forms.TabPage()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.flxInquiry = New AxMSFlexGridLib.AxMSFlexGrid()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtMinOrdQuantity = New System.Windows.Forms.TextBox()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.cmbStandard = New IBISComboBox.IBISComboBox()
        Me.txtDocumentRemarks = New System.Windows.Forms.TextBox()
        Me.cmdStatusUpdate = New System.Windows.Forms.Button()
        Me.FlxList = New AxMSFlexGridLib.AxMSFlexGrid()
        Me.txtDocumentNo = New System.Windows.Forms.TextBox()
        Me.txtReferenceNo = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.CmdCancel = New System.Windows.Forms.Button()
        Me.CmdPrint = New System.Windows.Forms.Button()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.CmdSave = New System.Windows.Forms.Button()
        Me.CmdDelete = New System.Windows.Forms.Button()
        Me.CmdEdit = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.txtInformation = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cmbVendorCode = New IBISComboBox.IBISComboBox()
        Me.txtInquiryNo = New System.Windows.Forms.TextBox()
        Me.cmbStatus = New System.Windows.Forms.ComboBox()
        Me.DtpInquiryDate = New System.Windows.Forms.DateTimePicker()
        Me.cmbProductCode = New IBISComboBox.IBISComboBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'tabInquiry
        '
        Me.tabInquiry.TabPages.Add(Me.tabLists)
        Me.tabInquiry.TabPages.Add(Me.tabDetails)
        Me.tabInquiry.Location = New System.Drawing.Point(4, 4)
        Me.tabInquiry.Name = "tabInquiry"
        Me.tabInquiry.Size = New System.Drawing.Size(792, 476)
        '
        'tabLists
        '
        Me.tabLists.Controls.Add(Me.FlxList)
        Me.tabLists.Location = New System.Drawing.Point(4, 22)
        Me.tabLists.Name = "tabLists"
        Me.tabLists.Size = New System.Drawing.Size(784, 450)
        Me.tabLists.Text = "List"
        '
        'FlxList
        '
        Me.FlxList.Location = New System.Drawing.Point(6, 6)
        Me.FlxList.Name = "FlxList"
        Me.FlxList.Size = New System.Drawing.Size(772, 436)
        '
        'tabDetails
        '
        Me.tabDetails.Controls.Add(Me.Panel2)
        Me.tabDetails.Controls.Add(Me.Panel1)
        Me.tabDetails.Controls.Add(Me.Panel3)
        Me.tabDetails.Controls.Add(Me.Panel4)
        Me.tabDetails.Location = New System.Drawing.Point(4, 22)
        Me.tabDetails.Name = "tabDetails"
        Me.tabDetails.Size = New System.Drawing.Size(784, 450)
        Me.tabDetails.Text = "Details"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.Label7)
        Me.Panel2.Controls.Add(Me.Label8)
        Me.Panel2.Controls.Add(Me.txtMinOrdQuantity)
        Me.Panel2.Controls.Add(Me.cmbStandard)
        Me.Panel2.Controls.Add(Me.cmbProductCode)
        Me.Panel2.Location = New System.Drawing.Point(6, 104)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(772, 40)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 10)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(90, 20)
        Me.Label6.Text = "Product Code"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(316, 10)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(70, 20)
        Me.Label7.Text = "Standard"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(556, 10)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(90, 20)
        Me.Label8.Text = "Min. Order Qty"
        '
        'txtMinOrdQuantity
        '
        Me.txtMinOrdQuantity.Location = New System.Drawing.Point(650, 8)
        Me.txtMinOrdQuantity.Name = "txtMinOrdQuantity"
        Me.txtMinOrdQuantity.Size = New System.Drawing.Size(110, 20)
        '
        'cmbStandard
        '
        Me.cmbStandard.Location = New System.Drawing.Point(390, 8)
        Me.cmbStandard.Name = "cmbStandard"
        Me.cmbStandard.Size = New System.Drawing.Size(150, 21)
        '
        'cmbProductCode
        '
        Me.cmbProductCode.Location = New System.Drawing.Point(100, 8)
        Me.cmbProductCode.Name = "cmbProductCode"
        Me.cmbProductCode.Size = New System.Drawing.Size(200, 21)
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.TextBox3)
        Me.Panel1.Controls.Add(Me.txtDocumentNo)
        Me.Panel1.Controls.Add(Me.txtReferenceNo)
        Me.Panel1.Controls.Add(Me.cmbVendorCode)
        Me.Panel1.Controls.Add(Me.txtInquiryNo)
        Me.Panel1.Controls.Add(Me.DtpInquiryDate)
        Me.Panel1.Location = New System.Drawing.Point(6, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(772, 92)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(520, 10)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 20)
        Me.Label5.Text = "Document No"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 66)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 20)
        Me.Label4.Text = "Reference No"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 38)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(90, 20)
        Me.Label3.Text = "Vendor Code"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(270, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 20)
        Me.Label2.Text = "Inquiry Date"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 20)
        Me.Label1.Text = "Inquiry No"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(256, 36)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(506, 20)
        '
        'txtDocumentNo
        '
        Me.txtDocumentNo.Location = New System.Drawing.Point(622, 8)
        Me.txtDocumentNo.Name = "txtDocumentNo"
        Me.txtDocumentNo.Size = New System.Drawing.Size(140, 20)
        '
        'txtReferenceNo
        '
        Me.txtReferenceNo.Location = New System.Drawing.Point(100, 64)
        Me.txtReferenceNo.Name = "txtReferenceNo"
        Me.txtReferenceNo.Size = New System.Drawing.Size(150, 20)
        '
        'cmbVendorCode
        '
        Me.cmbVendorCode.Location = New System.Drawing.Point(100, 36)
        Me.cmbVendorCode.Name = "cmbVendorCode"
        Me.cmbVendorCode.Size = New System.Drawing.Size(150, 21)
        '
        'txtInquiryNo
        '
        Me.txtInquiryNo.Location = New System.Drawing.Point(100, 8)
        Me.txtInquiryNo.Name = "txtInquiryNo"
        Me.txtInquiryNo.Size = New System.Drawing.Size(150, 20)
        '
        'DtpInquiryDate
        '
        Me.DtpInquiryDate.Location = New System.Drawing.Point(372, 8)
        Me.DtpInquiryDate.Name = "DtpInquiryDate"
        Me.DtpInquiryDate.Size = New System.Drawing.Size(130, 20)
        Me.DtpInquiryDate.Format = System.Windows.Forms.DateTimePickerFormat.Short
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.flxInquiry)
        Me.Panel3.Location = New System.Drawing.Point(6, 150)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(772, 200)
        '
        'flxInquiry
        '
        Me.flxInquiry.Location = New System.Drawing.Point(0, 0)
        Me.flxInquiry.Name = "flxInquiry"
        Me.flxInquiry.Size = New System.Drawing.Size(772, 200)
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Label9)
        Me.Panel4.Controls.Add(Me.Label10)
        Me.Panel4.Controls.Add(Me.txtStatus)
        Me.Panel4.Controls.Add(Me.txtDocumentRemarks)
        Me.Panel4.Controls.Add(Me.cmdStatusUpdate)
        Me.Panel4.Controls.Add(Me.cmbStatus)
        Me.Panel4.Location = New System.Drawing.Point(6, 356)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(772, 84)
        Me.Panel4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 10)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(90, 20)
        Me.Label9.Text = "Status"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 38)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(90, 20)
        Me.Label10.Text = "Remarks"
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(100, 8)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(150, 20)
        '
        'txtDocumentRemarks
        '
        Me.txtDocumentRemarks.Location = New System.Drawing.Point(100, 36)
        Me.txtDocumentRemarks.Name = "txtDocumentRemarks"
        Me.txtDocumentRemarks.Size = New System.Drawing.Size(662, 40)
        Me.txtDocumentRemarks.Multiline = True
        '
        'cmdStatusUpdate
        '
        Me.cmdStatusUpdate.Location = New System.Drawing.Point(412, 6)
        Me.cmdStatusUpdate.Name = "cmdStatusUpdate"
        Me.cmdStatusUpdate.Size = New System.Drawing.Size(100, 24)
        Me.cmdStatusUpdate.Text = "Status Update"
        '
        'cmbStatus
        '
        Me.cmbStatus.Location = New System.Drawing.Point(256, 8)
        Me.cmbStatus.Name = "cmbStatus"
        Me.cmbStatus.Size = New System.Drawing.Size(150, 21)
        '
        'GroupBox2
        '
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
        Me.txtInformation.Location = New System.Drawing.Point(90, 540)
        Me.txtInformation.Name = "txtInformation"
        Me.txtInformation.Size = New System.Drawing.Size(706, 20)
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 542)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(80, 20)
        Me.Label11.Text = "Information"
        '
        'FrmPurchaseInquir
        '
        Me.ClientSize = New System.Drawing.Size(800, 570)
        Me.Controls.Add(Me.tabInquiry)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.txtInformation)
        Me.Controls.Add(Me.Label11)
        Me.Name = "FrmPurchaseInquir"
        Me.Text = "Purchase Inquiry"
        Me.ResumeLayout(False)
    End Sub
End Class
