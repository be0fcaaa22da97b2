Imports System.Data.SqlClient

''' <summary>The central SQL Server stand-in, started for one test on a free port, with its own data
''' folder holding central.db made from the shipped schema.sql and sample.sql.</summary>
Public Class Central
    Inherits StandIn

    Public ReadOnly Server As String

    Public Sub New()
        MyBase.New("CentralServer.exe", "0", "central.db", "schema.sql", "sample.sql")
        Server = "127.0.0.1," & Listening.Split(":"c).Last()
    End Sub

    ''' <summary>Runs SQL on the stand-in through SqlClient, as the program talks to it.</summary>
    Public Function Query(ByVal text As String) As List(Of Object())
        Using connect As New SqlConnection("Data Source=" & Server & ";Initial Catalog=central.db;User Id=LanlaNix;Password=x;Pooling=false")
            connect.Open()
            Dim rows As New List(Of Object())
            Using r As SqlDataReader = New SqlCommand(text, connect).ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Using
    End Function
End Class
