/*
 * Page code-behind that, on the first GET of the page, copies the guestbook name from the
 * configuration row shared through Global into a field the markup can read; postbacks leave it
 * unset.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using GuestBook.Common;
using GuestBook.Common.Data;
using GuestBook.BusinessFacade;

namespace GuestBook.Web
{
	/// <summary>
	/// Input 的摘要说明。
	/// </summary>
	public class Input : PageBase
	{
		#region 定义控件
		protected System.Web.UI.WebControls.RequiredFieldValidator RequiredFieldValidator2;
		protected System.Web.UI.WebControls.TextBox tbxQQ;
		protected System.Web.UI.WebControls.TextBox tbxHomePage;
		protected System.Web.UI.WebControls.TextBox tbxComment;
		protected System.Web.UI.WebControls.TextBox tbxName;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnReset;
		protected System.Web.UI.WebControls.Button btnView;
		protected System.Web.UI.WebControls.TextBox tbxEmail;
		protected System.Web.UI.WebControls.RequiredFieldValidator RequiredFieldValidator1;
		#endregion
		
		/// <summary>
		/// Filled only when the request is not a postback, so on a postback it stays null and
		/// markup reading it gets nothing.
		/// </summary>
		protected string guestbookname;	//留言本标题	

		/// <summary>
		/// Wired to Load by InitializeComponent, which OnInit calls before the base Init runs.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Page.IsPostBack)
				guestbookname=SysConfigRow["名称"].ToString();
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
			this.Load += new System.EventHandler(Page_Load);
		}
		#endregion
	}
}
