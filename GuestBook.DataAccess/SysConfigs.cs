/*
 * Loads and saves the site settings kept in the 设置 table. GetSysConfigData fills a new
 * SysConfigData through the shared adapter with a select that has no Where clause, so every row of
 * 设置 is read. UpdateSysConfig builds its own command and connection on each call, copies the
 * values of the first row of the data set's 设置 table into sixteen parameters and runs an update
 * with no Where clause, so the same values go to every row. The constructor reads the
 * ConnectionString app setting, and after Dispose the adapter is null and GetSysConfigData throws
 * ObjectDisposedException.
 */
namespace GuestBook.DataAccess
{
	using System;
	using System.Data;
	using System.Data.OleDb;	
	using System.Configuration;
	using GuestBook.Common.Data;
	
	public class SysConfigs:IDisposable
	{
		public SysConfigs()
		{		
			if (dsCommand == null)
			{				
				dsCommand = new OleDbDataAdapter();
                
				// Renames Fill's default result table to 设置 so the loaded rows land under the name
				// callers index with.
				dsCommand.TableMappings.Add("Table","设置");
			}
			if (ConnectionString == null)
				ConnectionString = ConfigurationSettings.AppSettings["ConnectionString"].ToString();
			
		}
		public void Dispose()
		{			
			Dispose(true);
			GC.SuppressFinalize(true);
		}
		protected virtual void Dispose (bool disposing)
		{			
			// Managed objects are released only on the explicit Dispose path.
			if (!disposing) return;
			if(dsCommand !=null)
			{					
				if (dsCommand.SelectCommand !=null)
				{
					if(dsCommand.SelectCommand.Connection !=null)
						dsCommand.SelectCommand.Connection.Dispose();
					dsCommand.SelectCommand.Dispose();
				}
				dsCommand.Dispose();
				// A null adapter is the disposed marker checked by GetSysConfigData.
				dsCommand = null;
			}
		}
		/// <summary>
		/// These names match the placeholders in the update statement, but OleDb binds by position,
		/// so the order in which parameters are added decides which value lands in which column.
		/// </summary>
		public const string TITLE_PARM = "@标题";
		public const string TABLEC_PARM  = "@表格前景";
		public const string ANNOUNCEB_PARM    = "@发贴间隔";
		public const string NOTIC_PARM = "@公告";
		public const string REPLYC_PARM  = "@回复内容";
		public const string ANNOUNCEL_PARM = "@留言长度";
		public const string ANNOUNCEC_PARM = "@留言内容";
		public const string PAGEMAXR_PARM = "@每页留言数";
		public const string PASSWORD_PARM = "@密码";
		public const string NAME_PARM = "@名称";
		public const string TIMEC_PARM = "@时间栏";
		public const string HOMEPAGE_PARM = "@首页";
		public const string EMAIL_PARM = "@信箱";
		public const string ALLOWHTML_PARM = "@允许HTML";
		public const string SEEIP_PARM= "@允许查看IP";
		public const string MANAGER_PARM = "@站长";

        /// <summary>
        /// Shared adapter; GetSysConfigData assigns its select command before each Fill.
        /// </summary>
        private OleDbDataAdapter dsCommand = null;
        /// <summary>
        /// Commands are created on first use, each with its own connection, and then reused.
        /// </summary>
        private OleDbCommand loadCommand = null;        
        private OleDbCommand updateCommand = null;
		private string ConnectionString;
        
		private OleDbCommand GetLoadCommand()
		{
			if (loadCommand == null)
			{
				String selectSQL;
				selectSQL="Select " + 
					"标题,表格前景,发贴间隔,公告,回复内容,留言长度,留言内容,"+
					"每页留言数,密码,名称,时间栏,首页,信箱,允许HTML,允许查看IP,站长 "+
					"From 设置";
				
				// Fill opens this connection when it is closed and closes it again after reading.
				loadCommand = new OleDbCommand(selectSQL,new OleDbConnection(ConnectionString));
				loadCommand.CommandType = CommandType.Text;			
			}
			return loadCommand;
		}
		
