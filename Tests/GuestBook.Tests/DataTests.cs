/*
 * Exercises the facade, business rules and data access together on a SQLite database rebuilt from
 * data.sql before each test, since xUnit makes a new DataTests for every test. The tests cover
 * writing and paging messages, a reply and deletes, the rules refusing a message, and settings
 * that keep their column types.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using GuestBook.BusinessFacade;
using GuestBook.Common.Data;
using GuestBook.DataAccess;
using Xunit;

namespace GuestBook.Tests
{
	// The layers as the pages join them, on a database made from the main site's data.sql.
	public class DataTests
	{
		public DataTests()
		{
			Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
			File.Delete("data-tests.db");
			// The shell redirect feeds data.sql into sqlite3, and WaitForExit keeps the test from
			// starting before the database exists.
			Process.Start(new ProcessStartInfo("bash", "-c \"sqlite3 data-tests.db < data.sql\"") { UseShellExecute = false }).WaitForExit();
		}

		private static bool Write(string author, string email)
		{
			return new GuestBookSystem().CreateGuestBook("127.0.0.1", "123456", "标题", "", "内容", "face1.gif", email, "帅哥", "http://localhost/", author);
		}

		[Fact]
		public void AMessageIsListedFirstWithTheDatabasesTime()
		{
			Assert.True(Write("甲", "a@example.com"));
			Assert.True(Write("乙", "b@example.com"));
			// Start 0 and count 1 give only the newest message, so 乙, written second, comes first.
			// 时间 was never set by CreateGuestBook, yet it still comes back recent.
			DataView page = new GuestBookSystem().GetGuestBook(0, 1, -1);
			Assert.Equal(1, page.Count);
			Assert.Equal("乙", page[0]["作者"]);
			Assert.True(((DateTime)page[0]["时间"]) > DateTime.Now.AddMinutes(-5));
			Assert.Equal("甲", new GuestBookSystem().GetGuestBook(1, 5, -1)[0]["作者"]);
			// one GuestBooks reads one message, then the list
			using (GuestBooks guestbooks = new GuestBooks())
			{
				// The IDs are taken as consecutive, so the ID before 乙's is 甲's. Reading twice
				// through the same GuestBooks checks that it serves more than one call.
				Assert.Equal("甲", guestbooks.GetGuestBookData(0, 5, (int)page[0]["ID"] - 1).Tables["留言"].Rows[0]["作者"]);
				Assert.Equal(2, guestbooks.GetGuestBookData(0, 5, -1).Tables["留言"].Rows.Count);
			}
		}

		[Fact]
		public void AReplyIsSavedAndADeleteCounts()
		{
			Write("甲", "a@example.com");
			Write("乙", "b@example.com");
			int id = (int)new GuestBookSystem().GetGuestBook(0, 1, -1)[0]["ID"];
			// as reply.aspx builds it: an unchanged row that then gets its ID
			GuestBookData reply = new GuestBookData();
			DataRow row = reply.Tables["留言"].NewRow();
			row["回复"] = "谢谢";
			reply.Tables["留言"].Rows.Add(row);
			reply.AcceptChanges();
			row["ID"] = id;
			Assert.True(new GuestBookSystem().ReplyGuestBook(reply));
			Assert.Equal("谢谢", new GuestBookSystem().GetGuestBook(0, 1, id)[0]["回复"]);

			Assert.True(new GuestBookSystem().DeleteByID(id));
			// The second delete finds no row and returns false, and one of the two messages
			// remains.
			Assert.False(new GuestBookSystem().DeleteByID(id));
			Assert.Equal(1, new GuestBookSystem().GetCount());
		}

		[Fact]
		public void AFieldThatBreaksARuleSavesNothingAndIsMarked()
		{
			GuestBookData data = new GuestBookData();
			DataRow row = data.Tables["留言"].NewRow();
			foreach (string name in new string[] {"QQ", "标题", "主页"})
				row[name] = "x";
			row["作者"] = "  ";
			row["信箱"] = "not-an-address";
			data.Tables["留言"].Rows.Add(row);
			Assert.False(new BusinessRules.GuestBook().Insert(data));
			Assert.Equal("无效的字段", row.GetColumnError("作者"));
			Assert.Equal("不正确的邮箱地址", row.GetColumnError("信箱"));
			// A QQ of "x" passes the rules here, so only 作者 and 信箱 are marked.
			Assert.Equal("", row.GetColumnError("QQ"));
			Assert.Equal(0, new GuestBookSystem().GetCount());
		}

		[Fact]
		public void SavedSettingsComeBackWithTheirTypes()
		{
			DataRowView settings = new SysConfigSystem().GetSysConfig()[0];
			settings["每页留言数"] = 3;
			settings["允许HTML"] = true;
			settings["允许查看IP"] = false;
			settings["名称"] = "新名称";
			Assert.True(new SysConfigSystem().UpDateSysConfig(settings));
			DataRow saved;
			using (SysConfigs sysconfigs = new SysConfigs())
				saved = sysconfigs.GetSysConfigData().Tables["设置"].Rows[0];
			Assert.Equal(3, saved["每页留言数"]);
			Assert.Equal(true, saved["允许HTML"]);
			Assert.Equal(false, saved["允许查看IP"]);
			// 发贴间隔 was not touched and keeps its value from data.sql.
			Assert.Equal(30, saved["发贴间隔"]);
			Assert.Equal("新名称", saved["名称"]);
		}
	}
}
