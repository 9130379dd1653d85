/*
 * Reads, adds, answers, counts and deletes guest book messages in the 留言 table. One
 * OleDbDataAdapter, whose default table is mapped to 留言, is shared by the three data-set methods:
 * GetGuestBookData attaches the select command and fills a page of rows, and InsertGuestBook and
 * ReplyGuestBook attach the insert or update command and write pending rows of a GuestBookData
 * back. GetCount and DeleteByID bypass the adapter and open their own short-lived connection. Once
 * Dispose has run, the adapter is null and the adapter-based methods throw
 * ObjectDisposedException.
 */
namespace GuestBook.DataAccess
{
	using System;
	using System.Data;
	using System.Data.OleDb;
	using System.Configuration;
	using GuestBook.Common.Data;
	
	public class GuestBooks:IDisposable
	{
		public GuestBooks()
		{
			if (dsCommand == null)
			{				
				dsCommand = new OleDbDataAdapter();
                
				// Fill calls its first result table "Table"; this mapping renames it 留言, the name
				// the update and fill calls below pass.
				dsCommand.TableMappings.Add("Table","留言");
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
				// Setting the adapter to null is what makes later data-set calls throw
				// ObjectDisposedException.
				dsCommand = null;
			}
		}
		public const string ID_PARM  = "@ID";
		public const string IP_PARM   = "@IP";
		public const string QQ_PARM    = "@QQ";
		public const string TITLE_PARM = "@标题";
		public const string REPLY_PARM = "@回复";
		public const string CONTENT_PARM = "@内容";
		public const string TIME_PARM = "@时间";
		public const string FACE_PARM = "@头像";
		public const string EMAIL_PARM= "@信箱";
		public const string SEX_PARM = "@性别";
		public const string HOMEPAGE_PARM = "@主页";
		public const string AUTHOR_PARM = "@作者";

        /// <summary>
        /// Shared adapter; each public method reassigns the command property it needs before
        /// calling Fill or Update.
        /// </summary>
        private OleDbDataAdapter dsCommand = null;
		/// <summary>
		/// Each command is created on first use with its own connection, then kept on the object
		/// and reused; the load command is made anew when the id it reads (loadId) changes.
		/// </summary>
		private OleDbCommand loadCommand = null;
		private int loadId;
       	private OleDbCommand insertCommand = null;
		private OleDbCommand updateCommand = null;
		private string ConnectionString;
        
