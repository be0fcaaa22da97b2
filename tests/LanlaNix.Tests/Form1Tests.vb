''' <summary>Jobs 6 to 9: the registration screen as the program opens it, with local master data.</summary>
Public Class Form1Tests

    ''' <summary>Setup, two employees, sizes and a colour, and articles of every kind a scan meets:
    ''' with variants (100), plain (101, 104), out of range (102, status 2) and blocked (103, status 3).</summary>
    Private Shared Sub Stock(Optional ByVal countLimit As Integer = 999)
        Fresh()
        Start().Close()
        Sql("Insert into Setup (Description, [Server], [Database], CountLimit) values ('Kasse 1', '', '', @p0)", countLimit)
        Sql("Insert into Employees (Id, Name) values (1, 'Kari'), (2, 'Ola')")
        Sql("Insert into Sizes (Id, Name) values (1, 'S'), (2, 'M')")
        Sql("Insert into Colors (Id, Name) values (1, 'Rød')")
        Sql("Insert into Articles (Id, No, Name, UseSizeColor, St) values (100, '1000', 'Genser', 1, 1), (101, '1001', 'Skrue', 0, 1), (102, '1002', 'Lampe', 0, 2), (103, '1003', 'Stol', 0, 3), (104, '1004', 'Planke', 0, NULL)")
        Sql("Insert into SizeColors (Id, SizeId, ColorId, ArticleId) values (1, 1, 1, 100), (2, 2, 1, 100)")
        Sql("Insert into EanNos (EanNo, ArticleId, SizeColorId) values ('7000000000011', 100, 1), ('7000000000028', 100, NULL), ('7000000001001', 101, NULL)")
    End Sub

    ''' <summary>Form1 as the program creates it, on a new order "Test" for Kari.</summary>
    Private Shared Function Open(ByVal type As OrderType) As Form1
        Dim name As String = Functions.GetOrderTypeName(type)
        Expect("Velg medarbeider", Sub(f) Click(f, "Kari"))
        Expect("Velg " & name, Sub(f) Click(f, "* Ny *" & name))
        Expect("Merket", Sub(f)
                             All(Of TextBox)(f)(0).Text = "Test"
                             Press(f, Keys.Return)
                         End Sub)
        Dim frm As New Form1(DatabaseFile, type)
        frm.Show()
        Done()
        Return frm
    End Function

    ''' <summary>A code scanned or typed, then Return; gives the status line.</summary>
    Private Shared Function Scan(ByVal frm As Form1, ByVal code As String) As String
        Dim box As TextBox = Named(Of TextBox)(frm, "TextBox1")
        box.Text = code
        Press(box, Keys.Return)
        Return Named(Of Label)(frm, "Label4").Text
    End Function

    Private Shared Function Lines() As List(Of Object())
        Return Query("Select OrderId, ArticleId, SizeColorId, Quantity from OrderLines order by Id")
    End Function

    ''' <summary>The grid's rows, newest first: article number, name, colour/size and count.</summary>
    Private Shared Function Grid(ByVal frm As Form1) As List(Of String)
        Return CType(Named(Of DataGrid)(frm, "DataGrid1").DataSource, IEnumerable(Of Registration)).Select(Function(r) r.ArticleNo & " " & r.ArticleName & " " & r.SizeColorName & " " & r.Count).ToList()
    End Function

    <Fact>
    Public Sub ScansFindByEanInStoreLabelAndArticleNumber()
        Stock()
        Dim frm As Form1 = Open(OrderType.SalesOrder)
        Assert.Equal("Funnet Skrue", Scan(frm, "7000000001001"))
        Assert.Equal("Funnet Skrue", Scan(frm, "7000000001001"))
        Assert.Equal({New Object() {1, 101, DBNull.Value, 2D}}, Lines())
        Assert.Equal("Funnet Planke", Scan(frm, "1004"))
        Assert.Equal("Vare ikke funnet", Scan(frm, "999999"))
        Assert.Equal("Funnet Genser", Scan(frm, "0210000000027"))
        Assert.Equal("Rød M", Named(Of Label)(frm, "Label5").Text)
        Assert.Equal("Vare ikke funnet", Scan(frm, "0210000000028"))
        Assert.Equal({"1000 Genser Rød M 1", "1004 Planke  1", "1001 Skrue  2"}, Grid(frm))
        Assert.Equal({New Object() {1, 101, DBNull.Value, 2D}, New Object() {1, 104, DBNull.Value, 1D}, New Object() {1, 100, 2, 1D}}, Lines())
        frm.Close()
    End Sub
End Class
