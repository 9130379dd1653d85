/*
 * User control for writing an entry. The first load lists face file names in the drop-down and
 * picks up to eight emoticon names from images\emot at a random start. Saving checks a
 * cookie-based posting gap, turns failed checks into error codes for info.aspx, trims and pads
 * values, stores the entry through GuestBookSystem, updates the count file under Global.CountLock,
 * stamps the cookie and redirects to view.aspx.
 */
using System;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using GuestBook.Common;
using GuestBook.Common.Data;
using GuestBook.BusinessFacade;

namespace GuestBook.Web
{
	/// <summary>
	///		ModuleWrite 的摘要说明。
	/// </summary>
	public class WriteModule : ModuleBase
	{
		#region 定义控件
        protected System.Web.UI.WebControls.TextBox name;
		protected System.Web.UI.WebControls.RadioButton gg;
		protected System.Web.UI.WebControls.RadioButton mm;
		protected System.Web.UI.WebControls.TextBox email;
		protected System.Web.UI.WebControls.TextBox qq;
		protected System.Web.UI.WebControls.TextBox homepage;
		protected System.Web.UI.WebControls.TextBox title;
		protected System.Web.UI.WebControls.DropDownList face;
		protected System.Web.UI.WebControls.Button btnSave;
        protected System.Web.UI.WebControls.TextBox thetext;
		protected System.Web.UI.WebControls.Repeater emotrpt;
		#endregion

		protected string color1;
		protected string[] emots;

		private void Page_Load(object sender, System.EventArgs e)
		{
			if (!Page.IsPostBack)     //保证页面只初始化一次
			{
				//表格前景
				color1=SysConfigRow["表格前景"].ToString();
				
				//初始化表情下拉列表
				string[] names;
                names=Directory.GetFiles(Server.MapPath("face\\"));
				int i;
				for(i=0;i<names.Length;i++)
					names[i]=names[i].Replace(Server.MapPath("face\\"),"");
				face.DataSource=names;
				face.DataBind();

				//输出表情清单
				Random ro =new Random(); 
				names=Directory.GetFiles(Server.MapPath("images\\emot\\"));
				for(i=0;i<names.Length;i++)
					names[i]=names[i].Replace(Server.MapPath("images\\emot\\"),"");
				
				// Random.Next(0, n) gives 0 to n-1, or 0 when n is 0. A start within eight of the
				// end moves back eight: with 20 files s = 15 becomes 7, showing names 7 to 14;
				// with 5 files s becomes 0 and slots 5 to 7 stay null.
				int s=ro.Next(0,names.Length);  //随机读取表情
				if (s>names.Length-8)
					s=Math.Max(0,s-8);

				if (emots==null)
					emots=new string[8];
				for(i=0;i<8 && i+s<names.Length;i++)
					emots[i]=names[i+s];
			}
		}

		#region Web Form 设计器生成的代码
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
		private void InitializeComponent()
		{    
			this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
			this.Load += new System.EventHandler(Page_Load);
		}
		#endregion

