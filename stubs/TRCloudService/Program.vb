' Stand-in for the cloud accounting web service that the library posts to. It listens on
' 127.0.0.1, reads the form field json of each POST, checks company_id, passkey and securekey
' (the lowercase hex MD5 of the encrypt head, "t" and timestamp) and answers
' {"success":"1"|"0","message":...,"problem":...}. Each accepted payload is kept as a file in the
' given folder, named by its arrival number and the last part of the path it came to.
' Usage: TRCloudService.exe port companyID passKey encryptHead payloadFolder
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization

Public Module Program
    Public Sub Main(ByVal args() As String)
        Dim listener As HttpListener = Start(CInt(args(0)), args(1), args(2), args(3), args(4))
        Console.WriteLine("TRCloud service stand-in listening on 127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts answering on a background thread and returns the listener.</summary>
    Public Function Start(ByVal port As Integer, ByVal companyID As String, ByVal passKey As String, ByVal encryptHead As String, ByVal payloadFolder As String) As HttpListener
        Directory.CreateDirectory(payloadFolder)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(Sub()
                                               Dim count As Integer = Directory.GetFiles(payloadFolder).Length
                                               While listener.IsListening
                                                   Dim context As HttpListenerContext
                                                   Try
                                                       context = listener.GetContext()
                                                   Catch ex As Exception
                                                       Exit While
                                                   End Try
                                                   Dim body As String
                                                   Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                                                       body = reader.ReadToEnd()
                                                   End Using
                                                   Dim payload As String = Web.HttpUtility.ParseQueryString(body, Encoding.UTF8)("json")
                                                   Dim reply As Dictionary(Of String, String) = Judge(payload, companyID, passKey, encryptHead)
                                                   If reply("success") = "1" Then
                                                       count += 1
                                                       Dim name As String = count.ToString("0000") & "_" & context.Request.Url.Segments.Last().Trim("/"c) & ".json"
                                                       File.WriteAllText(Path.Combine(payloadFolder, name), context.Request.Url.AbsolutePath & vbLf & payload)
                                                   End If
                                                   Dim bytes() As Byte = Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(reply))
                                                   context.Response.ContentType = "application/json"
                                                   context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                   context.Response.Close()
                                               End While
                                           End Sub)
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Function Refuse(ByVal message As String, ByVal problem As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"success", "0"}, {"message", message}, {"problem", problem}}
    End Function

    ''' <summary>The verdict on one payload.</summary>
    Private Function Judge(ByVal payload As String, ByVal companyID As String, ByVal passKey As String, ByVal encryptHead As String) As Dictionary(Of String, String)
        Dim data As Dictionary(Of String, Object)
        Try
            data = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(payload)
        Catch ex As Exception
            data = Nothing
        End Try
        If data Is Nothing Then Return Refuse("Cannot read data", "json field missing or not JSON")
        If Not data.ContainsKey("company_id") OrElse CStr(data("company_id")) <> companyID Then Return Refuse("Access denied", "company_id does not match")
        If Not data.ContainsKey("passkey") OrElse CStr(data("passkey")) <> passKey Then Return Refuse("Access denied", "passkey does not match")
        Dim timestamp As String = If(data.ContainsKey("timestamp"), CStr(data("timestamp")), "")
        Dim hash() As Byte = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(encryptHead & "t" & timestamp))
        Dim expected As String = String.Concat(hash.Select(Function(b) b.ToString("x2")))
        If Not data.ContainsKey("securekey") OrElse CStr(data("securekey")) <> expected Then Return Refuse("Access denied", "securekey does not match")

        For Each key As String In {"invoice_no", "document_number", "date"}
            If data.ContainsKey(key) AndAlso CStr(data(key)) <> "" Then
                Return New Dictionary(Of String, String) From {{"success", "1"}, {"message", "Saved " & key & " " & CStr(data(key))}, {"problem", ""}}
            End If
        Next
        Return Refuse("Cannot save", "no invoice_no, document_number or date")
    End Function
End Module
