Imports System.Diagnostics
Imports System.IO
Imports garsaLor

''' <summary>
''' Starts the SMTP stand-in (stubs/Smtp) on a free port with a fresh folder and points the mail
''' settings in comParameter at it; puts the settings back and stops it after the class's tests.
''' </summary>
Public Class SmtpFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder under the temp path, so message files from other runs never
    ''' reach Subjects, and Dispose deletes the folder at the end.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "erp-mail-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process
    ''' <summary>
    ''' Holds the prior values in the order they were overwritten, with Nothing marking a parameter
    ''' that had no row; Dispose walks the list backwards, so a name set more than once ends on the
    ''' value it had before the first set.
    ''' </summary>
    Private ReadOnly saved As New List(Of KeyValuePair(Of String, Object))

    Public Sub New()
        ' The free port goes to both the started process and CredentialPORT, so mail sent by the
        ' code under test reaches that process; it is given one minute to start.
        Dim port = DatabaseFixture.FreePort()
        server = DatabaseFixture.StartStandIn("Smtp", String.Format("--port {0} --folder ""{1}""", port, folder), TimeSpan.FromMinutes(1))
        Setting("CredentialHOST", "127.0.0.1")
        Setting("CredentialPORT", port.ToString())
        Setting("CredentialEMAILID", "erp@localhost")
        Setting("CCEMAILID", "copy@localhost")
        Setting("EnableSsl", "False")
    End Sub

    ''' <summary>Sets a comParameter value until the fixture is disposed.</summary>
    Public Sub Setting(name As String, value As String)
        ' Reads the current value before writing so Dispose can restore it; a missing row is saved
        ' as Nothing and later deleted, while a row holding DBNull is not Nothing and is restored
        ' by update.
        Dim rows = Db.Query("SELECT ParamValue FROM comParameter WHERE ParamName = @p0", name).Rows
        saved.Add(New KeyValuePair(Of String, Object)(name, If(rows.Count = 0, Nothing, rows(0)(0))))
        If rows.Count = 0 Then
            Db.Execute("INSERT INTO comParameter (ParamName, ParamValue) VALUES (@p0, @p1)", name, value)
        Else
            Db.Execute("UPDATE comParameter SET ParamValue = @p1 WHERE ParamName = @p0", name, value)
        End If
    End Sub

    ''' <summary>The subjects of the messages the stand-in received for the recipient.</summary>
    Public Function Subjects(recipient As String) As String()
        ' Until a message is written the folder may not exist, and that case means no mail.
        If Not Directory.Exists(folder) Then Return {}
        ' A file counts when one of its lines is exactly "X-Envelope-To: " plus the recipient; its
        ' first "Subject: " line gives the text after the prefix, so "Subject:  New BMR NO : 7"
        ' yields " New BMR NO : 7" with its leading space. A matching file without a Subject line
        ' makes First throw, and the order follows GetFiles.
        Return Directory.GetFiles(folder, "*.eml").Select(Function(f) File.ReadAllLines(f)) _
            .Where(Function(lines) lines.Contains("X-Envelope-To: " & recipient)) _
            .Select(Function(lines) lines.First(Function(l) l.StartsWith("Subject: ")).Substring("Subject: ".Length)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For i = saved.Count - 1 To 0 Step -1
            If saved(i).Value Is Nothing Then
                Db.Execute("DELETE FROM comParameter WHERE ParamName = @p0", saved(i).Key)
            Else
                Db.Execute("UPDATE comParameter SET ParamValue = @p1 WHERE ParamName = @p0", saved(i).Key, saved(i).Value)
            End If
        Next
        ' Waiting for the exit happens before the folder is deleted, whether the process was
        ' killed here or had already stopped.
        If Not server.HasExited Then server.Kill()
        server.WaitForExit()
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub
End Class

''' <summary>
''' xUnit runs tests in the same collection one after another, and IClassFixture shares one
''' SmtpFixture across all tests of the class.
''' </summary>
<Collection("Database")>
Public Class MailProductionTests
    Implements IClassFixture(Of SmtpFixture)
    Private ReadOnly smtp As SmtpFixture
    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets fresh ids, a fresh plant, product and
    ''' bill of materials, and a unique recipient whose mail other tests cannot add to.
    ''' </summary>
    Private ReadOnly company As Guid = NewId(), location As Guid = NewId()
    Private ReadOnly plant As Guid = NewPlant(location), product As Guid = NewProduct("Semi " & Tag(), "SP")
    Private stage As Guid
    Private ReadOnly bom As Guid = NewBom(plant, product, stage)
    Private ReadOnly recipient As String = Tag() & "@localhost"

    Public Sub New(smtp As SmtpFixture)
        Me.smtp = smtp
    End Sub

    Private Function OrderDocument() As String
        Dim order = NewOrder(company, location, plant, product, bom, "BMR")
        Return Db.Query("SELECT DocumentID FROM ProductionOrder WHERE ProductionOrderID = @p0", order).Rows(0)(0).ToString()
    End Function

    ''' <summary>The issue screen's lines, of a work order whose document is made here.</summary>
    Private Function IssueLines() As DataSet
        Dim lines = TicketLines("storeman")
        ' Points the first Product row at a newly made work order document, replacing whatever
        ' DocumentID TicketLines put there.
        lines.Tables("Product").Rows(0)("DocumentID") = OrderDocument()
        Return lines
    End Function

    <Fact>
    Public Sub MailsNewBmr()
        Dim errors As String = ""
        Call New dsBMRPropose().Email(OrderDocument(), recipient, "Insert", errors)
        Assert.Equal({" New BMR NO : 7"}, smtp.Subjects(recipient))
        Assert.Equal("", errors)
    End Sub

    <Fact>
    Public Sub RecordsUnusableAddress()
        Dim errors As String = ""
        ' The malformed address must produce the format message. Then CredentialPORT moves to a
        ' free port that nothing listens on, so sending fails and errors is filled. Finally
        ' restores the port so later tests in the class still reach the server.
        Call New dsBMRPropose().Email(OrderDocument(), "not an address", "Insert", errors)
        Assert.StartsWith("Email id not in proper format : Email not send to", errors)
        Dim port = Db.Query("SELECT ParamValue FROM comParameter WHERE ParamName = 'CredentialPORT'").Rows(0)(0)
        Db.Execute("UPDATE comParameter SET ParamValue = @p0 WHERE ParamName = 'CredentialPORT'", DatabaseFixture.FreePort().ToString())
        Try
            errors = ""
            Call New dsBMRPropose().Email(OrderDocument(), recipient, "Insert", errors)
            Assert.NotEqual("", errors)
        Finally
            Db.Execute("UPDATE comParameter SET ParamValue = @p0 WHERE ParamName = 'CredentialPORT'", port)
        End Try
    End Sub

    <Fact>
    Public Sub MailsExtraMaterialReturn()
        Dim document = NewId()
        ' The document number 5 is what the expected subject " New EMRM  NO : 5" carries.
        Db.Execute("INSERT INTO Document (DocumentID, CompanyID, LocationID, DocumentType, DocumentDate, DocumentNumber, PreparedBy) VALUES (@p0, @p1, @p2, 'EMR', '2024-01-15', 5, 'tester')", document, company, location)
        Db.Execute("INSERT INTO ProductionDocument (ProductionDocumentID, DocumentID, PlantID, ToStoreID) VALUES (NEWID(), @p0, @p1, @p2)", document, plant, NewStore(location))
        Dim errors As String = ""
        Call New dsEMRM().Email(document.ToString(), recipient, "EMRM", errors)
        Assert.Equal({" New EMRM  NO : 5"}, smtp.Subjects(recipient))
    End Sub

    <Fact>
    Public Sub MailsBmrIssue()
        Dim errors As String = ""
        Call New dsBMRIssue().EmailBodyIssue(IssueLines(), recipient, errors)
        Assert.Equal({" Issue for BMR"}, smtp.Subjects(recipient))
    End Sub

    <Fact>
    Public Sub MailsBprIssue()
        Dim errors As String = ""
        Call New dsBPRIssue().EmailBodyIssue(IssueLines(), recipient, errors)
        Assert.Equal({" Issue for BMR"}, smtp.Subjects(recipient))
    End Sub

    <Fact>
    Public Sub MailsBprApproval()
        Dim order = NewOrder(company, location, plant, product, bom, "BMR", "Prdn"), line = NewId()
        Db.Execute("INSERT INTO ProductionOrderProduct (ProductionOrderProductID, ProductionOrderID, ProductID, BomId, PlanQuantity, Status) VALUES (@p0, @p1, @p2, @p3, 10, 'New')", line, order, product, bom)
        Dim data As New DataSet
        Into(data, Table("BPRApprove", "WorkOrderNO", "SFGNAME", "FGNAME", "BatchNo", "PlanQuantity")).Rows.Add("7", "Semi", "Pack", "B1", "10")
        Dim errors As String = ""
        ' The line id is passed wrapped in single quotes, and the mail is expected to arrive with
        ' the subject "BPR APPROVAL".
        Assert.Equal("BPR Approve Sucessfully", BprApprove().ApproveBPR(data, #1/20/2024#, "'" & line.ToString() & "'", recipient, errors))
        Assert.Equal({"BPR APPROVAL"}, smtp.Subjects(recipient))
    End Sub
End Class

<Collection("Database")>
Public Class MailInvoiceTests
    Inherits SalesRows
    Implements IClassFixture(Of SmtpFixture)
    Private ReadOnly smtp As SmtpFixture

    Public Sub New(smtp As SmtpFixture)
        Me.smtp = smtp
        ' Runs once per test; because the saved list is restored in reverse, Dispose still ends on
        ' the value from before the class's first test.
        smtp.Setting("SampleInvoiceEmail", "True")
    End Sub

    ''' <summary>Invoices 4 of a sample order whose employee's address is given; returns the mail error message.</summary>
    Private Shared Function Invoice(o As SampleOrder, address As String) As String
        ' The address row's SourceID is the sample order's employee, which ties the invoice mail
        ' to that employee.
        Db.Execute("INSERT INTO CmsAddress (AddressID, SourceID, Email) VALUES (@p0, @p1, @p2)", Code(), o.Employee, address)
        Dim message As String = ""
        Call New dsSpInvoice().SaveInvoice(o.Company.ToString(), o.Lob.ToString(), o.Year.ToString(), Guid.NewGuid().ToString(), "admin", o.LoginDate, 1, o.Location.ToString(), Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), o.Allocation(4), message)
        Return message
    End Function

    <Fact>
    Public Sub MailsInvoiceToTheEmployee()
        Dim o As New SampleOrder, recipient = Code() & "@localhost"
        Assert.Equal("", Invoice(o, recipient))
        Assert.Equal({"Invoice Number : IN/00001/001"}, smtp.Subjects(recipient))
    End Sub

    <Fact>
    Public Sub NamesTheEmployeeWithAnUnusableAddress()
        Dim o As New SampleOrder
        ' The expected message has two spaces before "Emp", followed by the employee id.
        Assert.Equal("Email id not in proper format : Email not send to  Emp " & o.Employee, Invoice(o, "not an address"))
    End Sub
End Class