		#region btnSave_Click
		private void btnSave_Click(object sender, System.EventArgs e)
		{   
			//验证用户控件
			if(Page.IsValid)									//验证成功后
			{

				#region 防止恶意留言验证
				string postTime ="";
				int interval;
				HttpCookie mycookie = Request.Cookies["sqGuestBook"];
				if (mycookie!=null && mycookie.Values["PostTime"]!=null)
					postTime = mycookie.Values["PostTime"].ToString();
				if (postTime !="") 
				{
					// Seconds since the cookie's PostTime; with a configured gap of 30, a post 12
					// seconds after the previous one redirects to info.aspx?ID=6, and
					// Response.Redirect ends the request so nothing below runs.
					interval =(int)(System.DateTime.Now-System.DateTime.Parse(postTime)).TotalSeconds;
					if (interval<int.Parse(ModuleBase.SysConfigRow["发贴间隔"].ToString()))
						Response.Redirect("info.aspx?ID=6,");
				}
				#endregion

				#region 格式验证
				bool isErr=false;
				string ErrType="";
				//取值
				string tbxName, tbxEmail, tbxQQ,tbxHomePage ,tbxTitle,tbxText; 
				string faceName;
				tbxName = Server.HtmlEncode(name.Text.Trim());
				tbxEmail = Server.HtmlEncode(email.Text.Trim());
				tbxQQ = qq.Text.Trim();
				tbxHomePage = Server.HtmlEncode(homepage.Text.Trim());
				tbxTitle = Server.HtmlEncode(title.Text.Trim());
				// The body comes from the posted form field named Content, not from the thetext
				// control, and is not encoded at this point.
				tbxText = Request.Form["Content"];
				faceName = Server.HtmlEncode(face.SelectedItem.Value.Trim());

				//验证是否是非法用户
				if (tbxName.Length<1)
				{
					isErr=true;
					// Codes accumulate as a comma list, so an empty name plus a bad QQ redirects
					// to info.aspx?ID=1,5,.
					ErrType+="1,";
				}
				else
				{
					// Gives the session entry a value so the comparison below never calls ToString
					// on null.
					if (Session["name"]==null) Session["name"]="";
                    if(Session["name"].ToString()!=ModuleBase.SysConfigRow["站长"].ToString())
                    {
					    // Only a session already holding the manager name may post under that
					    // name; anyone else gets code 3.
					    if (tbxName==ModuleBase.SysConfigRow["站长"].ToString())
					    {
						    isErr=true;
						    ErrType+="3,";
					    }
                    }
				}

				if (tbxText.Length<1)
				{
					isErr=true;
					ErrType+="2,";
				}
				
				if (tbxEmail.Length>0)
				{
					// The encoded address is rejected when it starts with @ or a dot, or is
					// shorter than seven characters.
					if((tbxEmail.IndexOf("@")==0||
						tbxEmail.IndexOf(".")==0) ||
                        tbxEmail.Length<7)
					{
						isErr=true;
						ErrType+="4,";
					}
				}

				if (tbxQQ.Length>0)
				{
					if(tbxQQ.Length<5 || (!CommonFun.IsNumeric(tbxQQ)))
					{
						isErr=true;
						ErrType+="5,";
					}
				}

				if (isErr==true)			
					Response.Redirect("info.aspx?ID="+ErrType);
				#endregion

				#region 数据整理
				//判断是否允许HTML
				if (ModuleBase.SysConfigRow["允许HTML"].ToString()=="False")
					tbxText= Server.HtmlEncode(tbxText);
				//获得性别
				string tbxSex;
				if (mm.Checked)
					tbxSex="美女";
				else													
					tbxSex="帅哥";
				//检验值长度
				if(tbxName.Length>20) tbxName=tbxName.Substring(0,20);
				// Empty optional fields get placeholder text; every length here counts the
				// HTML-encoded form, so an & in a value uses five characters of its limit.
				if(tbxEmail.Length<1) tbxEmail="(保密)";
				if(tbxEmail.Length>50) tbxEmail=tbxEmail.Substring(0,50);
				if(tbxQQ.Length<1) tbxQQ="(保密)";
				if(tbxQQ.Length>15) tbxQQ=tbxQQ.Substring(0,15);
				if(tbxHomePage.Length<1)tbxHomePage="(保密)";
				if(tbxHomePage.Length>100)tbxHomePage=tbxHomePage.Substring(0,100);
				if(tbxTitle.Length<1) tbxTitle="(无标题)";
				if(tbxTitle.Length>40)tbxTitle=tbxTitle.Substring(0,40);
				if(faceName.Length>50) faceName=faceName.Substring(0,50);
				//为富文本编辑器做的过滤修改=====
				tbxText = tbxText.Trim();
				// The padding adds twelve characters per side before the configured length cut, so
				// with a limit of 1024 a 1010-character body becomes 1034 and is cut to 1024,
				// dropping the trailing padding.
				tbxText = "&nbsp;&nbsp;"+tbxText+"&nbsp;&nbsp;";		//为让XML标记和留言首尾分开，加两个空格
				//====================================
				if (tbxText.Length>int.Parse(ModuleBase.SysConfigRow["留言长度"].ToString()))
					tbxText=tbxText.Substring(0,int.Parse(ModuleBase.SysConfigRow["留言长度"].ToString()));
				#endregion

                new GuestBookSystem().CreateGuestBook(
					Request.ServerVariables["REMOTE_ADDR"],tbxQQ,
					tbxTitle,"",tbxText,faceName,tbxEmail,tbxSex,tbxHomePage,tbxName);

				#region 写留言计数数据
				// view.aspx takes the same lock, so their read-modify-write steps on the count
				// file do not interleave. Column 4 holds the last update time; column 0 grows by
				// one on the same day and restarts at 1 on a new day; column 2 is refreshed from
				// the stored total.
				lock (Global.CountLock)
				{
				DataSet ds =new DataSet ();
				ds.ReadXml(Global.CountPath);
				DateTime d;
				d=DateTime.Parse(ds.Tables[0].Rows[0][4].ToString());			
				if (d.Date==System.DateTime.Now.Date)
					ds.Tables[0].Rows[0][0]=int.Parse(ds.Tables[0].Rows[0][0].ToString())+1;
				else													//否则之前为"昨日"的值清空
					ds.Tables[0].Rows[0][0]=1;
				ds.Tables[0].Rows[0][2]=new GuestBookSystem().GetCount();//留言总数
				ds.Tables[0].Rows[0][4]=System.DateTime.Now;			  //统计时间
				ds.AcceptChanges();
				ds.WriteXml(Global.CountPath);
				ds.Dispose();
				}
				#endregion

				#region 设置防刷新Cookies
				// A fresh cookie replaces the old one, carrying the post time checked above and
				// name=guest, which view.aspx treats as an already counted visitor.
				mycookie = new HttpCookie("sqGuestBook") ;
				mycookie.Values.Add("PostTime" ,System.DateTime.Now.ToString());
				mycookie.Values.Add("name" ,"guest");
				Response.AppendCookie(mycookie);
				#endregion

				Response.Redirect("view.aspx?refresh="+tbxName+tbxTitle+System.DateTime.Now);
			}
		}
		#endregion

    }
}
