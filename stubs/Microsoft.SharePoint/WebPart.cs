// Stand-in for SharePoint's web part framework: only what the two parts use.
using System;
using System.Web;
using System.Web.UI;
using Microsoft.SharePoint.WebControls;

namespace Microsoft.SharePoint.WebPartPages
{
	public enum Storage { None, Personal, Shared }

	[AttributeUsage(AttributeTargets.Property)]
	public class WebPartStorageAttribute : Attribute
	{
		public WebPartStorageAttribute(Storage storage) { Storage = storage; }
		public Storage Storage { get; private set; }
	}

	[AttributeUsage(AttributeTargets.Property)]
	public class FriendlyNameAttribute : Attribute
	{
		public FriendlyNameAttribute(string name) { Name = name; }
		public string Name { get; private set; }
	}

	public abstract class WebPart : Control, INamingContainer
	{
		// The web's URL, then the folder of this part's assembly.
		public string ClassResourcePath
		{
			get { return SPControl.GetContextWeb(Context).Url + "/wpresources/" + GetType().Assembly.GetName().Name; }
		}

		// Unique to each part on the page, and a valid start of a script identifier.
		public string Qualifier
		{
			get { return "WPQ_" + ClientID; }
		}

		public string ReplaceTokens(string text)
		{
			return text.Replace("_WPQ_", Qualifier);
		}

		public virtual ToolPart[] GetToolParts()
		{
			return new ToolPart[] { new WebPartToolPart(), new CustomPropertyToolPart() };
		}

		// Kept in ASP.NET's cache per page and part; Personal entries also per user.
		private string CacheKey(Storage storage, string key)
		{
			string user = storage == Storage.Personal && Context.User != null ? Context.User.Identity.Name : "";
			return string.Join("|", "WebPart", Page.Request.Path, UniqueID, storage.ToString(), user, key);
		}

		public object PartCacheRead(Storage storage, string key)
		{
			return HttpRuntime.Cache[CacheKey(storage, key)];
		}

		public void PartCacheWrite(Storage storage, string key, object value, TimeSpan timeout)
		{
			HttpRuntime.Cache.Insert(CacheKey(storage, key), value, null, DateTime.UtcNow.Add(timeout), System.Web.Caching.Cache.NoSlidingExpiration);
		}

		protected override void Render(HtmlTextWriter output)
		{
			RenderWebPart(output);
		}

		protected virtual void RenderWebPart(HtmlTextWriter output)
		{
			RenderChildren(output);
		}
	}
}
