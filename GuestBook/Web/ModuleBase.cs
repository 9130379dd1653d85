/*
 * Base for user controls: gives each control a settable URL prefix that defaults to
 * PageBase.UrlBase, and static access to the configuration row shared through Global.
 */
using System.Web;
using System.Web.UI;
using System.Data;
using System.ComponentModel;

namespace GuestBook.Web {
	/// <summary>
	/// 模块继承基类，放置一些公共方法、静态信息
	/// </summary>
	public class ModuleBase : System.Web.UI.UserControl {
		private string basePathPrefix;
		#region 属性

		/// <summary>
		/// 模块应用下的地址前缀
		/// </summary>
		[Browsable(false)]
		public string PathPrefix 
		{
			get 
			{
				// Computed only while a request is current; outside one it stays null.
				if (basePathPrefix == null) 
					if (System.Web.HttpContext.Current!= null)
						basePathPrefix =PageBase.UrlBase;
				return basePathPrefix;
			}
			set { basePathPrefix = value; }
		}

		static public DataRowView SysConfigRow
		{
			get{return Global.SysConfigRow;}
		}

		#endregion

		public ModuleBase() {
		}
	}
}