		private OleDbCommand GetLoadCommand(int id)
		{			
			if (loadCommand == null || id != loadId)
			{
				loadId = id;
				String selectSQL;
				selectSQL = "Select " + 
					"ID,IP,QQ,标题,回复,内容,时间,头像,信箱,性别,主页,作者 "+
					"From 留言 Order by ID Desc";
				// An id above -1 narrows the query to the row with that ID; -1 reads every
				// message, highest ID first.
				if(id>-1)
				{
					selectSQL = "Select " + 
						"ID,IP,QQ,标题,回复,内容,时间,头像,信箱,性别,主页,作者 "+
						"From 留言 "+
						"Where ID="+id.ToString();
				}
				loadCommand = new OleDbCommand(selectSQL,new OleDbConnection(ConnectionString));
				loadCommand.CommandType = CommandType.Text;			
			}
			return loadCommand;
		}
		private OleDbCommand GetInsertCommand()
		{			
			if (insertCommand == null)
			{
				String insertSQL;
				insertSQL = "Insert into 留言(IP,QQ,标题,回复,内容,头像,信箱,性别,主页,作者) "+
					" Values(@IP,@QQ,@标题,@回复,@内容,@头像,@信箱,@性别,@主页,@作者)";
				// The adapter opens this connection for Update when it is closed and closes it
				// again afterwards.
				insertCommand = new OleDbCommand(insertSQL,new OleDbConnection(ConnectionString));
				insertCommand.CommandType = CommandType.Text;
				// OleDb binds parameters by position, not by name, so they are added in the same
				// order as the placeholders in the Values list.
				insertCommand.Parameters.Add(new OleDbParameter(IP_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(QQ_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(TITLE_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(REPLY_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(CONTENT_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(FACE_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(EMAIL_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(SEX_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(HOMEPAGE_PARM,OleDbType.Char));
				insertCommand.Parameters.Add(new OleDbParameter(AUTHOR_PARM,OleDbType.Char));
				// SourceColumn tells Update which column of each pending row supplies the
				// parameter's value.
				insertCommand.Parameters[IP_PARM].SourceColumn= "IP";
				insertCommand.Parameters[QQ_PARM].SourceColumn= "QQ";
				insertCommand.Parameters[TITLE_PARM].SourceColumn= "标题";
				insertCommand.Parameters[REPLY_PARM].SourceColumn= "回复";
				insertCommand.Parameters[CONTENT_PARM].SourceColumn= "内容";
				insertCommand.Parameters[FACE_PARM].SourceColumn= "头像";
				insertCommand.Parameters[EMAIL_PARM].SourceColumn= "信箱";
				insertCommand.Parameters[SEX_PARM].SourceColumn= "性别";
				insertCommand.Parameters[HOMEPAGE_PARM].SourceColumn= "主页";
				insertCommand.Parameters[AUTHOR_PARM].SourceColumn= "作者";
			}
			return insertCommand;
		}
		private OleDbCommand GetUpdateCommand()
		{			
			if (updateCommand == null)
			{
				String updateSQL;
				updateSQL="Update 留言 Set 回复=@回复 Where ID=@ID";
				updateCommand = new OleDbCommand(updateSQL,new OleDbConnection(ConnectionString));
				updateCommand.CommandType = CommandType.Text;
				updateCommand.Parameters.Add(new OleDbParameter(REPLY_PARM,OleDbType.Char));
				// 回复 is added before ID to match the placeholder order in the statement.
				updateCommand.Parameters.Add(new OleDbParameter(ID_PARM,OleDbType.Integer));
				updateCommand.Parameters[REPLY_PARM].SourceColumn= "回复";
				updateCommand.Parameters[ID_PARM].SourceColumn= "ID";
			}
			return updateCommand;
		}
		public bool InsertGuestBook(GuestBookData guestbook)
		{                       
			if (dsCommand == null)throw new ObjectDisposedException(this.GetType().FullName);
			dsCommand.InsertCommand = GetInsertCommand();
			// Passthrough lets columns with no explicit mapping be matched under their own names.
			dsCommand.MissingMappingAction = MissingMappingAction.Passthrough;
			// Runs the insert command once for each row of 留言 in the Added state.
			dsCommand.Update(guestbook,"留言");
			
			if (guestbook.HasErrors)
			{
				// Clears only the first row that has errors and returns false; the rows keep their
				// pending state.
				guestbook.Tables["留言"].GetErrors()[0].ClearErrors();
				return false;
			}
			else
			{
				// Marks all rows Unchanged so a later Update on the same data set does not send
				// them again.
				guestbook.AcceptChanges();                
				return true;
			}
		}
		public bool ReplyGuestBook(GuestBookData guestbook)
		{				
			if (dsCommand == null)throw new ObjectDisposedException(this.GetType().FullName);
			// Only rows of 留言 in the Modified state reach this command, which writes just 回复 for
			// the row with that row's ID.
			dsCommand.UpdateCommand = GetUpdateCommand();
			dsCommand.Update(guestbook,"留言");
			
			if (guestbook.HasErrors)
			{
				guestbook.Tables["留言"].GetErrors()[0].ClearErrors();
				return false;
			}
			else
			{
				guestbook.AcceptChanges();                
				return true;
			}
		}
		/// <summary>
		/// srecord is the zero-based index of the first row kept and mrecord the most rows kept, so
		/// page 3 at 10 per page is srecord 20, mrecord 10; returns a new data set on every call.
		/// </summary>
		public GuestBookData GetGuestBookData(int srecord,int mrecord,int id)
		{				
			if (dsCommand == null)throw new ObjectDisposedException(this.GetType().FullName);
			GuestBookData guestbook = new GuestBookData();
			dsCommand.SelectCommand = GetLoadCommand(id);
			dsCommand.Fill(guestbook,srecord,mrecord,"留言");
			return guestbook;
		}

		public int GetCount()
		{
			String countSQL;
			countSQL="select count(ID) from 留言";
			OleDbConnection conn = new OleDbConnection(ConnectionString);
			OleDbCommand myCommand = new OleDbCommand(countSQL,conn);
			
			conn.Open();
			int count=0;
			try
			{
			// count(ID) returns a single row, so the loop runs once; the value is converted
			// through its text form.
			OleDbDataReader myReader = myCommand.ExecuteReader();
			while (myReader.Read())                
			{					
				count=int.Parse(myReader.GetValue(0).ToString());					
			}			
			myReader.Close();					
			myCommand.Dispose();
			}
			finally
			{
			conn.Close();	
			}
			return count;
			
		}

		public bool DeleteByID(int id)
		{		
			String deleteSQL;				
			deleteSQL="Delete From 留言 Where ID ="+id.ToString();
			OleDbConnection conn = new OleDbConnection(ConnectionString);			
			OleDbCommand myCommand = new OleDbCommand(deleteSQL,conn);			
			conn.Open();
			try
			{
			// ExecuteNonQuery returns the number of rows removed: 1 when the ID existed, 0 when it
			// did not, which gives false.
			if(myCommand.ExecuteNonQuery ()>0)
			{				
				myCommand.Dispose();	
				conn.Close();	
				return true;
			}
			else
			{				
				myCommand.Dispose();	
				conn.Close();
				return false;
			}		
			}
			finally
			{
			conn.Close();
			}
		}	
	}
}
