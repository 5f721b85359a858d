''' <summary>
''' MDI parent window whose menu handlers either manage child windows or build one delimited
''' parameter string and hand it to asModSaleInvoicePrint.Main_menu. Each print handler writes its
''' string into the shared get_val field and calls Main_menu on the next line, so the call sees the
''' string just assigned. All these strings follow one template of fields joined by the literal
''' "|PMS|". Each handler changes only the repeated name and the third field, and one handler also
''' uses a different database file and folder. The window handlers use only built-in Form MDI
''' members plus a running counter for child titles.
''' </summary>
Public Class MDIParent1

    ''' <summary>
    ''' Shared by every print handler below. Each one assigns its own parameter string here just
    ''' before calling Main_menu, so a value left by an earlier click is overwritten and never
    ''' carried into the next call.
    ''' </summary>
    Dim get_val As String

    ''' <summary>
    ''' Running count used only to number child-window titles. It starts at 0 and is raised before
    ''' each title is built, and nothing in this file lowers it.
    ''' </summary>
    Private m_ChildFormNumber As Integer

    ''' <summary>
    ''' Creates a blank Form, attaches it to this parent and shows it with a numbered title.
    ''' Repeated calls give separate windows, each with a higher number.
    ''' </summary>
    Private Sub ShowNewForm(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Create a new instance of the form and make it the MDI child.
        Dim ChildForm As New Form
        ' Assigning MdiParent keeps the window inside this parent's client area and adds it to
        ' MdiChildren, which the layout and close-all handlers work over. It requires this form to
        ' be an MDI container, or the assignment throws.
        ChildForm.MdiParent = Me

        ' Set the Text property of the child form. 
        m_ChildFormNumber += 1
        ' Because the counter is incremented first, the first child is titled "Window 1" and the
        ' second "Window 2". Closing both still makes the next one "Window 3", since numbers are
        ' not reused.
        ChildForm.Text = "Window " & m_ChildFormNumber

        ' Show is modeless, so the method returns at once and the parent and other children stay
        ' usable.
        ChildForm.Show()
    End Sub

    ''' <summary>
    ''' Shows a file-open dialog that starts in the user's Documents folder. The chosen path is read
    ''' only when the user confirms with OK, and a cancel ends the method with nothing done.
    ''' </summary>
    Private Sub OpenFile(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim OpenFileDialog As New OpenFileDialog

        OpenFileDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        ' Filter entries are description|pattern pairs, so this string defines two choices, text
        ' files and all files. The first is selected by default because FilterIndex starts at 1.
        OpenFileDialog.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
        ' Passing Me as owner keeps the dialog modal over this parent, and the OK comparison
        ' screens out Cancel or closing the dialog box.
        If (OpenFileDialog.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK) Then
            Dim FileName As String = OpenFileDialog.FileName
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the open dialog as a save dialog, with the same starting folder and filter, and
    ''' reads the path only after OK.
    ''' </summary>
    Private Sub SaveAsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim SaveFileDialog As New SaveFileDialog

        SaveFileDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        SaveFileDialog.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
        If (SaveFileDialog.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK) Then
            Dim FileName As String = SaveFileDialog.FileName
        End If
    End Sub

    ''' <summary>
    ''' Closing the MDI parent closes its child windows first. A child that cancels its own closing
    ''' also keeps the parent open.
    ''' </summary>
    Private Sub ExitToolsStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub CutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub PasteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub CascadeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Cascade stacks the child windows diagonally so each title bar stays visible.
        Me.LayoutMdi(MdiLayout.Cascade)
    End Sub

    Private Sub TileVerticalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' TileVertical places the children side by side in columns across the client area.
        Me.LayoutMdi(MdiLayout.TileVertical)
    End Sub

    Private Sub TileHorizontalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' TileHorizontal stacks the children in rows, one above another.
        Me.LayoutMdi(MdiLayout.TileHorizontal)
    End Sub

    Private Sub ArrangeIconsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' ArrangeIcons repositions only minimized children as icons; windows in normal or
        ' maximized state are not moved.
        Me.LayoutMdi(MdiLayout.ArrangeIcons)
    End Sub

    ''' <summary>
    ''' Each child is asked to close in turn. One that cancels its closing stays open, and the loop
    ''' moves on to the next.
    ''' </summary>
    Private Sub CloseAllToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Close all child forms of the parent.
        For Each ChildForm As Form In Me.MdiChildren
            ChildForm.Close()
        Next
    End Sub

    ''' <summary>
    ''' Sale entry is the one print handler whose connection string and folder point at a different
    ''' location from all the others. Its third field is "C-3215" rather than a small number.
    ''' </summary>
    Private Sub SaleEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaleEntryToolStripMenuItem.Click
        ' Splitting on "|PMS|" gives thirteen fields: the name twice, "C-3215", "0", "0", "1",
        ' "PREVIEW", an empty field, "PMS1", "Programmer", an OLE DB connection string, a folder
        ' path and a UNC path. The connection string holds "=" and ";" but no "|PMS|", so it
        ' survives the split intact. Keep the field order when editing, because the receiver gets
        ' only this one string.
        get_val = "est|PMS|est|PMS|C-3215|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\DalviTo\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password=|PMS|E:\Prj\DLL\AlneLor\bin\Debug|PMS|\\server\HP LaserJet M1005"

        ' Runs synchronously inside the click. Any exception thrown by Main_menu is not caught
        ' here and surfaces from the menu event.
        asModSaleInvoicePrint.Main_menu(get_val)
    End Sub

    ''' <summary>
    ''' Uses the template with "G_CREDIT_WIN_V7" in both name fields and "3" as the third field.
    ''' </summary>
    Private Sub Sale1EntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles Sale1EntryToolStripMenuItem.Click


        ' Apart from the names, the third field and the data-source location, this matches the
        ' sale-entry string field for field. It also shares its connection string, folder and UNC
        ' path with every later handler.
        get_val = "G_CREDIT_WIN_V7|PMS|G_CREDIT_WIN_V7|PMS|3|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_TOUT_FGWOL_WN_V7" twice with "1" as the third field.
    ''' </summary>
    Private Sub ToutEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ToutEntryToolStripMenuItem.Click

        get_val = "G_TOUT_FGWOL_WN_V7|PMS|G_TOUT_FGWOL_WN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Passes "G_PUR1_WIN_V7" twice with third field "1". From here on, most handlers differ from
    ''' one another only in the name.
    ''' </summary>
    Private Sub PurchaseEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PurchaseEntryToolStripMenuItem.Click

        get_val = "G_PUR1_WIN_V7|PMS|G_PUR1_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_TIN_WIN_V7" twice; every other field equals the purchase-entry string.
    ''' </summary>
    Private Sub TinEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TinEntryToolStripMenuItem.Click
        get_val = "G_TIN_WIN_V7|PMS|G_TIN_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_CHALLAN_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub PurchaseChallanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PurchaseChallanToolStripMenuItem.Click

        get_val = "G_CHALLAN_WIN_V7|PMS|G_CHALLAN_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Passes "G_PACK_FGWOL_WN_V7" twice with third field "1".
    ''' </summary>
    Private Sub SaleChallanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaleChallanToolStripMenuItem.Click
        get_val = "G_PACK_FGWOL_WN_V7|PMS|G_PACK_FGWOL_WN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Third field is "A1", which is not numeric. Main_menu receives every field as text, so
    ''' nothing in this string enforces a numeric format.
    ''' </summary>
    Private Sub QuotationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles QuotationToolStripMenuItem.Click
        get_val = "G_quotation1_WIN_V7|PMS|G_quotation1_WIN_V7|PMS|A1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Passes "G_Replacein_WIN_V7" in mixed case. Names are kept exactly as written because nothing
    ''' here normalizes case before the call.
    ''' </summary>
    Private Sub ReplaceInToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReplaceInToolStripMenuItem.Click
        get_val = "G_Replacein_WIN_V7|PMS|G_Replacein_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_ReplaceOut_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub ReplaceOutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReplaceOutToolStripMenuItem.Click
        get_val = "G_ReplaceOut_WIN_V7|PMS|G_ReplaceOut_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Passes "G_SALEORDER_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub SaleOrderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaleOrderToolStripMenuItem.Click
        get_val = "G_SALEORDER_WIN_V7|PMS|G_SALEORDER_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_SAMPLE_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub SampleDistributionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SampleDistributionToolStripMenuItem.Click
        get_val = "G_SAMPLE_WIN_V7|PMS|G_SAMPLE_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_DEBIT4_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub DebitEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DebitEntryToolStripMenuItem.Click
        get_val = "G_DEBIT4_WIN_V7|PMS|G_DEBIT4_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_Purorder_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub PurchaseOrderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PurchaseOrderToolStripMenuItem.Click
        get_val = "G_Purorder_WIN_V7|PMS|G_Purorder_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)

    End Sub

    ''' <summary>
    ''' Passes "G_PUR_RCM_V7" with third field "42", one of the few entries whose third field is not
    ''' "1".
    ''' </summary>
    Private Sub PuchaseRcmToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PuchaseRcmToolStripMenuItem.Click
        get_val = "G_PUR_RCM_V7|PMS|G_PUR_RCM_V7|PMS|42|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_MONEY2_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub MoneyRecieptToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MoneyRecieptToolStripMenuItem.Click
        get_val = "G_MONEY2_WIN_V7|PMS|G_MONEY2_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_JOURNAL1_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub JournalEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JournalEntryToolStripMenuItem.Click
        get_val = "G_JOURNAL1_WIN_V7|PMS|G_JOURNAL1_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Third field is "M-1", which combines a letter prefix and a number in the same slot other
    ''' handlers fill with plain digits.
    ''' </summary>
    Private Sub MjournalEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MjournalEntryToolStripMenuItem.Click
        get_val = "G_MJOURNAL_WIN_V7|PMS|G_MJOURNAL_WIN_V7|PMS|M-1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_VOUCHER_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub VoucherEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VoucherEntryToolStripMenuItem.Click
        get_val = "G_VOUCHER_WIN_V7|PMS|G_VOUCHER_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_Voucher_RCM_V7" with third field "35". Like the other RCM entry, its name lacks
    ''' the "_WIN" part used by most handlers.
    ''' </summary>
    Private Sub VourcherRcmToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles VourcherRcmToolStripMenuItem.Click
        get_val = "G_Voucher_RCM_V7|PMS|G_Voucher_RCM_V7|PMS|35|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_BREAKAGE_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub BreakageEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BreakageEntryToolStripMenuItem.Click
        get_val = "G_BREAKAGE_WIN_V7|PMS|G_BREAKAGE_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_SHORTAGE_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub ShortageEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShortageEntryToolStripMenuItem.Click
        get_val = "G_SHORTAGE_WIN_V7|PMS|G_SHORTAGE_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_SURPLUS_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub SurplusEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SurplusEntryToolStripMenuItem.Click
        get_val = "G_SURPLUS_WIN_V7|PMS|G_SURPLUS_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_HOLD_WIN_V7" twice with third field "1".
    ''' </summary>
    Private Sub HoldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HoldToolStripMenuItem.Click
        get_val = "G_HOLD_WIN_V7|PMS|G_HOLD_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_release_WIN_V7" in lower and mixed case, kept as written.
    ''' </summary>
    Private Sub ReleaseEntryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReleaseEntryToolStripMenuItem.Click
        get_val = "G_release_WIN_V7|PMS|G_release_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    ''' <summary>
    ''' Passes "G_GODOWNTRF_WIN_V7" twice with third field "1". Like every print handler, it writes
    ''' get_val and calls Main_menu in that order.
    ''' </summary>
    Private Sub GodownTransferToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GodownTransferToolStripMenuItem.Click
        get_val = "G_GODOWNTRF_WIN_V7|PMS|G_GODOWNTRF_WIN_V7|PMS|1|PMS|0|PMS|0|PMS|1|PMS|PREVIEW|PMS||PMS|PMS1|PMS|Programmer|PMS|Provider=Microsoft.ACE.OLEDB.12.0;Data Source=D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug\pms12.accdb;Persist Security Info=False;Jet OLEDB:Database Password =|PMS|D:\Work\PWWORK\PmsCollection\PMSWNET\bin\Debug|PMS|\\SERVER\HP LaserJet M1005"
        asModSaleInvoicePrint.Main_menu(get_val)


    End Sub

    Private Sub MDIParent1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
