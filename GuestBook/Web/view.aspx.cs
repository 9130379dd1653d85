/*
 * Guestbook listing page. On each first GET it reads colors, title and page size from the shared
 * configuration row, works out the page count, clamps the requested page and binds that slice of
 * entries. Under Global.CountLock it then handles a manager's delete link and updates the visitor
 * counters in the count file before writing it back. Postbacks do none of this.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using GuestBook.BusinessFacade;

namespace GuestBook.Web
{
	/// <summary>
	/// 留言浏览页面。
	/// </summary>
	public class View : PageBase
	{
        #region 定义控件
		protected System.Web.UI.WebControls.DataList DailyPickList;
        #endregion

		#region 输出色彩、绘制管理菜单、访问计数器、临时变量

		protected string color1;
		protected string color2;
		protected string color3;
		protected string color4;
		protected string color5;

		//留言本标题	
		protected string guestbookname;

		//一个页面记录数据集
		protected DataView moduleItemView;

		//当前页
		protected int CurrentPage;
		//一页最多显示记录数
		protected int PageMaxRecord;
		//总页数
		protected int SumPages;
		//管理员标志
		protected bool Manager;
		//检索留言的当前记录
		protected int CurrentRecord;
		#endregion

		#region 组件初始化

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Page.IsPostBack)
			{
				color1=SysConfigRow["标题"].ToString();
				color2=SysConfigRow["时间栏"].ToString();
				color3=SysConfigRow["留言内容"].ToString();
				color4=SysConfigRow["回复内容"].ToString();
				color5=SysConfigRow["表格前景"].ToString();
				guestbookname=SysConfigRow["名称"].ToString();
				CurrentRecord=0;
				PageMaxRecord=int.Parse(SysConfigRow["每页留言数"].ToString());
				// Example: 23 entries at 5 per page give Ceiling(4.6) = 5 pages, and page=9 is
				// clamped to 5 and loads from record 20. With no entries SumPages is 0, so the
				// clamps end at page 1 and start 0.
				SumPages=(int)(Math.Ceiling ((double)(new GuestBook.BusinessFacade.GuestBookSystem()).GetCount ()/ (double)PageMaxRecord));
                if (Request.QueryString["page"]==null)
					CurrentPage=1;
				else
                    if (GuestBook.Common.CommonFun.IsNumeric(Request.QueryString["page"].ToString()))
						CurrentPage=int.Parse(Request.QueryString["page"].ToString());
					else
						CurrentPage=1;

				if (CurrentPage>SumPages) CurrentPage=SumPages;
				if (CurrentPage<1) CurrentPage=1;
				loadGuestBook((CurrentPage-1)*PageMaxRecord,PageMaxRecord);   //显示分页浏览记录				

				//留言计数保存
				lock (Global.CountLock)
				{
				DataSet ds =new DataSet ();
				ds.ReadXml(Global.CountPath);
				Manager=false;
				if (Session["name"]!=null)
                    if(Session["name"].ToString()==SysConfigRow["站长"].ToString())
					{
						Manager=true;	//登陆了是管理员
						// One random 32-hex-digit key per session; delete links must send it back
						// as key.
						if (Session["delkey"]==null) Session["delkey"]=Guid.NewGuid().ToString("N");	//删除链接所带的本会话密钥

						// Deletion needs a manager session, a matching key and a numeric del. The
						// stored total in column 2 is then refreshed, and the redirect ends the
						// request before any visitor counting.
						if(Request.QueryString["del"]!=null && Request.QueryString["key"]==Session["delkey"].ToString())
                            if(GuestBook.Common.CommonFun.IsNumeric(Request.QueryString["del"].ToString()))
							{
								int tid =  int.Parse(Request.QueryString["del"].ToString());
					            new GuestBookSystem().DeleteByID(tid);
								ds.Tables[0].Rows[0][2]=new GuestBookSystem().GetCount ();//留言总数
								ds.AcceptChanges();
								ds.WriteXml(Global.CountPath);
								ds.Clear();
					            ds.Dispose();
								Response.Redirect("view.aspx?refresh="+tid.ToString());
							}
					}
				if (ds==null)
				{
					ds=new DataSet ();
					ds.ReadXml (Global.CountPath);  //重新读取//
				}
				HttpCookie mycookie ;
				// A request counts as a new visitor when the cookie is missing or its name value
				// is not guest; ModuleWrite also sets name=guest, so posters are not counted
				// again.
				bool isnull=false;                       //判断为重复刷新，不计数！
				mycookie = Request.Cookies["sqGuestBook"] ;
				if (mycookie==null) 
					isnull=true;
				else
                    if (mycookie["name"]!="guest") 
						isnull=true;

                // On a new day columns 0 and 1 are zeroed before any increment.
                if (DateTime.Parse(ds.Tables[0].Rows[0][4].ToString()).Date!=System.DateTime.Now.Date)
				{
					ds.Tables[0].Rows[0][0]=0;					  //今日
					ds.Tables[0].Rows[0][1]=0;					  //昨日
				}
				if (isnull==true)
				{
					mycookie = new HttpCookie("sqGuestBook") ;
					mycookie.Values.Add("name" ,"guest");
					Response.AppendCookie(mycookie);
					// New visitors add one to columns 1 and 3; column 4 is restamped on every
					// first load.
					ds.Tables[0].Rows[0][1]=int.Parse(ds.Tables[0].Rows[0][1].ToString())+1;
					ds.Tables[0].Rows[0][3]=int.Parse(ds.Tables[0].Rows[0][3].ToString())+1;
				}
				ds.Tables[0].Rows[0][4]=System.DateTime.Now;			  //统计时间
				ds.AcceptChanges();
				ds.WriteXml (Global.CountPath);
				ds.Clear();
				ds.Dispose();
				}
			}
		}
		#endregion

		#region 录入分页浏览记录

		public DataView ItemList
		{ 
			get { return moduleItemView; } 
		}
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

		//根据数据库检索方式：从位置srecord开始，每次取出mrecord项
		private bool loadGuestBook(int srecord,int mrecord)
		{
			moduleItemView = new GuestBook.BusinessFacade.GuestBookSystem().GetGuestBook(srecord,mrecord,-1);
			if (moduleItemView.Count>0)
			{  					
				// Binds the whole page, so markup expressions reading ItemList and the color
				// fields are evaluated only when at least one entry came back.
				this.DataBind();
				return true;
			}
			else
				return false;
		}		
	}
	}
