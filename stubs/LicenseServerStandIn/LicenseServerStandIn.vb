' A stand-in for the license server's activator.asmx web service, which is not to be had here.
' It listens on the loopback port given as its only argument, reads each SOAP Activate request,
' logs the application name asked for, and always refuses: it knows no application, so it
' answers NoSuchApplication with no certificate.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports Ralnorix.MachineLicense

Public Module LicenseServerStandIn

    ' Usage: LicenseServerStandIn.exe PORT
    Public Sub Main(ByVal args() As String)
        Start(Integer.Parse(args(0)))
        Console.WriteLine("License server stand-in listening on 127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Starts answering on the loopback port (0 takes a free one) on a background thread.
    ' Stopping the returned listener ends it.
    Public Function Start(ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Serve(ByVal listener As TcpListener)
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As SocketException
                Return
            End Try

            Using client
                Try
                    Answer(client.GetStream())
                Catch ex As Exception
                    Console.WriteLine("Request failed: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub

    ' Reads one HTTP request with its SOAP body, and writes the refusal
    Private Sub Answer(ByVal stream As NetworkStream)
        Dim reader As New StreamReader(stream, Encoding.UTF8)
        Dim requestLine As String = reader.ReadLine()
        Dim length As Integer = 0
        Do
            Dim header As String = reader.ReadLine()
            If header = "" Then
                Exit Do
            End If
            Dim name As String = header.Substring(0, header.IndexOf(":"c)).Trim.ToLowerInvariant
            Dim value As String = header.Substring(header.IndexOf(":"c) + 1).Trim
            If name = "content-length" Then
                length = Integer.Parse(value)
            ElseIf name = "expect" AndAlso value.ToLowerInvariant = "100-continue" Then
                Write(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If
        Loop

        ' The SOAP body is ASCII: names and base64
        Dim body(length - 1) As Char
        reader.ReadBlock(body, 0, length)
        Dim request As New XmlDocument
        request.LoadXml(New String(body))
        Dim application As XmlNodeList = request.GetElementsByTagName("applicationName", ActivationCaller.ServiceNamespace)
        Console.WriteLine(requestLine & ": Activate " & If(application.Count = 0, "(no application name)", application(0).InnerText) & _
            ", answered " & SigningResults.NoSuchApplication.ToString)

        Dim response As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
            "<ActivateResponse xmlns=""" & ActivationCaller.ServiceNamespace & """><result>" & SigningResults.NoSuchApplication.ToString & "</result></ActivateResponse>" & _
            "</soap:Body></soap:Envelope>"
        Write(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf & _
            "Content-Length: " & Encoding.UTF8.GetByteCount(response) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & response)
    End Sub

    Private Sub Write(ByVal stream As NetworkStream, ByVal text As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

End Module
