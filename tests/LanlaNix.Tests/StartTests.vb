''' <summary>The start menu, the local database it creates and upgrades, its keys.</summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartCreatesTheDatabaseAndALaterStartUpgradesIt()
        Fresh()
        Dim menu As StartUpForm = Start()
        Assert.True(File.Exists(DatabaseFile))
        Assert.Contains("V. " & GetType(StartUpForm).Assembly.GetName().Version.Revision, Said(menu))
        For Each table As String In {"Articles", "SizeColors", "Sizes", "Colors", "EanNos", "Employees", "Setup", "Orders", "OrderLines"}
            Assert.Equal(0L, Sql("Select count(*) from " & table))
        Next
        menu.Close()

        ' An older file, without Articles.St, gets the column on the next start.
        Sql("ALTER TABLE Articles DROP COLUMN St")
        Start().Close()
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='Articles' AND COLUMN_NAME='St'"))
        Done()
    End Sub

    <Fact>
    Public Sub F1ShowsTheHelpAndF4EndsTheProgram()
        Fresh()
        Dim menu As StartUpForm = Start()
        Dim help As Func(Of String) = ExpectMessage("Hjelp")
        Press(menu, Keys.F1)
        Done()
        Assert.Equal("F4 - Avslutt" & vbCrLf & "F3 - Oppsett", help())
        Press(menu, Keys.F4)
        Assert.True(menu.IsDisposed)
    End Sub

    ''' <summary>The start's fallback when the device has no id: the first Ethernet adapter with an IPv4
    ''' address and a MAC address that is not all zero, read through the device stand-in.</summary>
    <Fact>
    Public Sub TheFirstMacAddressIsThatOfAnEthernetAdapterWithAnAddress()
        Dim candidates = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso
                              n.GetIPProperties().UnicastAddresses.Any(Function(a) a.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)).
            Select(Function(n) String.Join("-", n.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))).
            Where(Function(m) m <> "" AndAlso m <> "00-00-00-00-00-00").ToList()
        Dim mac As String = CEFunctions.GetFirstMacAddress(CEFunctions.AdapterType.MIB_IF_TYPE_ETHERNET, True)
        If candidates.Count = 0 Then Assert.Null(mac) Else Assert.Contains(mac, candidates)
        ' The loopback adapter is found, but its address is all zero.
        Assert.Null(CEFunctions.GetFirstMacAddress(CEFunctions.AdapterType.MIB_IF_TYPE_LOOPBACK, False))
    End Sub

    ''' <summary>The device calls reach the device stand-in (a missing export would throw).</summary>
    <Fact>
    Public Sub DeviceCallsRunThroughTheDeviceStandIn()
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]*$", CEFunctions.GetDeviceID())
        Assert.Equal(CEFunctions.GetDeviceID(), CEFunctions.GetDeviceID())
        Assert.True(CEFunctions.GetSystemMetrics(CEFunctions.SystemMetric.SM_CXVSCROLL) > 0)
        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
        CEFunctions.ShowKeyboard()
        CEFunctions.HideKeyboard()
        CEFunctions.HideTaskbar()
        CEFunctions.ShowTaskbar()
    End Sub
End Class

''' <summary>The setup dialog F3 opens edits the Setup row that fetch, send and Form1 read.</summary>
Public Class SetupTests

    <Fact>
    Public Sub F3SavesTheSetupRowAndShowsItWhenOpenedAgain()
        Fresh()
        Dim menu As StartUpForm = Start()
        Dim complaint As Func(Of String) = Nothing
        Expect("Oppsett", Sub(f)
                              Dim boxes As List(Of TextBox) = All(Of TextBox)(f)
                              Assert.Equal({"", "", "", "999"}, boxes.Select(Function(b) b.Text))
                              boxes(0).Text = "Kasse 2"
                              boxes(1).Text = "127.0.0.1,14330"
                              boxes(2).Text = "central.db"
                              boxes(3).Text = "mange"
                              complaint = ExpectMessage("Feil i oppsettet")
                              Click(f, "Lagre")
                              Assert.True(f.Visible)
                              Assert.Equal(0L, Sql("Select count(*) from Setup"))
                              boxes(3).Text = "25"
                              Click(f, "Lagre")
                          End Sub)
        Press(menu, Keys.F3)
        Done()
        Assert.Equal("Maks antall må være et heltall", complaint())
        Assert.Equal(New Object() {"Kasse 2", "127.0.0.1,14330", "central.db", 25}, Query("Select Description, [Server], [Database], CountLimit from Setup")(0))

        ' Opened again it shows what was saved; Avbryt writes nothing.
        Dim shown As String() = Nothing
        Expect("Oppsett", Sub(f)
                              shown = All(Of TextBox)(f).Select(Function(b) b.Text).ToArray()
                              All(Of TextBox)(f)(0).Text = "Kasse 3"
                              Click(f, "Avbryt")
                          End Sub)
        Press(menu, Keys.F3)
        Done()
        Assert.Equal({"Kasse 2", "127.0.0.1,14330", "central.db", "25"}, shown)
        Assert.Equal(New Object() {1L, "Kasse 2"}, Query("Select count(*), Description from Setup")(0))
    End Sub
End Class
