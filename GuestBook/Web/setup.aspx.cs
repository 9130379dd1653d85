/*
 * Configuration page for the manager. Every load first redirects to view.aspx unless
 * Session["name"] equals the configured 站长 value, and the first GET then fills the form from a
 * fresh GetSysConfig view. Saving normalises the inputs, writes them into the row shared through
 * Global so every page sees them at once, persists that row with UpDateSysConfig and redirects.
 * The reset button only refills the form with defaults, and nothing is stored until Save.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using GuestBook.Common;
using GuestBook.BusinessFacade;

namespace GuestBook.Web
{
	/// <summary>
	/// setup 的摘要说明。
	/// </summary>
	public class setup : PageBase
	{
		#region 控件定义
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
		protected System.Web.UI.WebControls.Button Button1;
		protected System.Web.UI.WebControls.Button Button2;
		protected System.Web.UI.HtmlControls.HtmlInputText color1;
		protected System.Web.UI.HtmlControls.HtmlInputText color2;
		protected System.Web.UI.HtmlControls.HtmlInputText color3;
		protected System.Web.UI.HtmlControls.HtmlInputText color4;
		protected System.Web.UI.WebControls.TextBox s6y;
		protected System.Web.UI.WebControls.CompareValidator CompareValidator1;
		protected System.Web.UI.HtmlControls.HtmlInputText color5;
		#endregion

		#region Page_Load、InitializeComponent、输出提交内容、重置
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Response.Redirect ends the request, so the ToString below only runs for a session
			// that has a name.
			if (Session["name"]==null) Response.Redirect("view.aspx");
            if (Session["name"].ToString()!=SysConfigRow["站长"].ToString())
				Response.Redirect("view.aspx");
			if (!Page.IsPostBack)
			{
				DataView dv=new SysConfigSystem().GetSysConfig();
				s1.Text=dv[0].Row["名称"].ToString();
				s2.Text=dv[0].Row["首页"].ToString();
				s3.Text=dv[0].Row["公告"].ToString();
				s4.Text=dv[0].Row["站长"].ToString();
				s5.Text=dv[0].Row["信箱"].ToString();
				s7.Text=dv[0].Row["标题"].ToString();
				s8.Text=dv[0].Row["时间栏"].ToString();
				s9.Text=dv[0].Row["留言内容"].ToString();
				s10.Text=dv[0].Row["回复内容"].ToString();
				s11.Text=dv[0].Row["表格前景"].ToString();
				// Each swatch shows the stored color value as its background.
				color1.Style["BACKGROUND-COLOR"]=dv[0].Row["标题"].ToString();
				color2.Style["BACKGROUND-COLOR"]=dv[0].Row["时间栏"].ToString();
				color3.Style["BACKGROUND-COLOR"]=dv[0].Row["留言内容"].ToString();
				color4.Style["BACKGROUND-COLOR"]=dv[0].Row["回复内容"].ToString();
				color5.Style["BACKGROUND-COLOR"]=dv[0].Row["表格前景"].ToString();
				// Index 0 stands for a stored True and index 1 for anything else; Button1_Click
				// maps back through the selected item's value YES.
				if (dv[0].Row["允许HTML"].ToString()=="True") 
					s12.SelectedIndex=0;
				else
					s12.SelectedIndex=1;
				if (dv[0].Row["允许查看IP"].ToString()=="True") 
					s14.SelectedIndex=0;
				else
					s14.SelectedIndex=1;
				s15.Text=dv[0].Row["发贴间隔"].ToString();
				s16.Text=dv[0].Row["留言长度"].ToString();
				s17.Text=dv[0].Row["每页留言数"].ToString();
				dv.Dispose();
			}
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
			this.Button1.Click += new System.EventHandler(this.Button1_Click);
			this.Button2.Click += new System.EventHandler(this.Button2_Click);
			this.Load += new System.EventHandler(Page_Load);
		}
		#endregion
		
		private void Button1_Click(object sender, System.EventArgs e)
		{
			// Slots 0 and 1 hold the two flags as True or False text, 2 to 4 the three numbers,
			// and 5 the password.
			string[] inputs=new string[6];
			if (s12.SelectedItem.Value.ToString()=="YES") inputs[0]="True"; else inputs[0]="False";
			if (s14.SelectedItem.Value.ToString()=="YES") inputs[1]="True"; else inputs[1]="False";
			// Non-numeric entries fall back to 30, 1024 and 5, so s15 = abc saves 30.
			if (!CommonFun.IsNumeric(s15.Text)) 
				inputs[2]="30";
			else
				inputs[2]=s15.Text;
			if (!CommonFun.IsNumeric(s16.Text)) 
				inputs[3]="1024";
			else
				inputs[3]=s16.Text;
			if (!CommonFun.IsNumeric(s17.Text)) 
				inputs[4]="5";
			else
				inputs[4]=s17.Text;
			// The password changes only when both boxes match and are not empty; otherwise the
			// stored one is reread and kept, so a blank s6 leaves it unchanged.
			if (s6.Text==s6y.Text && s6.Text!="")
				inputs[5]=s6.Text;
			else
			{
				DataView dv=new SysConfigSystem().GetSysConfig();
				inputs[5]=dv[0].Row["密码"].ToString();
				dv.Dispose();
			}
			SysConfigRow["名称"] = s1.Text;
			SysConfigRow["首页"]=s2.Text;
			SysConfigRow["公告"]=s3.Text;
			// Manager checks elsewhere compare Session["name"] with this value, so renaming takes
			// manager rights away from sessions holding the old name until they log in again.
			SysConfigRow["站长"]=s4.Text;
			SysConfigRow["信箱"]=s5.Text;
			SysConfigRow["密码"]=inputs[5];
			SysConfigRow["标题"]=s7.Text;
			SysConfigRow["时间栏"]=s8.Text;
			SysConfigRow["留言内容"]=s9.Text;
			SysConfigRow["回复内容"]=s10.Text;
			SysConfigRow["表格前景"]=s11.Text;
			// These two parses get only the True or False text set above.
			SysConfigRow["允许HTML"]=bool.Parse(inputs[0]);
			SysConfigRow["允许查看IP"]=bool.Parse(inputs[1]);
			SysConfigRow["发贴间隔"]=int.Parse(inputs[2]);
			SysConfigRow["留言长度"]=int.Parse(inputs[3]);
			SysConfigRow["每页留言数"]=int.Parse(inputs[4]);
			new SysConfigSystem().UpDateSysConfig(SysConfigRow);
			Response.Redirect("view.aspx?refresh=setup");

		}

		private void Button2_Click(object sender, System.EventArgs e)
		{
			// For s12 and s14, index 1 is the choice Page_Load uses for a stored False and index 0
			// the one for True.
			s7.Text="#000000";
			s8.Text="#000000";
			s9.Text="#336600";
			s10.Text="#0099CC";
			s11.Text="#EEECF2";
			s12.SelectedIndex=1;
			s14.SelectedIndex=0;
			s15.Text="30";
			s16.Text="1024";
			s17.Text="5";
		}
		#endregion
	}
}
