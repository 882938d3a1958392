<%@ Page Language="C#" %>
<%@ Register TagPrefix="garlaVex" Namespace="garlaVex" Assembly="garlaVex" %>
<%@ Register TagPrefix="NorraRa" Namespace="NorraRa.Sample.DeparturesParts" Assembly="NorraRa.Sample" %>
<script runat="server">
	void Page_Load(object sender, EventArgs e)
	{
		Feed.Text = new Uri(Request.Url, "feed.xml").AbsoluteUri;
		foreach (Microsoft.SharePoint.WebPartPages.ToolPart toolPart in Departures.GetToolParts())
			ToolPane.Controls.Add(toolPart);
	}
</script>
<html>
<head><meta charset="utf-8" /><title>Web parts</title></head>
<body>
<form runat="server">
<h2>RSS</h2>
<garlaVex:rssReader id="Feed" runat="server" MaxItems="5" NewWindow="true" ShowImage="true" />
<h2>発車案内</h2>
<NorraRa:TrainDepartures id="Departures" runat="server" MarginTime="5" CacheMinutes="0"
	StationUrl="http://station.example/timetable" DisplayStyle="font-weight: bold;"
	TimeTable="# 例駅 上り
a:快速;快;#cc0000
l:各駅停車;各
k:川越行;川
[MON][TUE][WED][THU][FRI]
5: l40
6: l05 a20 kl35 l50
7: l00 a10 l20 ka30 l40 l50
8: l00 a10 l20 ka30 l40 l50
9: l05 a20 kl35 l50
12: l05 a20 kl35 l50
17: l00 a10 l20 ka30 l40 l50
18: l00 a10 l20 ka30 l40 l50
22: l05 a20 l50
23: l15 l40
[SAT][SUN][HOL]
6: l20 l50
9: l20 a40
12: l20 a40
17: l20 a40
22: l20 l50" />
<h2>Tool pane</h2>
<asp:PlaceHolder id="ToolPane" runat="server" />
</form>
</body>
</html>
