using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace NorraRa.Sample
{
	public class WebPartResource
	{
		private string strResource = "";

		public WebPartResource( string strPath )
		{
			// The whole file is read when the object is constructed. A missing path throws here,
			// and displayData reports it as error markup.
			StreamReader srText = new StreamReader( strPath );
			strResource = srText.ReadToEnd();
			srText.Close();
		}

		public void addBeforeText( string strText )
		{
			strResource = strText + strResource;
		}

		public void addAfterText( string strText )
		{
			strResource = strResource + strText;
		}

		public string Text
		{
			get{ return( strResource ); }
		}

		public string StyleBlock
		{
			// The content is wrapped in HTML comment markers. A newline is added where the content
			// lacks a trailing one, so the closing marker always stands on a line of its own.
			get{ return( "<style>\n<!--\n" + strResource + ( strResource.EndsWith( "\n" ) ? "" : "\n" ) + "-->\n</style>\n" ); }
		}

		public string VBScriptBlock
		{
			get{ return( "<script language=\"VBScript\">\n<!--\n" + strResource + ( strResource.EndsWith( "\n" ) ? "" : "\n" ) + "-->\n</script>\n" ); }
		}

		public string JavaScriptBlock
		{
			get{ return( "<script language=\"JavaScript\">\n<!--\n" + strResource + ( strResource.EndsWith( "\n" ) ? "" : "\n" ) + "-->\n</script>\n" ); }
		}
	}
}
