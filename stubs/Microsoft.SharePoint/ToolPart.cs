// Stand-in for SharePoint's tool parts: a titled panel of the tool pane.
using System.Web.UI;

namespace Microsoft.SharePoint.WebPartPages
{
	public abstract class ToolPart : Control
	{
		public string Title { get; set; }

		public virtual void ApplyChanges() { }
		public virtual void SyncChanges() { }
		public virtual void CancelChanges() { }

		protected override void Render(HtmlTextWriter output)
		{
			output.Write("<fieldset class=\"ToolPart\"><legend>" + Title + "</legend>");
			RenderToolPart(output);
			output.Write("</fieldset>");
		}

		protected virtual void RenderToolPart(HtmlTextWriter output) { }
	}

	public class WebPartToolPart : ToolPart
	{
		public WebPartToolPart() { Title = "Web Part"; }
	}

	public class CustomPropertyToolPart : ToolPart
	{
		private string expanded = "";

		public CustomPropertyToolPart() { Title = "Custom Properties"; }

		public void Expand(string category) { expanded = category; }

		/// <summary>
		/// Renders only the expanded category's name, where SharePoint's panel renders property
		/// editors.
		/// </summary>
		protected override void RenderToolPart(HtmlTextWriter output)
		{
			output.Write("<div class=\"Expanded\">" + expanded + "</div>");
		}
	}
}
