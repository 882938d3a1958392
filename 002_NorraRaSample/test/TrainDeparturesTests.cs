/*
 * Exercises the TrainDepartures web part over real HTTP. The static constructor creates the
 * test/cs folder under the example site and starts the host on port 8092. Render writes a small
 * .aspx page there that registers the parts namespace and then fetches it. Each test checks the
 * returned HTML against literal markup or against the resource files under wpresources. All tests
 * share the one server, the site folder and the ASP.NET cache, and each write to test/cs
 * overwrites any page of the same name.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using NorraRa.Sample;
using Xunit;

namespace NorraRa.Sample.Tests
{
	public class TrainDeparturesTests
	{
		private const string Url = "http://127.0.0.1:8092/";
		/// <summary>
		/// Static field initializers run before the static constructor body, so Site and Resources
		/// are set before the server starts on them.
		/// </summary>
		private static readonly string Site = FindSite();
		private static readonly string Resources = Path.Combine(Site, "wpresources", "NorraRa.Sample");

		static TrainDeparturesTests()
		{
			// Render writes its pages into test/cs, so the folder must exist first;
			// CreateDirectory does nothing if it is already there.
			Directory.CreateDirectory(Path.Combine(Site, "test", "cs"));
			Host.Server.Serve(8092, Site);
		}

		private static string FindSite()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			// Walks up from the binary folder until a parent holds an example folder; the trim
			// matters because GetDirectoryName("/x/bin/") gives "/x/bin", while "/x/bin" gives
			// "/x".
			while (!Directory.Exists(Path.Combine(dir, "example")))
				dir = Path.GetDirectoryName(dir.TrimEnd('/'));
			return Path.Combine(dir, "example");
		}

		private static string Get(string page)
		{
			// UTF-8 decoding keeps the Japanese text of the tool pane intact; a 404 or other error
			// status makes DownloadString throw a WebException.
			return new WebClient { Encoding = Encoding.UTF8 }.DownloadString(Url + page);
		}

		// Writes a page that places parts as the example page does, and renders it.
		private static string Render(string name, string parts, string script = "", string query = "")
		{
			// The script text goes inside a server script block, so a Page_Load there can set part
			// properties before rendering; query is appended as given, so it must start with '?'.
			File.WriteAllText(Path.Combine(Site, "test", "cs", name + ".aspx"),
				"<%@ Page Language=\"C#\" %>\n" +
				"<%@ Register TagPrefix=\"NorraRa\" Namespace=\"NorraRa.Sample.DeparturesParts\" Assembly=\"NorraRa.Sample\" %>\n" +
				"<script runat=\"server\">" + script + "</script>\n<html><body><form runat=\"server\">" + parts + "</form></body></html>");
			return Get("test/cs/" + name + ".aspx" + query);
		}

		private static int Count(string text, string part)
		{
			// Escaping makes the markup count literally, so '.' or '?' in it match only
			// themselves.
			return Regex.Matches(text, Regex.Escape(part)).Count;
		}

		[Fact]
		public void BoardMarkupIsTheScriptBlockWithTheEncodedSettingsThenTheFragment()
		{
			// The time table holds a quote, angle brackets, an ampersand and a newline to check
			// VBScript escaping, and a null DisplayStyle is expected to be written as "".
			string page = Render("board", "<NorraRa:TrainDepartures id=\"d1\" runat=\"server\" MarginTime=\"5\" StationUrl=\"http://s.example/\" />",
				"void Page_Load(object o, EventArgs e) { d1.TimeTable = \"a\\\"b<>&\\nc\"; d1.DisplayStyle = null; }");
			string vbs = File.ReadAllText(Path.Combine(Resources, "traindepartures-script.vbs"));
			string htm = File.ReadAllText(Path.Combine(Resources, "traindepartures-html.htm"));
			// Worked case: a"b<>&, then newline, then c, becomes "a""b" with each of <, >, & and
			// the newline emitted as ChrW(60), ChrW(62), ChrW(38) and ChrW(10) joined by &; the id
			// d1 makes the qualifier WPQ_d1 in both resources.
			string expected = "<script language=\"VBScript\">\n<!--\n" + vbs.Replace("_WPQ_", "WPQ_d1") +
				"WPQ_d1gintWaitTime = 5\n" +
				"WPQ_d1gstrEkitanURL = \"http://s.example/\"\n" +
				"WPQ_d1gstrTimeTable = \"a\"\"b\" & ChrW(60) & \"\" & ChrW(62) & \"\" & ChrW(38) & \"\" & ChrW(10) & \"c\"\n" +
				"WPQ_d1gstrDisplayStyle = \"\"\n" +
				"-->\n</script>\n" + htm.Replace("_WPQ_", "WPQ_d1");
			Assert.Contains(expected, page);
		}

		[Fact]
		public void TwoPartsShareOneSetOfIncludesAndKeepTheirOwnTokens()
		{
			string page = Render("includes", "<NorraRa:TrainDepartures id=\"d1\" runat=\"server\" /><NorraRa:TrainDepartures id=\"d2\" runat=\"server\" />");
			string path = Url + "wpresources/NorraRa.Sample/";
			Assert.Equal(1, Count(page, "<link rel=\"stylesheet\" href=\"" + path + "traindepartures-stylesheet.css\"></link>"));
			Assert.Equal(1, Count(page, "<script language=\"JavaScript\" src=\"" + path + "sharepoint-factory-holidaylib.js\"></script>"));
			Assert.Equal(1, Count(page, "<script language=\"JavaScript\" src=\"" + path + "traindepartures-script.js\"></script>"));
			Assert.Equal(1, Count(page, "id=\"WPQ_d1Board\""));
			Assert.Equal(1, Count(page, "id=\"WPQ_d2Board\""));
			Assert.DoesNotContain("_WPQ_", page);
		}

		[Fact]
		public void CacheServesItsKeptTextAndZeroMinutesRendersAnew()
		{
			const string parts = "<NorraRa:TrainDepartures id=\"d1\" runat=\"server\" />";
			const string script = "void Page_Load(object o, EventArgs e) { d1.CacheMinutes = int.Parse(Request.QueryString[\"c\"]); d1.MarginTime = int.Parse(Request.QueryString[\"m\"]); }";
			// Order matters: this request caches the text for one minute, the next one (m=2) still
			// gets gintWaitTime 1 because the query is not part of the cache key, and c=0 skips
			// the cache and renders 3.
			Assert.Contains("gintWaitTime = 1\n", Render("cache", parts, script, "?c=1&m=1"));
			Assert.Contains("gintWaitTime = 1\n", Get("test/cs/cache.aspx?c=1&m=2"));
			Assert.Contains("gintWaitTime = 3\n", Get("test/cs/cache.aspx?c=0&m=3"));
		}

		[Fact]
		public void MissingResourceRendersTheErrorMessageWithItsStackTrace()
		{
			// A part class of the page's own assembly has no class resource folder.
			string page = Render("error", "<asp:PlaceHolder id=\"p\" runat=\"server\" />",
				"class Missing : NorraRa.Sample.DeparturesParts.TrainDepartures { } void Page_Load(object o, EventArgs e) { p.Controls.Add(new Missing()); }");
			// Expects the first div to name the unfound traindepartures-html.htm and the second to
			// hold a stack trace through the WebPartResource constructor, with no VBScript block
			// after it.
			Assert.Matches("(?s)<div style=\"color: red; font-weight: bold;[^\"]*\">[^<]*traindepartures-html.htm[^<]*</div><div style=\"color: red; margin-top: 5px;\">.*WebPartResource..ctor.*</div>", page);
			Assert.DoesNotContain("<script language=\"VBScript\">", page);
		}

		[Fact]
		public void ToolPaneGivesCustomSettingsThenWebPartThenAboutPanel()
		{
			string page = Get("default.aspx");
			int custom = page.IndexOf("<legend>Custom Properties</legend><div class=\"Expanded\">カスタム Web パーツ設定</div>");
			int standard = page.IndexOf("<legend>Web Part</legend>");
			int about = page.IndexOf("<legend>Example Works Copyright</legend>");
			// The page goes in as the message so a failure shows the HTML; a missing custom panel
			// gives -1 and fails the first check.
			Assert.True(custom >= 0 && custom < standard && standard < about, page);
			Assert.Contains("<th style=\"text-align: left;\">名称</th><td>発車案内 Web パーツ</td>", page);
			Assert.Contains("<td>Taro Example / Example Works</td>", page);
			Assert.Contains("<a target=\"_blank\" href=\"http://blog.exampleworks.example/\">http://blog.exampleworks.example/</a>", page);
			Assert.Contains("<td>1.14 (2006.08.27)</td>", page);
		}

		[Fact]
		public void ResourceIsReadWholeAndWrappedAsEachBlock()
		{
			string file = Path.GetTempFileName();
			File.WriteAllText(file, "x = 1\n");
			WebPartResource resource = new WebPartResource(file);
			resource.addBeforeText("' a\n");
			resource.addAfterText("y = 2\n");
			// Text joins the before text, the file and the after text with nothing between them,
			// so each piece brings its own newline.
			Assert.Equal("' a\nx = 1\ny = 2\n", resource.Text);
			Assert.Equal("<style>\n<!--\n' a\nx = 1\ny = 2\n-->\n</style>\n", resource.StyleBlock);
			Assert.Equal("<script language=\"VBScript\">\n<!--\n' a\nx = 1\ny = 2\n-->\n</script>\n", resource.VBScriptBlock);
			Assert.Equal("<script language=\"JavaScript\">\n<!--\n' a\nx = 1\ny = 2\n-->\n</script>\n", resource.JavaScriptBlock);
			File.WriteAllText(file, "x = 1");
			resource = new WebPartResource(file);
			// With no trailing newline in the text, the blocks add one before the closing comment,
			// and with one present (above) they add no second one.
			Assert.Equal("<style>\n<!--\nx = 1\n-->\n</style>\n", resource.StyleBlock);
			Assert.Equal("<script language=\"VBScript\">\n<!--\nx = 1\n-->\n</script>\n", resource.VBScriptBlock);
			Assert.Equal("<script language=\"JavaScript\">\n<!--\nx = 1\n-->\n</script>\n", resource.JavaScriptBlock);
			File.Delete(file);
		}
	}
}
