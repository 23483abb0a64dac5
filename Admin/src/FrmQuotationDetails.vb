''' <summary>
''' A plain Form subclass; FrmPurchaseQuotation keeps one instance for its own lifetime.
''' </summary>
Public Class FrmQuotationDetails
    Inherits System.Windows.Forms.Form
End Class
