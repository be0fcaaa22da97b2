' Starts the handheld app: it identifies the device, makes sure a local SQL Server Compact
' database exists beside the program with the expected schema, and offers buttons that open order
' forms, fetch master data from a central SQL Server and send collected orders to it. Load sets
' the two fields that every other method reads, so it must finish before any button is used.
' CheckDatabase creates or upgrades the file before anything else opens it. FetchData and SendData
' both read the server and database from the first Setup row and return a message string, which
' the button handlers show.
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Windows.Forms
Imports System.Data.SqlTypes
Imports System.Reflection

Public Class StartUpForm

    ''' <summary>
    ''' Full path of Database.sdf, set in Load and passed to CheckDatabase, FetchData, SendData, the
    ''' setup dialog and each order form; it stays Nothing when Load closes the form early.
    ''' </summary>
    Private mDatabaseFile As String
    ''' <summary>
    ''' Device identity written as DeviceId on every order header in SendData; Load fills it from
    ''' GetDeviceID, or from the first Ethernet MAC address when that returns an empty string.
    ''' </summary>
    Private mIdentification As String

    ''' <summary>
    ''' F1 shows a help box naming the other two keys, F3 opens the setup dialog on the same
    ''' database file, and F4 closes the form; Handled marks each of these keys as consumed.
    ''' </summary>
    Private Sub StartUpForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1
                CEFunctions.MessageBox("F4 - Avslutt" & vbCrLf & _
                    "F3 - Oppsett", "Hjelp", MessageBoxIcon.Information)
                e.Handled = True
            Case Windows.Forms.Keys.F3
                e.Handled = True
                Dim info As New ServerInfo

                info.DatabaseFile = mDatabaseFile
                ' ShowDialog is modal, so no fetch or send can start from this form while the
                ' setup dialog is open.
                info.ShowDialog()
            Case Windows.Forms.Keys.F4
                Me.Close()
                e.Handled = True
        End Select
    End Sub

    Private Sub StartUpForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Label4.Text = "V. " & Assembly.GetExecutingAssembly.GetName.Version.Revision

        mIdentification = CEFunctions.GetDeviceID()

        ' Fallback when the device ID is empty: the first Ethernet adapter's MAC address, fetched
        ' through CEFunctions.
        If (mIdentification = String.Empty) Then
            mIdentification = CEFunctions.GetFirstMacAddress(CEFunctions.AdapterType.MIB_IF_TYPE_ETHERNET, True)
        End If

        ' If both sources are empty the form warns and closes; Return also skips setting the
        ' database path and CheckDatabase, so the database file is never touched.
        If (mIdentification = String.Empty) Then
            CEFunctions.MessageBox("Kunne ikke identifisere enheten. Kontakt systemansvarlig" & vbCrLf & vbCrLf & "Avslutter...", "Ingen unik ID", MessageBoxIcon.Warning)
            Me.Close()
            Return
        End If

        ' GetDirectoryName drops the file name from the assembly location, so for \Program
        ' Files\App\App.exe the database path becomes \Program Files\App\Database.sdf.
        mDatabaseFile = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "\Database.sdf"

        ' kontrollere at filen finnes.
        CheckDatabase(mDatabaseFile)

    End Sub

    ''' <summary>
    ''' Builds the whole schema when the file is missing, otherwise applies in-place upgrades to the
    ''' existing file. Column order matters: FetchData writes these tables by ordinal through result
    ''' sets, so Articles must keep Id, No, Name, UseSizeColor, St at ordinals 0 to 4. The index
    ''' names created here are the ones FetchData passes as IndexName so that Seek can find rows by
    ''' id.
    ''' </summary>
    Private Sub CheckDatabase(ByVal DatabaseFile As String)
        Dim connectString As String

        connectString = "Data Source=" & DatabaseFile & ";" & "Persist Security Info=False;"

        ' hvis filen ikke finnes, må vi opprette tabellen.
        If Not File.Exists(DatabaseFile) Then
            Dim engine As SqlCeEngine
            Dim connect As SqlCeConnection
            Dim cmd As SqlCeCommand
            ' CreateDatabase makes an empty .sdf at the Data Source path; a separate connection is
            ' then opened to run the CREATE statements against it.
            engine = New SqlCeEngine(connectString)
            engine.CreateDatabase()

            connect = New SqlCeConnection(connectString)
            connect.Open()

            cmd = connect.CreateCommand()

            ' Name is nvarchar(50), which is why FetchData cuts article names to 50 characters
            ' with Left before storing them.
            cmd.CommandText = "CREATE TABLE Articles (Id int, No nvarchar(50), Name nvarchar(50), UseSizeColor bit, St int)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_Articles_No on Articles(No)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_Articles_Id on Articles(Id)"
            cmd.ExecuteNonQuery()

            ' SizeColors and EanNos get no unique key; FetchData opens them without an index and
            ' only inserts into them, relying on the article phase to delete an updated article's
            ' rows first.
            cmd.CommandText = "CREATE TABLE SizeColors (Id int, SizeId int, ColorId int, ArticleId int)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_SizeColors_ArticleId on SizeColors(ArticleId)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_SizeColors_Id on SizeColors(Id)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE TABLE Sizes (Id int, Name nvarchar(50))"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_Sizes_Id on Sizes(Id)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE TABLE Colors (Id int, Name nvarchar(50))"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_Colors_Id on Colors(Id)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE TABLE EanNos (EanNo nvarchar(50), ArticleId int, SizeColorId int)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_EanNos_EanNo on EanNos(EanNo)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_EanNos_ArticleId on EanNos(ArticleId)"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE TABLE Employees (Id int, Name nvarchar(50))"
            cmd.ExecuteNonQuery()

            cmd.CommandText = "CREATE INDEX Idx_Employees_Id on Employees(Id)"
            cmd.ExecuteNonQuery()

            ' Setup is created empty; SendData and FetchData read only its first row and return a
            ' setup error while it has none.
            cmd.CommandText = "CREATE TABLE Setup (Description nvarchar(50), [Server] nvarchar(100), [Database] nvarchar(100), CountLimit int, LastUpdate datetime)"
            cmd.ExecuteNonQuery()

            ' Orders and OrderLines hold orders waiting to be sent; an order's identity Id is the
            ' OrderId of its lines, and SendData links the lines to the server's new header id
            ' instead.
            cmd.CommandText = "CREATE TABLE Orders (Id int IDENTITY(1,1) PRIMARY KEY, OrderType int, EmployeeId int, Reference nvarchar(100))"
            cmd.ExecuteNonQuery()

            ' decimal(11,2) allows fractional quantities; SendData reads this column with
            ' GetDecimal and writes it as the server's Count.
            cmd.CommandText = "CREATE TABLE OrderLines (Id int IDENTITY(1,1) PRIMARY KEY, OrderId int, ArticleId int, SizeColorId int, Quantity decimal(11,2))"
            cmd.ExecuteNonQuery()
            connect.Close()
        Else
            ' databasen eksisterer fra før. Dette betyr at vi må sjekke at formatet er OK med denne versjonen

            Dim connect As New SqlCeConnection(connectString)
            ' Upgrade path for an existing file: every step here runs on each start, so each must
            ' work on a file that has already been upgraded.
            connect.Open()

            Dim cmd As SqlCeCommand
            cmd = connect.CreateCommand()

            ' Runs on every start, setting Quantity to decimal(11,2) whatever type the existing
            ' file had for it.
            cmd.CommandText = "ALTER TABLE OrderLines ALTER COLUMN Quantity decimal(11,2)"
            cmd.ExecuteNonQuery()

            ' The catalog count is 0 or 1; St is added only when Articles lacks it, so a file that
            ' already has the column is left alone.
            cmd.CommandText = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME='Articles' AND COLUMN_NAME='St'"
            If (cmd.ExecuteScalar() = 0) Then
                cmd.CommandText = "ALTER TABLE Articles ADD St int"
                cmd.ExecuteNonQuery()
            End If

            ' alle forandringer i databasen må komme her....

            connect.Close()
        End If

    End Sub

    ''' <summary>
    ''' Panel1 and Label1 are shown and repainted before the call because FetchData runs on the UI
    ''' thread and the form does not repaint until it returns; FetchData updates Label1 and the
    ''' progress bars itself.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim ret As String

        Panel1.Visible = True
        Label1.Text = "Henter data..."
        Panel1.Refresh()

        ret = FetchData(mDatabaseFile)

        CEFunctions.MessageBox(ret, "Hente resultat", MessageBoxIcon.Information)
        Panel1.Visible = False
    End Sub

    ''' <summary>
    ''' Copies every local order and its lines to the central server in one pass. It reads the Setup
    ''' row, opens the server with the user and password from My.Settings, and begins a local and a
    ''' server transaction. For each local order it inserts a header, takes the new id and copies
    ''' the order's lines under that id. Then it deletes the local orders and lines, commits the
    ''' server and then the local transaction. Every failure before the server commit closes both
    ''' connections with neither transaction committed, and returns a message.
    ''' </summary>
    Private Function SendData(ByVal DatabaseFile As String) As String
        Dim connectString As String
        Dim server As String = Nothing
        Dim database As String = Nothing
        Dim description As String = Nothing

        connectString = "Data Source=" & DatabaseFile & ";" & "Persist Security Info=False;"

        ' putte data på korrekt server, hente ut data fra lokal database og prøve å skrive den til hovedserver
        Using connect As New SqlCeConnection(connectString)
            Dim cmd As SqlCeCommand
            cmd = connect.CreateCommand()

            cmd.CommandText = "Select [Server], [DataBase], [Description] from setup"

            connect.Open()

            Dim reader As SqlCeDataReader = cmd.ExecuteReader()

            ' Only the first Setup row is used; with no row at all nothing is sent.
            If (reader.Read()) Then
                server = reader.GetString(0)
                database = reader.GetString(1)
                description = reader.GetString(2)
            Else
                ' kan ikke sende noe data, fordi vi mangler oppsettsinformasjon
                reader.Close()
                connect.Close()
                Return "Data ikke sendt: Feil i oppsettet"
            End If
            reader.Close()

            ' A Setup row with an empty or null Server also stops the send before any connection
            ' to the server is tried.
            If (String.IsNullOrEmpty(server)) Then
                ' kan ikke sende noe data, fordi vi mangler oppsettsinformasjon
                connect.Close()
                Return "Data ikke sendt: GaldeRel server er ikke satt opp"
            End If

            ' vi har nå en server, og så må vi få parameterne for denne og sende data. 
            Using SQLServerConnect As New System.Data.SqlClient.SqlConnection("Data Source=" & server & ";Initial Catalog=" & database & ";User Id=" & My.Settings.CentralUser & ";Password=" & My.Settings.CentralPassword & ";timeout=15")
                Try
                    SQLServerConnect.Open()
                Catch ex As Exception
                    connect.Close()
                    Return "Data ikke sendt: Kunne ikke koble til GaldeRel (Sjekk oppsett)"
                End Try

                Dim SqlCmd As System.Data.SqlClient.SqlCommand
                SqlCmd = SQLServerConnect.CreateCommand()

                ' transaksjon med lokal database
                Dim localTrans As SqlCeTransaction
                Try
                    ' The local transaction covers the order reads and the final deletes, so the
                    ' local rows disappear only when localTrans commits.
                    localTrans = connect.BeginTransaction()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke sendt: Kunne ikke lage transaksjon i lokal database"
                End Try

                ' transaksjon med GaldeRel-databasen
                Dim trans As System.Data.SqlClient.SqlTransaction
                Try
                    ' All header and line inserts on the server run in this transaction, so a
                    ' failure part way through leaves no partial order once the connection closes
                    ' uncommitted.
                    trans = SQLServerConnect.BeginTransaction()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke sendt: Kunne ikke lage transaksjon i GaldeRel"
                End Try

                ' A SqlClient command on a connection with an open transaction must carry that
                ' transaction, so it is set on the header command here and on the line command
                ' below; the local commands get localTrans the same way.
                SqlCmd.Transaction = trans

                cmd.Transaction = localTrans

                ' leser fra databasen
                cmd.CommandText = "Select OrderType, EmployeeId, Reference, Id from Orders"

                ' leser fra databasen
                Dim readOrderLineCmd As SqlCeCommand
                readOrderLineCmd = connect.CreateCommand()
                readOrderLineCmd.Transaction = localTrans
                readOrderLineCmd.CommandText = "Select ArticleId, SizeColorId, Quantity from OrderLines where OrderId=@OrderId"
                ' Filled per order from column 3 (the local Id) of the order reader.
                readOrderLineCmd.Parameters.Add("OrderId", SqlDbType.Int)

                ' skriver til GaldeRel-databasen
                SqlCmd.CommandText = "Insert into HandHeldStockOrders (DeviceId, Comment, EmployeeId, OrderType, DeviceFriendlyName, Status) values (@DeviceId, @Comment, @EmployeeId, @OrderType, @DeviceFriendlyName, 1);Select Scope_Identity()"
                ' The batch inserts the header with Status 1 and then selects Scope_Identity, so
                ' ExecuteScalar returns the new server id. DeviceId and DeviceFriendlyName are
                ' fixed for the whole run; Comment, EmployeeId and OrderType change per order.
                SqlCmd.Parameters.AddWithValue("@DeviceId", mIdentification)
                SqlCmd.Parameters.AddWithValue("@DeviceFriendlyName", description)
                SqlCmd.Parameters.Add("@Comment", SqlDbType.NVarChar)
                SqlCmd.Parameters.Add("@EmployeeId", SqlDbType.Int)
                SqlCmd.Parameters.Add("@OrderType", SqlDbType.Int)

                Dim writeOrderLineCmd As SqlClient.SqlCommand
                writeOrderLineCmd = SQLServerConnect.CreateCommand()

                ' Each line carries the new header id and repeats the EmployeeId of its order.
                writeOrderLineCmd.CommandText = "Insert into HandHeldStockOrderLines (HandheldStockOrderId,ArticleId,Count,SizeColorId,EmployeeId) values (@HandheldStockOrderId,@ArticleId,@Count,@SizeColorId,@EmployeeId)"

                writeOrderLineCmd.Parameters.Add("@HandHeldStockOrderId", SqlDbType.Int)
                writeOrderLineCmd.Parameters.Add("@ArticleId", SqlDbType.Int)
                writeOrderLineCmd.Parameters.Add("@Count", SqlDbType.Decimal)
                writeOrderLineCmd.Parameters.Add("@SizeColorId", SqlDbType.Int)
                writeOrderLineCmd.Parameters.Add("@EmployeeId", SqlDbType.Int)
                writeOrderLineCmd.Transaction = trans

                Try
                    ' dette betyr at vi nå har oppnådd forbindelse med serveren og kan skrive data
                    ' nå må vi sanere lokal database og sette inn alle rader vi skal sende.
                    reader = cmd.ExecuteReader()

                    ' Order reader columns: 0 OrderType, 1 EmployeeId, 2 Reference (sent as
                    ' Comment), 3 local Id.
                    While reader.Read()
                        SqlCmd.Parameters("@Comment").Value = reader.GetString(2)
                        SqlCmd.Parameters("@EmployeeId").Value = reader.GetInt32(1)
                        SqlCmd.Parameters("@OrderType").Value = reader.GetInt32(0)

                        Dim orderId As Integer
                        Try
                            ' Scope_Identity comes back as a decimal and is converted to Integer
                            ' on assignment, e.g. 1234 becomes orderId 1234.
                            orderId = SqlCmd.ExecuteScalar()
                        Catch ex As SqlClient.SqlException
                            reader.Close()
                            connect.Close()
                            SQLServerConnect.Close()
                            Return "Data ikke sendt: Kunne ikke opprette håndholdt ordre i GaldeRel (" & ex.Message & ")"
                        Catch ex As Exception
                            reader.Close()
                            connect.Close()
                            SQLServerConnect.Close()
                            Return "Data ikke sendt: Kunne ikke opprette håndholdt ordre i GaldeRel (" & ex.Message & ")"
                        End Try


                        ' The local order Id picks the lines to copy; in the written lines it is
                        ' replaced by orderId from the header insert.
                        readOrderLineCmd.Parameters("OrderId").Value = reader.GetInt32(3)
                        Dim orderLineReader As SqlCeDataReader

                        Try
                            orderLineReader = readOrderLineCmd.ExecuteReader()
                        Catch ex As Exception
                            reader.Close()
                            connect.Close()
                            SQLServerConnect.Close()
                            Return "Data ikke sendt: Kunne ikke lese ordrelinjene fra håndterminalen (" & ex.Message & ")"
                        End Try

                        ' ok, her har vi bygd en ordre..
                        writeOrderLineCmd.Parameters("@HandHeldStockOrderId").Value = orderId
                        writeOrderLineCmd.Parameters("@EmployeeId").Value = reader.GetInt32(1)

                        ' Line reader columns: 0 ArticleId, 1 SizeColorId, 2 Quantity; each row
                        ' becomes one insert into the server's line table.
                        Do While orderLineReader.Read()
                            Try
                                writeOrderLineCmd.Parameters("@ArticleId").Value = orderLineReader.GetInt32(0)
                            Catch ex As Exception
                                orderLineReader.Close()
                                reader.Close()
                                connect.Close()
                                SQLServerConnect.Close()
                                Return "Data ikke sendt: Kunne ikke hente ut varenr fra håndterminalen(" & ex.Message & ")"
                            End Try
                            Try
                                writeOrderLineCmd.Parameters("@Count").Value = orderLineReader.GetDecimal(2)
                            Catch ex As Exception
                                orderLineReader.Close()
                                reader.Close()
                                connect.Close()
                                SQLServerConnect.Close()
                                Return "Data ikke sendt: Kunne ikke hente ut antall fra håndterminalen(" & ex.Message & ")"
                            End Try

                            Try
                                ' GetValue passes a NULL SizeColorId through as DBNull, where
                                ' GetInt32 would throw.
                                writeOrderLineCmd.Parameters("@SizeColorId").Value = orderLineReader.GetValue(1)
                            Catch ex As Exception
                                orderLineReader.Close()
                                reader.Close()
                                connect.Close()
                                SQLServerConnect.Close()
                                Return "Data ikke sendt: Kunne ikke hente ut farge/størrelse fra håndterminalen(" & ex.Message & ")"
                            End Try
                            Try
                                writeOrderLineCmd.ExecuteNonQuery()
                            Catch ex As SqlClient.SqlException
                                orderLineReader.Close()
                                reader.Close()
                                connect.Close()
                                SQLServerConnect.Close()
                                ' The returned message ends with the article id of the line that
                                ' failed.
                                Return "Data ikke sendt: Kunne ikke skrive ordrelinjen til GaldeRel" & vbCrLf & "(" & ex.Message & ")" & vbCrLf & "VID: " & writeOrderLineCmd.Parameters("@ArticleId").Value
                            Catch ex As Exception
                                orderLineReader.Close()
                                reader.Close()
                                connect.Close()
                                SQLServerConnect.Close()
                                Return "Data ikke sendt: Kunne ikke skrive ordrelinjen til GaldeRel" & vbCrLf & "(" & ex.Message & ")" & vbCrLf & "VID: " & writeOrderLineCmd.Parameters("@ArticleId").Value
                            End Try
                        Loop
                        orderLineReader.Close()
                    End While

                    reader.Close()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke sendt: Kunne ikke lese ordre fra håndterminalen (" & ex.Message & ")"
                Finally
                    reader.Close()
                End Try

                ' The deletes run inside localTrans after every row has been copied, so they take
                ' effect only with the final local commit.
                Try
                    cmd.CommandText = "Delete from orders"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from orderlines"
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke sendt: Klarte ikke å slette data i lokal database"
                End Try

                Try
                    ' The server commit comes first; if it fails, nothing reaches the server and
                    ' the local deletes stay uncommitted, so the local orders remain.
                    trans.Commit()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke sendt: Kunne ikke 'commit' transene i GaldeRel"
                End Try
                Try
                    ' Once the server has committed, a failed local commit returns a message
                    ' saying the data was sent but the local rows were not deleted, so those
                    ' orders are still in the local tables.
                    localTrans.Commit()
                Catch ex As Exception
                    Return "Data er sendt: Men kunne ikke slette data i lokal database!"
                End Try
                connect.Close()
                SQLServerConnect.Close()
            End Using
        End Using

        Return "Data sendt til GaldeRel"
    End Function

    ''' <summary>
    ''' Brings master data from the central server into the local tables. It reads Server, Database
    ''' and LastUpdate from Setup, takes the server's current time as the new stamp and counts the
    ''' rows to fetch. It then runs six phases in order: changed articles, their size/color rows,
    ''' their EAN numbers, and all sizes, colors and employees. LastUpdate is written last, so a
    ''' failure part way keeps the old stamp and the next fetch asks for the same changed articles
    ''' again.
    ''' </summary>
    Private Function FetchData(ByVal DatabaseFile As String) As String
        Dim LastUpdate As DateTime?
        Dim connectString As String
        Dim server As String = Nothing
        Dim database As String = Nothing
        Dim Articles As Integer
        Dim Employees As Integer
        Dim Colors As Integer
        Dim Sizes As Integer
        Dim Ean As Integer
        Dim SizeColors As Integer

        connectString = "Data Source=" & DatabaseFile & ";" & "Persist Security Info=False;"

        ' putte data på korrekt server, og hente ut antall poster som skal oppdateres..
        Using connect As New SqlCeConnection(connectString)
            Dim cmd As SqlCeCommand
            cmd = connect.CreateCommand()

            cmd.CommandText = "Select [Server], [DataBase], LastUpdate from setup"

            connect.Open()

            Dim reader As SqlCeDataReader = cmd.ExecuteReader()

            If (reader.Read()) Then
                server = reader.GetString(0)
                database = reader.GetString(1)

                ' A NULL LastUpdate leaves the variable Nothing; GetValueOrDefault then
                ' substitutes the fixed default date in the code, so the first fetch takes every
                ' article changed since that date.
                If (Not reader.IsDBNull(2)) Then
                    LastUpdate = reader.GetDateTime(2)
                End If
            Else
                ' kan ikke sende noe data, fordi vi mangler oppsettsinformasjon
                reader.Close()
                connect.Close()
                Return "Data ikke hentet: Feil i oppsettet"
            End If
            reader.Close()

            If (String.IsNullOrEmpty(server)) Then
                ' kan ikke sende noe data, fordi vi mangler oppsettsinformasjon
                connect.Close()
                Return "Data ikke sendt: GaldeRel server er ikke satt opp"
            End If

            ' vi har nå en server, og så må vi få parameterne for denne og sende data. 
            Using SQLServerConnect As New System.Data.SqlClient.SqlConnection("Data Source=" & server & ";Initial Catalog=" & database & ";User Id=" & My.Settings.CentralUser & ";Password=" & My.Settings.CentralPassword & ";timeout=15")
                Try
                    SQLServerConnect.Open()
                Catch ex As System.Data.SqlClient.SqlException
                    connect.Close()
                    ' For a SqlException the inner exception's message is shown when there is one,
                    ' otherwise the exception's own message.
                    If (Not ex.InnerException Is Nothing) Then
                        Return "Data ikke hentet: Kunne ikke koble til GaldeRel (Sjekk oppsett - " & ex.InnerException.Message & ")"
                    End If

                    Return "Data ikke hentet: Kunne ikke koble til GaldeRel (Sjekk oppsett - " & ex.Message & ")"
                Catch ex As Exception
                    connect.Close()
                    Return "Data ikke hentet: Kunne ikke koble til GaldeRel (Sjekk oppsett - " & ex.Message & ")"
                End Try

                Dim SqlCmd As System.Data.SqlClient.SqlCommand
                SqlCmd = SQLServerConnect.CreateCommand()

                ' henter prosesstiden hos pc-kassa, dette er en bedre dato å sette enn datoen på håndterminalen.
                SqlCmd.CommandText = "Select getdate()"
                Dim NewLastUpdate As DateTime
                Try
                    ' The new stamp comes from the server clock and is taken before any row is
                    ' read, so an article changed on the server after this moment has a later
                    ' LastUpdate and is fetched again next time.
                    NewLastUpdate = SqlCmd.ExecuteScalar()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke hentet: Kunne ikke koble til GaldeRel (" & ex.Message & ")"
                End Try


                ' Added once and reused by the three filtered count queries and by the article,
                ' size/color and EAN reads below.
                SqlCmd.Parameters.AddWithValue("@LastUpdate", LastUpdate.GetValueOrDefault(New Date(2000, 1, 1)))
                ' vi har nå en server, og så må vi få oversikten over antall elementer som behøver oppdatering.
                Try
                    ' Articles, SizeColors and EAN counts are limited to articles changed after
                    ' the stamp; Sizes, Colors and Employees are counted in full because those
                    ' tables are fetched whole.
                    SqlCmd.CommandText = "Select count(*) from articles where LastUpdate>@LastUpdate"
                    Articles = SqlCmd.ExecuteScalar()

                    SqlCmd.CommandText = "Select count(*) from SizeColors where ArticleId in (select articleid from articles where LastUpdate>@LastUpdate)"
                    SizeColors = SqlCmd.ExecuteScalar()

                    SqlCmd.CommandText = "Select count(*) from EanNos where ArticleId in (select articleid from articles where LastUpdate>@LastUpdate)"
                    Ean = SqlCmd.ExecuteScalar()

                    SqlCmd.CommandText = "Select count(*) from Sizes"
                    Sizes = SqlCmd.ExecuteScalar()

                    SqlCmd.CommandText = "Select count(*) from Colors"
                    Colors = SqlCmd.ExecuteScalar()

                    SqlCmd.CommandText = "Select count(*) from Employees"
                    Employees = SqlCmd.ExecuteScalar()

                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke hentet: Kunne ikke hente ut antall oppdateringer fra GaldeRel (" & ex.Message & ")"
                End Try

                ' ProgressBar2 tracks the whole fetch and ProgressBar1 one phase. For 10 articles,
                ' 20 size/color rows, 12 EAN, 5 sizes, 3 colors and 4 employees,
                ' ProgressBar2.Maximum is 54. Each row read adds one, and a Value above Maximum
                ' throws into the catch below, so rows read must not exceed these counts.
                ProgressBar2.Maximum = Articles + Colors + Ean + Employees + SizeColors + Sizes
                ProgressBar1.Maximum = Articles

                ' varer
                SqlCmd.CommandText = "Select ArticleId, ArticleNo, Name, UseSizeColor, Status from articles where LastUpdate>@LastUpdate"
                Try
                    ' Server article columns 0 ArticleId, 1 ArticleNo, 2 Name, 3 UseSizeColor, 4
                    ' Status map to local Id, No, Name, UseSizeColor, St.
                    Dim artReader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "Articles"
                    cmd.IndexName = "Idx_Articles_Id"
                    cmd.CommandType = CommandType.TableDirect
                    ' TableDirect opens Articles on Idx_Articles_Id; Scrollable allows the Seek by
                    ' id below, and Updatable allows Update and Insert through the result set.
                    Dim ResultSet As SqlCeResultSet = cmd.ExecuteResultSet(ResultSetOptions.Scrollable Or ResultSetOptions.Updatable)
                    ' Switching back to Text after the result set is open lets the same cmd run
                    ' the Delete statements inside the loop.
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.Add("@ArticleId", SqlDbType.Int)

                    ' update is False only when the local Articles table is empty, e.g. in a newly
                    ' created file; then every server row is inserted without a Seek.
                    Dim update As Boolean = ResultSet.HasRows

                    If update Then
                        Label1.Text = "Oppdaterer varer (" & Articles & ")"
                    Else
                        Label1.Text = "Legger inn varer (" & Articles & ")"
                    End If
                    Label1.Refresh()
                    ProgressBar1.Value = 0
                    ProgressBar2.Value = 0


                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        ' For each changed article its old SizeColors and EanNos rows are deleted
                        ' here, and the next two phases insert the server's current rows for the
                        ' same articles, so together they replace them.
                        If (update) Then
                            ' oppdater eksisterende post
                            cmd.Parameters("@ArticleId").Value = artReader.GetInt32(0)
                            cmd.CommandText = "Delete from SizeColors where ArticleId=@ArticleId"
                            cmd.ExecuteNonQuery()
                            cmd.CommandText = "Delete from EanNos where ArticleId=@ArticleId"
                            cmd.ExecuteNonQuery()
                            ' Seek only positions on the first row with that Id; Read must follow
                            ' before the Set calls apply to it. Column 0, the Id, is left
                            ' unchanged.
                            If (ResultSet.Seek(DbSeekOptions.FirstEqual, artReader.GetInt32(0))) Then
                                ResultSet.Read()
                                ResultSet.SetString(1, artReader.GetString(1))
                                ' Cut to the local nvarchar(50) width; a 60-character name keeps
                                ' its first 50 characters.
                                ResultSet.SetString(2, Microsoft.VisualBasic.Left(artReader.GetString(2), 50))
                                ResultSet.SetBoolean(3, artReader.GetBoolean(3))
                                ResultSet.SetInt32(4, artReader.GetInt32(4))
                                ResultSet.Update()
                            Else
                                Dim newrecord As SqlCeUpdatableRecord
                                newrecord = ResultSet.CreateRecord()

                                ' setter ID
                                newrecord.SetInt32(0, artReader.GetInt32(0))
                                newrecord.SetString(1, artReader.GetString(1))
                                newrecord.SetString(2, Microsoft.VisualBasic.Left(artReader.GetString(2), 50))
                                newrecord.SetBoolean(3, artReader.GetBoolean(3))
                                newrecord.SetInt32(4, artReader.GetInt32(4))
                                ResultSet.Insert(newrecord)
                            End If
                        Else
                            ' setter inn ny post
                            Dim newrecord As SqlCeUpdatableRecord
                            newrecord = ResultSet.CreateRecord()

                            ' setter ID
                            newrecord.SetInt32(0, artReader.GetInt32(0))
                            newrecord.SetString(1, artReader.GetString(1))
                            newrecord.SetString(2, Microsoft.VisualBasic.Left(artReader.GetString(2), 50))
                            newrecord.SetBoolean(3, artReader.GetBoolean(3))
                            newrecord.SetInt32(4, artReader.GetInt32(4))
                            ResultSet.Insert(newrecord)

                        End If
                    Loop
                    artReader.Close()
                    ResultSet.Close()


                    ' farger/størrelser
                    ProgressBar1.Value = 0
                    ProgressBar1.Maximum = SizeColors
                    Label1.Text = "Oppdaterer farger/Størrelser (" & SizeColors & ")"
                    Label1.Refresh()
                    ' Same article filter as the count. SizeColors is opened Updatable without an
                    ' index and only inserted into; SetValue passes NULL SizeId or ColorId
                    ' through.
                    SqlCmd.CommandText = "Select SizeColorId, SizeId, ColorId, ArticleId from SizeColors where ArticleId in (select articleid from articles where LastUpdate>@LastUpdate)"
                    artReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "SizeColors"
                    cmd.IndexName = Nothing
                    cmd.CommandType = CommandType.TableDirect
                    ResultSet = cmd.ExecuteResultSet(ResultSetOptions.Updatable)

                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        Dim newrecord As SqlCeUpdatableRecord
                        newrecord = ResultSet.CreateRecord()

                        ' setter ID
                        newrecord.SetInt32(0, artReader.GetInt32(0))
                        newrecord.SetValue(1, artReader.GetValue(1))
                        newrecord.SetValue(2, artReader.GetValue(2))
                        newrecord.SetInt32(3, artReader.GetInt32(3))
                        ResultSet.Insert(newrecord)
                    Loop
                    artReader.Close()
                    ResultSet.Close()

                    ' EAN
                    Label1.Text = "Oppdaterer EAN (" & Ean & ")"
                    Label1.Refresh()
                    ProgressBar1.Value = 0
                    ProgressBar1.Maximum = Ean
                    ' EAN rows for the changed articles; SizeColorId goes through SetValue so a
                    ' NULL is kept, while EanNo and ArticleId must be non-null for GetString and
                    ' GetInt32.
                    SqlCmd.CommandText = "Select EanNo, ArticleId, SizeColorId from EanNos where ArticleId in (select articleid from articles where LastUpdate>@LastUpdate)"
                    artReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "EanNos"
                    cmd.IndexName = Nothing
                    cmd.CommandType = CommandType.TableDirect
                    ResultSet = cmd.ExecuteResultSet(ResultSetOptions.Updatable)

                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        Dim newrecord As SqlCeUpdatableRecord
                        newrecord = ResultSet.CreateRecord()

                        ' setter ID
                        newrecord.SetString(0, artReader.GetString(0))
                        newrecord.SetInt32(1, artReader.GetInt32(1))
                        newrecord.SetValue(2, artReader.GetValue(2))
                        ResultSet.Insert(newrecord)
                    Loop
                    artReader.Close()
                    ResultSet.Close()


                    ' størrelse
                    Label1.Text = "Oppdaterer størrelser (" & Sizes & ")"
                    Label1.Refresh()
                    ProgressBar1.Value = 0
                    ProgressBar1.Maximum = Sizes
                    ' Sizes, Colors and Employees are fetched whole each time and merged by id:
                    ' Seek on the index, then overwrite Name or insert a new row. Rows no longer
                    ' on the server are not deleted locally.
                    SqlCmd.CommandText = "Select SizeId, Name from Sizes"
                    artReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "Sizes"
                    cmd.IndexName = "Idx_Sizes_Id"
                    cmd.CommandType = CommandType.TableDirect
                    ResultSet = cmd.ExecuteResultSet(ResultSetOptions.Scrollable Or ResultSetOptions.Updatable)

                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        If (ResultSet.Seek(DbSeekOptions.FirstEqual, artReader.GetInt32(0))) Then
                            ResultSet.Read()
                            ResultSet.SetString(1, artReader.GetString(1))
                            ResultSet.Update()
                        Else
                            Dim newrecord As SqlCeUpdatableRecord
                            newrecord = ResultSet.CreateRecord()

                            ' setter ID
                            newrecord.SetInt32(0, artReader.GetInt32(0))
                            newrecord.SetString(1, artReader.GetString(1))
                            ResultSet.Insert(newrecord)
                        End If
                    Loop
                    artReader.Close()
                    ResultSet.Close()

                    ' farger
                    Label1.Text = "Oppdaterer farger (" & Colors & ")"
                    Label1.Refresh()
                    ProgressBar1.Value = 0
                    ProgressBar1.Maximum = Colors
                    ' Same merge as sizes, keyed on Idx_Colors_Id.
                    SqlCmd.CommandText = "Select ColorId, Name from Colors"
                    artReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "Colors"
                    cmd.IndexName = "Idx_Colors_Id"
                    cmd.CommandType = CommandType.TableDirect
                    ResultSet = cmd.ExecuteResultSet(ResultSetOptions.Scrollable Or ResultSetOptions.Updatable)

                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        If (ResultSet.Seek(DbSeekOptions.FirstEqual, artReader.GetInt32(0))) Then
                            ResultSet.Read()
                            ResultSet.SetString(1, artReader.GetString(1))
                            ResultSet.Update()
                        Else
                            Dim newrecord As SqlCeUpdatableRecord
                            newrecord = ResultSet.CreateRecord()

                            ' setter ID
                            newrecord.SetInt32(0, artReader.GetInt32(0))
                            newrecord.SetString(1, artReader.GetString(1))
                            ResultSet.Insert(newrecord)
                        End If
                    Loop
                    artReader.Close()
                    ResultSet.Close()

                    ' ansatte
                    Label1.Text = "Oppdaterer ansatte (" & Employees & ")"
                    Label1.Refresh()
                    ProgressBar1.Value = 0
                    ProgressBar1.Maximum = Employees
                    ' Same merge again, keyed on Idx_Employees_Id; these ids are what orders store
                    ' as EmployeeId.
                    SqlCmd.CommandText = "Select EmployeeId, Name from Employees"
                    artReader = SqlCmd.ExecuteReader()
                    cmd.CommandText = "Employees"
                    cmd.IndexName = "Idx_Employees_Id"
                    cmd.CommandType = CommandType.TableDirect
                    ResultSet = cmd.ExecuteResultSet(ResultSetOptions.Scrollable Or ResultSetOptions.Updatable)

                    Do While artReader.Read()
                        ProgressBar1.Value += 1
                        ProgressBar2.Value += 1
                        If (ResultSet.Seek(DbSeekOptions.FirstEqual, artReader.GetInt32(0))) Then
                            ResultSet.Read()
                            ResultSet.SetString(1, artReader.GetString(1))
                            ResultSet.Update()
                        Else
                            Dim newrecord As SqlCeUpdatableRecord
                            newrecord = ResultSet.CreateRecord()

                            ' setter ID
                            newrecord.SetInt32(0, artReader.GetInt32(0))
                            newrecord.SetString(1, artReader.GetString(1))
                            ResultSet.Insert(newrecord)
                        End If
                    Loop
                    artReader.Close()
                    ResultSet.Close()

                    ' All server reads are done here; only the local stamp update remains.
                    SQLServerConnect.Close()

                    ' Stores the server time captured before the reads, not the device clock. It
                    ' runs only after every phase succeeded and sets LastUpdate on every Setup
                    ' row.
                    cmd.CommandText = "Update [setup] set [LastUpdate]=@LastUpdate"
                    cmd.CommandType = CommandType.Text
                    cmd.Parameters.AddWithValue("LastUpdate", NewLastUpdate)
                    cmd.ExecuteNonQuery()

                    connect.Close()
                Catch ex As Exception
                    connect.Close()
                    SQLServerConnect.Close()
                    Return "Data ikke fullstendig hentet: Feilet underveis i henting av data fra GaldeRel (" & ex.Message & ")"
                End Try
            End Using
        End Using

        Return "Data oppdatert"
    End Function

    ''' <summary>
    ''' Buttons 1 to 4 each open Form1 modally on the same database file with a different OrderType:
    ''' SalesOrder, PurchaseOrder, ReceiveOrder and StockOrder.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim frm As New Form1(mDatabaseFile, OrderType.SalesOrder)
        frm.ShowDialog()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim frm As New Form1(mDatabaseFile, OrderType.PurchaseOrder)
        frm.ShowDialog()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim frm As New Form1(mDatabaseFile, OrderType.ReceiveOrder)
        frm.ShowDialog()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim frm As New Form1(mDatabaseFile, OrderType.StockOrder)
        frm.ShowDialog()
    End Sub

    ''' <summary>
    ''' Same pattern as the fetch button: the panel is painted before the blocking SendData call and
    ''' hidden after its message is shown.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim ret As String

        Panel1.Visible = True
        Label1.Text = "Sender data..."
        Panel1.Refresh()

        ret = SendData(mDatabaseFile)

        CEFunctions.MessageBox(ret, "Sende resultat", MessageBoxIcon.Information)
        Panel1.Visible = False
    End Sub
End Class
