' Stand-in for the compras web API, for running ComprasPOST where it can't be reached. It takes a
' POST of compras JSON (sucursal and compras) at a path that ends in /X-API-KEY/<token>, keeps each
' body in a file in <folder> and answers with the count of compras it got. Another token gets 401,
' a body that isn't compras JSON gets 400.
' Usage: mono ComprasApi.exe <port> <token> <folder>     (listens on 127.0.0.1 only)
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Module Program
    Sub Main(ByVal args As String())
        Dim token As String = args(1)
        Dim folder As String = args(2)
        Directory.CreateDirectory(folder)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Compras API stand-in on http://127.0.0.1:{0}/, bodies kept in {1}", args(0), folder)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String = New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim status As Integer = 200
            Dim answer As String
            If context.Request.HttpMethod <> "POST" Then
                status = 405
                answer = "{""error"":""POST only""}"
            ElseIf Not context.Request.Url.AbsolutePath.EndsWith("/X-API-KEY/" & token) Then
                status = 401
                answer = "{""error"":""invalid API key""}"
            Else
                Dim compras As JArray = Nothing
                Try
                    Dim json As JObject = JObject.Parse(body)
                    If json("sucursal") IsNot Nothing Then compras = TryCast(json("compras"), JArray)
                Catch ex As Newtonsoft.Json.JsonReaderException
                End Try
                If compras Is Nothing Then
                    status = 400
                    answer = "{""error"":""sucursal and compras expected""}"
                Else
                    File.WriteAllText(Path.Combine(folder, "compras_" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fffffff") & ".json"), body)
                    answer = "{""status"":""200"",""compras"":" & compras.Count & "}"
                End If
            End If
            Console.WriteLine("{0} -> {1}", context.Request.HttpMethod, status)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
