''' <summary>The registration screen as the program opens it, with local master data.</summary>
Public Class Form1Tests

    ''' <summary>Setup, two employees, sizes and a colour, and articles of every kind a scan meets:
    ''' with variants (100), plain (101, 104), out of range (102, status 2) and blocked (103, status 3).</summary>
    Private Shared Sub Stock(Optional ByVal countLimit As Integer = 999)
        Fresh()
        Start().Close()
        ' Server and Database stay empty, as nothing here talks to the central server; countLimit
        ' lets one test lower the limit to 10.
        Sql("Insert into Setup (Description, [Server], [Database], CountLimit) values ('Kasse 1', '', '', @p0)", countLimit)
        Sql("Insert into Employees (Id, Name) values (1, 'Kari'), (2, 'Ola')")
        Sql("Insert into Sizes (Id, Name) values (1, 'S'), (2, 'M')")
        Sql("Insert into Colors (Id, Name) values (1, 'Rød')")
        ' St covers 1, 2, 3 and NULL; 104 with NULL still scans as found.
        Sql("Insert into Articles (Id, No, Name, UseSizeColor, St) values (100, '1000', 'Genser', 1, 1), (101, '1001', 'Skrue', 0, 1), (102, '1002', 'Lampe', 0, 2), (103, '1003', 'Stol', 0, 3), (104, '1004', 'Planke', 0, NULL)")
        Sql("Insert into SizeColors (Id, SizeId, ColorId, ArticleId) values (1, 1, 1, 100), (2, 2, 1, 100)")
        ' 7000000000028 is article 100 without a size/colour, so scanning it asks for one.
        Sql("Insert into EanNos (EanNo, ArticleId, SizeColorId) values ('7000000000011', 100, 1), ('7000000000028', 100, NULL), ('7000000001001', 101, NULL)")
    End Sub

    ''' <summary>Form1 as the program creates it, on a new order "Test" for Kari.</summary>
    Private Shared Function Open(ByVal type As OrderType) As Form1
        ' The order type's name appears in the choice dialog's title and in its "* Ny *" button.
        Dim name As String = Functions.GetOrderTypeName(type)
        ' The handlers are queued before Form1 exists, because the employee, order and reference
        ' dialogs come up while it is created and shown.
        Expect("Velg medarbeider", Sub(f) Click(f, "Kari"))
        Expect("Velg " & name, Sub(f) Click(f, "* Ny *" & name))
        Expect("Merket", Sub(f)
                             All(Of TextBox)(f)(0).Text = "Test"
                             Press(f, Keys.Return)
                         End Sub)
        Dim frm As New Form1(DatabaseFile, type)
        frm.Show()
        ' Done() lets the queued dialogs be answered before the form is returned.
        Done()
        Return frm
    End Function

    ''' <summary>A code scanned or typed, then Return; gives the status line.</summary>
    Private Shared Function Scan(ByVal frm As Form, ByVal code As String) As String
        ' TextBox1 takes the scanned or typed code, and Label4 shows the result.
        Dim box As TextBox = Named(Of TextBox)(frm, "TextBox1")
        box.Text = code
        Press(box, Keys.Return)
        Return Named(Of Label)(frm, "Label4").Text
    End Function

    Private Shared Function Lines() As List(Of Object())
        ' Ordered by Id, so in insertion order, while Grid lists the newest first.
        Return Query("Select OrderId, ArticleId, SizeColorId, Quantity from OrderLines order by Id")
    End Function

    ''' <summary>The grid's rows, newest first: article number, name, colour/size and count.</summary>
    Private Shared Function Grid(ByVal frm As Form) As List(Of String)
        ' A plain article's SizeColorName is empty, hence the two spaces as in "1004 Planke  1".
        Return CType(Named(Of DataGrid)(frm, "DataGrid1").DataSource, IEnumerable(Of Registration)).Select(Function(r) r.ArticleNo & " " & r.ArticleName & " " & r.SizeColorName & " " & r.Count).ToList()
    End Function

    <Fact>
    Public Sub ScansFindByEanInStoreLabelAndArticleNumber()
        Stock()
        Dim frm As Form1 = Open(OrderType.SalesOrder)
        Assert.Equal("Funnet Skrue", Scan(frm, "7000000001001"))
        ' The grid is to be painted anew with the merged count.
        Dim stale As Boolean = False
        ' The handler is added after the first scan, so only the second scan's repaint sets stale.
        AddHandler Named(Of DataGrid)(frm, "DataGrid1").Invalidated, Sub(s, e) stale = True
        Assert.Equal("Funnet Skrue", Scan(frm, "7000000001001"))
        Assert.True(stale)
        ' The repeated scan adds to the one line, making it 2, and adds no second line.
        Assert.Equal({New Object() {1, 101, DBNull.Value, 2D}}, Lines())
        Assert.Equal("Funnet Planke", Scan(frm, "1004"))
        Assert.Equal("Vare ikke funnet", Scan(frm, "999999"))
        ' A store label code finds Genser with size/colour 2, which Label5 then shows as Rød M.
        Assert.Equal("Funnet Genser", Scan(frm, "0210000000027"))
        Assert.Equal("Rød M", Named(Of Label)(frm, "Label5").Text)
        ' The same label with its last digit changed is refused.
        Assert.Equal("Vare ikke funnet", Scan(frm, "0210000000028"))
        Assert.Equal({"1000 Genser Rød M 1", "1004 Planke  1", "1001 Skrue  2"}, Grid(frm))
        ' The Genser line holds SizeColorId 2 from the label.
        Assert.Equal({New Object() {1, 101, DBNull.Value, 2D}, New Object() {1, 104, DBNull.Value, 1D}, New Object() {1, 100, 2, 1D}}, Lines())
        frm.Close()
    End Sub
    <Fact>
    Public Sub OrderOnTheStartMenuOpensANewOrderForTheChosenEmployeeAndReloadsItsLines()
        Stock()
        Dim menu As StartUpForm = Start()
        Expect("Velg medarbeider", Sub(f) Click(f, "Ola"))
        Expect("Velg Salgsordre", Sub(f)
                                      ' Each button of the choice dialog spans the whole client
                                      ' width.
                                      Assert.All(All(Of Button)(f), Sub(b) Assert.Equal(f.ClientSize.Width, b.Width))
                                      Click(f, "* Ny *Salgsordre")
                                  End Sub)
        Expect("Merket", Sub(f)
                             All(Of TextBox)(f)(0).Text = "Kunde 7"
                             Press(f, Keys.Return)
                         End Sub)
        Expect("Form1", Sub(f)
                            Assert.Equal("Salgsordre - Kunde 7", Named(Of Label)(f, "Label1").Text)
                            Scan(f, "7000000000011")
                            Dim box As TextBox = Named(Of TextBox)(f, "TextBox1")
                            Dim grid As DataGrid = Named(Of DataGrid)(f, "DataGrid1")
                            Dim column As DataGridColumnStyle = grid.TableStyles(0).GridColumnStyles(1)
                            ' No row headers: Varenr, Navn and Ant side by side.
                            Assert.InRange(grid.GetCellBounds(0, 2).Right, 0, grid.ClientSize.Width)
                            ' F2 switches the second column between name and colour/size; a second
                            ' press switches it back.
                            Press(box, Keys.F2)
                            Assert.Equal({"Farge/størrelse", "Rød S"}, {column.HeaderText, grid(0, 1)})
                            Press(box, Keys.F2)
                            Assert.Equal({"Navn", "Genser"}, {column.HeaderText, grid(0, 1)})
                            ' F4 leaves the form, which ends the chain started by the Ordre click
                            ' below.
                            Press(box, Keys.F4)
                        End Sub)
        ' Clicking Ordre brings up the queued dialogs and the form in turn; Done() waits until all
        ' have been handled.
        Click(menu, "Ordre")
        Done()
        ' A sales order is stored as OrderType 0, with Ola's EmployeeId 2.
        Assert.Equal({New Object() {1L, 0, 2, "Kunde 7"}}, Query("Select Id, OrderType, EmployeeId, Reference from Orders"))

        ' Opened again, the order shows the line it holds.
        Expect("Velg medarbeider", Sub(f) Click(f, "Ola"))
        ' An existing order's button gives its reference and its employee on two lines.
        Expect("Velg Salgsordre", Sub(f) Click(f, "Merket: Kunde 7" & vbNewLine & "Medarbeider: Ola"))
        Expect("Form1", Sub(f)
                            Assert.Equal({"1000 Genser Rød S 1"}, Grid(f))
                            Click(f, "Avslutt")
                        End Sub)
        Click(menu, "Ordre")
        Done()
        ' The line scanned before is kept with SizeColorId 1 from EAN 7000000000011, and the
        ' reopening adds nothing.
        Assert.Equal({New Object() {1, 100, 1, 1D}}, Lines())
    End Sub

    <Fact>
    Public Sub TheSoleEmployeeIsTakenWithoutAskingAndNoEmployeeClosesTheForm()
        Stock()
        ' With one employee left, no employee dialog is expected: the order list is the first
        ' dialog.
        Sql("Delete from Employees where Id=2")
        ' Avbryt on the reference closes the form and stores no order.
        Expect("Velg Bestilling", Sub(f) Click(f, "* Ny *Bestilling"))
        ' Avbryt on the reference ends the form before any order is stored.
        Expect("Merket", Sub(f) Click(f, "Avbryt"))
        Dim frm As New Form1(DatabaseFile, OrderType.PurchaseOrder)
        frm.Show()
        Done()
        Assert.False(frm.Visible)
        Assert.Equal(0L, Sql("Select count(*) from Orders"))

        Expect("Velg Bestilling", Sub(f) Click(f, "* Ny *Bestilling"))
        ' Return with the reference left empty keeps the order with Reference "".
        Expect("Merket", Sub(f) Press(f, Keys.Return))
        Dim kept As New Form1(DatabaseFile, OrderType.PurchaseOrder)
        kept.Show()
        Done()
        ' A purchase order is stored as OrderType 1, with Kari taken as EmployeeId 1.
        Assert.Equal({New Object() {1, 1, ""}}, Query("Select OrderType, EmployeeId, Reference from Orders"))
        kept.Close()

        ' With no employees the form shows the "Lag medarbeidere" message and closes after it.
        Sql("Delete from Employees")
        Dim text As String = Nothing
        Expect("Lag medarbeidere", Sub(f)
                                       text = Said(f)
                                       Press(f, Keys.Return)
                                   End Sub)
        Dim none As New Form1(DatabaseFile, OrderType.PurchaseOrder)
        none.Show()
        Done()
        Assert.Equal("Fant ingen medarbeidere i databasen" & vbNewLine & vbNewLine & "Avslutter...", text)
        Assert.False(none.Visible)
    End Sub

    <Fact>
    Public Sub StatusRulesVariantChoiceAndWeightLabels()
        Stock()
        Dim sales As Form1 = Open(OrderType.SalesOrder)
        ' A sales order accepts St 2 (Lampe) but refuses St 3.
        Assert.Equal("Funnet Lampe", Scan(sales, "1002"))
        Assert.Equal(" * Denne varen er sperret *", Scan(sales, "1003"))
        ' The variant dialog is queued before the scan that brings it up; Done() then shows it was
        ' answered.
        Expect("Velg farge/størrelse", Sub(f) Click(f, "Rød M"))
        Assert.Equal("Funnet Genser", Scan(sales, "7000000000028"))
        Done()
        ' The last six digits, 001250, give quantity 12.5 for the article of the embedded EAN
        ' 7000000001001.
        Assert.Equal("Funnet Skrue", Scan(sales, "01" & "07000000001001" & "3102" & "001250"))
        ' A plain scan after the weight label makes a line of its own with 1 and is not added to
        ' the 12.5.
        Assert.Equal("Funnet Skrue", Scan(sales, "7000000001001"))
        Assert.Equal({New Object() {1, 102, DBNull.Value, 1D}, New Object() {1, 100, 2, 1D}, New Object() {1, 101, DBNull.Value, 12.5D}, New Object() {1, 101, DBNull.Value, 1D}}, Lines())
        sales.Close()

        ' Purchase and goods receipt orders refuse St 2 as expired, and St 3 as blocked.
        For Each type As OrderType In {OrderType.PurchaseOrder, OrderType.ReceiveOrder}
            Dim frm As Form1 = Open(type)
            Assert.Equal(" * Denne varen er utgått *", Scan(frm, "1002"))
            Assert.Equal(" * Denne varen er sperret *", Scan(frm, "1003"))
            Assert.Equal("Funnet Skrue", Scan(frm, "1001"))
            frm.Close()
        Next
        ' The four sales lines plus one Skrue line from each of the two order types give 6.
        Assert.Equal(6, Lines().Count)
    End Sub

    <Fact>
    Public Sub ATypedQuantityReplacesOrSplitsTheLastLineUpToCountLimit()
        ' A limit of 10 makes typed numbers above 10 count as codes.
        Stock(countLimit:=10)
        Dim frm As Form1 = Open(OrderType.StockOrder)
        Scan(frm, "1001")
        ' A number after a scan replaces the last line's 1 with 5.
        Assert.Equal("Antall tastet", Scan(frm, "5"))
        Scan(frm, "1004")
        Scan(frm, "1004")
        ' Three scans of 1004 merge into one line of 3.
        Scan(frm, "1004")
        Assert.True(Named(Of TextBox)(frm, "TextBox1").Focused)
        ' Typing 5 takes the last scanned unit off the line of 3, leaving 2, and adds a new line
        ' of 5.
        Assert.Equal("Antall tastet", Scan(frm, "5"))
        Scan(frm, "1001")
        ' 11 is above the limit of 10, so it is looked up as a code and not found.
        Assert.Equal("Vare ikke funnet", Scan(frm, "11"))
        ' A word is not a quantity, so it is also looked up as a code.
        Assert.Equal("Vare ikke funnet", Scan(frm, "fem"))
        Assert.Equal({"1001 Skrue  1", "1004 Planke  5", "1004 Planke  2", "1001 Skrue  5"}, Grid(frm))
        Assert.Equal({New Object() {1, 101, DBNull.Value, 5D}, New Object() {1, 104, DBNull.Value, 2D}, New Object() {1, 104, DBNull.Value, 5D}, New Object() {1, 101, DBNull.Value, 1D}}, Lines())
        frm.Close()
    End Sub

    <Fact>
    Public Sub CorrectionTurnsTheFormRedAndScansSubtract()
        Stock()
        Dim frm As Form1 = Open(OrderType.SalesOrder)
        Scan(frm, "1001")
        ' Korriger starts correction mode, in which scans count negative.
        Click(frm, "Korriger")
        Assert.Equal(Color.Red, frm.BackColor)
        ' Korriger ends quantity entry: a number is then a new scan.
        Assert.Equal("Vare ikke funnet", Scan(frm, "3"))
        Scan(frm, "1001")
        ' In correction mode the scan makes a line of -1, and the typed 3 turns it into -3.
        Assert.Equal("Antall tastet", Scan(frm, "3"))
        Click(frm, "Avslutt korrigering")
        Assert.Equal(SystemColors.Control, frm.BackColor)
        ' The button is titled Korrigering after correction ends, not Korriger as before.
        Assert.Equal("Korrigering", Named(Of Button)(frm, "Button2").Text)
        ' Korrigering on and off between two scans of one item: the second is a line of its own.
        Scan(frm, "1001")
        Click(frm, "Korrigering")
        Click(frm, "Avslutt korrigering")
        Scan(frm, "1001")
        ' Newest first: the two lines after the toggle, then the -3 and the first scan.
        Assert.Equal({"1001 Skrue  1", "1001 Skrue  1", "1001 Skrue  -3", "1001 Skrue  1"}, Grid(frm))
        Assert.Equal({New Object() {1, 101, DBNull.Value, 1D}, New Object() {1, 101, DBNull.Value, -3D}, New Object() {1, 101, DBNull.Value, 1D}, New Object() {1, 101, DBNull.Value, 1D}}, Lines())
        frm.Close()
    End Sub
