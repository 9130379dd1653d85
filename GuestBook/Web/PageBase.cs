/*
 * Builds a site base URL from the current request's host and application path, and exposes the
 * configuration row shared through Global.
 */
using System.Data;
using System.Web;
using System.Web.UI;

namespace GuestBook.Web
{
	/// <summary>
	/// 页面继承基类，放置一些公共方法、静态信息
	/// </summary>
	public class PageBase : System.Web.UI.Page
	{

		#region 属性

		private static string UrlSuffix
		{
			get 
			{
				// Uri.Host drops any port, so the URL holds no port number, and this needs a live
				// request.
				return HttpContext.Current.Request.Url.Host+HttpContext.Current.Request.ApplicationPath ;
			}
		}
		
		public static string UrlBase
		{
			get {return "http://"+UrlSuffix;}
		}


		static public DataRowView SysConfigRow
		{
			get{return Global.SysConfigRow;}
		}
		#endregion
	}
}
