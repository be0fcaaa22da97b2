' Runs a handheld counting screen that records scanned or typed articles as lines of an order in a
' SQL Server Compact database. Form1_Load picks the employee and the order, loads any stored lines
' into mRegistrations, and sets up the grid that shows them. TextBox1_KeyDown turns each Enter
' into an article through up to three lookups. It then either adds to the line at index 0 or
' inserts a new line, through UpdateCount and InsertCount, which share mHandheldOrderLineId.
' mCountMode and mCanAdd decide whether the next Enter is a typed quantity, and Button2 flips
' mSignFactor so quantities are stored negated.
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class Form1

    ''' <summary>
    ''' Keeps the connection string and order type; no database work happens here, and each method
    ''' that reads or writes later opens its own short-lived connection from mConnectionString.
    ''' </summary>
    Public Sub New(ByVal databaseFile As String, ByVal orderType As OrderType)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mConnectionString = "Data Source=" & databaseFile & ";Persist Security Info=False;"
        mOrderType = orderType
    End Sub

    ''' <summary>
    ''' Tests the GTIN-13 check digit. Digits at indexes 1, 3, …, 11 are weighted 3 and those at 0,
    ''' 2, …, 10 are weighted 1, and the digit at index 12 must bring the weighted sum to a multiple
    ''' of 10.
    ''' </summary>
    Private Function IsGTIN13(ByVal Value As String) As Boolean
        If Value.Length <> 13 Then Return False
        ' Any non-digit, including a sign or a space, rejects the value before GetNumericValue is
        ' asked about it.
        Dim checkRegex As New Regex("[^0-9]")
        If checkRegex.IsMatch(Value) Then Return False
        ' For 4006381333931 the weight-3 digits give 0+6+8+3+3+3=23, times 3 is 69. Adding
        ' 4+0+3+1+3+9=20 gives 89, and 89 Mod 10 = 9, so the check digit must be 10-9=1, which
        ' matches the last digit.
        Dim n As Integer = Char.GetNumericValue(Value.Chars(1)) + Char.GetNumericValue(Value.Chars(3)) + Char.GetNumericValue(Value.Chars(5)) + Char.GetNumericValue(Value.Chars(7)) + Char.GetNumericValue(Value.Chars(9)) + Char.GetNumericValue(Value.Chars(11))
        n *= 3
        n += Char.GetNumericValue(Value.Chars(0)) + Char.GetNumericValue(Value.Chars(2)) + Char.GetNumericValue(Value.Chars(4)) + Char.GetNumericValue(Value.Chars(6)) + Char.GetNumericValue(Value.Chars(8)) + Char.GetNumericValue(Value.Chars(10))
        n = n Mod 10
        ' A remainder of 0 needs check digit 0, not 10, hence the separate branch.
        If n = 0 Then
            Return Char.GetNumericValue(Value.Chars(12)) = n
        Else
            Return Char.GetNumericValue(Value.Chars(12)) = 10 - (n Mod 10)
        End If
    End Function

    Private mConnectionString As String
    ''' <summary>
    ''' Replaced in Form1_Load by setup.CountLimit. In quantity mode a typed number at or below it
    ''' is a quantity, while anything above it or non-numeric is handled as a new barcode.
    ''' </summary>
    Private mCountLimit As Integer = 999 ' Høyeste antall som kan være forvalget
    ''' <summary>
    ''' Order that InsertCount writes into; set in Form1_Load from the chosen order or from the
    ''' identity of a newly inserted one.
    ''' </summary>
    Private mHandheldOrderId As Integer
    ''' <summary>
    ''' Id of the line last inserted by InsertCount, which UpdateCount rewrites; Button2 sets it to
    ''' 0 until the next insert.
    ''' </summary>
    Private mHandheldOrderLineId As Integer
    Private mEmployeeId As Integer
    Private mEmployeeName As String
    ''' <summary>
    ''' True after a line was written from a single-unit scan, so the next Enter goes to NoScan as a
    ''' quantity for that line instead of being read as a barcode.
    ''' </summary>
    Private mCountMode As Boolean
    ''' <summary>
    ''' Lines shown in the grid, newest at index 0; merging scans and typed quantities both act on
    ''' index 0.
    ''' </summary>
    Private mRegistrations As New BindingList(Of Registration)
    Private mScanText As String = "Scan eller tast inn strekkode/varenr"
    ''' <summary>
    ''' mCountLimit is still 999 when this field is initialised; Form1_Load sets the text anew once it
    ''' has read CountLimit.
    ''' </summary>
    Private mCountText As String = "Endre antall ved input under " & mCountLimit + 1 & vbNewLine & "eller scan/tast inn ny vare"
    Private mSignFactor As Integer = 1 ' Forteiknsjustering
    ''' <summary>
    ''' Set True only right after a single-unit scan wrote the line that mHandheldOrderLineId points
    ''' at and that heads mRegistrations, so a repeat scan of the same item may add to it instead of
    ''' inserting.
    ''' </summary>
    Private mCanAdd As Boolean
    Private mOrderType As OrderType

    ''' <summary>
    ''' Every key reaches EmptyScan after the Select, which refocuses TextBox1 and refreshes the
    ''' grid. Return does the work, taking the scan path or, in quantity mode, the NoScan path, and
    ''' the two pass control to each other through GoTo.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown

        Select Case e.KeyCode
            Case Keys.F1
                CEFunctions.MessageBox("F2 - Bytte mellom navn eller farge/størrelse visning" & vbNewLine & "F4 - Avslutt", "Hjelp", MessageBoxIcon.Information)
                e.Handled = True
            ' Column 1 of the table style built in Form1_Load is the name column; this swaps it
            ' between the article name and the colour/size text.
            Case Keys.F2
                ' Bytte mellom farge/størrelser, varer
                If DataGrid1.TableStyles(0).GridColumnStyles(1).MappingName = "SizeColorName" Then
                    DataGrid1.TableStyles(0).GridColumnStyles(1).MappingName = "ArticleName"
                    DataGrid1.TableStyles(0).GridColumnStyles(1).HeaderText = "Navn"
                Else
                    DataGrid1.TableStyles(0).GridColumnStyles(1).MappingName = "SizeColorName"
                    DataGrid1.TableStyles(0).GridColumnStyles(1).HeaderText = "Farge/størrelse"
                End If
                ' Mono's DataGrid reads a column's MappingName only when a list is bound, so the list is bound anew.
                If mRegistrations.Count > 0 Then
                    Me.DataGrid1.DataSource = Nothing
                    Me.DataGrid1.DataSource = mRegistrations
                End If
                e.Handled = True
            Case Keys.F4 ' Close
                Me.Close()
                e.Handled = True
            Case Keys.Return
                e.Handled = True
                ' Clears the variant text of the previous scan; a successful scan fills it again.
                Me.Label5.Text = String.Empty
                ' In quantity mode the text is first tried as a quantity; NoScan jumps back to
                ' ScanAgain when it is not one.
                If mCountMode = True Then
                    GoTo NoScan
                End If
                ' Lest en vareetikett, oppdater teller.. Behandling av vareetikett

                If Me.TextBox1.Text = String.Empty Then
                    ' An empty Enter outside quantity mode only refocuses and refreshes.
                    GoTo EmptyScan
                End If

