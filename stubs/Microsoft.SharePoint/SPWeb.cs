// Stand-in for SharePoint's site object and its lookup from a request.
using System.Web;

namespace Microsoft.SharePoint
{
	public class SPWeb
	{
		public string Url { get; set; }
	}
}

namespace Microsoft.SharePoint.WebControls
{
	public class SPControl
	{
		// The web of the request: its scheme, host, port and application path.
		public static SPWeb GetContextWeb(HttpContext context)
		{
			HttpRequest request = context.Request;
			return new SPWeb { Url = request.Url.GetLeftPart(System.UriPartial.Authority) + request.ApplicationPath.TrimEnd('/') };
		}
	}
}

namespace Microsoft.SharePoint.Utilities
{
	// Holds the namespace that the parts name in their using lines.
	internal static class SPUtility { }
}
