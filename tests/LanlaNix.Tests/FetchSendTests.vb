''' <summary>"Hent data" and "Send data" on the start menu against the central stand-in.</summary>
Public Class FetchSendTests

    ''' <summary>
    ''' Fills the Setup row the start menu reads; CountLimit 999 is set only because the column is
    ''' filled, and the database defaults to central.db so a test can name another.
    ''' </summary>
    Private Shared Sub SetUp(ByVal server As String, Optional ByVal database As String = "central.db")
        Sql("Insert into Setup (Description, [Server], [Database], CountLimit) values (@p0, @p1, @p2, 999)", "Kasse 1", server, database)
    End Sub

    ''' <summary>
    ''' The message is expected by its title before the click, since the box comes up during the
    ''' click; its text is read only after Done() has let the click finish.
    ''' </summary>
    Private Shared Function Press(ByVal menu As StartUpForm, ByVal button As String, ByVal title As String) As String
        Dim result As Func(Of String) = ExpectMessage(title)
        Click(menu, button)
        Done()
        Return result()
    End Function

    <Fact>
    Public Sub FetchFillsTheLocalTablesAndASecondFetchTakesOnlyChangedArticles()
        Fresh()
        Using central As New Central
            Dim menu As StartUpForm = Start()
            SetUp(central.Server)
            ' The first fetch runs into empty local tables.
            Assert.Equal("Data oppdatert", Press(menu, "Hent data", "Hente resultat"))

            ' Table counts in this order: 3 articles, 3 size/colours, 4 EANs, 3 sizes, 2 colours
            ' and 2 employees.
            Assert.Equal({3L, 3L, 4L, 3L, 2L, 2L}, {"Articles", "SizeColors", "EanNos", "Sizes", "Colors", "Employees"}.Select(Function(t) CLng(Sql("Select count(*) from " & t))))
            ' Server row ArticleId 100 arrives as local Id 100, with UseSizeColor as a Boolean and
            ' St as 1.
            Assert.Equal(New Object() {100, "1000", "Genser", True, 1}, Query("Select Id, No, Name, UseSizeColor, St from Articles where Id=100")(0))
            ' An EAN without a variant keeps SizeColorId as DBNull rather than 0.
            Assert.Equal(New Object() {"7000000001001", 101, DBNull.Value}, Query("Select EanNo, ArticleId, SizeColorId from EanNos where ArticleId=101")(0))
            Assert.Equal("Ola", Sql("Select Name from Employees where Id=2"))
            Dim bar As ProgressBar = Named(Of ProgressBar)(menu, "ProgressBar2")
            ' 17 is the sum of the counts above, 3+3+4+3+2+2, so the bar has one step per fetched
            ' row.
            Assert.Equal(17, bar.Maximum)
            Assert.Equal(bar.Maximum, bar.Value)
            ' The fetch stamps LastUpdate, and the second fetch is later checked against this
            ' value.
            Dim firstUpdate As Object = Sql("Select LastUpdate from Setup")
            Assert.IsType(Of DateTime)(firstUpdate)

            ' One article changes on the server: its name, and one size/colour and EAN go.
            central.Query("Update Articles set Name='Genser ull', LastUpdate='2099-01-01 00:00:00' where ArticleId=100; Delete from SizeColors where SizeColorId=3; Delete from EanNos where EanNo='7000000000035'; Update Sizes set Name='XL' where SizeId=3")
            ' The article's LastUpdate in 2099 is later than the stored stamp, so the second fetch
            ' sees it as changed.
            Assert.Equal("Data oppdatert", Press(menu, "Hent data", "Hente resultat"))
            Assert.Equal("Genser ull", Sql("Select Name from Articles where Id=100"))
            ' No article is added or lost: still 3.
            Assert.Equal(3L, Sql("Select count(*) from Articles"))
            ' The size/colour deleted on the server is gone locally as well, leaving 2 of the 3
            ' for article 100.
            Assert.Equal(2L, Sql("Select count(*) from SizeColors where ArticleId=100"))
            ' Likewise the deleted EAN: 4 become 3.
            Assert.Equal(3L, Sql("Select count(*) from EanNos"))
            Assert.Equal("XL", Sql("Select Name from Sizes where Id=3"))
            Assert.Equal(1 + 2 + 2 + 3 + 2 + 2, bar.Maximum) ' the changed article's rows, then all sizes, colours and employees
            Assert.Equal(bar.Maximum, bar.Value)
            ' The check is >= so that it does not fail when both fetches get the same stamp.
            Assert.True(CDate(Sql("Select LastUpdate from Setup")) >= CDate(firstUpdate))
        End Using
    End Sub

    ''' <summary>Two local orders: a goods receipt with a decimal line and a line with a size/colour.</summary>
    Private Shared Sub Register()
        ' After Fresh() the first order gets Id 1 and the second Id 2, which the OrderId values
        ' below rely on.
        Sql("Insert into Orders (OrderType, EmployeeId, Reference) values (2, 1, 'Levering 7')")
        Sql("Insert into OrderLines (OrderId, ArticleId, SizeColorId, Quantity) values (1, 101, NULL, 12.5)")
        ' A negative quantity, as a correction leaves it, is uploaded unchanged.
        Sql("Insert into OrderLines (OrderId, ArticleId, SizeColorId, Quantity) values (1, 100, 2, -1)")
        Sql("Insert into Orders (OrderType, EmployeeId, Reference) values (3, 2, 'Lager A')")
        Sql("Insert into OrderLines (OrderId, ArticleId, SizeColorId, Quantity) values (2, 101, NULL, 4)")
    End Sub

    <Fact>
    Public Sub SendUploadsEveryOrderWithThisDeviceAndEmptiesTheLocalTables()
        Fresh()
        Using central As New Central
            Dim menu As StartUpForm = Start()
            SetUp(central.Server)
            Register()
            Assert.Equal("Data sendt til GaldeRel", Press(menu, "Send data", "Sende resultat"))

            Dim device As String = CEFunctions.GetDeviceID()
            ' Reference becomes Comment, and the Setup description becomes DeviceFriendlyName;
            ' each order is stored with Status 1 and the device id.
            Assert.Equal({New Object() {1, device, "Levering 7", 1, 2, "Kasse 1", 1}, New Object() {2, device, "Lager A", 2, 3, "Kasse 1", 1}},
                         central.Query("Select Id, DeviceId, Comment, EmployeeId, OrderType, DeviceFriendlyName, Status from HandHeldStockOrders order by Id"))
            ' Each line takes the server id of its order and its order's EmployeeId; Quantity
            ' arrives as the decimal Count, with 12.5 kept.
            Assert.Equal({New Object() {1, 101, 12.5D, DBNull.Value, 1}, New Object() {1, 100, -1D, 2, 1}, New Object() {2, 101, 4D, DBNull.Value, 2}},
                         central.Query("Select HandheldStockOrderId, ArticleId, Count, SizeColorId, EmployeeId from HandHeldStockOrderLines order by Id"))
            ' The local tables are emptied only once the upload has succeeded.
            Assert.Equal(0L, Sql("Select count(*) from Orders"))
            Assert.Equal(0L, Sql("Select count(*) from OrderLines"))
        End Using
    End Sub

    <Fact>
    Public Sub ASendThatFailsOnTheServerKeepsEveryLocalOrderAndLeavesNothingThere()
        Fresh()
        Using central As New Central
            Dim menu As StartUpForm = Start()
            SetUp(central.Server)
            Register()
            ' With the lines table gone, writing the first order line fails after its order has
            ' been written.
            central.Query("Drop table HandHeldStockOrderLines")
            Assert.StartsWith("Data ikke sendt: Kunne ikke skrive ordrelinjen til GaldeRel", Press(menu, "Send data", "Sende resultat"))
            Assert.Equal(2L, Sql("Select count(*) from Orders"))
            Assert.Equal(3L, Sql("Select count(*) from OrderLines"))
            ' The order already written is gone, so a failed send leaves the server as it was.
            Assert.Empty(central.Query("Select * from HandHeldStockOrders"))
        End Using
    End Sub

    <Fact>
    Public Sub FetchAndSendRefuseAMissingOrEmptySetupAndAServerThatCannotBeReached()
        Fresh()
        Dim menu As StartUpForm = Start()
        ' Fresh() leaves no Setup row, and both buttons refuse.
        Assert.Equal("Data ikke hentet: Feil i oppsettet", Press(menu, "Hent data", "Hente resultat"))
        Assert.Equal("Data ikke sendt: Feil i oppsettet", Press(menu, "Send data", "Sende resultat"))

        SetUp("")
        ' An empty server gives the same text for both buttons.
        Assert.Equal("Data ikke sendt: GaldeRel server er ikke satt opp", Press(menu, "Hent data", "Hente resultat"))
        Assert.Equal("Data ikke sendt: GaldeRel server er ikke satt opp", Press(menu, "Send data", "Sende resultat"))

        Using central As New Central
            Sql("Update Setup set [Server]=@p0, [Database]='nowhere.db'", central.Server)
            ' A reachable server with an unknown database: the fetch message goes on with the
            ' error detail after the fixed text.
            Assert.StartsWith("Data ikke hentet: Kunne ikke koble til GaldeRel (Sjekk oppsett - ", Press(menu, "Hent data", "Hente resultat"))
        End Using
        ' Nothing listens on port 1, so the connection itself fails.
        Sql("Update Setup set [Server]='127.0.0.1,1'")
        Register()
        Assert.Equal("Data ikke sendt: Kunne ikke koble til GaldeRel (Sjekk oppsett)", Press(menu, "Send data", "Sende resultat"))
        ' The failed send keeps both local orders.
        Assert.Equal(2L, Sql("Select count(*) from Orders"))
    End Sub
End Class