		/// <summary>
		/// Builds once a command with the same statement, parameter order, types and column
		/// mappings as the one UpdateSysConfig creates on each call.
		/// </summary>
		private OleDbCommand GetUpdateCommand()
		{			
			if (updateCommand == null)
			{
				String updateSQL;
				// There is no Where clause, so every row of 设置 receives these values.
				updateSQL="Update 设置 "+
					"Set 标题=@标题,表格前景=@表格前景,发贴间隔=@发贴间隔,公告=@公告,回复内容=@回复内容, "+
					"留言长度=@留言长度,留言内容=@留言内容,每页留言数=@每页留言数,密码=@密码,名称=@名称, "+
					"时间栏=@时间栏,首页=@首页,信箱=@信箱,允许HTML=@允许HTML,允许查看IP=@允许查看IP,站长=@站长";
				updateCommand = new OleDbCommand(updateSQL,new OleDbConnection(ConnectionString));
				updateCommand.CommandType = CommandType.Text;
				updateCommand.Parameters.Add(new OleDbParameter(TITLE_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(TABLEC_PARM,OleDbType.Char));
				// 发贴间隔, 留言长度 and 每页留言数 are typed Integer and the two 允许 columns Boolean; all other
				// settings are Char.
				updateCommand.Parameters.Add(new OleDbParameter(ANNOUNCEB_PARM,OleDbType.Integer));
				updateCommand.Parameters.Add(new OleDbParameter(NOTIC_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(REPLYC_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(ANNOUNCEL_PARM,OleDbType.Integer));
				updateCommand.Parameters.Add(new OleDbParameter(ANNOUNCEC_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(PAGEMAXR_PARM,OleDbType.Integer));
				updateCommand.Parameters.Add(new OleDbParameter(PASSWORD_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(NAME_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(TIMEC_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(HOMEPAGE_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(EMAIL_PARM,OleDbType.Char));
				updateCommand.Parameters.Add(new OleDbParameter(ALLOWHTML_PARM,OleDbType.Boolean));
				updateCommand.Parameters.Add(new OleDbParameter(SEEIP_PARM,OleDbType.Boolean));
				updateCommand.Parameters.Add(new OleDbParameter(MANAGER_PARM,OleDbType.Char));
				updateCommand.Parameters[TITLE_PARM].SourceColumn= "标题";
				updateCommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
				updateCommand.Parameters[ANNOUNCEB_PARM].SourceColumn =  "发贴间隔";  
				updateCommand.Parameters[NOTIC_PARM].SourceColumn= "公告";
				updateCommand.Parameters[REPLYC_PARM].SourceColumn= "回复内容";
				updateCommand.Parameters[ANNOUNCEL_PARM].SourceColumn= "留言长度"; 
				updateCommand.Parameters[ANNOUNCEC_PARM].SourceColumn= "留言内容";
				updateCommand.Parameters[PAGEMAXR_PARM].SourceColumn= "每页留言数";
				updateCommand.Parameters[PASSWORD_PARM].SourceColumn= "密码";
				updateCommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
				updateCommand.Parameters[NAME_PARM].SourceColumn= "名称";
				updateCommand.Parameters[TIMEC_PARM].SourceColumn= "时间栏";
				updateCommand.Parameters[HOMEPAGE_PARM].SourceColumn= "首页";
				updateCommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
				updateCommand.Parameters[EMAIL_PARM].SourceColumn= "信箱";
				updateCommand.Parameters[ALLOWHTML_PARM].SourceColumn= "允许HTML";
				updateCommand.Parameters[SEEIP_PARM].SourceColumn=  "允许查看IP";
				updateCommand.Parameters[MANAGER_PARM].SourceColumn= "站长";
			}
			return updateCommand;
		}
		/// <summary>
		/// Returns a new SysConfigData on every call; if 设置 holds no rows, the table comes back
		/// empty.
		/// </summary>
		public SysConfigData GetSysConfigData()
		{			
			if (dsCommand == null)throw new ObjectDisposedException(this.GetType().FullName);
			SysConfigData sysconfig = new SysConfigData();
			dsCommand.SelectCommand = GetLoadCommand();
			dsCommand.Fill(sysconfig,"设置");			
			return sysconfig;
		}

		/// <summary>
		/// Needs a data set whose 设置 table has at least one row, since Rows[0] throws
		/// IndexOutOfRangeException on an empty table. Only the first row is read. Returns true
		/// whenever it finishes; a database failure surfaces as an exception from Open or
		/// ExecuteNonQuery.
		/// </summary>
		public  bool UpdateSysConfig(SysConfigData  sysconfig)
		{										
			string updateSQL;
			updateSQL="Update 设置 "+
					"Set 标题=@标题,表格前景=@表格前景,发贴间隔=@发贴间隔,公告=@公告,回复内容=@回复内容, "+
					"留言长度=@留言长度,留言内容=@留言内容,每页留言数=@每页留言数,密码=@密码,名称=@名称, "+
					"时间栏=@时间栏,首页=@首页,信箱=@信箱,允许HTML=@允许HTML,允许查看IP=@允许查看IP,站长=@站长";
			OleDbConnection conn = new OleDbConnection(ConnectionString);
			OleDbCommand mycommand = new OleDbCommand(updateSQL,conn);				
			// Added in the order of the sixteen placeholders in the Set list; moving one line
			// would shift every later value into the wrong column.
			mycommand.Parameters.Add(new OleDbParameter(TITLE_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(TABLEC_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(ANNOUNCEB_PARM,OleDbType.Integer));
			mycommand.Parameters.Add(new OleDbParameter(NOTIC_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(REPLYC_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(ANNOUNCEL_PARM,OleDbType.Integer));
			mycommand.Parameters.Add(new OleDbParameter(ANNOUNCEC_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(PAGEMAXR_PARM,OleDbType.Integer));
			mycommand.Parameters.Add(new OleDbParameter(PASSWORD_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(NAME_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(TIMEC_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(HOMEPAGE_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(EMAIL_PARM,OleDbType.Char));
			mycommand.Parameters.Add(new OleDbParameter(ALLOWHTML_PARM,OleDbType.Boolean));
			mycommand.Parameters.Add(new OleDbParameter(SEEIP_PARM,OleDbType.Boolean));
			mycommand.Parameters.Add(new OleDbParameter(MANAGER_PARM,OleDbType.Char));

			// The values below are set directly on the parameters, so these SourceColumn mappings
			// come into play only if the command is passed to a data adapter.
			mycommand.Parameters[TITLE_PARM].SourceColumn= "标题";
			mycommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
			mycommand.Parameters[ANNOUNCEB_PARM].SourceColumn =  "发贴间隔";  
			mycommand.Parameters[NOTIC_PARM].SourceColumn= "公告";
			mycommand.Parameters[REPLYC_PARM].SourceColumn= "回复内容";
			mycommand.Parameters[ANNOUNCEL_PARM].SourceColumn= "留言长度"; 
			mycommand.Parameters[ANNOUNCEC_PARM].SourceColumn= "留言内容";
			mycommand.Parameters[PAGEMAXR_PARM].SourceColumn= "每页留言数";
			mycommand.Parameters[PASSWORD_PARM].SourceColumn= "密码";
			mycommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
			mycommand.Parameters[NAME_PARM].SourceColumn= "名称";
			mycommand.Parameters[TIMEC_PARM].SourceColumn= "时间栏";
			mycommand.Parameters[HOMEPAGE_PARM].SourceColumn= "首页";
			mycommand.Parameters[TABLEC_PARM].SourceColumn= "表格前景";
			mycommand.Parameters[EMAIL_PARM].SourceColumn= "信箱";
			mycommand.Parameters[ALLOWHTML_PARM].SourceColumn= "允许HTML";
			mycommand.Parameters[SEEIP_PARM].SourceColumn=  "允许查看IP";
			mycommand.Parameters[MANAGER_PARM].SourceColumn= "站长";
			
			// Every value is passed as text, including the Integer and Boolean ones, and the
			// provider converts it to the parameter's OleDbType when the command runs; for
			// example, a 每页留言数 of 10 is sent as "10" and a true flag as "True". A DBNull cell
			// becomes an empty string.
			mycommand.Parameters[TITLE_PARM].Value=sysconfig.Tables["设置"].Rows[0]["标题"].ToString();
			mycommand.Parameters[TABLEC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["表格前景"].ToString();
			mycommand.Parameters[ANNOUNCEB_PARM].Value=sysconfig.Tables["设置"].Rows[0]["发贴间隔"].ToString();
			mycommand.Parameters[NOTIC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["公告"].ToString();
			mycommand.Parameters[REPLYC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["回复内容"].ToString();
			mycommand.Parameters[ANNOUNCEL_PARM].Value=sysconfig.Tables["设置"].Rows[0]["留言长度"].ToString();
			mycommand.Parameters[ANNOUNCEC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["留言内容"].ToString();
			
			mycommand.Parameters[PAGEMAXR_PARM].Value =sysconfig.Tables["设置"].Rows[0]["每页留言数"].ToString();
			mycommand.Parameters[PASSWORD_PARM].Value=sysconfig.Tables["设置"].Rows[0]["密码"].ToString();
			mycommand.Parameters[TABLEC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["表格前景"].ToString();
			mycommand.Parameters[NAME_PARM].Value=sysconfig.Tables["设置"].Rows[0]["名称"].ToString();
			mycommand.Parameters[TIMEC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["时间栏"].ToString();
			mycommand.Parameters[HOMEPAGE_PARM].Value=sysconfig.Tables["设置"].Rows[0]["首页"].ToString();
			mycommand.Parameters[TABLEC_PARM].Value=sysconfig.Tables["设置"].Rows[0]["表格前景"].ToString();
			mycommand.Parameters[EMAIL_PARM].Value=sysconfig.Tables["设置"].Rows[0]["信箱"].ToString();
			mycommand.Parameters[ALLOWHTML_PARM].Value=sysconfig.Tables["设置"].Rows[0]["允许HTML"].ToString();
			mycommand.Parameters[SEEIP_PARM].Value=sysconfig.Tables["设置"].Rows[0]["允许查看IP"].ToString();
			mycommand.Parameters[MANAGER_PARM].Value=sysconfig.Tables["设置"].Rows[0]["站长"].ToString();
						
			// The command is run directly rather than through an adapter, so the connection has to
			// be opened here.
			mycommand.Connection.Open();
			try
			{
			// Updates every row of 设置; if the table has no rows, nothing changes.
			mycommand.ExecuteNonQuery();
			}
			finally
			{
			mycommand.Connection.Close();			
			}
			mycommand.Dispose();
			// conn is the same object as mycommand.Connection and is already closed; calling Close
			// on a closed connection does nothing.
			conn.Close();			
			conn.Dispose();
			return true;
		}
	}
}
