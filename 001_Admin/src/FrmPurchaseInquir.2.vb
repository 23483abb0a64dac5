Partial Public Class FrmPurchaseInquir
    Inherits System.Windows.Forms.Form

End Class
