' Stand-in for the stock web service, which cannot be had here. A console program on HttpListener
' at 127.0.0.1 that answers the SOAP call UpdateAvailiable (document/literal, wrapped) and serves
' the files of a folder, for CEFunctions.DownloadFile.
'
'   mono StockService.exe PORT FOLDER LATESTVERSION
'
' UpdateAvailiable answers true when the version asked about is older than LATESTVERSION.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Module StockService
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Stock As XNamespace = "http://www.stockservice.example/"

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Usage: StockService PORT FOLDER LATESTVERSION")
            Return 2
        End If
        Dim latest As New Version(args(2))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                If context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath.Equals("/webservices/stock.asmx", StringComparison.OrdinalIgnoreCase) Then
                    UpdateAvailiable(context, latest)
                Else
                    ServeFile(context, args(1))
                End If
            Catch ex As HttpListenerException
            Catch ex As IOException
            End Try
        Loop
    End Function

    ''' <summary>The SOAP call: true when currentVersion is older than the latest; a fault when the request cannot be read.</summary>
    Private Sub UpdateAvailiable(ByVal context As HttpListenerContext, ByVal latest As Version)
        Dim result As XElement
        Dim status As Integer = 200
        Try
            Dim action As String = If(context.Request.Headers("SOAPAction"), "").Trim(""""c)
            If action <> Stock.NamespaceName & "UpdateAvailiable" Then Throw New FormatException("Unknown SOAPAction '" & action & "'")
            Dim request As XElement = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Element(Stock + "UpdateAvailiable")
            Dim current As New Version(CStr(request.Element(Stock + "currentVersion")))
            result = New XElement(Stock + "UpdateAvailiableResponse", New XElement(Stock + "UpdateAvailiableResult", current < latest))
        Catch ex As Exception
            status = 500
            result = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", "The request could not be read: " & ex.Message), New XElement("detail"))
        End Try
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", result)))
        Dim body() As Byte = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & envelope.ToString(SaveOptions.DisableFormatting))
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        Send(context, body)
    End Sub

    ''' <summary>The file of the path's name in the folder, or 404.</summary>
    Private Sub ServeFile(ByVal context As HttpListenerContext, ByVal folder As String)
        Dim name As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c)
        Dim file As String = Path.Combine(folder, name)
        If name = "" OrElse name.Split("/"c).Contains("..") OrElse Not IO.File.Exists(file) Then
            context.Response.StatusCode = 404
            Send(context, Encoding.UTF8.GetBytes("Not found: " & name))
        Else
            context.Response.ContentType = "application/octet-stream"
            Send(context, IO.File.ReadAllBytes(file))
        End If
    End Sub

    Private Sub Send(ByVal context As HttpListenerContext, ByVal body() As Byte)
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub
End Module
