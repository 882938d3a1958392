using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebPartPages;

namespace NorraRa.Sample
{
	public class CopyrightToolPart : ToolPart
	{
		/// <summary>
		/// Empty defaults mean that any property not set renders as an empty table cell rather than
		/// failing.
		/// </summary>
		private string strWebPartTitle = "";
		private string strWebPartCreated = "";
		private string strWebPartSite = "";
		private string strWebPartVersion = "";

		public CopyrightToolPart()
		{
			// The tool pane shows Title as the heading of this section.
			Title = "Example Works Copyright";
		}

		public string WebPartTitle
		{
			get { return( strWebPartTitle ); }
			set { strWebPartTitle = value; }
		}

		public string WebPartCreated
		{
			get { return( strWebPartCreated ); }
			set { strWebPartCreated = value; }
		}

		public string WebPartSite
		{
			get { return( strWebPartSite ); }
			set { strWebPartSite = value; }
		}

		public string WebPartVersion
		{
			get { return( strWebPartVersion ); }
			set { strWebPartVersion = value; }
		}

		/// <summary>
		/// An empty override means that pressing OK or Apply in the tool pane saves nothing from
		/// this section.
		/// </summary>
		public override void ApplyChanges()
		{
		}

		public override void SyncChanges()
		{
		}

		public override void CancelChanges()
		{
		}

		protected override void RenderToolPart( HtmlTextWriter output )
		{
			output.Write("<div style=\"font: 90% tahoma, helvetica;\">");
			output.Write("<table>");
			output.Write("<tr><th style=\"text-align: left;\">名称</th><td>" + strWebPartTitle + "</td></tr>");
			output.Write("<tr><th style=\"text-align: left;\">作成者</th><td>" + strWebPartCreated + "</td></tr>");
			// The same value serves as both the link target and its visible text, and target
			// _blank opens it in a new window.
			output.Write("<tr><th style=\"text-align: left;\">サイト</th><td><a target=\"_blank\" href=\"" + strWebPartSite + "\">" + strWebPartSite + "</a></td></tr>");
			output.Write("<tr><th style=\"text-align: left;\">バージョン</th><td>" + strWebPartVersion + "</td></tr>");
			output.Write("</table>");
			output.Write("<hr />");
			output.Write("Copyright &copy; 2002, 2006 Taro Example / Example Works  All rights reserved.");
			output.Write("</div>");
		}
	}
}
