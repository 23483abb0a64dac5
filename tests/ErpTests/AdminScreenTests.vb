Imports System.Reflection
Imports System.Windows.Forms

' Each screen of Admin opened as its Sub Main opens it (under Xvfb where there is no display).
Public Class AdminScreenTests
    ''' <summary>
    ''' Shows the form the way its Sub Main would and pumps messages once. It then checks three
    ''' things: every control field sits on this form, the given tab control holds the expected
    ''' pages in order, and GroupBox2 holds the seven toolbar buttons. Finally it closes the form.
    ''' </summary>
    Private Shared Sub AssertOpensInPlace(form As Form, tabs As String, pages As String())
        form.Show()
        Application.DoEvents()
        ' Reflection reaches the private instance fields that hold the designer's controls.
        ' Form-typed fields are skipped because a separate form would report itself from FindForm.
        For Each field In form.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If GetType(Control).IsAssignableFrom(field.FieldType) AndAlso Not GetType(Form).IsAssignableFrom(field.FieldType) Then
                Assert.Same(form, CType(field.GetValue(form), Control).FindForm())
            End If
        Next
        Assert.Equal(pages, CType(form.Controls(tabs), TabControl).TabPages.Cast(Of TabPage)().Select(Function(p) p.Name))
        ' Sorting by Left checks the buttons' left-to-right order on screen rather than their
        ' order in the Controls collection.
        Assert.Equal({"Add", "Edit", "Delete", "Save", "Find", "Print", "Cancel"}, form.Controls("GroupBox2").Controls.OfType(Of Button)().OrderBy(Function(b) b.Left).Select(Function(b) b.Text))
        form.Close()
        ' Closing a form opened with Show, not ShowDialog, disposes it, so this confirms the close
        ' went through.
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub PurchaseInquiryOpensWithItsControls()
        AssertOpensInPlace(New Admin.FrmPurchaseInquir, "tabInquiry", {"tabLists", "tabDetails"})
    End Sub

    <Fact>
    Public Sub PurchaseQuotationOpensWithItsControls()
        AssertOpensInPlace(New Admin.FrmPurchaseQuotation, "TabControl1", {"tabList", "tabDetails"})
    End Sub
End Class
