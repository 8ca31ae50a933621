Imports System.ComponentModel
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports WpfOSMMap.OSM
Imports Xunit

''' <summary>
''' OSMSearch takes the system proxy, so the search service is served here as a proxy on
''' 127.0.0.1 that answers every request with the next queued answer.
''' </summary>
Public Class SearchServer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the operating system pick a free port; the constructor reads the chosen one back
    ''' from LocalEndpoint to build the proxy address.
    ''' </summary>
    Private ReadOnly mListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Tests queue answers here before they trigger a search, and each accepted connection takes
    ''' the next one; Requests holds each raw request head, so a test can check the URL that reached
    ''' the proxy.
    ''' </summary>
    Public ReadOnly Answers As New Concurrent.BlockingCollection(Of String)
    Public ReadOnly Requests As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        mListener.Start()
        ' The variable is set for the whole test process, so any request made after this point by
        ' code that reads http_proxy comes to this listener instead of the real service.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(mListener.LocalEndpoint, IPEndPoint).Port)
        ' A background thread does not keep the process alive while it is blocked in
        ' AcceptTcpClient after the tests end.
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        ' The Catch swallows every exception and so ends the loop; this is how the thread finishes
        ' once Dispose stops the listener and the blocked AcceptTcpClient throws.
        Try
            Do
                Using client = mListener.AcceptTcpClient(), stream = client.GetStream()
                    stream.ReadTimeout = 5000
                    Dim request As New StringBuilder, buffer(4095) As Byte
                    ' Only the head is read, up to the blank line that ends it; a zero-byte read
                    ' means the client closed, and the 5-second timeout stops a silent client from
                    ' blocking the loop.
                    Do
                        Dim n = stream.Read(buffer, 0, buffer.Length)
                        If n = 0 Then Exit Do
                        request.Append(Encoding.ASCII.GetString(buffer, 0, n))
                    Loop Until request.ToString().Contains(vbCrLf & vbCrLf)
                    Requests.Add(request.ToString())
                    Dim answer As String = Nothing
                    Answers.TryTake(answer, 5000)
                    Dim bytes = Encoding.UTF8.GetBytes(answer)
                    ' The status is chosen by the first character: anything starting with "<",
                    ' even cut-off XML, is sent as 200 OK, and other text such as "server error"
                    ' as 500, which gives the two failure cases of the second test.
                    Dim status = If(answer.StartsWith("<"), "200 OK", "500 Internal Server Error")
                    ' Content-Length and Connection: close tell the client where the body ends;
                    ' the Using block then closes the connection.
                    Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/xml; charset=utf-8" & vbCrLf &
                                                       "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(head, 0, head.Length)
                    stream.Write(bytes, 0, bytes.Length)
                End Using
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' xUnit disposes the class fixture after the last test of the class; stopping the listener is
    ''' what ends Serve.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit create one SearchServer, pass it to this constructor and share it
''' among the tests here; tests of one class do not run in parallel, so their queued answers do not
''' mix.
''' </summary>
Public Class OSMSearchTests
    Implements IClassFixture(Of SearchServer)

    Private ReadOnly mServer As SearchServer

    Public Sub New(server As SearchServer)
        mServer = server
    End Sub

    ''' <summary>
    ''' The answer is queued before Search runs so the proxy has it ready; the request is checked
    ''' for the search URL, and the result is whether a ResultSet change was raised within 3
    ''' seconds, so False means no such PropertyChanged came.
    ''' </summary>
    Private Function Search(answer As String, osmSearch As OSMSearch) As Boolean
        Dim raised As New ManualResetEventSlim
        AddHandler osmSearch.PropertyChanged, Sub(s, e) If e.PropertyName = "ResultSet" Then raised.Set()
        mServer.Answers.Add(answer)
        osmSearch.Search("Berlin")
        Dim request As String = Nothing
        Assert.True(mServer.Requests.TryTake(request, 10000))
        Assert.Contains("nominatim.openstreetmap.org/search?q=Berlin", request)
        Return raised.Wait(3000)
    End Function

    <Fact>
    Public Sub AnswerWithSeveralPlacesBecomesResultSetInRankOrder()
        Dim saved = CultureInfo.CurrentCulture
        ' Under de-DE the decimal separator is a comma, so the asserts below show that the
        ' coordinates are read and the bounding box written with dots whatever the current
        ' culture.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            Using s As New OSMSearch
                Dim xml = "<searchresults>" &
                    "<place place_rank='16' osm_id='240109189' boundingbox='52.3,52.6,13.0,13.7' lat='52.5170365' lon='13.3888599' display_name='Berlin, Deutschland' class='place' type='city'><city>Berlin</city><country_code>de</country_code></place>" &
                    "<place place_rank='8' osm_id='62422' boundingbox='52.1,52.9,12.9,13.9' lat='52.5' lon='13.4' display_name='Berlin (Land)' class='boundary' type='administrative'><state>Berlin</state><country_code>de</country_code></place>" &
                    "<place place_rank='20' osm_id='5' lat='54.5' lon='13.5' display_name='Ostsee' class='natural' type='sea'></place>" &
                    "</searchresults>"
                Assert.True(Search(xml, s))
                Dim items = s.ResultSet.ToList()
                ' The order follows place_rank rather than document order: rank 8 (62422), then 16
                ' (240109189), then 20 (5), and Index numbers them 1 to 3 after that sort.
                Assert.Equal({62422L, 240109189L, 5L}, items.Select(Function(i) i.OSMID))
                Assert.Equal({1, 2, 3}, items.Select(Function(i) i.Index))
                ' The sea has no country_code element, so its CountryCode stays Nothing, while the
                ' city's "de" comes out upper-cased as "DE".
                Assert.Null(items(2).CountryCode)
                Dim city = items(1)
                Assert.Equal(52.5170365, city.Latitude)
                Assert.Equal(13.3888599, city.Longitude)
                Assert.Equal("DE", city.CountryCode)
                Assert.Equal("Berlin", city.City)
                ' The attribute values 52.3,52.6,13.0,13.7 come out reordered as third, first,
                ' fourth and second, each with four decimals.
                Assert.Equal("13.0000,52.3000,13.7000,52.6000", city.BoundingBox.ToString())
            End Using
        Finally
            CultureInfo.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub ErrorStatusOrTextThatIsNoXmlLeavesResultSet()
        Using s As New OSMSearch
            Dim before = New List(Of OSMItem)
            ' A known list is put in first so Assert.Same can prove that neither failed answer
            ' replaced it.
            s.ResultSet = before
            Assert.False(Search("server error", s))
            ' The status here is 200 but the XML is cut off, so this covers a body that cannot be
            ' parsed; each False result costs the full 3-second wait.
            Assert.False(Search("<searchresults><place", s))
            Assert.Same(before, s.ResultSet)
        End Using
    End Sub

End Class
