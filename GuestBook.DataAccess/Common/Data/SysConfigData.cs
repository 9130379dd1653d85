/*
 * The guest book's settings: table 设置, one row.
 */
namespace GuestBook.Common.Data
{
	using System;
	using System.Data;

	public class SysConfigData : DataSet
	{
		public SysConfigData()
		{
			DataTable table = Tables.Add("设置");
			foreach (string name in new string[] {"标题", "表格前景", "发贴间隔", "公告", "回复内容", "留言长度", "留言内容",
				"每页留言数", "密码", "名称", "时间栏", "首页", "信箱", "允许HTML", "允许查看IP", "站长"})
				table.Columns.Add(name, typeof(string));
			// Every column starts as string, then three become int and two bool; DataType can only
			// be changed here because the new table has no rows yet.
			foreach (string name in new string[] {"发贴间隔", "留言长度", "每页留言数"})
				table.Columns[name].DataType = typeof(int);
			table.Columns["允许HTML"].DataType = typeof(bool);
			table.Columns["允许查看IP"].DataType = typeof(bool);
		}
	}
}
