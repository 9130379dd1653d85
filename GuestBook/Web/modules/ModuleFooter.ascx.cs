/*
 * Footer control whose executetime, called from its markup, reports the milliseconds since
 * Global.dStart, which Application_BeginRequest sets for the request's thread.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace GuestBook.Web.modules
{
    /// <summary>
	///  底部导航条模块
	/// </summary>
	public class FooterModule : System.Web.UI.UserControl
	{
		private void Page_Load(object sender, System.EventArgs e)
		{
		}

	    public string  executetime()
		{   //计算页面的执行时间
			System.DateTime dEnd =System.DateTime.Now;
			// The cast truncates, so 250.7 elapsed milliseconds is reported as 250.
			int t=(int)(dEnd-Global.dStart).TotalMilliseconds;
			return ("页面执行时间："+t.ToString()+"毫秒");
		}

		#region Web Form 设计器生成的代码
		
		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
			//

			InitializeComponent();
			base.OnInit(e);
        }
		
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.Load+=new EventHandler(Page_Load);
		}
		#endregion
	}
}
