' Reads an RSS feed from a configured address and renders up to a set number of its items as rows
' of an HTML table inside a SharePoint web part. Four shared-storage properties hold the feed URL,
' the item limit, the bullet flag and the new-window flag, and CreateChildControls reads their
' backing fields when it builds the table. Item text is HTML-encoded, and FormatLink wraps it in
' an anchor only for absolute http or https links. RenderWebPart just renders whatever child
' control was built, which is either the table or a configuration prompt.
Imports System.ComponentModel
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web.UI
Imports Microsoft.SharePoint.WebPartPages
Imports System.Web.UI.WebControls

<DefaultProperty("Text"),
ToolboxData("<{0}:rssReader runat=server></{0}:rssReader>"),
XmlRoot(Namespace:="garlaVex")> Public Class rssReader
   Inherits WebPart

   'Define default values
   Private Const _defaultText As String = "http://www.newsprovider.example/Templates/RssProvider.aspx"
   Private Const _defaultNewWindow As Boolean = True
   Private Const _defaultMaxItems As Integer = 10
   Private Const _defaultImage As Boolean = True

   ''' <summary>
   ''' Each field starts from the same constant its property names in DefaultValue, so the initial
   ''' value and the declared default agree.
   ''' </summary>
   Private _text As String = _defaultText
   Private _newWindow As Boolean = _defaultNewWindow
   Private _maxItems As Integer = _defaultMaxItems
   Private _bolImage As Boolean = _defaultImage

   <WebPartStorage(Storage.Shared), _
   DefaultValue(_defaultImage), _
   Browsable(True), _
   Description("Show bullet in list"), _
   FriendlyName("Show bullet in list"), _
   Category("Miscellaneous")> Public Property ShowImage() As Boolean
       Get
           Return _bolImage
       End Get
       Set(ByVal Value As Boolean)
           _bolImage = Value
       End Set
   End Property

   ''' <summary>
   ''' The URL to RSS Feed should be displayed.
   ''' </summary>
   <Description("Enter the URL of the RSS feed to display"), _
   WebPartStorage(Storage.Shared), _
   DefaultValue(_defaultText), _
   FriendlyName("RSS Feed URL"), _
   Category("Miscellaneous"), _
   Browsable(True)> Public Property Text() As String
       Get
           Return _text
       End Get
       Set(ByVal Value As String)
           ' The value is not checked here; it goes straight to XmlDocument.Load, and anything
           ' that cannot be loaded or parsed ends in the configuration label.
           _text = Value
       End Set
   End Property

   ''' <summary>
   ''' Should the link be opend in a new window.
   ''' </summary>
   <Description("Open link in new Window"), _
   FriendlyName("Open link in new Window"), _
   WebPartStorage(Storage.Shared), _
   DefaultValue(_defaultNewWindow), _
   Category("Miscellaneous"), _
   Browsable(True)> Public Property NewWindow() As Boolean
       Get
           Return _newWindow
       End Get
       Set(ByVal Value As Boolean)
           _newWindow = Value
       End Set
   End Property

   ''' <summary>
   ''' The number of items that should be displayed.
   ''' </summary>
   <Category("Miscellaneous"), Browsable(True), _
   FriendlyName("Max items"), _
   WebPartStorage(Storage.Shared), _
   DefaultValue(_defaultMaxItems), _
   Description("Max items to show in WebPart")> Public Property MaxItems() As Integer
       Get
           Return _maxItems
       End Get
       Set(ByVal Value As Integer)
           ' Any integer is accepted, and the loop's equality test decides what zero or a negative
           ' value means.
           _maxItems = Value
       End Set
   End Property


   Protected Overrides Sub CreateChildControls()
       Dim Antall As Integer
       Dim Teller As Integer
       'Create the Table 
       Dim Tabell As New Table
       'Create the Xml document 
       Dim doc As New XmlDocument
       ' With no resolver, the parser does not fetch external resources such as DTDs or entities
       ' that the feed refers to.
       doc.XmlResolver = Nothing
       ' Any exception in this block skips adding the table. This includes load or parse errors,
       ' or an item with no link, title or description element, and the Catch shows only the
       ' label.
       Try
           'Load the rss feed for the provided url 
           doc.Load(_text)
           'Define the path to the item nodes 
           Dim xPath As String = "/rss/channel/item"
           'Get the item nodes 
           Dim rssNodes As XmlNodeList = doc.SelectNodes(xPath)
           Dim Cell As TableCell
           Dim Row As TableRow
           Dim strLink As String
           Dim CellBullet As TableCell
           'Define the cell padding so the text is not sitting next to each other 
           Tabell.CellPadding = 2
           For Teller = 0 To rssNodes.Count - 1
               Row = New TableRow
               Cell = New TableCell
               ' The title is preferred over the description as display text, and a link element
               ' decides whether FormatLink makes an anchor or the text is shown plain.
               If IsNothing(rssNodes.Item(Teller).Item("link")) Then
                   If IsNothing(rssNodes.Item(Teller).Item("title")) Then
                       strLink = HttpUtility.HtmlEncode(rssNodes.Item(Teller).Item("description").InnerText)
                   Else
                       strLink = HttpUtility.HtmlEncode(rssNodes.Item(Teller).Item("title").InnerText)
                   End If
               ElseIf IsNothing(rssNodes.Item(Teller).Item("title")) Then
                   strLink = FormatLink(rssNodes.Item(Teller).Item("link").InnerText, rssNodes.Item(Teller).Item("description").InnerText)
               Else
                   strLink = FormatLink(rssNodes.Item(Teller).Item("link").InnerText, rssNodes.Item(Teller).Item("title").InnerText)
               End If
               ' The bullet becomes its own cell before the text cell, so rows have two columns
               ' when the flag is on.
               If _bolImage = True Then
                   CellBullet = New TableCell
                   CellBullet.Text = "<img src=/_layouts/images/square.gif>"
                   Row.Cells.Add(CellBullet)
               End If
               Cell.Text = strLink
               'Add cell to Row
               Row.Cells.Add(Cell)
               'Add Row to Table
               Tabell.Rows.Add(Row)
               Antall = Antall + 1
               ' Antall counts rows already added. With MaxItems 10 and 25 items, the loop stops
               ' after row 10. With MaxItems 0 or negative, Antall is at least 1 when tested, so
               ' every item is shown.
               If _maxItems = Antall Then
                   Exit For
               End If
           Next Teller
           'Add to the Parent Control 
           Controls.Add(Tabell)
       Catch
           Dim lblError As New Label
           'Define the error text 
           lblError.Text = "Please configure the RSSReader Web Part"
           'Add the error to the Parent Control 
           Controls.Add(lblError)
       End Try
   End Sub

   ''' <summary>
   ''' The href is trimmed and must parse as an absolute URI with an http or https scheme. A
   ''' relative path or a scheme such as mailto fails and yields only the encoded text.
   ''' </summary>
   Private Function FormatLink(ByVal href As String, ByVal linkText As String) As String
       Dim url As Uri = Nothing
       Dim encodedText As String = HttpUtility.HtmlEncode(linkText)
       If Not Uri.TryCreate(href.Trim(), UriKind.Absolute, url) OrElse _
          (url.Scheme <> Uri.UriSchemeHttp AndAlso url.Scheme <> Uri.UriSchemeHttps) Then
           Return encodedText
       End If
       Dim encodedHref As String = HttpUtility.HtmlAttributeEncode(url.AbsoluteUri)
       If _newWindow = True Then
           ' _new is not a reserved target keyword but a window name, so later links open in that
           ' same named window.
           Return "<a href=""" & encodedHref & """ target=_new>" & encodedText & "</a>"
       End If
       Return "<a href=""" & encodedHref & """>" & encodedText & "</a>"
   End Function

   ''' <summary>
   ''' Output is only the children added in CreateChildControls, with no extra markup around them.
   ''' </summary>
   Protected Overrides Sub RenderWebPart(ByVal output As HtmlTextWriter)
       RenderChildren(output)
   End Sub
End Class
