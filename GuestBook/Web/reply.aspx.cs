/*
 * A reply page for one message that only the manager may use: Page_Load turns away anyone whose
 * session name is not the 站长 setting, on postbacks too, so a reply posted by a guest never reaches
 * the click handler. On first load it reads the message named by the query's id and picks up to
 * eight emoticon file names from images/emot. Button1 writes the reply through GuestBookSystem and
 * returns to view.aspx, keeping the page number from the query.
 */
using System;
using System.Data;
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
	///		Reply 的摘要说明。
	/// </summary>
	public class Reply : PageBase
	{
		#region 定义控件

		protected System.Web.UI.WebControls.Label LB;
        protected System.Web.UI.WebControls.TextBox TB;
		protected System.Web.UI.WebControls.Button Button1;
		protected System.Web.UI.WebControls.Button Button2;
		#endregion

		protected System.Data.DataView moduleItemView;
		protected string color1;
		protected string guestbookname;

        /// <summary>
        /// -1 means the query had no all-digit id, and then GetGuestBook and the reply both do
        /// nothing.
        /// </summary>
        int id;
		protected string[] emots;
		protected string replytext;

		#region 窗体装载
		private void Page_Load(object sender, System.EventArgs e)
		{
			id=-1; 
            if (Request.QueryString["id"]!=null)
                if (CommonFun.IsNumeric (Request.QueryString["id"].ToString()) )
					id=int.Parse(Request.QueryString["id"].ToString());
			//用户合法性验证，回发时也要验证
			if (Session["name"]==null)
			{ 
				Session["name"]="";
				Response.Redirect("view.aspx");
			}
            if(Session["name"].ToString()!=SysConfigRow["站长"].ToString())
				Response.Redirect("view.aspx");
			if (!Page.IsPostBack)								
			{

				//表格前景
				color1=SysConfigRow["表格前景"].ToString();

				//留言本标题名称文字
				guestbookname=SysConfigRow["名称"].ToString();

				GetGuestBook();
				//
				//以下输出表情
				//
				Random ro =new Random (); 
				int s;
				string[] names=System.IO.Directory.GetFiles (Server.MapPath("images\\emot\\"));
				for(int i=0;i<names.Length;i++)
					names[i]=names[i].Replace(Server.MapPath("images\\emot\\"),"");
				
				// A start near the end is moved back eight so that a full row fits. With 20 files,
				// s = 15 becomes 7 and shows files 7 to 14; with fewer than eight files, s always
				// becomes 0.
				s=ro.Next(0,names.Length);  //随机读取
				if (s>names.Length-8)
					s=Math.Max(0,s-8);

				if (emots==null)
					emots=new string[8];
				for(int i=0;i<8 && i+s<names.Length;i++)
					emots[i]=names[i+s];
			}
		}
		#endregion

		#region 权限验证、获取留言信息、密码验证
		private void GetGuestBook()
		{
			if(id!=-1)
			{   
                moduleItemView=new GuestBookSystem().GetGuestBook(0,1,id);
				if (moduleItemView.Count==0) Response.Redirect("view.aspx");
				this.LB.Text=CommonFun.SqBCode(moduleItemView[0].Row["内容"].ToString());
				replytext=moduleItemView[0].Row["回复"].ToString();
			}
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
		private void InitializeComponent()
		{    
			this.Button1.Click += new System.EventHandler(this.Button1_Click);
			this.Button2.Click += new System.EventHandler(this.Button2_Click);
			this.Load += new System.EventHandler(Page_Load);
		}
		#endregion
				
		#region 提交留言管理员回复
		//写留言回复
		private void Button1_Click(object sender, System.EventArgs e)
		{
			if (this.Page.IsValid)
			{
                if(id!=-1)
				{
					GuestBookData gbDB = new GuestBookData();
					DataRow dr =gbDB.Tables["留言"].NewRow();
					replytext=Request.Form["TB"];
					if (replytext.Length<1) replytext="欢迎你在这里留言！";
					dr["回复"]=replytext;
					gbDB.Tables["留言"].Rows.Add(dr);
					gbDB.AcceptChanges();
				                	
					// The row was accepted while ID was still empty, so setting ID now leaves it
					// Modified, holding only ID and 回复. DataTests builds a reply the same way.
					dr["ID"]=id;
						new GuestBookSystem().ReplyGuestBook(gbDB);
					gbDB.Dispose();
				}
			}

			int pageIndex;
			pageIndex=-1;
            if (Request.QueryString["page"] !=null)
                if(CommonFun.IsNumeric(Request.QueryString["page"].ToString()))
					    pageIndex=int.Parse(Request.QueryString["page"].ToString());
			// Without an all-digit page in the query, the manager goes back to view.aspx with no
			// page given.
			if (pageIndex==-1) 
				Response.Redirect("view.aspx");
			else
                Response.Redirect("view.aspx?page="+pageIndex.ToString());
			
		}
		#endregion

		private void Button2_Click(object sender, System.EventArgs e)
		{
			GetGuestBook();
		}
	}
}
