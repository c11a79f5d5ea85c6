Imports RKbaseCommon.CommonRes
Imports ReportViewer

''' <summary>One test for each thing the report window does, run as the host runs it.</summary>
Public Class ReportWindowTests
    <Fact>
    Public Sub ViewShowsTheReportWithFormulasParametersSelectionAndConnection()
        CurrentUser.UserFullName = "Ann Lee"
        ODBCConnStr = "dsn=erp;Database=sales;UID=rk;PWD=x"
        Dim shown As Boolean
        Using form As frmRepView = NewForm("Name=Sales", "Title=Sales 2026", "Formula1=TEXT1='North'", "Formula4='Q4'", "Parameter1=7", "Parameter10=last",
                                           Filter("=", "Orders.Region", "String", "North"))
            ' BeforeShow is expected during Execute, before the window is shown.
            AddHandler form.BeforeShow, Sub(report, e) shown = True
            form.Execute()
            Assert.True(shown AndAlso form.Visible)
            Assert.Equal("Sales 2026", form.Text)
            Dim text As String = form.CrystalReportViewer1.Text
            ' The filter "=" on Orders.Region becomes the selection shown; Formula4 has no name of
            ' its own, so it is expected as TEXT4; ParameterN is expected at index N-1 (1 to 0, 10
            ' to 9); the connection line comes from the dsn, Database and UID of ODBCConnStr.
            For Each line As String In {"Selection: ({Orders.Region} = 'North')", "Formula TEXT1: 'North'", "Formula TEXT4: 'Q4'", "Formula TXT 55: ""Ann Lee""",
                                        "Parameter 0: 7", "Parameter 9: last", "Connection: erp, sales, rk"}
                Assert.Contains(line, text)
            Next
            ' WriteLog appends only when the LogFile setting is not empty, so this passes only if
            ' the test config names tests.log in the current directory.
            Assert.Contains("RepOpen Sales.RPT", File.ReadAllText("tests.log"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintGoesToTheDefaultPrinterWithCopiesOrToTheNamedPrinterInLandscape()
        Dim output As String = Printed(Sub() NewForm("Name=Sales", "Destination=1", "Copies=3").Execute())
        ' With no printer name in DATA1 the report goes to the default printer, and pages 1 to
        ' 1000 are expected.
        Assert.Contains("Printer: default, copies 3, pages 1-1000", output)
        output = Printed(Sub() NewForm("Name=Sales", "Destination=1", "DATA1=Office", "Copies=2").Execute())
        ' A printer named in DATA1 is expected to go through the PrintOutputController in
        ' landscape.
        Assert.Contains("Printer: Office, crPaperOrientationLandscape, copies 2", output)
        Assert.Contains("Report: " & Reports, output)
    End Sub

    <Fact>
    Public Sub PushedDataGoesToTheReportWithoutTheRecordCheck()
        ' The config file is shared by all tests, which run one at a time, so this setting is
        ' removed in Finally.
        SetSetting("CheckQuery.Sales", "SELECT COUNT(*) FROM Orders WHERE @Selection <> ''")
        Dim table As New DataTable
        table.Columns.Add("Region")
        table.Rows.Add("North")
        Try
            Using form As frmRepView = NewForm("Name=Sales", "Parameter2=x")
                form.Connection = NoServer()
                form.DataSource = table
                form.Execute()
                Assert.Contains("Row: North", form.CrystalReportViewer1.Text)
                ' Parameter2 is expected at index 1, next to the rows of the DataTable pushed as
                ' the data source.
                Assert.Contains("Parameter 1: x", form.CrystalReportViewer1.Text)
            End Using
        Finally
            SetSetting("CheckQuery.Sales", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CloudReportIsDownloadedAndOpenedFromApplicationData()
        Dim deploy As String = Path.Combine(Path.GetTempPath(), "deploy-test")
        Directory.CreateDirectory(Path.Combine(deploy, "cloud-test", "reports"))
        File.WriteAllText(Path.Combine(deploy, "cloud-test", "reports", "Sales.RPT"), "{Orders.Cloud} = 1")
        Dim local As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DraroVo", "cloud-test")
        ' The local copy is deleted first, because DownloadReportIfNeeded returns early when the
        ' file already exists.
        If Directory.Exists(local) Then Directory.Delete(local, True)
        ' A file URI lets WebClient copy from the local deploy folder as if from a server.
        SetSetting("DeployServer", New Uri(deploy).AbsoluteUri)
        SetSetting("CloudClient", "cloud-test")
        Try
            Using form As frmRepView = NewForm("Name=Sales")
                form.Execute()
                Assert.Contains("Report: " & Path.Combine(local, "reports", "Sales.RPT"), form.CrystalReportViewer1.Text)
                ' The stub engine reads the file's text as the selection, which shows the
                ' downloaded copy was the one opened.
                Assert.Contains("Selection: {Orders.Cloud} = 1", form.CrystalReportViewer1.Text)
            End Using
        Finally
            SetSetting("CloudClient", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub AfterReportUpdateRunsOnTheConnectionOnceConfirmed()
        Dim said As New List(Of String)
        Using form As frmRepView = NewForm("Name=Sales", "AFTERREPSQL=UPDATE Orders SET Printed = 1 WHERE Id = %[Orders.Id]", Filter("=", "Orders.Id", "Int32", "42"))
            form.Connection = NoServer()
            ' The first box, the update question, gets Yes; the second, titled "Execute After
            ' Report Script", gets OK, and only its title is checked.
            Answer(Reply(said, DialogResult.Yes), Reply(said))
            form.Execute()
        End Using
        Assert.Equal(2, said.Count)
        Assert.StartsWith("StartReport: Do you want to update records", said(0))
        Assert.StartsWith("Execute After Report Script: ", said(1))
    End Sub

    <Fact>
    Public Sub EmailThroughSmtpSendsTheExportsAndAttachmentsAndLogsTheMail()
        Dim port As Integer
        ' The server starts first so that its port can be stored with the other SMTP preferences.
        Dim received As Task(Of String) = MailServer(port)
        SetPreference("DefaultMail", "SMTP")
        SetPreference("SMTPServer", "127.0.0.1")
        SetPreference("Port", port)
        SetPreference("DefaultName", "Report Desk")
        Dim extra As String = Path.Combine(Temp, "terms.txt")
        File.WriteAllText(extra, "terms")
        Dim sent As Boolean
        ' DATA1 holds two recipients separated by "; ", and DATA4's two names give two exports of
        ' the report.
        Using form As frmRepView = NewForm("Name=Sales", "DATA1=ann@example.com; bob@example.com", "DATA2=Invoice 7", "DATA3=See attached.", "DATA4=Inv|Copy", "Attachments=" & extra)
            form.Execute()
            AddHandler form.EmailSent, Sub() sent = True
            Answer(Sub(dialog)
                       Assert.Equal("Invoice 7", dialog.Controls("txtSubject").Text)
                       dialog.Controls("txtFrom").Text = "desk@example.com"
                       ' Index 2 of the format list is Rich Text, so both exports are expected as
                       ' .rtf files.
                       DirectCast(dialog.Controls("cmbType"), ComboBox).SelectedIndex = 2
                       dialog.AcceptButton.PerformClick()
                   End Sub)
            form.mnuSendToMail.PerformClick()
        End Using
        ' The server task ends on QUIT or when the connection closes; ten seconds is the limit.
        Assert.True(received.Wait(10000) AndAlso sent)
        For Each part As String In {"Subject: Invoice 7", "To: ann@example.com, bob@example.com", "Report Desk", "Inv.rtf", "Copy.rtf", "terms.txt"}
            Assert.Contains(part, received.Result)
        Next
        ' The second export, Copy, is expected to hold only page 2, and the first, Inv, to use the
        ' RichText format.
        Assert.Contains("Pages: 2-2", File.ReadAllText(Path.Combine(Temp, "Copy.rtf")))
        Assert.Contains("Format: RichText", File.ReadAllText(Path.Combine(Temp, "Inv.rtf")))
        ' The log line is expected to name the sender typed in the dialog, not the DefaultName
        ' preference.
        Assert.Contains("Mail from desk@example.com to ann@example.com: Invoice 7", File.ReadAllText("tests.log"))
    End Sub

    <Fact>
    Public Sub EmailThroughMapiHandsThePdfToTheMailProgram()
        SetPreference("DefaultMail", "MAPI")
        Try
            Using form As frmRepView = NewForm("Name=Sales", "DATA1=ann@example.com;bob@example.com", "DATA2=Invoice 7", "DATA3=See attached.")
                form.Execute()
                ' The subject set after Execute is expected to replace the one from DATA2.
                form.EMailSubject = "Invoice 8"
                Dim output As String = Printed(Sub() form.mnuSendToMail.PerformClick())
                ' The MAPI stub joins recipients with "; ", so this shows that DATA1 without a
                ' space after ";" still gives two recipients.
                Assert.Contains("To: ann@example.com; bob@example.com" & vbLf & "Subject: Invoice 8" & vbLf & "Body: See attached.", output)
                ' 12 is the length of "Attachment: ", so this takes the path that follows it.
                Dim attachment As String = output.Substring(output.IndexOf("Attachment: ") + 12).Trim()
                Assert.EndsWith("_Sales.RPT.pdf", attachment)
                Assert.Contains("Format: PortableDocFormat", File.ReadAllText(attachment))
            End Using
        Finally
            SetPreference("DefaultMail", "SMTP")
        End Try
    End Sub

    <Fact>
    Public Sub PdfMenuOffersTheTitleAsFileNameAndWritesThePdf()
        Dim target As String = Path.Combine(Temp, "chosen.pdf")
        ' Deleting first ensures the check below reads a file written by this test; File.Delete
        ' does not throw on a missing file.
        File.Delete(target)
        Dim offered As String = Nothing
        Using form As frmRepView = NewForm("Name=Sales", "Title=Sales 1/2")
            form.Execute()
            Answer(Sub(dialog)
                       ' The file name is taken to be the only editable, DropDown-style combo box
                       ' of the save dialog.
                       Dim fileName As Control = dialog.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                       offered = fileName.Text
                       fileName.Text = target
                       dialog.AcceptButton.PerformClick()
                   End Sub)
            form.MainMenuStrip.Items("mnuExportPdf").PerformClick()
        End Using
        ' The "/" in the title is expected to become "-" in the file name offered.
        Assert.Equal("Sales 1-2", offered)
        Assert.StartsWith("Format: PortableDocFormat", File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub BeforeShowHandlersChangeTheLayout()
        Using form As frmRepView = NewForm("Name=Sales")
            ' These changes are expected to apply before the window is shown, because the stub
            ' viewer draws its text when it becomes visible.
            AddHandler form.BeforeShow, Sub()
                                            form.SetPortrait()
                                            form.SetLeft("Total", 300)
                                            form.SetAlign("Total", "right")
                                            form.SetFontStyle("Total", "Bold Italic")
                                            form.SetCanGrow("Total", True)
                                            form.Suppress("PageFooter", True)
                                        End Sub
            form.Execute()
            Dim text As String = form.CrystalReportViewer1.Text
            Assert.Contains("Orientation: Portrait", text)
            Assert.Contains("Object PageNumber: left 7500", text)
            Assert.Contains("Object Title1: left 0, width 10500", text)
            ' Total is made on first use, so its width stays 0; "Bold Italic" is expected to give
            ' both style flags.
            Assert.Contains("Object Total: left 300, width 0, RightAlign, can grow, Bold, Italic", text)
            Assert.Contains("Section PageFooter: suppressed", text)
            form.SetLandscape()
            Assert.Equal(CrystalDecisions.Shared.PaperOrientation.Landscape, form.Report.PrintOptions.PaperOrientation)
        End Using
    End Sub

    <Fact>
    Public Sub FormulaHelpersAreCallable()
        ' The helpers need no Execute and no report.
        Dim form As New frmRepView
        Assert.Equal("'O''Hara''s'", form.ValidValue("O'Hara's", "String"))
        Assert.Equal("0", form.ValidValue("", "Double"))
        ' A date with a time is expected as date(y,mm,dd) without the time; a type not handled,
        ' such as Decimal, gives Nothing.
        Assert.Equal("date(2026,03,01)", form.ValidValue("2026-03-01 10:30", "DateTime"))
        Assert.Null(form.ValidValue("1", "Decimal"))
        Assert.Equal("'O'Hara'", form.ValidValue1("O'Hara", "String"))
        Assert.Equal("''", form.GetValidString(Nothing))
        ' Spaces and brackets become "_", "#" "Num", "%" "Perc", "&" "And", "é" "_", and the old
        ' extension is replaced by .RPT.
        Assert.Equal("Sales__Q1__Num2PercAnd_.RPT", form.InvalidateReportName("Sales (Q1) #2%&é.old"))
        ' %1n takes the trimmed number 5 and drops the |note| after it, %2ls quotes A, %3d makes a
        ' date(...) call, and "%%" becomes "%".
        Assert.Equal("({T.Qty} > 5 and {T.Name} = 'A' and {T.Day} = date(2026,01,02)) 100%", form.BuildStatement("({T.Qty} > %1n|note| and {T.Name} = %2ls and {T.Day} = %3d) 100%%", New Collection From {" 5 ", "A", "2026-01-02"}))
    End Sub

    <Fact>
    Public Sub ClosingTheWindowDisposesTheReport()
        Dim form As frmRepView = NewForm("Name=Sales")
        form.Execute()
        ' The form is not in a Using block here, so the report can only have been disposed by
        ' closing the window.
        form.Close()
        Assert.True(form.Report.IsDisposed)
    End Sub
End Class
