Namespace IBISComboBox
    ''' <summary>
    ''' Derives from ComboBox and adds no members in this declaration.
    ''' </summary>
    Public Class IBISComboBox
        Inherits System.Windows.Forms.ComboBox
    End Class
End Namespace
