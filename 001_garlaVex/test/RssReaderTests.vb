Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

Public Class RssReaderTests
    ''' <summary>
    ''' Pages and feeds written into Folder are fetched under this address, since the server's root
    ''' is the directory above test/vb.
    ''' </summary>
    Private Const Url As String = "http://127.0.0.1:8091/test/vb/"
    Private Shared ReadOnly Folder As String = Path.Combine(FindSite(), "test", "vb")

    Private Const Items As String =
        "<item><title>One</title><link>http://a.example/1</link></item>" &
        "<item><description>Two &amp; &lt;b&gt;</description><link>https://a.example/2?x=1&amp;y=2</link></item>" &
        "<item><title>Three</title><link>ftp://a.example/3</link></item>" &
        "<item><title>Four</title><link>four.html</link></item>" &
        "<item><description>Five</description></item>" &
        "<item><title>Six</title></item>"

    Shared Sub New()
        Directory.CreateDirectory(Folder)
        ' The server root is the grandparent of Folder (the example directory), so the /test/vb/
        ' path in Url maps onto Folder.
        Host.Server.Serve(8091, Path.GetDirectoryName(Path.GetDirectoryName(Folder)))
    End Sub

    Private Shared Function FindSite() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test binaries' directory until a parent holds an example directory. The
        ' trailing slash is trimmed because GetDirectoryName of "a/b/" returns "a/b", which would
        ' never move upward.
        Do Until Directory.Exists(Path.Combine(dir, "example"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return Path.Combine(dir, "example")
    End Function

    ' Writes the feed and a page that places the part reading it (without a feed, settings name the URL);
    ' gives the part's markup.
    Private Shared Function Render(name As String, feed As String, settings As String) As String
        ' With no feed, no xml file is written and no Text attribute is emitted, so settings must
        ' supply the URL.
        If feed IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, name & ".xml"), feed)
        File.WriteAllText(Path.Combine(Folder, name & ".aspx"),
            "<%@ Page Language=""C#"" %>" & vbLf &
            "<%@ Register TagPrefix=""garlaVex"" Namespace=""garlaVex"" Assembly=""garlaVex"" %>" & vbLf &
            "<html><body><form runat=""server""><!--part--><garlaVex:rssReader runat=""server"" " &
            If(feed Is Nothing, "", "Text=""" & Url & name & ".xml"" ") & settings & " /><!--/part--></form></body></html>")
        Dim page As String = New WebClient With {.Encoding = Encoding.UTF8}.DownloadString(Url & name & ".aspx")
        ' Singleline lets the marker match span lines. Whitespace between tags is then dropped, so
        ' "</td>\n  <td>" compares as "</td><td>".
        Return Regex.Replace(Regex.Match(page, "<!--part-->(.*)<!--/part-->", RegexOptions.Singleline).Groups(1).Value, ">\s+<", "><")
    End Function

    Private Shared Function Row(text As String, bullet As Boolean) As String
        ' A bullet row gets an extra leading image cell before the text cell.
        Return "<tr>" & If(bullet, "<td><img src=/_layouts/images/square.gif></td>", "") & "<td>" & text & "</td></tr>"
    End Function

    <Fact>
    Public Sub FeedListHonoursMaxItemsNewWindowAndShowImage()
        ' The items cover title or description text, escaped entities, http, https, ftp and
        ' relative links, and a missing link. Only the http and https items are expected as
        ' anchors.
        Dim feed As String = "<rss version=""2.0""><channel><title>t</title>" & Items & "</channel></rss>"
        Assert.Equal("<table cellpadding=""2"">" &
                     Row("<a href=""http://a.example/1"" target=_new>One</a>", True) &
                     Row("<a href=""https://a.example/2?x=1&amp;y=2"" target=_new>Two &amp; &lt;b&gt;</a>", True) &
                     Row("Three", True) & Row("Four", True) & "</table>",
                     Render("list", feed, "MaxItems=""4"" NewWindow=""true"" ShowImage=""true"""))
        Assert.Equal("<table cellpadding=""2"">" &
                     Row("<a href=""http://a.example/1"">One</a>", False) &
                     Row("<a href=""https://a.example/2?x=1&amp;y=2"">Two &amp; &lt;b&gt;</a>", False) &
                     Row("Three", False) & Row("Four", False) & Row("Five", False) & Row("Six", False) & "</table>",
                     Render("all", feed, "MaxItems=""0"" NewWindow=""false"" ShowImage=""false"""))
    End Sub

    <Fact>
    Public Sub MisconfiguredFeedShowsOnlyTheConfigurationMessage()
        Const Message As String = "<span>Please configure the RSSReader Web Part</span>"
        ' No feed file is written here. Text points at port 1 on the local machine.
        Assert.Equal(Message, Render("unreachable", Nothing, "Text=""http://127.0.0.1:1/feed.xml"""))
        Assert.Equal(Message, Render("malformed", "<rss version=""2.0""><channel><item>", ""))
        ' This feed reuses the items plus a guid-only item but has no channel title, and it is
        ' still expected to give only the message.
        Assert.Equal(Message, Render("empty", "<rss version=""2.0""><channel>" & Items & "<item><guid>x</guid></item></channel></rss>", ""))
    End Sub
End Class
