/*
 * Lists guestbook entries newest first, one page at a time, and lets a logged-in administrator
 * reply to or delete an entry. Page_Load builds a Jet connection from the DbPath app setting on
 * every request. On the first request it counts the rows so the pager knows the total, then
 * BindData loads only the current page into the repeater. Page changes rebind through the pager
 * event. The reply and delete handlers require Session["Admin"], which the login page sets. The
 * Format helpers build link HTML for the repeater, falling back to plain labels.
 */
using System;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Data.OleDb;
using Wuqi.Webdiyer;

namespace GuestBook
{
	/// <summary>
	/// WebForm1 的摘要说明。
	/// </summary>
	public class WebForm1 : System.Web.UI.Page
	{
		/// <summary>
		/// Created in Page_Load on every request, which runs before the postback event handlers
		/// that open it.
		/// </summary>
		private OleDbConnection conn;
		private OleDbCommand cmd;

		protected LinkButton lnkbtnRep, lnkbtnDel;
		protected AspNetPager pager;
		protected System.Web.UI.WebControls.Repeater rpt;


		private void Page_Load(object sender, System.EventArgs e)
		{
			// 在此处放置用户代码以初始化页面
			conn = new OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Server.MapPath(System.Configuration.ConfigurationSettings.AppSettings["DbPath"]));

			if(!Page.IsPostBack)
			{
				cmd = new OleDbCommand("select count(id) from guestbook", conn);

				conn.Open();

				// Counted only on the first request, not on postbacks.
				pager.RecordCount = (int)cmd.ExecuteScalar();

				conn.Close();

				BindData();
			}
		}

		private void BindData()
		{
			cmd = new OleDbCommand("select * from guestbook order by PostTime desc", conn);

			OleDbDataAdapter adapter = new OleDbDataAdapter(cmd);

			// Rows are fetched from offset PageSize*(CurrentPageIndex-1), so the index is 1-based:
			// with PageSize 10 and page 3, rows 21 to 30 are loaded.
			DataSet ds = new DataSet();

			/// 用 AspNetPager 控制分页显示的主要方法是：
			/// OleDbDataAdapter.Fill（DataSet, Start, Count, Table Name）
			/// 其中 Start 表示起点，Count 表示取多少条数据，这两个参数都应该由 AspNetPager 控件提供，pager.PageSize 表示每页显示记录数
			/// pager.CurrentPageIndex 表示当前索引
			adapter.Fill(ds, pager.PageSize*(pager.CurrentPageIndex-1), pager.PageSize, "guestbook");
			
			rpt.DataSource = ds.Tables["guestbook"];

			rpt.DataBind();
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
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{    
			pager.PageChanged += new Wuqi.Webdiyer.PageChangedEventHandler(pager_PageChanged);
			this.Load += new System.EventHandler(this.Page_Load);
		}

		private void pager_PageChanged(object src, PageChangedEventArgs e)
		{
			// Must be set before BindData, which reads it to compute the offset.
			pager.CurrentPageIndex = e.NewPageIndex;
			BindData();
		}

		#endregion

		public void lnkbtnRep_Click(object sender, System.Web.UI.WebControls.CommandEventArgs e)
		{
			if(Session["Admin"] == null)
			{
				Response.Redirect("showmsg.aspx?msg=只有管理员才有权限回复留言，如果您是管理员，请先登录。");
				return;
			}

			conn.Open();

			cmd = new OleDbCommand("select Reply from guestbook where ID = ?", conn);
			OleDbParameter idParam = new OleDbParameter("@ID", OleDbType.Integer);
			// CommandArgument carries the entry ID; a non-numeric value makes Convert.ToInt32
			// throw.
			idParam.Value = Convert.ToInt32(e.CommandArgument);
			cmd.Parameters.Add(idParam);
			OleDbDataReader reader = cmd.ExecuteReader();
            			
			reader.Read();

			// A reply counts as absent when it is DBNull, null or empty. Redirect with false does
			// not end the response, so the reader and connection are still closed below.
			if(reader.IsDBNull(0) || reader["Reply"] == null || (string)reader["Reply"] == string.Empty || (string)reader["Reply"] == "")		//意味着没有回复
				Response.Redirect("Reply.aspx?GuestID=" + e.CommandArgument, false);
			else
				Response.Redirect("showmsg.aspx?msg=该留言已经回复过了，请不要重复回复。", false);

			reader.Close();

			conn.Close();
		}

		public void lnkbtnDel_Click(object sender, System.Web.UI.WebControls.CommandEventArgs e)
		{
			if(Session["Admin"] == null)
			{
				Response.Redirect("showmsg.aspx?msg=只有管理员才有权限删除留言，如果您是管理员，请先登录。");
				return;
			}

			conn.Open();

			cmd = new OleDbCommand("delete from guestbook where ID = ?", conn);
			OleDbParameter idParam = new OleDbParameter("@ID", OleDbType.Integer);
			idParam.Value = Convert.ToInt32(e.CommandArgument);
			cmd.Parameters.Add(idParam);
			cmd.ExecuteNonQuery();
			conn.Close();

			BindData();

			Response.Redirect("showmsg.aspx?msg=留言删除成功。");
		}

		protected string FormatQQ(string QQ)
		{	if(QQ == null || QQ == string.Empty || QQ == "")
				return ("作者QQ");

			// The QQ value is URL-encoded into the query string, and then the whole URL is
			// HTML-encoded for the attribute.
			return("<A HREF=\"" + HttpUtility.HtmlEncode("http://search.tencent.com/cgi-bin/friend/user_show_info?ln=" + HttpUtility.UrlEncode(QQ)) + "\" target=_blank>作者QQ</a>");
		}

		protected string FormatEmail(string Email)
		{
			if(Email == null || Email == string.Empty || Email == "")
				return ("作者E-mail");

			return("<a href=\"mailto:" + HttpUtility.HtmlEncode(Email) + "\" target=_blank>作者E-mail</a>");
		}

		protected string FormatUrl(string Url)
		{

			if(Url == null || Url == string.Empty || Url == "")
				return ("作者主页");
			if(!Url.StartsWith("http://") && !Url.StartsWith("https://"))		//只链接网页地址
				return ("作者主页");

			return("<a href=\"" + HttpUtility.HtmlEncode(Url) + "\" target=_blank>作者主页</a>");
		}

	}
}
