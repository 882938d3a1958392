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

		// The content with a trailing newline, added where it lacks one, so that each block's
		// closing comment marker stands on a line of its own.
		private string BlockText
		{
			get{ return( strResource.EndsWith( "\n" ) ? strResource : strResource + "\n" ); }
		}

		public string StyleBlock
		{
			// The content is wrapped in HTML comment markers.
			get{ return( "<style>\n<!--\n" + BlockText + "-->\n</style>\n" ); }
		}

		public string VBScriptBlock
		{
			get{ return( "<script language=\"VBScript\">\n<!--\n" + BlockText + "-->\n</script>\n" ); }
		}

		public string JavaScriptBlock
		{
			get{ return( "<script language=\"JavaScript\">\n<!--\n" + BlockText + "-->\n</script>\n" ); }
		}
	}
}
