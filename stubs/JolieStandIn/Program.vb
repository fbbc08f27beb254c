' JolieStandIn: a stand-in for DVD Profiler with its HTTP Jolie plugin, a Windows host program
' that is not rebuilt here. It reads a collection export, listens on 127.0.0.1 at the given port
' and answers GET /selectprofile?id=<ID>: for a DVD of the collection it prints
' "Selected <ID>: <Title>" and answers 200 with the title; any other ID or path gets 404.
' Start: dotnet run --project stubs/JolieStandIn -- <collection.xml> <port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports System.Xml

Module Program

    Sub Main(args As String())
        Dim Titles As New Dictionary(Of String, String)
        Dim xmlD As New XmlDocument
        xmlD.Load(args(0))
        For Each DVD As XmlNode In xmlD.SelectNodes("Collection/DVD")
            Titles(DVD.SelectSingleNode("ID").InnerText) = DVD.SelectSingleNode("Title").InnerText
        Next

        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        Listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:{0}", args(1))
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                Dim Reader As New StreamReader(Stream)
                ' The request line, e.g. "GET /selectprofile?id=123 HTTP/1.1", then headers up to a blank line.
                Dim Target As New Uri(New Uri("http://127.0.0.1/"), Reader.ReadLine().Split(" "c)(1))
                Do While Not String.IsNullOrEmpty(Reader.ReadLine())
                Loop

                Dim Status As String = "404 Not Found"
                Dim Body As String = "Not found"
                Dim ID As String = HttpUtility.ParseQueryString(Target.Query)("id")
                If Target.AbsolutePath = "/selectprofile" AndAlso ID IsNot Nothing AndAlso Titles.ContainsKey(ID) Then
                    Console.WriteLine("Selected {0}: {1}", ID, Titles(ID))
                    Status = "200 OK"
                    Body = Titles(ID)
                End If

                Dim Bytes As Byte() = Encoding.UTF8.GetBytes(Body)
                Dim Header As String = String.Format("HTTP/1.1 {0}{1}Content-Type: text/plain; charset=utf-8{1}Content-Length: {2}{1}Connection: close{1}{1}",
                                                     Status, vbCrLf, Bytes.Length)
                Stream.Write(Encoding.ASCII.GetBytes(Header))
                Stream.Write(Bytes)
            End Using
        Loop
    End Sub

End Module
