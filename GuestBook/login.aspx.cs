/*
 * Checks the entered credentials against the Username and Password app settings. On a match it
 * sets Session["Admin"], which the default page's reply and delete handlers test for, and
 * redirects to a greeting. Otherwise it redirects with an error message.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace GuestBook
{
	/// <summary>
	/// login 的摘要说明。
	/// </summary>
	public class login : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.TextBox txtUsername;
		protected System.Web.UI.WebControls.Button btnLogin;
		protected System.Web.UI.HtmlControls.HtmlForm Form1;
		protected System.Web.UI.WebControls.TextBox txtPassword;

		private void Page_Load(object sender, System.EventArgs e)
		{
			// 在此处放置用户代码以初始化页面
		}

		#region Web 窗体设计器生成的代码
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器
		/// 修改此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{    
			this.btnLogin.Click += new System.EventHandler(this.btnLogin_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void btnLogin_Click(object sender, System.EventArgs e)
		{
			// Both fields must match exactly, with ordinal, case-sensitive comparison.
			if(txtUsername.Text == System.Configuration.ConfigurationSettings.AppSettings["Username"] && txtPassword.Text == System.Configuration.ConfigurationSettings.AppSettings["Password"])
			{
				// Only the key's presence matters to the checks on the default page; the stored
				// value is never read.
				Session["Admin"] = "admin";
				Response.Redirect("showmsg.aspx?msg=" + System.Configuration.ConfigurationSettings.AppSettings["Username"] + "，欢迎您。");
			}
			else
			{
				Response.Redirect("showmsg.aspx?msg=管理员名称或密码错误。");
			}
		}
	}
}
