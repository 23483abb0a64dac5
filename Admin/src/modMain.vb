''' <summary>
''' Shows the inquiry form, then runs the application until the quotation form closes.
''' </summary>
Module modMain
    Sub Main()
        Dim inquiry As New FrmPurchaseInquir
        inquiry.Show()
        Application.Run(New FrmPurchaseQuotation)
    End Sub
End Module
