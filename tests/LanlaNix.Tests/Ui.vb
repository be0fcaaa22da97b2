Imports System.Reflection

''' <summary>
''' Drives the program as a user does: StartUpForm beside the program's own Database.sdf, keys and
''' buttons pressed, and the modal dialogs the program opens answered in the order they are expected.
''' </summary>
Public Module Ui
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(StartUpForm).Assembly.Location)
    Public ReadOnly DatabaseFile As String = Path.Combine(ProgramFolder, "Database.sdf")

    Private ReadOnly Answers As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private ReadOnly Problems As New List(Of String)
    Private ReadOnly Ticker As Timer = NewTicker()
    Private mWaiting As DateTime = DateTime.Now

    ''' <summary>A clean start: no database, no open forms, nothing expected.</summary>
    Public Sub Fresh()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        Answers.Clear()
        Problems.Clear()
        For Each part As String In {"", "-wal", "-shm"}
            File.Delete(DatabaseFile & part)
        Next
    End Sub

    ''' <summary>StartUpForm as the program starts it.</summary>
    Public Function Start() As StartUpForm
        Dim menu As New StartUpForm
        menu.Show()
        Return menu
    End Function

    ''' <summary>The next modal dialog with this title (or form name) gets this answer.</summary>
    Public Sub Expect(ByVal title As String, ByVal answer As Action(Of Form))
        Answers.Enqueue(New KeyValuePair(Of String, Action(Of Form))(title, answer))
        Ticker.Start()
    End Sub

    ''' <summary>Expects a message box and hands back its text once it has been answered with OK.</summary>
    Public Function ExpectMessage(ByVal title As String) As Func(Of String)
        Dim text As String = Nothing
        Expect(title, Sub(f)
                          text = Said(f)
                          f.DialogResult = DialogResult.OK
                      End Sub)
        Return Function() text
    End Function

    ''' <summary>Every expected dialog came and was answered, and no other one stood open.</summary>
    Public Sub Done()
        Assert.Empty(Problems)
        Assert.Empty(Answers.Select(Function(a) a.Key))
    End Sub

    Private Function NewTicker() As Timer
        Dim t As New Timer With {.Interval = 20}
        AddHandler t.Tick, AddressOf Tick
        Return t
    End Function

    ''' <summary>Answers the top modal dialog. A dialog the answer opens is answered by a ticker of its own.</summary>
    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
        If top Is Nothing Then
            mWaiting = DateTime.Now
        ElseIf Answers.Count > 0 AndAlso (Answers.Peek().Key = top.Text OrElse Answers.Peek().Key = top.Name) Then
            mWaiting = DateTime.Now
            Dim inner As Timer = NewTicker()
            inner.Start()
            Try
                Answers.Dequeue().Value.Invoke(top)
            Catch ex As Exception
                ' A failed check inside a dialog closes it, so the test reports it instead of hanging.
                Problems.Add(top.Text & ": " & ex.Message)
                top.DialogResult = DialogResult.Cancel
            Finally
                inner.Dispose()
            End Try
        ElseIf (DateTime.Now - mWaiting).TotalSeconds > 5 Then
            Problems.Add("Unexpected dialog '" & top.Text & "': " & Said(top))
            top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>The texts of a form's labels.</summary>
    Public Function Said(ByVal f As Control) As String
        Return String.Join(vbLf, All(Of Label)(f).Select(Function(l) l.Text))
    End Function

    Public Function All(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then found.Add(CType(c, T))
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    Public Function Named(Of T As Control)(ByVal f As Control, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Public Sub Click(ByVal f As Control, ByVal text As String)
        All(Of Button)(f).First(Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>A key pressed on a control, as the keyboard or scanner gives it.</summary>
    Public Sub Press(ByVal c As Control, ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>Runs SQL on the local database; the values bind to @p0, @p1, ...</summary>
    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Return Query(text, values).FirstOrDefault()?.FirstOrDefault()
    End Function

    Public Function Query(ByVal text As String, ByVal ParamArray values() As Object) As List(Of Object())
        Using connect As New SqlCeConnection("Data Source=" & DatabaseFile & ";")
            Dim cmd As SqlCeCommand = connect.CreateCommand()
            cmd.CommandText = text
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            connect.Open()
            Dim rows As New List(Of Object())
            Dim r As SqlCeDataReader = cmd.ExecuteReader()
            While r.Read()
                Dim row As New List(Of Object)
                Try
                    For i As Integer = 0 To 99
                        row.Add(r.GetValue(i))
                    Next
                Catch ex As IndexOutOfRangeException
                End Try
                rows.Add(row.ToArray())
            End While
            r.Close()
            Return rows
        End Using
    End Function
End Module
