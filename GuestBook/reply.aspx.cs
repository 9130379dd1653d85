/*
 * The root site's reply page. A session without Admin is sent to showmsg.aspx. btnReply wraps the
 * typed reply in red heading HTML naming the configured Username and stores it in the Reply column
 * of the guestbook row whose ID is the query's GuestID, on the Jet database at the DbPath setting.
 */
using System;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Data.OleDb;

namespace GuestBook
{
	/// <summary>
	/// reply 的摘要说明。
	/// </summary>
	public class reply : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Button btnReply;
		protected System.Web.UI.WebControls.TextBox txtReply;
		protected System.Web.UI.HtmlControls.HtmlForm Form1;
		protected System.Web.UI.WebControls.RequiredFieldValidator rfvtxtReply;
		protected System.Web.UI.WebControls.Button btnBack;

		private OleDbConnection conn;
		private OleDbCommand cmd;

		private void Page_Load(object sender, System.EventArgs e)
		{
			// 在此处放置用户代码以初始化页面
			if(Session["Admin"] == null)
			{
				Response.Redirect("showmsg.aspx?msg=您没有权限查看此页，如果您是管理员，请先登录。");
			}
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
			this.btnReply.Click += new System.EventHandler(this.btnReply_Click);
			this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion

		private void btnReply_Click(object sender, System.EventArgs e)
		{
            conn = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Server.MapPath(System.Configuration.ConfigurationSettings.AppSettings["DbPath"]));
			string GuestID = Request.QueryString["GuestID"];
			string ReplyText = "<p><font color=#FF0000>管理员(" + System.Configuration.ConfigurationSettings.AppSettings["Username"] + ")的回复:</font><br><br>" + txtReply.Text + "<font color=#333399></font></p>";
			string SqlCommand = "update guestbook set Reply = ? where ID = ?";
			
			conn.Open();
			try
			{
			// OleDb binds the ? placeholders by position, not by name, so @Reply must be added
			// before @ID to match their order in the update.
			cmd = new OleDbCommand(SqlCommand, conn);
			cmd.Parameters.Add(new OleDbParameter("@Reply", ReplyText));
			OleDbParameter idParam = new OleDbParameter("@ID", OleDbType.Integer);
			// A missing GuestID converts to 0 and updates no row; a non-numeric one throws
			// FormatException, and the finally still closes the connection.
			idParam.Value = Convert.ToInt32(GuestID);
			cmd.Parameters.Add(idParam);
			cmd.ExecuteNonQuery();
			}
			finally
			{
			conn.Close();
			}

			Response.Redirect("showmsg.aspx?msg=留言回复成功。");
		}

		private void btnBack_Click(object sender, System.EventArgs e)
		{
			Response.Redirect("default.aspx");
		}
	}
}
