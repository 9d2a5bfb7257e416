' Stands in for two web services that the code reaches over http, on 127.0.0.1 as the web proxy that .NET's
' web requests take from http_proxy (the addresses in the code stay as they are):
' - the geocoding services of GoogleMap and YahooMap (GetGeoCodeXML): each answers in its own XML form from
'   the table addresses.txt: found, not found, or a bad request when no address is given;
' - the licence server of LicenseLib (BaseURL: data/<number>, reqlic.php): it always refuses, with 404 for a
'   licence number and a reply other than "Ok" for a request.
' Start() runs it in the calling process on a free port and sets http_proxy there (before the first web
' request, else it is read again); run as a program (WebStandIns.exe [port]) it serves until stopped and prints the http_proxy to set.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml

Namespace WebStandIns

    Public Class Server

        Private Shared _proxy As String

        Public Shared Sub Main(ByVal args As String())
            Console.WriteLine("http_proxy=" & Listen(If(args.Length > 0, CInt(args(0)), 0)))
            Thread.Sleep(Timeout.Infinite)
        End Sub

        ''' <summary>Starts the stand-in in this process (once) and points http_proxy at it; returns its address.</summary>
        Public Shared Function Start() As String
            SyncLock GetType(Server)
                If _proxy Is Nothing Then
                    _proxy = Listen(0)
                    Environment.SetEnvironmentVariable("http_proxy", _proxy)
                    ' Read again, as .NET keeps the proxy it read at the first web request of the process.
                    WebRequest.DefaultWebProxy = WebRequest.GetSystemWebProxy()
                End If
                Return _proxy
            End SyncLock
        End Function

        Private Shared Function Listen(ByVal port As Integer) As String
            Dim l As New TcpListener(IPAddress.Loopback, port)
            l.Start()
            Dim t As New Thread(Sub()
                                    Do
                                        Dim c = l.AcceptTcpClient()
                                        ThreadPool.QueueUserWorkItem(Sub(o) Serve(c))
                                    Loop
                                End Sub) With {.IsBackground = True}
            t.Start()
            Return "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        End Function

        ' One GET a connection: the request line of a proxied request holds the whole address.
        Private Shared Sub Serve(ByVal c As TcpClient)
            Using c
                Dim s = c.GetStream()
                Dim r As New StreamReader(s, Encoding.ASCII)
                Dim target = r.ReadLine().Split(" "c)(1)
                Do While r.ReadLine() <> ""
                Loop
                Dim u As New Uri(New Uri("http://localhost/"), target)
                Dim q = HttpUtility.ParseQueryString(u.Query)
                Dim status = "200 OK", type = "text/xml; charset=UTF-8", body As String
                If u.AbsolutePath = "/maps/api/geocode/xml" Then
                    body = Google(q("address"))
                ElseIf u.AbsolutePath = "/geocode" Then
                    body = Yahoo(q("q"))
                ElseIf u.AbsolutePath.EndsWith("/reqlic.php") Then
                    type = "text/plain" : body = "Refused"
                Else
                    status = "404 Not Found" : type = "text/plain" : body = "Not Found"
                End If
                ' HTTP/1.0 with the body ended by closing the connection: the callers never close their responses,
                ' and Mono gives a connection back only once it has read the end of the body.
                Dim b = Encoding.UTF8.GetBytes(body)
                Dim head = Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & "Content-Type: " & type & vbCrLf &
                                                   "Connection: close" & vbCrLf & vbCrLf)
                s.Write(head, 0, head.Length)
                s.Write(b, 0, b.Length)
            End Using
        End Sub

        ' The table's row for that address (latitude, longitude), or Nothing.
        Private Shared Function Find(ByVal address As String) As String()
            Using r As New StreamReader(GetType(Server).Assembly.GetManifestResourceStream("addresses.txt"), Encoding.UTF8)
                Do While r.Peek() >= 0
                    Dim f = r.ReadLine().Split(";"c)
                    If f.Length = 3 AndAlso Not f(0).StartsWith("#") AndAlso
                       String.Equals(f(0).Trim(), address.Trim(), StringComparison.OrdinalIgnoreCase) Then Return f
                Loop
            End Using
            Return Nothing
        End Function

        Private Shared Function Xml(ByVal write As Action(Of XmlWriter)) As String
            Dim sb As New StringBuilder()
            Using w = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True, .Encoding = Encoding.UTF8})
                write(w)
            End Using
            Return sb.ToString().Replace("encoding=""utf-16""", "encoding=""UTF-8""")
        End Function

        Private Shared Function Google(ByVal address As String) As String
            Dim f = If(String.IsNullOrWhiteSpace(address), Nothing, Find(address))
            Return Xml(Sub(w)
                           w.WriteStartElement("GeocodeResponse")
                           w.WriteElementString("status", If(String.IsNullOrWhiteSpace(address), "INVALID_REQUEST", If(f Is Nothing, "ZERO_RESULTS", "OK")))
                           If f IsNot Nothing Then
                               w.WriteStartElement("result")
                               w.WriteElementString("type", "street_address")
                               w.WriteElementString("formatted_address", f(0).Trim())
                               w.WriteStartElement("geometry")
                               w.WriteStartElement("location")
                               w.WriteElementString("lat", f(1).Trim())
                               w.WriteElementString("lng", f(2).Trim())
                               w.WriteEndElement() : w.WriteEndElement() : w.WriteEndElement()
                           End If
                           w.WriteEndElement()
                       End Sub)
        End Function

        Private Shared Function Yahoo(ByVal address As String) As String
            Dim f = If(String.IsNullOrWhiteSpace(address), Nothing, Find(address))
            Return Xml(Sub(w)
                           w.WriteStartElement("ResultSet")
                           w.WriteAttributeString("version", "1.0")
                           If String.IsNullOrWhiteSpace(address) Then
                               w.WriteElementString("Error", "100")
                               w.WriteElementString("ErrorMessage", "No input parameters")
                           Else
                               w.WriteElementString("Error", "0")
                               w.WriteElementString("ErrorMessage", "No error")
                           End If
                           w.WriteElementString("Found", If(f Is Nothing, "0", "1"))
                           If f IsNot Nothing Then
                               w.WriteStartElement("Result")
                               w.WriteElementString("latitude", f(1).Trim())
                               w.WriteElementString("longitude", f(2).Trim())
                               w.WriteElementString("line1", f(0).Trim())
                               w.WriteEndElement()
                           End If
                           w.WriteEndElement()
                       End Sub)
        End Function

    End Class

End Namespace