' Entered from above or from NoScan; in both cases TextBox1 still holds the entered text.
ScanAgain:
                ' A plain barcode counts one unit; only the measured-label branch below changes
                ' this.
                Dim count As New Decimal(1)
                Dim eanNo As String
                ' A 26-character label laid out as GS1 application identifiers: 01 with a 14-digit
                ' GTIN at 2–15, a measure identifier at 16–19 whose last digit is the number of
                ' decimals, and a 6-digit value at 20–25. For example, 01 + 0 + a 13-digit EAN +
                ' 3102 + 001250 gives 2 decimals and a count of 1250 / 10^2 = 12.5.
                If Me.TextBox1.Text.Length = 26 AndAlso Me.TextBox1.Text.Substring(0, 2) = "01" AndAlso Me.TextBox1.Text.Substring(16, 3) >= "310" AndAlso Me.TextBox1.Text.Substring(16, 3) <= "369" Then
                    ' Vekt/trelast etikett, 0 13 17 18 19, deretter 6 siffer vekt. 14-16 unik
                    Dim decimals As Integer = 2
                    ' A non-digit in the decimals position falls back to 2 decimals rather than
                    ' rejecting the label.
                    Try
                        decimals = Integer.Parse(Me.TextBox1.Text.Substring(19, 1))
                    Catch ex As Exception
                        decimals = 2
                    End Try
                    ' A value that does not parse rejects the label before any database work.
                    Try
                        count = Decimal.Parse(Me.TextBox1.Text.Substring(20, 6))
                    Catch ex As Exception
                        Me.Label4.ForeColor = Color.Red
                        Me.Label4.Text = "* Ikke gyldig trelastkode *"
                        Me.TextBox1.SelectAll()
                        Exit Sub
                    End Try
                    count = count / (10 ^ decimals)
                    ' Drops the 01 and the first of the 14 GTIN digits, keeping positions 3–15.
                    ' When that first digit is 0, the 13 digits left are the EAN itself.
                    eanNo = Me.TextBox1.Text.Substring(3, 13)
                Else
                    eanNo = Me.TextBox1.Text
                End If

                ' This connection serves the lookups only; writes go through UpdateCount and
                ' InsertCount, which open their own.
                Using Sqlce As New SqlCeConnection(mConnectionString)
                    Try
                        Sqlce.Open()
                    Catch ex As Exception
                        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                        Me.Label4.ForeColor = Color.Red
                        Me.Label4.Text = " * Kunne ikke koble til SQL *"
                        Me.TextBox1.SelectAll()
                        Exit Sub
                    End Try
                    Try
                        ' First lookup is the EAN table, which can also fix the size/colour
                        ' variant through EanNos.SizeColorId.
                        Dim lookupCommand As New SqlCeCommand("Select Articles.Id, Articles.No, Articles.Name, Articles.UseSizeColor, EanNos.SizeColorId, Articles.St from Articles inner join EanNos on EanNos.ArticleId=Articles.Id where EanNo=@value", Sqlce)
                        lookupCommand.Parameters.AddWithValue("value", eanNo)
                        Dim r As SqlCeDataReader = lookupCommand.ExecuteReader
                        Dim nameToDisplay As String = String.Empty
                        Dim artId As Integer
                        Dim artNo As String
                        Dim artName As String
                        Dim useSizeColor As Boolean
                        Dim sizeColorId As Integer
                        Dim status As Integer
                        ' NULL columns map to defaults: no UseSizeColor flag means no variants, no
                        ' variant means 0, and no status means 0, which passes the status check.
                        If r.Read Then
                            artId = r.GetInt32(0)
                            artNo = r.GetString(1)
                            artName = r.GetString(2)
                            If r.IsDBNull(3) Then
                                useSizeColor = False
                            Else
                                useSizeColor = r.GetBoolean(3)
                            End If
                            If r.IsDBNull(4) Then
                                sizeColorId = 0
                            Else
                                sizeColorId = r.GetInt32(4)
                            End If
                            If r.IsDBNull(5) Then
                                status = 0
                            Else
                                status = r.GetInt32(5)
                            End If
                        ElseIf IsGTIN13(eanNo) AndAlso eanNo.Substring(0, 3) = "021" Then
                            ' Lagereksistent etikett
                            Select Case eanNo.Substring(2, 1)
                                ' Reached for a valid 13-digit code starting 021 that the EAN
                                ' table does not know. Case 1 reads digits 3–11 as a SizeColors id
                                ' (digits 000000421 give 421) and finds the article through that
                                ' variant.
                                Case 1 ' Størrelse/Farge
                                    ' Nine digits always fit in an Integer, and IsGTIN13 has
                                    ' already ensured they are digits.
                                    sizeColorId = Integer.Parse(eanNo.Substring(3, 9))
                                    ' Zero is the value used throughout for "no variant", so a
                                    ' label carrying it is rejected.
                                    If sizeColorId > 0 Then
                                        lookupCommand.CommandText = "Select Articles.Id, No, Name, UseSizeColor, St from Articles inner join SizeColors on SizeColors.ArticleId=Articles.Id where SizeColors.Id=@labelSizeColorId"
                                        lookupCommand.Parameters.AddWithValue("labelSizeColorId", sizeColorId)
                                        r = lookupCommand.ExecuteReader
                                        If r.Read Then
                                            artId = r.GetInt32(0)
                                            artNo = r.GetString(1)
                                            artName = r.GetString(2)
                                            If r.IsDBNull(3) Then
                                                useSizeColor = False
                                            Else
                                                useSizeColor = r.GetBoolean(3)
                                            End If
                                            If r.IsDBNull(4) Then
                                                status = 0
                                            Else
                                                status = r.GetInt32(4)
                                            End If
                                        Else
                                            r.Close()
                                            Me.Label4.ForeColor = Color.Red
                                            Me.Label4.Text = "Farge/Størrelse etikett er ugyldig"
                                            Me.TextBox1.SelectAll()
                                            CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                            Exit Sub
                                        End If
                                    Else
                                        r.Close()
                                        Me.Label4.ForeColor = Color.Red
                                        Me.Label4.Text = "Farge/Størrelse etikett er ugyldig"
                                        Me.TextBox1.SelectAll()
                                        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                        Exit Sub
                                    End If
                                Case Else
                                    r.Close()
                                    Me.Label4.ForeColor = Color.Red
                                    Me.Label4.Text = "Ukjent ALTALIO etikett"
                                    Me.TextBox1.SelectAll()
                                    CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                    Exit Sub
                            End Select

                        Else
                            ' Tast inn varenr
                            r.Close()
                            ' The @value parameter still holds the entered text and is now matched
                            ' against the article number, so typed article numbers are found here.
                            lookupCommand.CommandText = "Select Id, No, Name, UseSizeColor, St from Articles where No=@value"
                            r = lookupCommand.ExecuteReader
                            If r.Read Then
                                artId = r.GetInt32(0)
                                artNo = r.GetString(1)
                                artName = r.GetString(2)
                                If r.IsDBNull(3) Then
                                    useSizeColor = False
                                Else
                                    useSizeColor = r.GetBoolean(3)
                                End If
                                If r.IsDBNull(4) Then
                                    status = 0
                                Else
                                    status = r.GetInt32(4)
                                End If
                            Else
                                r.Close()
                                Me.Label4.ForeColor = Color.Red
                                Me.Label4.Text = "Vare ikke funnet"
                                Me.TextBox1.SelectAll()
                                CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                Exit Sub
                            End If
                        End If
                        r.Close()

                        ' Status 0 and 1 always pass. Receive and purchase orders reject any
                        ' status of 2 or more, with a message for 2 and 3, sales orders reject
                        ' only 3, and other order types accept every status.
                        If status > 1 Then
                            ' Ikke ok status
                            Select Case mOrderType
                                Case OrderType.ReceiveOrder, OrderType.PurchaseOrder
                                    If status >= 2 Then
                                        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                        Me.Label4.ForeColor = Color.Red
                                        Select Case status
                                            Case 2
                                                Me.Label4.Text = " * Denne varen er utgått *"
                                            Case 3
                                                Me.Label4.Text = " * Denne varen er sperret *"
                                        End Select
                                        Me.TextBox1.SelectAll()
                                        Sqlce.Close()
                                        Exit Sub
                                    End If
                                Case OrderType.SalesOrder
                                    If status = 3 Then
                                        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                        Me.Label4.ForeColor = Color.Red
                                        Me.Label4.Text = " * Denne varen er sperret *"
                                        Me.TextBox1.SelectAll()
                                        Sqlce.Close()
                                        Exit Sub
                                    End If
                            End Select
                        End If

                        If useSizeColor Then
                            ' The article has variants but nothing named one, so the user picks
                            ' from all of the article's variants. With none on file the line is
                            ' stored without a variant; cancelling the dialog stores nothing.
                            If sizeColorId = 0 Then
                                ' Farge/størrelse variant ikke angitt i strekkode etiketten
                                CEFunctions.Beep(CEFunctions.BeepType.BeepAttention)
                                lookupCommand.CommandText = "Select SizeColors.Id, Colors.Name, Sizes.Name from SizeColors left join Sizes on SizeColors.SizeId=Sizes.Id left join Colors on SizeColors.ColorId=Colors.Id where SizeColors.ArticleId=@articleId"
                                lookupCommand.Parameters.AddWithValue("articleId", artId)
                                r = lookupCommand.ExecuteReader
                                Dim sizeColorValues As New Dictionary(Of Integer, String)
                                Do While r.Read
                                    ' The label is the size when the colour is NULL, the colour
                                    ' when the size is NULL, and otherwise colour and size joined
                                    ' by a space.
                                    sizeColorValues.Add(r.GetInt32(0), If(r.IsDBNull(1), r.GetString(2), If(r.IsDBNull(2), r.GetString(1), r.GetString(1) & " " & r.GetString(2))))
                                Loop
                                r.Close()
                                If sizeColorValues.Count > 0 Then
                                    Dim bsf As New ButtonSelectForm
                                    bsf.Text = "Velg farge/størrelse"
                                    bsf.Values = sizeColorValues
                                    If bsf.ShowDialog = Windows.Forms.DialogResult.OK Then
                                        sizeColorId = bsf.Value
                                        nameToDisplay = sizeColorValues(sizeColorId)
                                    Else
                                        Sqlce.Close()
                                        Exit Sub
                                    End If
                                End If
                            Else
                                ' The variant came from the EAN table or a label, so only its
                                ' names are fetched; an id with no row is cleared to 0 and the
                                ' line is stored without a variant.
                                lookupCommand.CommandText = "Select Colors.Name, Sizes.Name from SizeColors left join Sizes on SizeColors.SizeId=Sizes.Id left join Colors on SizeColors.ColorId=Colors.Id where SizeColors.Id=@sizeColorId"
                                lookupCommand.Parameters.AddWithValue("sizeColorId", sizeColorId)
                                r = lookupCommand.ExecuteReader
                                If r.Read Then
                                    nameToDisplay = If(r.IsDBNull(0), r.GetString(1), If(r.IsDBNull(1), r.GetString(0), r.GetString(0) & " " & r.GetString(1)))
                                Else
                                    sizeColorId = 0
                                    nameToDisplay = String.Empty
                                End If
                            End If
                        End If

                        ' Feedback and clearing the text happen before the write; if the write
                        ' fails, the error message below replaces this one.
                        CEFunctions.Beep(CEFunctions.BeepType.BeepSuccess)
                        Me.Label4.ForeColor = Color.Black
                        Me.Label4.Text = "Funnet " & artName
                        Me.Label5.Text = nameToDisplay
                        Me.TextBox1.Text = String.Empty

                        ' Insert database record
                        If mCanAdd AndAlso Math.Sign(mRegistrations(0).Count) = mSignFactor AndAlso mRegistrations(0).ArticleId = artId AndAlso mRegistrations(0).SizeColorId = sizeColorId Then
                            ' Siste linje er på samme artikkel, orderline oppdateres
                            Try
                                ' Runs when mCanAdd is set, the head line has the same sign (so
                                ' corrections never merge into positive lines) and the article and
                                ' variant match. AndAlso keeps mRegistrations(0) unread when
                                ' mCanAdd is False. UpdateCount takes the new total, so a head of
                                ' 3 plus one scan stores 4.
                                UpdateCount(mHandheldOrderLineId, mRegistrations(0).Count + mSignFactor * count)
                            Catch ex As Exception
                                CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                Me.Label4.ForeColor = Color.Red
                                Me.Label4.Text = "Feil: " & ex.Message
                                Me.TextBox1.SelectAll()
                                Sqlce.Close()
                                Exit Sub
                            End Try
                            ' The in-memory count changes only after the database took the new
                            ' value.
                            mRegistrations(0).Count += mSignFactor * count
                        Else
                            ' En ny orderline må legges til
                            Try
                                ' InsertCount also points mHandheldOrderLineId at the new line,
                                ' which later merges and typed quantities update.
                                InsertCount(artId, mSignFactor * count, sizeColorId)
                            Catch ex As Exception
                                CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                                Me.Label4.ForeColor = Color.Red
                                Me.Label4.Text = "Feil: " & ex.Message
                                Me.TextBox1.SelectAll()
                                Sqlce.Close()
                                Exit Sub
                            End Try
                            ' Inserted at index 0 so the newest line heads the grid and is the one
                            ' that all index-0 logic acts on.
                            mRegistrations.Insert(0, New Registration(artId, sizeColorId, artNo, artName, nameToDisplay, mSignFactor * count))
                            ' Mono's DataGrid fails on the first row added to a bound empty list, so an empty
                            ' list is bound only once it has its first line.
                            Me.DataGrid1.DataSource = mRegistrations
                        End If

                        Me.Label2.Text = mCountText
                        ' Quantity mode is switched on once the line is written, for that line. It is
                        ' switched off again below when the scan was not a single unit.
                        mCountMode = True

                        ' Only a single-unit scan opens quantity entry and later merging. A
                        ' measured label such as 12.5 closes both, so its amount is never taken
                        ' for one unit.
                        If count = 1 Then
                            mCanAdd = True
                        Else
                            mCanAdd = False
                            mCountMode = False
                            Me.Label2.Text = mScanText
                        End If
                    Catch ex As Exception
                        ' Errors from any lookup end here, with the exception message shown in
                        ' red.
                        CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                        Me.Label4.ForeColor = Color.Red
                        Me.Label4.Text = "Feil: " & ex.Message
                        Me.TextBox1.SelectAll()
                        Sqlce.Close()
                        Exit Sub
                    End Try
                    Sqlce.Close()
                End Using
                ' The scan path skips NoScan and ends at the common focus and refresh step.
                GoTo EmptyScan
