' Stand-in for the download library's feed download (MaasOne.YahooManaged.RSS): reads RSS 2.0
' documents from files or http addresses.
Imports System.Globalization
Imports MaasOne.Base

Namespace YahooManaged.RSS

    Public Class FeedItem
        Public Property Title As String
        Public Property Link As Uri
        Public Property Description As String
        Public Property PublishDate As Date
    End Class

    Public Class Feed
        Public Property Title As String
        Public Property Link As Uri
        Public Property Items As New List(Of FeedItem)
        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    Public Class FeedDownloadCompletedEventArgs
        Inherits DownloadCompletedEventArgs(Of Response(Of Feed()))
    End Class

    Public Class FeedDownload
        Inherits Download
        Public Event AsyncDownloadCompleted(sender As Download, e As FeedDownloadCompletedEventArgs)

        ''' <summary>
        ''' One feed per address. A sample file that the data lacks gives an empty feed titled with
        ''' its ID (news_ID_COUNTRY.xml or blog_ID.xml); any other address that can't be read or
        ''' parsed fails the download.
        ''' </summary>
        Public Sub DownloadAsync(addresses As IEnumerable(Of Uri), userArgs As Object)
            Dim list = addresses.ToList
            RunAsync(Of Feed(), Response(Of Feed()))(
                Function(post) list.Select(AddressOf Read).ToArray,
                Sub(r) RaiseEvent AsyncDownloadCompleted(Me, New FeedDownloadCompletedEventArgs With {.Response = r, .UserArgs = userArgs}))
        End Sub

        Private Shared Function Read(address As Uri) As Feed
            If address.IsFile AndAlso Not IO.File.Exists(address.LocalPath) Then
                Return New Feed With {.Title = IO.Path.GetFileNameWithoutExtension(address.LocalPath).Split("_"c)(1), .Link = address}
            End If
            Dim channel = XDocument.Load(address.AbsoluteUri).<rss>.<channel>.Single
            Dim feed As New Feed With {.Title = channel.<title>.Value, .Link = New Uri(channel.<link>.Value)}
            For Each item In channel.<item>
                feed.Items.Add(New FeedItem With {.Title = item.<title>.Value, .Link = New Uri(item.<link>.Value), .Description = item.<description>.Value,
                                                  .PublishDate = Date.Parse(item.<pubDate>.Value, CultureInfo.InvariantCulture)})
            Next
            Return feed
        End Function
    End Class

End Namespace
