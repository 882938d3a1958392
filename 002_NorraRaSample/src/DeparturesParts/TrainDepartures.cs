/*
 * Shows a train departures board built by client-side script. Four per-user settings and one
 * shared cache time are edited in the tool pane through the panels that GetToolParts returns. At
 * PreRender the part registers a stylesheet and two JavaScript includes from its class resource
 * folder, and each key is registered only once per page. At render it reads an HTML file and a
 * VBScript file from that folder. It appends VBScript assignments built from the settings, passes
 * the text through ReplaceTokens, and writes the result, optionally through a per-user cache.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;

using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;

namespace NorraRa.Sample.DeparturesParts
{
	/// <summary>
	/// Properties serialize under this XML namespace, and ToolboxData gives the tag inserted when
	/// the control is dropped from a toolbox.
	/// </summary>
	[XmlRoot(Namespace="NorraRa.Sample.DeparturesParts")]
	[DefaultProperty("Text"), ToolboxData("<{0}:TrainDepartures runat=server></{0}:TrainDepartures>")]
	public class TrainDepartures : WebPart
	{
		/// <summary>
		/// Web パーツ情報定義
		/// </summary>
		private const string cstrWebPartTitle = "発車案内 Web パーツ";
		private const string cstrWebPartCreate = "Taro Example / Example Works";
		private const string cstrWebPartSite = "http://blog.exampleworks.example/";
		private const string cstrWebPartVersion = "1.14 (2006.08.27)";

		/// <summary>
		/// Web パーツ出力情報定義
		/// </summary>
		private const string cstrCategory = "カスタム Web パーツ設定";						// Web パーツ設定グループ
		/// <summary>
		/// RenderWebPart appends this.Qualifier to this prefix, so each instance on a page has its
		/// own cache entry.
		/// </summary>
		private const string cstrCacheName = "NorraRa.Sample.DeparturesParts.TrainDepartures";	// Web パーツ・キャッシュ名

		/// <summary>
		/// html / javascript / stylesheet 出力情報定義
		/// </summary>
		private const string cstrHtmlFile = "traindepartures-html.htm";
		/// <summary>
		/// The VBScript file is read at render time and written inline, unlike the .css and .js
		/// files, which are linked by URL.
		/// </summary>
		private const string cstrVBScriptFile = "traindepartures-script.vbs";
		private const string cstrIncludeStylesheetFormat = "<link rel=\"stylesheet\" href=\"{0}\"></link>";
		private const string cstrIncludeStylesheetFile = "traindepartures-stylesheet.css";
		/// <summary>
		/// The key names keep each include from being registered twice when several instances share
		/// a page.
		/// </summary>
		private const string cstrIncludeStylesheetKeyName = "TrainDeparturesIncludeStylesheet";
		private const string cstrIncludeScriptFormat = "<script language=\"{0}\" src=\"{1}\"></script>";
		private const string cstrJavaScriptHolidayLibFile = "sharepoint-factory-holidaylib.js";
		private const string cstrJavaScriptHolidayLibKeyName = "NorraRaHolidayLibScript";
		private const string cstrJavaScriptIncludeFile = "traindepartures-script.js";
		private const string cstrJavaScriptIncludeFileKeyName = "TrainDeparturesIncludeJavaScript";

		/// <summary>
		/// Web パーツ部品初期値
		/// </summary>
		private const int cintCacheMinutes = 0;
		/// <summary>
		/// Empty defaults reach the script as empty string literals.
		/// </summary>
		private const string cstrTimeTable = "";
		private const string cstrDisplayStyle = "";
		private const int cintMarginTime = 0;
		private const string cstrStationUrl = "";

		/// <summary>
		/// Web パーツ部品
		/// </summary>
		private int _intCacheMinutes = cintCacheMinutes;
		private string _strTimeTable = cstrTimeTable;
		private string _strDisplayStyle = cstrDisplayStyle;
		private int _intMarginTime = cintMarginTime;
		private string _strStationUrl = cstrStationUrl;

		/// <summary>
		/// TrainDepartures コンストラクタ
		/// </summary>
		public TrainDepartures()
		{
			// Subscribing in the constructor makes the include registration run before rendering,
			// when RegisterClientScriptBlock can still take effect.
			PreRender += new EventHandler( preRender );
		}

		/// <summary>
		/// キャッシュ時間 (分単位) 部品
		/// </summary>
		[
			DefaultValue( cintCacheMinutes ),
			Category( cstrCategory ),
			FriendlyNameAttribute( "キャッシュ時間 (分単位)" ),
			Description( "Web パーツ表示内容をキャッシュする時間を指定します。" ),
			Browsable( true ),
			WebPartStorage( Storage.Shared )
		]
		public int CacheMinutes
		{
			// Shared storage gives all users one value, while the cached markup itself is stored
			// per user.
			get { return _intCacheMinutes; }
			set { _intCacheMinutes = value; }
		}

		/// <summary>
		/// 時刻表データ部品
        /// </summary>
		[
			DefaultValue( cstrTimeTable ),
			Category( cstrCategory ),
			FriendlyNameAttribute( "時刻表データ" ),
			Description( "表示させたい駅の列車の時刻表データ (NextTrain の tbl 形式) を指定します。" ),
			Browsable( true ),
			WebPartStorage( Storage.Personal )
		]
		public string TimeTable
		{
			get { return _strTimeTable; }
			set { _strTimeTable = value; }
		}

		/// <summary>
		/// シリアライズ判定メソッド (シリアライズを必要とする場合は true、必要としない場合は false) を返す)
		/// </summary>
		public bool ShouldSerializeTimeTable()
		{
			// Returning true keeps TimeTable serialized even when it equals its DefaultValue.
			return ( true );
		}

		/// <summary>
		/// 表示スタイル部品
		/// </summary>
		[
			DefaultValue( cstrDisplayStyle ),
			Category( cstrCategory ),
			FriendlyNameAttribute( "表示スタイル" ),
			Description( "種別・行先の表示スタイル (css 形式) を指定します。" ),
			Browsable( true ),
			WebPartStorage( Storage.Personal )
		]
		public string DisplayStyle
		{
			get { return _strDisplayStyle; }
			set { _strDisplayStyle = value; }
		}

		/// <summary>
		/// 余裕時間 (分単位) 部品
		/// </summary>
		[
			DefaultValue( cintMarginTime ),
			Category( cstrCategory ),
			FriendlyNameAttribute( "余裕時間 (分単位)" ),
			Description( "最寄り駅までの所要時間を指定します。" ),
			Browsable( true ),
			WebPartStorage( Storage.Personal )
		]
		public int MarginTime
		{
			// This value is written unquoted as a number, so 5 becomes _WPQ_gintWaitTime = 5.
			get { return _intMarginTime; }
			set { _intMarginTime = value; }
		}

		/// <summary>
		/// 駅の時刻表リンク部品
		/// </summary>
		[
			DefaultValue( cstrStationUrl ),
			Category( cstrCategory ),
			FriendlyNameAttribute( "駅の時刻表リンク" ),
			Description( "駅前探検倶楽部の駅の時刻表への URL リンクを指定します。" ),
			Browsable( true ),
			WebPartStorage( Storage.Personal )
		]
		public string StationUrl
		{
			get { return _strStationUrl; }
			set { _strStationUrl = value; }
		}

		/// <summary>
		/// ツールパーツ処理
		/// </summary>
		public override ToolPart[] GetToolParts()
		{
			// The custom settings panel comes first and is expanded on the properties' category.
			ToolPart[] toolparts = new ToolPart[3];
			WebPartToolPart wptoolpart = new WebPartToolPart();
			CustomPropertyToolPart customtoolpart = new CustomPropertyToolPart();
			CopyrightToolPart copyrighttoolpart = new CopyrightToolPart();

			copyrighttoolpart.WebPartTitle = cstrWebPartTitle;
			copyrighttoolpart.WebPartCreated = cstrWebPartCreate;
			copyrighttoolpart.WebPartSite = cstrWebPartSite;
			copyrighttoolpart.WebPartVersion = cstrWebPartVersion;

			customtoolpart.Expand( cstrCategory );

			toolparts[0] = customtoolpart;
			toolparts[1] = wptoolpart;
			toolparts[2] = copyrighttoolpart;

			return( toolparts );
		}

		/// <summary>
		/// エラーメッセージ表示処理
		/// </summary>
		private string makeErrorMessage( Exception objEx )
		{
			// The exception message and stack trace are combined into two red blocks. displayData,
			// generateData and RenderWebPart all use this for their error output.
			return( "<div style=\"color: red; font-weight: bold; padding-bottom: 5px; border-bottom: 1px dotted black;\">" + objEx.Message + "</div>" +
					"<div style=\"color: red; margin-top: 5px;\">" + objEx.StackTrace + "</div>" );
		}

		/// <summary>
		/// プリレンダ処理
		/// </summary>
		private void preRender( Object objSender, System.EventArgs objArgs )
		{
			/*
			 * スタイルシート定義を追加する。
			 */
			if( ! Page.IsClientScriptBlockRegistered( cstrIncludeStylesheetKeyName ) )
			{
				// ClassResourcePath is the URL of the folder that holds this assembly's resource
				// files, so each include points inside that folder.
				string strIncludeText = string.Format( cstrIncludeStylesheetFormat, ClassResourcePath + "/" + cstrIncludeStylesheetFile );
				Page.RegisterClientScriptBlock( cstrIncludeStylesheetKeyName, strIncludeText );
			}

			if( ! Page.IsClientScriptBlockRegistered( cstrJavaScriptHolidayLibKeyName ) )
			{
				string strIncludeText = string.Format( cstrIncludeScriptFormat, "JavaScript", ClassResourcePath + "/" + cstrJavaScriptHolidayLibFile );
				Page.RegisterClientScriptBlock( cstrJavaScriptHolidayLibKeyName, strIncludeText );
			}

			if( ! Page.IsClientScriptBlockRegistered( cstrJavaScriptIncludeFileKeyName ) )
			{
				string strIncludeText = string.Format( cstrIncludeScriptFormat, "JavaScript", ClassResourcePath + "/" + cstrJavaScriptIncludeFile );
				Page.RegisterClientScriptBlock( cstrJavaScriptIncludeFileKeyName, strIncludeText );
			}
		}

		/// <summary>
		/// Web パーツ動的生成項目作成
		/// </summary>
		private string makeScriptDefinition()
		{
			StringBuilder sbScript = new StringBuilder();

			// Each line is one VBScript assignment. ReplaceTokens later substitutes _WPQ_ with
			// this part's identifier, so the globals of several instances do not collide.
			sbScript.AppendFormat( "_WPQ_gintWaitTime = {0}\n", MarginTime.ToString() );
			sbScript.AppendFormat( "_WPQ_gstrEkitanURL = \"{0}\"\n", encodeVBScriptString( StationUrl ) );
			sbScript.AppendFormat( "_WPQ_gstrTimeTable = \"{0}\"\n", encodeVBScriptString( TimeTable ) );
			sbScript.AppendFormat( "_WPQ_gstrDisplayStyle = \"{0}\"\n", encodeVBScriptString( DisplayStyle ) );

			return( sbScript.ToString() );
		}

		/// <summary>
		/// VBScript 文字列リテラル用エンコード処理
		/// </summary>
		private static string encodeVBScriptString( string strValue )
		{
			// Quotes are doubled, following VBScript literal rules. Control characters and < > &
			// are split out as ChrW concatenations. For example, A<B becomes A" & ChrW(60) & "B,
			// which inside the surrounding quotes gives "A" & ChrW(60) & "B". Text such as
			// </script> therefore cannot end the script block early.
			StringBuilder sbValue = new StringBuilder();

			if( strValue == null )
			{
				// A null setting becomes "" in the script.
				return( "" );
			}

			foreach( char chValue in strValue )
			{
				if( chValue == '"' )
				{
					sbValue.Append( "\"\"" );
				}
				else if( chValue < ' ' || chValue == '<' || chValue == '>' || chValue == '&' )
				{
					sbValue.AppendFormat( "\" & ChrW({0}) & \"", (int) chValue );
				}
				else
				{
					sbValue.Append( chValue );
				}
			}

			return( sbValue.ToString() );
		}

		/// <summary>
		/// Web パーツ表示処理
		/// </summary>
		private void displayData( StringBuilder objSb )
		{
			try
			{
				SPWeb objWeb = SPControl.GetContextWeb(Context);
				// Removing the site URL from the resource URL leaves a server-relative path, which
				// MapPath turns into a folder on disk.
				string strPhysicalPath = Page.MapPath(ClassResourcePath.Replace(objWeb.Url, ""));

				// Both files are read on every uncached render. A missing file throws here, and
				// the catch below turns that into the error message.
				WebPartResource objHtmlResource = new WebPartResource( strPhysicalPath + "\\" + cstrHtmlFile );
				WebPartResource objScriptResource = new WebPartResource( strPhysicalPath + "\\" + cstrVBScriptFile );

				// The generated assignments follow the file's own text inside the same script
				// block.
				objScriptResource.addAfterText( makeScriptDefinition() );

				// The script block is written before the HTML it works on.
				objSb.Append( ReplaceTokens( objScriptResource.VBScriptBlock ) );
				objSb.Append( ReplaceTokens( objHtmlResource.Text ) );
			}
			catch( Exception objEx )
			{
				objSb.Append( makeErrorMessage( objEx ) );
			}
		}

		/// <summary>
		/// データ生成処理
		/// </summary>
		private StringBuilder generateData()
		{
			StringBuilder sbData = new StringBuilder();

			try
			{
				displayData( sbData );
			}
			catch( Exception objEx )
			{
				sbData.Append( makeErrorMessage( objEx ) );
			}

			return( sbData );
		}

		/// <summary>
		/// WebPartを書き込みます。
		/// </summary>
		/// <param name="output">Writer</param>
		protected override void RenderWebPart( HtmlTextWriter output )
		{
			try
			{
				// Zero disables caching, and the markup is rebuilt on every request.
				if( CacheMinutes == 0 )
				{
					output.Write( generateData().ToString() );
				}
				else
				{
					string strCacheKeyName = cstrCacheName + this.Qualifier;
					// Personal storage keeps one user's rendered settings from being served to
					// another user.
					string strData = (string) PartCacheRead( Storage.Personal, strCacheKeyName );

					if( strData == null )
					{
						// The entry expires after CacheMinutes, so 15 keeps it for 15 minutes. The
						// value written is read back from the cache before it is output.
						PartCacheWrite( Storage.Personal, strCacheKeyName, generateData().ToString(), new TimeSpan( 0, CacheMinutes, 0 ) );
						strData = (string) PartCacheRead( Storage.Personal, strCacheKeyName );
					}
					output.Write( strData );
				}
			}
			catch ( Exception objEx )
			{
				// Failures in cache access or generation are shown in place of the part's output.
				output.Write( makeErrorMessage( objEx ) );
			}
		}
	}
}
