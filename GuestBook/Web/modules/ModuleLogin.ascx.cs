/*
 * Login control: opening it while any session name is set abandons the session and returns to
 * view.aspx, acting as logout. The button compares the typed password with the configured 密码 and,
 * on a match, stores the 站长 value in Session["name"], which other pages compare to grant manager
 * rights.
 */
using System;

namespace GuestBook.Web.modules
{
	/// <summary>
	///  登录模块
	/// </summary>
	public class LoginModule : ModuleBase
	{
		#region 声明
		protected System.Web.UI.WebControls.Label Label1;
		protected System.Web.UI.WebControls.TextBox password;
		protected System.Web.UI.WebControls.TextBox TextBox1;
		protected System.Web.UI.WebControls.Button Button1;
		#endregion

		#region 窗体装载
		private void Page_Load(object sender, System.EventArgs e)
		{
			//如果在登录页面时用户退出
			//管理员登录时，Session["name"]不为空
			if(Session["name"]!=null)
			{	
				Session.Abandon();
				// Redirect ends the request, so the form is never shown to a session that has a
				// name.
				Response.Redirect("view.aspx");
			}
		}
		#endregion

		#region Web

		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
		private void InitializeComponent()
		{    
			Button1.Click += new System.EventHandler(Button1_Click);
			this.Load += new System.EventHandler(Page_Load);
		}
		#endregion

		#region PassWord Check
		private void Button1_Click(object sender, System.EventArgs e)
		{
			//如果密码错误
			if (password.Text!=SysConfigRow["密码"].ToString())
				Label1.Text="密码错误,请重新输入";
			else
			{
				Session["name"]=SysConfigRow["站长"].ToString();
				Response.Redirect("view.aspx?refresh="+Session["name"].ToString());
			}
		}
		#endregion
		
	}
}
