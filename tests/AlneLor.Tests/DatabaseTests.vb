Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports AlneLor

''' <summary>The database through the program's own functions: each Access construct of their given SQL, writing, deleting, filtering,
''' a recordset in memory, and the start's connection through PMS_DATA_DIR.</summary>
Public Class DatabaseTests
    ''' <summary>A new database holding <paramref name="rows"/>, made the program's (ConnectionString, GlobalConnection; WArea the program's folder).</summary>
    Private Shared Function Use(rows As String) As String
        Dim db As String = NewDatabase(rows)
        asModSaleInvoicePrint.ConnectionString = ConnectionFor(db)
        asModSaleInvoicePrint.GlobalConnection = New ADODB.Connection
        asModSaleInvoicePrint.GlobalConnection.Open(asModSaleInvoicePrint.ConnectionString)
        asModSaleInvoicePrint.WArea = ProgramDir
        Return db
    End Function

    ''' <summary>Runs the program's code on a thread of its own (a message box would wait for ever), failing after 60 seconds.</summary>
    Private Shared Sub Bounded(work As Action)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try : work() : Catch ex As Exception : failure = ex : End Try
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Assert.True(t.Join(60000), "the program's code did not return")
        If failure IsNot Nothing Then Throw New Exception("the program's code failed", failure)
    End Sub

    ''' <summary>The rows <paramref name="sql"/> reads from <paramref name="db"/>, each its values joined with "/".</summary>
    Friend Shared Function Query(db As String, sql As String) As String()
        Using con As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(sql, con)
            con.Open()
            Using rd = cmd.ExecuteReader()
                Dim rows As New List(Of String)
                While rd.Read()
                    rows.Add(String.Join("/", Enumerable.Range(0, rd.FieldCount).Select(Function(i) Convert.ToString(rd(i), CultureInfo.InvariantCulture))))
                End While
                Return rows.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>CreateSalePaymentQrData reads the company with SELECT TOP 1 (OleDb) and copies the sales into a recordset in memory, each with its UPI QR code.</summary>
    <Fact>
    Public Sub PaymentQrDataIsAnInMemoryCopyOfTheSalesWithTheFirstCompanysQr()
        Use("insert into company(name, bank1upiid) values ('Alne Pharma', 'alne@upi'), ('Other Co', 'other@upi'); insert into sale(invno, Gross) values ('Q1', 250), ('Q2', 75.5);")
        Dim qr As ADODB.Recordset = Nothing
        Bounded(Sub()
                    Dim sales As New ADODB.Recordset
                    sales.Open("select invno, Gross from sale order by invno", asModSaleInvoicePrint.GlobalConnection, ADODB.CursorTypeEnum.adOpenStatic)
                    qr = GetType(asModSaleInvoicePrint).GetMethod("CreateSalePaymentQrData", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {sales, asModSaleInvoicePrint.ConnectionString})
                End Sub)
        Assert.Equal(2, qr.RecordCount)
        Assert.Equal({"invno", "Gross", "PaymentQrCode"}, Enumerable.Range(0, qr.Fields.Count).Select(Function(i) qr.Fields(i).Name))
        For Each sale In {({"Q1", "250.00"}), ({"Q2", "75.50"})}
            Assert.Equal(sale(0), qr.Fields("invno").Value)
            Using image As New Bitmap(New MemoryStream(CType(qr.Fields("PaymentQrCode").Value, Byte())))
                Assert.Equal("upi://pay?pa=alne%40upi&pn=Alne%20Pharma&cu=INR&tn=Bill%20No%20" & sale(0) & "&am=" & sale(1), New ZXing.BarcodeReader().Decode(image)?.Text)
            End Using
            qr.MoveNext()
        Next
    End Sub

    ''' <summary>SK_InvTaxDetail_PMSR deletes the sale's tax rows of its type (Delete * From … Val(Type) = '1'), adds a row per tax account
    ''' through AddNew/Update and adds the account's later lines to it (Val(Account) = '201', UpdateBatch); rows of other types stay.</summary>
    <Fact>
    Public Sub SaleTaxDetailIsRewrittenAsOneRowPerAccount()
        Dim db As String = Use("insert into party(pcode, pname) values (101, 'City Medicals'), (201, 'GST Output 12');" &
            "insert into taxplan(taxname, account, orderby, TaxOnRate, TaxOnFree, percent, afterbefore, LessPerOnAmt, CalculateOn, taxsur) values ('GST12', 201, 1, 1, '0', 12, 1, 0, '2', 0);" &
            "insert into sale(invno, pcode) values ('S1', 101); insert into saledetail(invno, pno1, batchno, taxper, quantity, freequantity, rate, mrp, discount) values " &
            "('S1', 11, 'B11', 'GST12', 10, 0, 100, 150, 0), ('S1', 12, 'B12', 'GST12', 4, 0, 50, 60, 0);" &
            "insert into Invtaxdetail(invno, type, account, Accountname, TaxOnAmt, TaxAmt) values ('S1', '1', 201, 'old', 999, 99), ('S1', '2', 201, 'transfer', 5, 1);")
        Bounded(Sub() asModSaleInvoicePrint.SK_InvTaxDetail_PMSR("S1", asModSaleInvoicePrint.GlobalConnection, 1))
        Assert.Equal({"S1/1/201/GST Output 12/1200/144", "S1/2/201/transfer/5/1"}, Query(db, "select invno, type, account, Accountname, TaxOnAmt, TaxAmt from Invtaxdetail order by type"))
    End Sub

    ''' <summary>ReturnBalance sums the party's entries between #m-d-yyyy# dates (the year start and the day before the date asked),
    ''' on a dd/MM/yyyy system and on a month-first one.</summary>
    <Fact>
    Public Sub BalanceCountsTheEntriesFromTheYearStartToTheDayBefore()
        Use("insert into company(yearfrom) values ('2024-04-01'); insert into party(pcode, pname, accounttype, dropening, cropening) values (101, 'City Medicals', 1, 1000, 0);" &
            "insert into sale(invno, invdate, pcode, gross) values ('S1', '2024-03-31', 101, 50), ('S2', '2024-05-10', 101, 500), ('S3', '2024-06-15', 101, 700);" &
            "insert into money(mno, mdate) values ('M1', '2024-05-20'); insert into moneydetail(mno, pcode, cramount, dramount) values ('M1', 101, 300, 0);")
        For Each culture In {"en-GB", "en-US"}
            Dim balance As Object = Nothing
            Bounded(Sub()
                        Thread.CurrentThread.CurrentCulture = New CultureInfo(culture)
                        balance = asModSaleInvoicePrint.ReturnBalance(101, #6/15/2024#)
                    End Sub)
            Assert.Equal(1200.0, CDbl(balance))
        Next
    End Sub

    ''' <summary>Sk_BillAdjustmentDetail lists a sale's credit note and receipt numbered 'CDT-' + creditno and 'MRT-' + mno, with balances.</summary>
    <Fact>
    Public Sub BillAdjustmentsListTheCreditNoteAndReceiptWithTheirPrefixes()
        Use("insert into sale(invno, Gross) values ('S1', 1000); insert into Credit(creditno, Creditdate, Gross) values ('CN1', '2024-05-01', 200);" &
            "insert into moneydetail(mno, mdate, cramount) values ('M1', '2024-05-20', 300);" &
            "insert into adjustvalue(type, fromno, Tono, Totype, amount) values (1, 'S1', 'CN1', '', 200), (15, 'M1', 'S1', 'Distribution', 300);")
        Dim no As Object = "", dates As Object = "", gross As Object = "", paid As Object = "", balance As Object = ""
        Bounded(Sub() asModSaleInvoicePrint.Sk_BillAdjustmentDetail("S1", 1, asModSaleInvoicePrint.GlobalConnection, no, dates, gross, paid, balance))
        Assert.Equal({"CDT-CN1", "01/05/24", "200", "200", "800"}, {no, dates, gross, paid, balance}.Select(Function(v) Split(CStr(v), vbCr)(0)))
        Assert.Equal({"MRT-M1", "20/05/24", "300", "300", "500"}, {no, dates, gross, paid, balance}.Select(Function(v) Split(CStr(v), vbCr)(1)))
    End Sub

    ''' <summary>For a money receipt (type 4) each bill's balance is its own amount less its own payment, and a first balance of 0 keeps its line.</summary>
    <Fact>
    Public Sub ReceiptAdjustmentsBalanceEachBillByItsOwnPayment()
        Use("insert into sale(invno, Invdate, Gross) values ('S1', '2024-05-01', 500), ('S2', '2024-05-02', 300); insert into moneydetail(mno, mdate, cramount) values ('M1', '2024-05-20', 600);" &
            "insert into adjustvalue(type, fromno, Tono, Totype, amount) values (15, 'M1', 'S1', 'Distribution', 500), (15, 'M1', 'S2', 'Distribution', 100);")
        Dim no As Object = "", dates As Object = "", gross As Object = "", paid As Object = "", balance As Object = ""
        Bounded(Sub() asModSaleInvoicePrint.Sk_BillAdjustmentDetail("M1", 4, asModSaleInvoicePrint.GlobalConnection, no, dates, gross, paid, balance))
        Assert.Equal({"SALE-S1", "SALE-S2"}, Split(CStr(no), vbCr))
        Assert.Equal({"0", "200"}, Split(CStr(balance), vbCr))
    End Sub

    ''' <summary>AMTINWORDS and DstCal end on an unmatched or empty "!" operand, RupeesInWords ends on ten digits, and paise are rounded (1.29 gives Twenty Nine).</summary>
    <Fact>
    Public Sub AmountInWordsAndFooterSumsEndAndRound()
        Dim unmatched As Object = Nothing, paise As Object = Nothing, crores As Object = Nothing, empty As Object = Nothing, trailing As Object = Nothing
        Bounded(Sub()
                    unmatched = PmsModDos1.AMTINWORDS("!1.29")
                    paise = PmsModDos1.AMTINWORDS("!1.29!")
                    PmsModDos1.RupeesInWords(1000000000, crores)
                    empty = PmsModDos1.DstCal("!!")
                    trailing = PmsModDos1.DstCal("!5!*2!")
                End Sub)
        Assert.Equal("", unmatched)
        Assert.Equal(" One and  Twenty Nine.", paise)
        Assert.Equal(" One Hundred Crore", crores)
        Assert.Equal({"0.00", "10.00"}, {empty, trailing})
    End Sub

    ''' <summary>The money receipt printed in two copies binds the copy rows that Val(Pcopyno) In ('1','2') picks.</summary>
    <Fact>
    Public Sub MoneyReceiptInTwoCopiesGetsTheFirstTwoCopyRows()
        Use("insert into money(mno, mdate) values ('M1', '2024-05-20'); insert into moneydetail(mno, mdate, acctype, pcode, cramount, dramount) values ('M1', '2024-05-20', 'Cr', 101, 300, 0);" &
            "insert into Pcopymaster(Pcopyno) values ('1'), ('2'), ('3');")
        File.WriteAllText(Path.Combine(ProgramDir, "DbMoney.rpt"), String.Join(vbLf, "Money", "Moneydetail", "District", "Party", "Company", "Pcopymaster"))
        Dim out As New StringWriter, console As TextWriter = System.Console.Out
        System.Console.SetOut(out)
        Try
            Bounded(Sub() asModSaleInvoicePrint.SK_MoneyPrintPreview("DbMoney.rpt", "M1", 1, NoofCopies:=2))
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Matches("Table Money \(1 rows\)\r?\n  1: .*mno = M1;", out.ToString())
        Assert.Matches("Table Pcopymaster \(2 rows\)\r?\n  1: Pcopyno = 1;.*\r?\n  2: Pcopyno = 2;", out.ToString())
    End Sub

    ''' <summary>The print dialog lists a challan's window layouts: the flag found by Ucase(FieldName1), the layouts whose headline10 holds
    ''' no '~' in its first 100 characters (left(headline10,100)).</summary>
    <Fact>
    Public Sub PrintDialogListsTheChallanWindowLayoutsWithoutATildeInTheirFirst100Characters()
        Use("insert into parameter(InvoiceFormatSelection) values (1); insert into parameter2(FieldName1, FieldValue1) values ('WindowCr13Print', 1);" &
            "insert into distributionparameter(recordname, remarksstyle, headline10) values ('CH_A', 2202, 'ChallanA.rpt'), ('CH_B', 2202, 'Ch~B.rpt'), " &
            "('CH_C', 2201, 'ChallanC.rpt'), ('CH_D', 2202, '" & New String("d"c, 100) & "~');")
        Dim items As String() = Nothing
        Bounded(Sub()
                    Using d As New PrintDialog With {.Tag = "CHALLAN"}
                        GetType(PrintDialog).GetMethod("PrintDialogLoadWindows", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(d, {d})
                        items = d.Combo1.Items.Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()
                    End Using
                End Sub)
        Assert.Equal({"CH_A", "CH_D"}, items)
    End Sub

    ''' <summary>RG_PrepareTaxCalProductWise filters the tax plans to each line's tax (Recordset.Filter) and writes that line's CGST and SGST to temp4.</summary>
    <Fact>
    Public Sub ProductWiseTaxTakesEachLinesOwnPlans()
        Dim db As String = Use("insert into taxplan(taxname, account, orderby, TaxOnRate, TaxOnFree, percent, afterbefore, LessPerOnAmt, CalculateOn, taxsur) values " &
            "('GST12', 201, 1, 1, '0', 6, 1, 0, '2', 0), ('GST12', 202, 2, 1, '0', 6, 1, 0, '2', 0), ('GST5', 203, 3, 1, '0', 2.5, 1, 0, '2', 0), ('GST5', 204, 4, 1, '0', 2.5, 1, 0, '2', 0);" &
            "insert into taxplanstructure(AccountNo, gsttype) values ('201', 1), ('202', 2), ('203', 1), ('204', 2);" &
            "insert into saledetail(invno, recpos, pno1, batchno, taxper, quantity, freequantity, rate, mrp, orgmrp, amount, discount, discountper, disfornet, discountrs) values " &
            "('S1', 1, 11, 'B11', 'GST12', 10, 0, 100, 150, 0, 1000, 0, 0, 0, 0), ('S1', 2, 12, 'B12', 'GST5', 4, 0, 50, 60, 0, 200, 0, 0, 0, 0); insert into temp4(invno) values ('OLD');")
        Bounded(Sub() asModSaleInvoicePrint.RG_PrepareTaxCalProductWise("'S1'"))
        Assert.Equal({"S1/1/1000|PMS|60|PMS|6/1000|PMS|60|PMS|6", "S1/2/200|PMS|5|PMS|2.5/200|PMS|5|PMS|2.5"}, Query(db, "select invno, double3, string2, string3 from temp4 order by double3"))
    End Sub

    ''' <summary>A plan calculated on the rate (CalculateOn 1) taxes each line on its own amount, not on the lines' taxes before it.</summary>
    <Fact>
    Public Sub ProductWiseTaxStartsEachLineFromItsOwnAmount()
        Dim db As String = Use("insert into taxplan(taxname, account, orderby, TaxOnRate, TaxOnFree, percent, afterbefore, LessPerOnAmt, CalculateOn, taxsur) values ('VAT5', 205, 1, 1, '0', 5, 1, 0, '1', 0);" &
            "insert into saledetail(invno, recpos, pno1, batchno, taxper, quantity, freequantity, rate, mrp, orgmrp, amount, discount, discountper, disfornet, discountrs) values " &
            "('S1', 1, 11, 'B11', 'VAT5', 10, 0, 100, 150, 0, 1000, 0, 0, 0, 0), ('S1', 2, 12, 'B12', 'VAT5', 4, 0, 50, 60, 0, 200, 0, 0, 0, 0);")
        Bounded(Sub() asModSaleInvoicePrint.RG_PrepareTaxCalProductWise("'S1'"))
        Assert.Equal({"1000|PMS|50|PMS|5", "200|PMS|10|PMS|5"}, Query(db, "select string1 from temp4 order by double3"))
    End Sub

    ''' <summary>The prescription report empties Temp4 (delete * from Temp4) and adds its diagnoses through SELECT TOP 1 * FROM TEMP4 and AddNew.</summary>
    <Fact>
    Public Sub PrescriptionRewritesTemp4WithItsDiagnoses()
        Dim db As String = Use("insert into temp4(invno) values ('OLD'); insert into prescriptionDiagnosisDetail(sno, diagnosisName, diagnosisValue) values ('P1', 'Fever', 101), ('P1', 'Pulse', 72);")
        Dim out As New StringWriter, console As TextWriter = System.Console.Out
        System.Console.SetOut(out)
        Try
            Bounded(Sub() asModSaleInvoicePrint.rkPrescriptionReport("DbMissing.rpt", "P1", 1))
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Equal({"Fever" & vbCr & "Pulse/101" & vbCr & "72"}, Query(db, "select TempField, TempField1 from temp4"))
    End Sub

    ''' <summary>Saving a grid's layout deletes the old layouts of its window (Recordset.Delete on report and reportdetail) and stores the marked column under a new number.</summary>
    <Fact>
    Public Sub SavingAGridLayoutReplacesTheOldLayoutsOfItsWindow()
        Dim db As String = Use("insert into report(sno, reportname) values (1, 'Stock List'), (2, 'Party List'), (5, 'Stock List');" &
            "insert into reportdetail(sno, columnno, ColumnPos, ColumnSize) values (1, 0, 1, 900), (1, 1, 2, 900), (2, 0, 1, 500), (5, 2, 1, 700);")
        Bounded(Sub()
                    Using d As New PrintDialog, f As New Form With {.Text = "Stock List"}
                        Dim g As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid With {.Cols = 3}
                        f.Controls.Add(g)
                        g.Row = 1 : g.Col = 2 : g.CellBackColor = Color.Red : g.ColWidth(2) = 1500
                        d.SaveReport(g)
                    End Using
                End Sub)
        Assert.Equal({"2/Party List", "3/Stock List"}, Query(db, "select sno, reportname from report order by sno"))
        Assert.Equal({"2/0/1/500", "3/2/1/1500"}, Query(db, "select sno, columnno, ColumnPos, ColumnSize from reportdetail order by sno"))
    End Sub

    ''' <summary>A start whose Data Source names a folder this machine lacks (D:\PMS\Data) opens the file of that name in PMS_DATA_DIR: the journal's text export holds its rows.</summary>
    <Fact>
    Public Sub StartOpensItsDatabaseFromPmsDataDir()
        Dim db As String = NewDatabase("insert into distributionparameter(recordname, remarksstyle, headline10, customfooter, ProductOrder, InWordsPosition, printcreditadj, hlinestyle, extralines) " &
            "values ('G_JOURNAL1_WIN_V7', 5202, 'DbJournal.rpt', 0, 0, '0', 0, 0, 0); insert into party(pcode, pname) values (101, 'Ravi Medicals'), (102, 'Cipla Distributors');" &
            "insert into journal(mno, mdate, narration) values ('DB1', '2026-04-06', 'Rate difference');" &
            "insert into Journaldetail(mno, mdate, acctype, pcode, cramount, dramount) values ('DB1', '2026-04-06', 'Cr', 101, 75, 0), ('DB1', '2026-04-06', 'Dr', 102, 0, 75);")
        File.WriteAllText(Path.Combine(ProgramDir, "DbJournal.rpt"), String.Join(vbLf, "Journal", "Journaldetail", "District", "Party", "Company", "Pcopymaster"))
        Dim export As String = Path.Combine(ProgramDir, "JRN-DB1.txt")
        File.Delete(export)
        RunProgram(String.Join("|PMS|", "G_JOURNAL1_WIN_V7", "G_JOURNAL1_WIN_V7", "DB1", "0", "0", "1", "TXT", "", "x", "admin", ConnectionFor("D:\\PMS\\Data\\pms12.accdb"), "/tmp", "PRN"),
                   env:=New Dictionary(Of String, String) From {{"PMS_DATA_DIR", Path.GetDirectoryName(db)}})
        Dim s As String = File.ReadAllText(export)
        Assert.Matches("Table Journal \(1 rows\)\r?\n  1: .*narration = Rate difference;", s)
        Assert.Matches("Table Journaldetail \(2 rows\)", s)
    End Sub
End Class