End Class

''' <summary>The choice dialog.</summary>
Public Class ButtonSelectFormTests

    <Fact>
    Public Sub MoreChoicesThanCellsPageAndWrapAndNoChoicesCloseAtOnce()
        ' There are 12 choices, with keys 10 to 120, more than one page holds.
        Dim bsf As New ButtonSelectForm With {.Text = "Velg", .Values = Enumerable.Range(1, 12).ToDictionary(Function(i) i * 10, Function(i) "Valg " & i)}
        Expect("Velg", Sub(f)
                           ' The choice buttons stand at two distinct Left positions, so in two
                           ' columns.
                           Assert.Equal(2, All(Of Button)(f).Where(Function(b) b.Text.StartsWith("Valg")).Select(Function(b) b.Left).Distinct().Count())
                           Dim pages As Panel = All(Of Panel)(f).Single()
                           Click(f, "* Neste side * ")
                           ' The first "Neste side" scrolls down by one panel height, and the
                           ' second wraps back to the top.
                           Assert.Equal(pages.Height, -pages.AutoScrollPosition.Y)
                           Click(f, "* Neste side * ")
                           Assert.Equal(0, pages.AutoScrollPosition.Y)
                           ' Valg 7 has the key 70, which Value returns once the dialog closes
                           ' with OK.
                           Click(f, "Valg 7")
                       End Sub)
        Assert.Equal(DialogResult.OK, bsf.ShowDialog())
        Done()
        Assert.Equal(70, bsf.Value)

        ' No handler is queued for this dialog: with no choices it closes at once, and Value stays
        ' 0.
        Dim empty As New ButtonSelectForm With {.Values = New Dictionary(Of Integer, String)}
        empty.ShowDialog()
        Assert.Equal(0, empty.Value)
    End Sub
End Class
