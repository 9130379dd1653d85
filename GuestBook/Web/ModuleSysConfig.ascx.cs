/*
 * User control that, on every load including postbacks, reads the home page, manager name and
 * mailbox from the shared configuration row and decides whether the session belongs to the
 * manager. A session counts as the manager only when Session["name"] holds text equal to the
 * configured 站长 value, and that flag picks which of two captions ends up in log. The fields are
 * protected so the control's markup can read them.
 */
using System;
using System.Data.OleDb;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace GuestBook.Web
{
	/// <summary>
	///		ModuleSysConfig 的摘要说明。
	/// </summary>
	public class SystemConfig : ModuleBase
	{
		#region 定义控件
		protected System.Web.UI.WebControls.TextBox s1;
		protected System.Web.UI.WebControls.TextBox s2;
		protected System.Web.UI.WebControls.TextBox s3;
		protected System.Web.UI.WebControls.TextBox s4;
		protected System.Web.UI.WebControls.TextBox s5;
		protected System.Web.UI.WebControls.TextBox s6;
		protected System.Web.UI.WebControls.TextBox s7;
		protected System.Web.UI.WebControls.TextBox s8;
		protected System.Web.UI.WebControls.TextBox s9;
		protected System.Web.UI.WebControls.TextBox s10;
		protected System.Web.UI.WebControls.TextBox s11;
		protected System.Web.UI.WebControls.DropDownList s12;
		protected System.Web.UI.WebControls.DropDownList s14;
		protected System.Web.UI.WebControls.TextBox s15;
		protected System.Web.UI.WebControls.TextBox s16;
		protected System.Web.UI.WebControls.TextBox s17;
		protected System.Web.UI.WebControls.Button Button2;
		protected System.Web.UI.HtmlControls.HtmlInputText color1;
		protected System.Web.UI.HtmlControls.HtmlInputText color2;
		protected System.Web.UI.HtmlControls.HtmlInputText color3;
		protected System.Web.UI.HtmlControls.HtmlInputText color4;
		protected System.Web.UI.HtmlControls.HtmlInputText color5;
		protected System.Web.UI.WebControls.Button Button1;
		#endregion
		
		//系统配置项
		protected string homepage;	   //首页地址
		protected string log;		   //注销/登录
		protected string email;		   //信箱地址
		/// <summary>
		/// Set to false first, so a missing session name leaves it false.
		/// </summary>
		protected bool ismanager;      //是管理员?
		protected string manager;

		#region 页面装载
		private void Page_Load(object sender, System.EventArgs e)
		{
			//获取系统配置值
			homepage=SysConfigRow["首页"].ToString();
			manager=SysConfigRow["站长"].ToString();
            ismanager=false;
			// The null test must come first, because ToString on a missing session entry would
			// throw.
			if(Session["name"]!=null)
            if (Session["name"].ToString () ==manager)
				    //判断是否管理员登录
				    ismanager=true;

			// Manager sessions get the logout caption, everyone else the login caption.
			if (ismanager)
				log="管理员退出";
			else
			    log="管理员登录";
			
			email=SysConfigRow["信箱"].ToString();
        }
		#endregion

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
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#endregion
	}
}