' Quantity mode: mRegistrations(0) is the line just written by a single-unit scan. An empty Enter
' goes straight to leaving quantity mode.
NoScan:
                ' Antall tastet, List siste linje, hvis ikke 1, tell opp manuelt
                If Me.TextBox1.Text <> String.Empty Then
                    Dim tastetAntall As Decimal
                    Try
                        tastetAntall = Decimal.Parse(Me.TextBox1.Text)
                    Catch ex As Exception
                        ' Non-numeric text becomes limit + 1, so the test below sends it to
                        ' ScanAgain as a barcode. With a limit of 999, "12" is a quantity, while a
                        ' 13-digit barcode or "ABC" is scanned.
                        tastetAntall = mCountLimit + 1
                    End Try
                    If tastetAntall > mCountLimit Then
                        ' Lest en ny vareetikett, ikke numerisk talltastet eller for høyt antall tastet , behandle som scan (først lagre tastet linje..)
                        GoTo ScanAgain
                    End If
                    Me.Label4.ForeColor = Color.Black
                    Me.Label4.Text = "Antall tastet"
                    ' Correction mode turns the typed amount negative, like scanned amounts.
                    tastetAntall = tastetAntall * mSignFactor
                    ' The head holds more than the last scan's single unit when earlier identical
                    ' scans were merged into it. That unit is then taken back and the typed amount
                    ' goes on a new line, so a head of 3 with 5 typed becomes 2 plus a new line of
                    ' 5. A head of exactly one unit is replaced by the typed amount instead.
                    If Not mRegistrations(0).Count = mSignFactor Then
                        ' Må legge til en ny linjes
                        Try
                            UpdateCount(mHandheldOrderLineId, mRegistrations(0).Count - mSignFactor)
                        Catch ex As Exception
                            CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                            Me.Label4.ForeColor = Color.Red
                            Me.Label4.Text = "Feil: " & ex.Message
                            Me.TextBox1.SelectAll()
                            Exit Sub
                        End Try
                        mRegistrations(0).Count -= mSignFactor
                        Try
                            ' The new line takes article and variant from the head line, and
                            ' InsertCount moves mHandheldOrderLineId to it.
                            InsertCount(mRegistrations(0).ArticleId, tastetAntall, mRegistrations(0).SizeColorId)
                        Catch ex As Exception
                            CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                            Me.Label4.ForeColor = Color.Red
                            Me.Label4.Text = "Feil: " & ex.Message
                            Me.TextBox1.SelectAll()
                            Exit Sub
                        End Try
                        ' The Registration arguments are evaluated before Insert runs, so they are
                        ' copied from the old head line.
                        mRegistrations.Insert(0, New Registration(mRegistrations(0).ArticleId, mRegistrations(0).SizeColorId, mRegistrations(0).ArticleNo, mRegistrations(0).ArticleName, mRegistrations(0).SizeColorName, tastetAntall))
                    Else
                        ' Bruker denne linjen
                        Try
                            UpdateCount(mHandheldOrderLineId, tastetAntall)
                        Catch ex As Exception
                            CEFunctions.Beep(CEFunctions.BeepType.BeepError)
                            Me.Label4.ForeColor = Color.Red
                            Me.Label4.Text = "Feil: " & ex.Message
                            Me.TextBox1.SelectAll()
                            Exit Sub
                        End Try
                        mRegistrations(0).Count = tastetAntall
                    End If
                    ' Kun antall tastet, kan ikke forsteke.. -> Check
                    mCanAdd = False
                End If
                Me.TextBox1.Text = String.Empty
                Me.Label2.Text = mScanText
                ' Quantity mode lasts for one entry, an empty Enter included; the next Enter is
                ' read as a scan.
                mCountMode = False
        End Select
