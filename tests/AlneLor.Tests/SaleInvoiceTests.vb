' Checks sale invoice printing by running the program as a child process with a "|PMS|"-separated
' command line, then reading the text export or merged PDF it leaves in ProgramDir. Database seeds
' a fresh database with one format row and two invoices, Report writes the placeholder report that
' format names, Print builds the command line, and Rows parses the export's listing. Each test
' calls Database and Report before Print, and deletes the expected output first so a file from an
' earlier run cannot satisfy it. The prefix p gives each test its own invoice numbers and export
' names.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Text.RegularExpressions

''' <summary>The sale invoice (remarksstyle 1102): a Windows print from the start's command line, through WindowsPrintingCustom to SK_SaleInvoicePreview.</summary>
Public Class SaleInvoiceTests
    ''' <summary>
    ''' Format G_SALE_WIN printing <paramref name="rpt"/>; company Alne Pharma with UPI id <paramref name="upi"/> (Nothing: none);
    ''' party City Medicals; GST12 = CGST 6% + SGST 6%; invoices P-1 (Gross 1120: 10 x 50 and 5+1 x 100) and P-2 (Gross 560: 4 x 50 and 3 x 100).
    ''' </summary>
    Private Shared Function Database(p As String, rpt As String, Optional upi As String = "alnepharma@upi") As String
        ' Gross is the line amounts plus 12% tax, split by the two GST12 rows into CGST 6% and
        ' SGST 6%: P-1 is 500 + 500 = 1000 plus 120, giving 1120, and P-2 is 200 + 300 = 500 plus
        ' 60, giving 560. A Nothing upi becomes SQL null, and any other value is quoted.
        Return NewDatabase("insert into distributionparameter(recordname, headline10, remarksstyle, ProductOrder, customfooter, InWordsPosition, printcreditadj, hlinestyle, extralines) values ('G_SALE_WIN', '" & rpt & "', 1102, 0, 0, '0', 1, 0, 0);" &
            "insert into company(name, bank1upiid) values ('Alne Pharma', " & If(upi Is Nothing, "null", "'" & upi & "'") & ");" &
            "insert into party(pcode, pname, msrno, partydistrict, phone1) values (101, 'City Medicals', 1, 1, '9876543210'), (201, 'CGST Payable', 0, 0, ''), (202, 'SGST Payable', 0, 0, ''), (301, 'Sales GST 12', 0, 0, ''), (401, 'Ravi Salesman', 0, 0, '');" &
            "insert into msr(msrno, msrname, asmno) values (1, 'MSR One', 1); insert into district(districtno, districtname, areano) values (1, 'Pune', 1);" &
            "insert into taxplan(taxname, account, taxplanaccount, orderby, TaxOnRate, TaxOnFree, percent, afterbefore, LessPerOnAmt, CalculateOn, taxsur, TaxInQty, schemewisetaxplan, printname) values " &
            "('GST12', 201, 301, 1, 1, '0', 6, 0, 0, '2', 0, 0, 0, 'CGST 6%'), ('GST12', 202, 301, 2, 1, '0', 6, 0, 0, '2', 0, 0, 0, 'SGST 6%');" &
            "insert into product(pno1, pname, prodpack) values (1, 'Paracetamol 500', '10x10'), (2, 'Cough Syrup', '100ml'); insert into Stock(pno1, batchno, mrp) values (1, 'B1', 60), (2, 'B2', 120);" &
            "insert into sale(invno, Invdate, pcode, type, Gross, printcopy, salespersonno) values ('" & p & "-1', '2026-01-10', 101, 'SALE', 1120, 0, 401), ('" & p & "-2', '2026-01-11', 101, 'SALE', 560, 0, 401);" &
            "insert into saledetail(invno, pno1, batchno, RecPos, productPos, taxper, quantity, freequantity, rate, mrp, orgrate, orgmrp, amount, discount, discountper, discountrs, disfornet) values " &
            "('" & p & "-1', 1, 'B1', 1, 1, 'GST12', 10, 0, 50, 60, 0, 60, 500, 0, 0, 0, 0), ('" & p & "-1', 2, 'B2', 2, 2, 'GST12', 5, 1, 100, 120, 0, 120, 500, 0, 0, 0, 0)," &
            "('" & p & "-2', 1, 'B1', 1, 1, 'GST12', 4, 0, 50, 60, 0, 60, 200, 0, 0, 0, 0), ('" & p & "-2', 2, 'B2', 2, 2, 'GST12', 3, 0, 100, 120, 0, 120, 300, 0, 0, 0, 0);" &
            "insert into Pcopymaster(Pcopyno) values ('1'), ('2');")
    End Function

    ''' <summary>The placeholder report in the work area: the eleven tables the job binds (the first as <paramref name="first"/>), then an HSN subreport.</summary>
    Private Shared Sub Report(rpt As String, Optional first As String = "sale")
        ' The first line may carry a column list, as the QR test passes. The lines after
        ' "subreport HSN" name the subreport's tables, which the listing shows indented under
        ' "Subreport HSN".
        File.WriteAllText(Path.Combine(ProgramDir, rpt), String.Join(vbLf, first, "saledetail", "Party", "Product", "Stock", "Company", "Pcopymaster", "Sizedata", "Unit", "Salesreturndetail", "Doctor", "subreport HSN", "sale", "saledetail"))
    End Sub

    ''' <summary>Runs the start's command line printing <paramref name="invnos"/> to <paramref name="device"/>, one by one when asked.</summary>
    Private Shared Sub Print(dbFile As String, invnos As String, device As String, Optional oneByOne As Boolean = False)
        ' The device is the seventh field. The connection string points the program at the SQLite
        ' file.
        Dim f As New List(Of String) From {"G_SALE_WIN", "G_SALE_WIN", invnos, "0", "0", "1", device, "", "x", "admin", ConnectionFor(dbFile), "/tmp", "PRN"}
        ' These four fields bring the count to 17, so the final "1" lands in zero-based field 16.
        ' That is the one-by-one field TextExport also sets.
        If oneByOne Then f.AddRange({"0", "", "", "1"})
        ' RunProgram's output is ignored because results are read from the files the program
        ' writes.
        RunProgram(String.Join("|PMS|", f))
    End Sub

    ''' <summary>The rows of the report's own table <paramref name="table"/> in an export's listing, each as column → value.</summary>
    Private Shared Function Rows(listing As String, table As String) As List(Of Dictionary(Of String, String))
        ' Trimming CR lets CRLF and LF listings parse the same way.
        Dim lines() As String = listing.Split(vbLf(0)).Select(Function(l) l.TrimEnd(vbCr(0))).ToArray()
        ' The " (" keeps "sale" from matching "saledetail". The subreport's tables are indented,
        ' so StartsWith skips them and only the report's own table is found.
        Dim i As Integer = Array.FindIndex(lines, Function(l) l.StartsWith("Table " & table & " ("))
        Assert.True(i >= 0, "no table " & table)
        Dim result As New List(Of Dictionary(Of String, String))
        ' Rows are the lines directly after the header that start with two spaces, a number and ":
        ' ". The first other line ends the table.
        Do While i + 1 < lines.Length AndAlso Regex.IsMatch(lines(i + 1), "^  \d+: ")
            i += 1
            ' For example, "  1: invno = A-1; Gross = 1120" gives {invno: A-1, Gross: 1120}.
            ' Splitting at the first " = " only keeps any later " = " inside the value, and a
            ' repeated column name makes ToDictionary throw.
            result.Add(lines(i).Substring(lines(i).IndexOf(": ") + 2).Split({"; "}, StringSplitOptions.None).ToDictionary(Function(c) Split(c, " = ", 2)(0), Function(c) Split(c, " = ", 2)(1)))
        Loop
        Return result
    End Function

    <Fact>
    Public Sub TextExportGetsTheInvoicesTheirLinesPartyAndTaxTotals()
        Dim dbFile As String = Database("A", "SaleA.rpt")
        Report("SaleA.rpt")
        Dim export As String = Path.Combine(ProgramDir, "SALE-A-1,A-2.txt")
        File.Delete(export)
        Print(dbFile, "A-1,A-2", "TXT")
        Dim s As String = File.ReadAllText(export)
        Dim sale = Rows(s, "sale")
        Assert.Equal({"A-1", "A-2"}, sale.Select(Function(r) r("invno")))
        Assert.Equal({"1120", "560"}, sale.Select(Function(r) r("Gross")))
        Assert.All(sale, Sub(r)
                             Assert.Equal("101", r("pcode")) : Assert.Equal("Pune", r("districtname")) : Assert.Equal("MSR One", r("msrname"))
                             Assert.Equal("Ravi Salesman", r("SalesMan")) : Assert.Equal("1", r("printcopy"))
                             ' Both tax accounts appear in one field, CGST first, joined by a CR.
                             Assert.Equal("CGST Payable" & vbCr & "SGST Payable", r("Accname"))
                         End Sub)
        ' Each tax account's on-amount and tax add up: CGST and SGST 6% each on 1000 and on 500.
        Assert.Equal({"2000", "1000"}, sale.Select(Function(r) r("TotalOnTaxAmt")))
        ' Each account's 6% adds up: 60 + 60 = 120 on A-1's 1000, and 30 + 30 = 60 on A-2's 500.
        Assert.Equal({"120", "60"}, sale.Select(Function(r) r("TotalTaxAmt")))
        Dim lines = Rows(s, "saledetail")
        ' The detail rows come out per invoice in RecPos order, with the seeded quantities and
        ' amounts.
        Assert.Equal({"A-1/1/10/500", "A-1/2/5/500", "A-2/1/4/200", "A-2/2/3/300"}, lines.Select(Function(r) r("invno") & "/" & r("pno1") & "/" & r("quantity") & "/" & r("amount")))
        ' Every line shows the first GST12 row's percent and print name, along with the sales
        ' account it posts to.
        Assert.All(lines, Sub(r) Assert.Equal("6/CGST 6%/Sales GST 12", r("Taxpercent") & "/" & r("TaxPrintname") & "/" & r("Postingaccountname")))
        Assert.Contains(Rows(s, "Party"), Function(r) r("pcode") = "101" AndAlso r("pname") = "City Medicals")
        Assert.Equal("Alne Pharma", Rows(s, "Company").Single()("name"))
        ' Two copy rows are seeded, but the listing holds only copy "1".
        Assert.Equal("1", Rows(s, "Pcopymaster").Single()("Pcopyno"))
        ' Line endings are normalised so the subreport header and its indented table line match as
        ' adjacent lines.
        Assert.Contains("Subreport HSN" & vbLf & "  Table sale (2 rows)", s.Replace(vbCr & vbLf, vbLf))
    End Sub

    <Theory>
    <InlineData("alnepharma@upi")>
    <InlineData(Nothing)>
    Public Sub PaymentQrCodeReportGetsAnInvoicesUpiQrOrABlankImage(upi As String)
        Dim dbFile As String = Database("Q", "SaleQ.rpt", upi)
        ' The main table lists just the three columns the test reads.
        Report("SaleQ.rpt", "sale: invno, Gross, PaymentQrCode")
        Dim export As String = Path.Combine(ProgramDir, "SALE-Q-1,Q-2.txt")
        File.Delete(export)
        Print(dbFile, "Q-1,Q-2", "TXT")
        Dim sale = Rows(File.ReadAllText(export), "sale")
        Assert.Equal({"Q-1", "Q-2"}, sale.Select(Function(r) r("invno")))
        For Each r In sale
            ' PaymentQrCode holds a base64-encoded image.
            Using image As New Bitmap(New MemoryStream(Convert.FromBase64String(r("PaymentQrCode"))))
                Dim read = New ZXing.BarcodeReader().Decode(image)
                If upi Is Nothing Then
                    ' Without a UPI id the image is 8 pixels wide and holds no readable code.
                    Assert.Equal(8, image.Width) : Assert.Null(read)
                Else
                    ' For Q-1 the expected text ends "tn=Bill%20No%20Q-1&am=1120.00", with the "@"
                    ' of the id percent-encoded. When nothing decodes, read?.Text is Nothing and
                    ' the comparison fails.
                    Assert.Equal("upi://pay?pa=alnepharma%40upi&pn=Alne%20Pharma&cu=INR&tn=Bill%20No%20" & r("invno") & "&am=" & r("Gross") & ".00", read?.Text)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub OneByOnePdfsOfTwoInvoicesAreMergedIntoOne()
        Dim dbFile As String = Database("M", "SaleM.rpt")
        Report("SaleM.rpt")
        ' Old merged files are removed so that Single below sees only this run's file.
        For Each old In Directory.GetFiles(ProgramDir, "SALE-2-Invoice-*.pdf") : File.Delete(old) : Next
        Print(dbFile, "M-1,M-2", "PDF", True)
        Dim merged As String = Directory.GetFiles(ProgramDir, "SALE-2-Invoice-*.pdf").Single()
        ' The "-" argument makes pdftotext write the text to standard output.
        Dim psi As New ProcessStartInfo("pdftotext", """" & merged & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim text As String
        Using p As Process = Process.Start(psi)
            ' Removing all whitespace makes the checks independent of the PDF layout, which is why
            ' the expected strings have no spaces.
            text = Regex.Replace(p.StandardOutput.ReadToEnd(), "\s", "")
        End Using
        ' Each part holds its own invoice; the parts are gone once merged.
        Assert.Equal(2, Regex.Matches(text, "ReportSaleM\.rpt").Count)
        ' Each part lists a sale table of one row, and never both invoices together.
        Assert.Contains("Tablesale(1rows)1:", text)
        Assert.DoesNotContain("Tablesale(2rows)", text)
        Assert.Contains("invno=M-1;", text)
        Assert.Contains("invno=M-2;", text)
        ' The per-invoice PDFs must not remain beside the merged one.
        Assert.False(File.Exists(Path.Combine(ProgramDir, "SALE-M-1.pdf")) OrElse File.Exists(Path.Combine(ProgramDir, "SALE-M-2.pdf")))
    End Sub
End Class
