' Stand-in for Microsoft's MSFlexGrid ActiveX control (AxMSFlexGridLib.AxMSFlexGrid), which needs
' COM and can't be had here. A plain, empty grid area: the forms only construct it and place it.
Public Class AxMSFlexGrid
    Inherits System.Windows.Forms.Control

    Public Sub New()
        BackColor = System.Drawing.SystemColors.Window
    End Sub
End Class
