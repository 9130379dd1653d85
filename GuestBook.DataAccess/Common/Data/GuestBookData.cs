/*
 * The messages of the guest book: table 留言, one row a message.
 */
namespace GuestBook.Common.Data
{
	using System;
	using System.Data;

	public class GuestBookData : DataSet
	{
		public GuestBookData()
		{
			DataTable table = Tables.Add("留言");
			table.Columns.Add("ID", typeof(int));
			foreach (string name in new string[] {"IP", "QQ", "标题", "回复", "内容"})
				table.Columns.Add(name, typeof(string));
			table.Columns.Add("时间", typeof(DateTime));
			foreach (string name in new string[] {"头像", "信箱", "性别", "主页", "作者"})
				table.Columns.Add(name, typeof(string));
		}
	}
}
