Imports System.Data.SqlServerCe

''' <summary>
''' The setup dialog (F3 on the start menu). It edits the local Setup row that fetch, send and the
''' registration screen read: description, server, database and the largest typed quantity.
''' LastUpdate is left to the fetch.
''' </summary>
Public Class ServerInfo

    Private mDatabaseFile As String

    Public Property DatabaseFile() As String
        Get
            Return mDatabaseFile
        End Get
        Set(ByVal value As String)
            mDatabaseFile = value
        End Set
    End Property

    Private ReadOnly Property ConnectString() As String
        Get
            Return "Data Source=" & mDatabaseFile & ";" & "Persist Security Info=False;"
        End Get
    End Property

    Private Sub ServerInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Uten oppsett: tomme felt, og samme maks antall som registreringsbildet bruker.
        TextBox4.Text = "999"
        Using connect As New SqlCeConnection(ConnectString)
            Dim cmd As SqlCeCommand = connect.CreateCommand()
            cmd.CommandText = "Select Description, [Server], [Database], CountLimit from Setup"
            connect.Open()
            Dim reader As SqlCeDataReader = cmd.ExecuteReader()
            If reader.Read() Then
                TextBox1.Text = reader.GetValue(0).ToString()
                TextBox2.Text = reader.GetValue(1).ToString()
                TextBox3.Text = reader.GetValue(2).ToString()
                TextBox4.Text = reader.GetValue(3).ToString()
            End If
            reader.Close()
            connect.Close()
        End Using
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim countLimit As Integer
        If Not Integer.TryParse(TextBox4.Text, countLimit) Then
            CEFunctions.MessageBox("Maks antall må være et heltall", "Feil i oppsettet", MessageBoxIcon.Warning)
            TextBox4.Focus()
            Return
        End If

        ' Setup har bare én rad: den oppdateres, eller legges inn når tabellen er tom.
        Using connect As New SqlCeConnection(ConnectString)
            Dim cmd As SqlCeCommand = connect.CreateCommand()
            connect.Open()
            cmd.CommandText = "Select count(*) from Setup"
            If cmd.ExecuteScalar() = 0 Then
                cmd.CommandText = "Insert into Setup (Description, [Server], [Database], CountLimit) values (@Description, @Server, @Database, @CountLimit)"
            Else
                cmd.CommandText = "Update Setup set Description=@Description, [Server]=@Server, [Database]=@Database, CountLimit=@CountLimit"
            End If
            cmd.Parameters.AddWithValue("Description", TextBox1.Text)
            cmd.Parameters.AddWithValue("Server", TextBox2.Text)
            cmd.Parameters.AddWithValue("Database", TextBox3.Text)
            cmd.Parameters.AddWithValue("CountLimit", countLimit)
            cmd.ExecuteNonQuery()
            connect.Close()
        End Using
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
