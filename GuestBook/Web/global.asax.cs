/*
 * Application class that prepares shared state at the start of every request. It stamps the start
 * time, resolves the count file path once, rewrites Web.config with an OLE DB connection string
 * pointing at DATA\data.aspx when the ConnectionString setting is empty, and loads the
 * configuration row once. Pages and controls read these static fields directly.
 */
using System;
using System.Configuration;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using GuestBook.BusinessFacade;

namespace GuestBook.Web
{
	/// <summary>
	/// Summary description for Global.
	/// </summary>
	public class Global : System.Web.HttpApplication
	{
        #region 属性
		/// <summary>
		/// Thread-static, so requests running at the same time on different threads keep separate
		/// start times; the footer control reads it to report elapsed time.
		/// </summary>
		[ThreadStatic] public static DateTime dStart;			//每个请求线程各自的开始时间
		public static string CountPath;						//Xml文件的绝对路径
		public static readonly object CountLock=new object();	//同一时刻只有一个请求读写计数文件

		//系统配置行存入应用程序状态变量中
		static public DataRowView SysConfigRow;				//系统配置信息
		#endregion

		private System.ComponentModel.IContainer components = null;

        #region 事件处理
		public Global()
		{
			InitializeComponent();
		}	
		
		protected void Application_Start(Object sender, EventArgs e)
		{

		}
		
		protected void Session_Start(Object sender, EventArgs e)
		{

		}

		protected void Application_BeginRequest(Object sender, EventArgs e)
		{
			dStart=System.DateTime.Now;
			if (CountPath==null)
				CountPath=Server.MapPath("data/count.xml");
			if (ConfigurationSettings.AppSettings["ConnectionString"].ToString()=="")
			{
				//如果这一项被否决，用自定义的
				DataSet ds=new DataSet();
				ds.ReadXml(Server.MapPath("Web.config"));
				// Web.config is read as a DataSet, and the second column of the first row of its
				// second table receives the connection string.
				ds.Tables[1].Rows[0][1]="Provider=Microsoft.Jet.OLEDB.4.0;Data Source="+
										Server.MapPath("DATA\\data.aspx")+
										";Persist Security Info=False";
				ds.AcceptChanges();
				ds.WriteXml(Server.MapPath("Web.config"));
				ds.Clear();
                ds.Dispose();
			}

			//将系统配置表指向Global类静态属性
			if (SysConfigRow==null) SysConfigRow =(new SysConfigSystem()).GetSysConfig()[0];
		}

		protected void Application_EndRequest(Object sender, EventArgs e)
		{
			
		}

		protected void Application_AuthenticateRequest(Object sender, EventArgs e)
		{

		}

		protected void Application_Error(Object sender, EventArgs e)
		{

		}

		protected void Session_End(Object sender, EventArgs e)
		{

		}

		protected void Application_End(Object sender, EventArgs e)
		{

		}
		#endregion

		#region Web 窗体设计器生成的代码
		/// <summary>
		/// 设计器支持所需的方法 - 不要使用代码编辑器修改
		/// 此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{    
			this.components = new System.ComponentModel.Container();
		}
		#endregion
	}
}