' Reached after every key handled above, not only Return.
EmptyScan:
        ' Mono's DataGrid takes the focus when it shows an added line; scans and quantities are typed here.
        Me.TextBox1.Focus()
        ' Mono's DataGrid does not repaint a changed count by itself; refreshed, it shows what was just stored.
        Me.DataGrid1.Refresh()
    End Sub

    ''' <summary>
    ''' Sets the stored Quantity of line mHandheldOrderLineId to count, as an absolute total rather
    ''' than a difference; each caller passes that same field as id. Exceptions go to the caller,
    ''' which shows them and leaves the in-memory count unchanged.
    ''' </summary>
    Private Sub UpdateCount(ByVal id As Integer, ByVal count As Decimal)
        Using Sqlce As New SqlCeConnection(mConnectionString)
            ' HandheldOrder
            Dim command As New SqlCeCommand("Update orderlines set Quantity=@Quantity where id=@handheldorderlineid", Sqlce)
            command.Parameters.AddWithValue("handheldorderlineid", mHandheldOrderLineId)
            command.Parameters.AddWithValue("Quantity", count)
            Sqlce.Open()
            command.ExecuteNonQuery()
            command.CommandText = "Select @@Identity"
            command.ExecuteNonQuery()
            Sqlce.Close()
        End Using
    End Sub

    Private Sub InsertCount(ByVal ArticleId As Integer, ByVal count As Decimal, ByVal SizeColorId As Integer)
        Using Sqlce As New SqlCeConnection(mConnectionString)
            ' HandheldOrder
            Dim command As New SqlCeCommand("Insert into orderlines (OrderId, ArticleId, Quantity, SizeColorId) values (@OrderId, @ArticleId, @Quantity, @SizeColorId)", Sqlce)
            command.Parameters.AddWithValue("Orderid", mHandheldOrderId)
            command.Parameters.AddWithValue("ArticleId", ArticleId)
            command.Parameters.AddWithValue("Quantity", count)
            command.Parameters.AddWithValue("SizeColorId", IIf(SizeColorId = 0, DBNull.Value, SizeColorId))
            Sqlce.Open()
            command.ExecuteNonQuery()
            command.CommandText = "Select @@Identity"
            mHandheldOrderLineId = CInt(command.ExecuteScalar)
            Sqlce.Close()
        End Using
    End Sub

    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

    End Sub

    ''' <summary>
    ''' Sets up in order: count limit, employee, order, stored lines and then grid layout.
    ''' Cancelling a choice, or finding no employees, closes the form before the grid is built.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Using Sqlce As New SqlCeConnection(mConnectionString)
            Dim pickOrderCommand As SqlCeCommand = Sqlce.CreateCommand
            pickOrderCommand.CommandText = "Select CountLimit from setup"
            Sqlce.Open()
            mCountLimit = pickOrderCommand.ExecuteScalar
            mCountText = "Endre antall ved input under " & mCountLimit + 1 & vbNewLine & "eller scan/tast inn ny vare"
            CEFunctions.HideKeyboard()
            pickOrderCommand.CommandText = "Select Id, Name from Employees"
            Dim pickOrderReader As SqlCeDataReader = pickOrderCommand.ExecuteReader
            Dim employeeValues As New Dictionary(Of Integer, String)
            Do While pickOrderReader.Read
                employeeValues.Add(pickOrderReader.GetInt32(0), pickOrderReader.GetString(1))
            Loop
            pickOrderReader.Close()
            ' Two or more employees require a choice, exactly one is taken without asking, and
            ' none closes the form.
            If employeeValues.Count > 1 Then
                ' Gjør en uttrekk av formann
                Dim bsf As New ButtonSelectForm
                bsf.Text = "Velg medarbeider"
                bsf.Values = employeeValues
                If bsf.ShowDialog = Windows.Forms.DialogResult.OK Then
                    mEmployeeId = bsf.Value
                    mEmployeeName = employeeValues(mEmployeeId)
                Else
                    CEFunctions.MessageBox("Du må velge en medarbeider" & vbNewLine & vbNewLine & "Avslutter...", "Må velge medarbeider", MessageBoxIcon.Warning)
                    Me.Close()
                    Sqlce.Close()
                    Exit Sub
                End If
            ElseIf employeeValues.Count = 1 Then
                ' Copies the single key out of the dictionary, since its Keys collection cannot be
                ' indexed directly.
                Dim employeeIds(0 To employeeValues.Count - 1) As Integer
                employeeValues.Keys.CopyTo(employeeIds, 0)
                mEmployeeId = employeeIds(0)
                mEmployeeName = employeeValues(mEmployeeId)
            Else
                CEFunctions.MessageBox("Fant ingen medarbeidere i databasen" & vbNewLine & vbNewLine & "Avslutter...", "Lag medarbeidere", MessageBoxIcon.Exclamation)
                Me.Close()
                Sqlce.Close()
                Exit Sub
            End If

            ' Lists this employee's orders of this type; the parameters added here stay on the
            ' command and are reused by the insert below.
            pickOrderCommand.CommandText = "Select Orders.Id, Employees.Name, Reference from Orders left join Employees on Orders.EmployeeId=Employees.Id where OrderType=@OrderType and EmployeeId=@EmployeeId"
            pickOrderCommand.Parameters.AddWithValue("Ordertype", mOrderType)
            pickOrderCommand.Parameters.AddWithValue("EmployeeId", mEmployeeId)
            pickOrderReader = pickOrderCommand.ExecuteReader
            Dim orderValues As New Dictionary(Of Integer, String)
            ' Key 0 stands for a new order in the selection dialog; existing orders use their
            ' database ids.
            orderValues.Add(0, "* Ny *" & Functions.GetOrderTypeName(mOrderType))
            Do While pickOrderReader.Read
                orderValues.Add(pickOrderReader.GetInt32(0), "Merket: " & pickOrderReader.GetString(2) & vbNewLine & _
                                                            "Medarbeider: " & pickOrderReader.GetString(1))
            Loop
            pickOrderReader.Close()

            Dim bsf2 As New ButtonSelectForm
            bsf2.OneColumn = True
            bsf2.Text = "Velg " & Functions.GetOrderTypeName(mOrderType)
            bsf2.Values = orderValues
            If bsf2.ShowDialog = Windows.Forms.DialogResult.OK Then
                If bsf2.Value = 0 Then
                    ' Legg til plukkliste
                    CEFunctions.ShowKeyboard()
                    Dim reference As String = CEFunctions.InputBox("Merk " & Functions.GetOrderTypeName(mOrderType) & " med:", "Merket")
                    ' Nothing from InputBox means cancel and closes the form without creating an
                    ' order.
                    If reference Is Nothing Then
                        Me.Close()
                        Exit Sub
                    End If
                    CEFunctions.HideKeyboard()
                    ' Only @Reference is added here; @EmployeeId and @OrderType are still on the
                    ' command from the select above.
                    pickOrderCommand.CommandText = "Insert into Orders (EmployeeId, Reference, OrderType) values (@EmployeeId, @Reference, @OrderType)"
                    pickOrderCommand.Parameters.AddWithValue("Reference", reference)
                    pickOrderCommand.ExecuteNonQuery()
                    pickOrderCommand.CommandText = "Select @@Identity"
                    ' @@Identity on the same connection gives the new order's id.
                    mHandheldOrderId = pickOrderCommand.ExecuteScalar
                    ' For an existing order Label1 keeps the text it had; in both cases the order
                    ' type name is put in front of it below.
                    Me.Label1.Text = reference
                Else
                    mHandheldOrderId = bsf2.Value
                    ' Loads the stored lines with article and variant names; the left joins keep
                    ' lines whose variant rows are missing.
                    pickOrderCommand.CommandText = "Select OrderLines.ArticleId, OrderLines.Quantity, OrderLines.SizeColorId, Articles.No, Articles.Name, Colors.Name, Sizes.Name from OrderLines left join Articles on Articles.Id=OrderLines.ArticleId left join SizeColors on SizeColors.Id=OrderLines.SizeColorId left join Sizes on SizeColors.SizeId=Sizes.Id left join Colors on SizeColors.ColorId=Colors.Id where OrderId=@OrderId"
                    pickOrderCommand.Parameters.AddWithValue("OrderId", mHandheldOrderId)
                    pickOrderReader = pickOrderCommand.ExecuteReader
                    Do While pickOrderReader.Read
                        ' A NULL variant maps to 0, as in the scan path.
                        Dim sizeColorId As Integer = If(pickOrderReader.IsDBNull(2), 0, pickOrderReader.GetInt32(2))
                        Dim nameToDisplay As String
                        If sizeColorId = 0 Then
                            nameToDisplay = String.Empty
                        Else
                            nameToDisplay = If(pickOrderReader.IsDBNull(5), pickOrderReader.GetString(6), If(pickOrderReader.IsDBNull(6), pickOrderReader.GetString(5), pickOrderReader.GetString(5) & " " & pickOrderReader.GetString(6)))
                        End If
                        ' Each row is inserted at index 0, so the last row read heads the list and
                        ' the grid.
                        mRegistrations.Insert(0, New Registration(pickOrderReader.GetInt32(0), sizeColorId, pickOrderReader.GetString(3), pickOrderReader.GetString(4), nameToDisplay, pickOrderReader.GetDecimal(1)))
                    Loop
                    pickOrderReader.Close()
                End If
            Else
                Me.Close()
                Sqlce.Close()
                Exit Sub
            End If
            Sqlce.Close()
        End Using
        Me.Label1.Text = Functions.GetOrderTypeName(mOrderType) & " - " & Me.Label1.Text

        Dim style As New DataGridTableStyle
        ' A DataGrid matches a table style to a list by the list type's name, so this takes the
        ' name from the BindingList itself.
        style.MappingName = mRegistrations.GetType.Name
        ' The table style has row headers of its own, and they govern once it is added.
        style.RowHeadersVisible = Me.DataGrid1.RowHeadersVisible
        Dim col As DataGridTextBoxColumn

        col = New DataGridTextBoxColumn
        col.HeaderText = "Varenr"
        col.MappingName = "ArticleNo"
        col.Width = 60
        style.GridColumnStyles.Add(col)

        ' Column 1, whose mapping F2 in TextBox1_KeyDown swaps between ArticleName and
        ' SizeColorName.
        col = New DataGridTextBoxColumn
        col.HeaderText = "Navn"
        col.MappingName = "ArticleName"
        col.Width = 130
        style.GridColumnStyles.Add(col)

        col = New DataGridTextBoxColumn
        col.HeaderText = "Ant"
        col.MappingName = "Count"
        col.Width = 25
        style.GridColumnStyles.Add(col)

        Me.DataGrid1.TableStyles.Add(style)
        ' An order without lines stays unbound until the first insert in TextBox1_KeyDown binds
        ' the list.
        If mRegistrations.Count > 0 Then Me.DataGrid1.DataSource = mRegistrations
    End Sub

    ''' <summary>
    ''' Closing needs no saving, since each line is written to the database when it is registered.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Toggles correction mode, in which every scanned or typed quantity is stored negated.
    ''' Clearing the line id and mCanAdd makes the first entry after a switch a new line rather than
    ''' an update of a line with the other sign.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        mSignFactor = mSignFactor * -1
        If mSignFactor = -1 Then
            Me.BackColor = Color.Red
            Me.Button2.Text = "Avslutt korrigering"
        Else
            Me.BackColor = SystemColors.Control
            Me.Button2.Text = "Korrigering"
        End If
        mHandheldOrderLineId = 0
        ' Quantity entry ends with the line it belonged to: the next entry is a new scan.
        mCountMode = False
        mCanAdd = False
        Me.Label2.Text = mScanText
        Me.TextBox1.Focus()
    End Sub

    ''' <summary>
    ''' KeyDown already handles Return; marking CR and LF as handled keeps them out of the text box.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        If e.KeyChar = Chr(13) OrElse e.KeyChar = Chr(10) Then
            e.Handled = True
        End If

    End Sub
End Class
