/*
 * Drives the root site over HTTP on the shared "sites" fixture and checks data in
 * root/guestbook.mdb through sqlite3. A postback sets __EVENTTARGET to a control's name. For the
 * pager it also sets __EVENTARGUMENT to the page number, which the pager raises as PageChanged.
 */
using System.Net;
using Xunit;

namespace GuestBook.Tests
{
	// The root site (/): default.aspx with its pager, showmsg.aspx, login.aspx and reply.aspx.
	[Collection("sites")]
	public class RootSiteTests
	{
		private readonly Sites sites;
		private const string Authors = "class=\"author\">([^<]*)<";

		public RootSiteTests(Sites sites)
		{
			this.sites = sites;
		}

		[Fact]
		public void TheListIsNewestFirstAndThePagerShowsThePageAfter()
		{
			Sites.Browser guest = new Sites.Browser();
			Sites.Page first = sites.Get(guest, "/default.aspx");
			Assert.Equal(5, Sites.All(first.Html, Authors).Count);
			Assert.Equal("小周", Sites.All(first.Html, Authors)[0]);
			// Page 2, at five per page, drops the newest author, 小周, and lists 小王.
			Sites.Page second = sites.Post(guest, "/default.aspx", first, "__EVENTTARGET", "pager", "__EVENTARGUMENT", "2");
			Assert.Contains("小王", Sites.All(second.Html, Authors));
			Assert.DoesNotContain("小周", Sites.All(second.Html, Authors));
		}

		[Fact]
		public void AGuestsReplyOrDeleteIsSentToLogIn()
		{
			Sites.Browser guest = new Sites.Browser();
			Sites.Page list = sites.Get(guest, "/default.aspx");
			// The first row's reply and delete buttons, each clicked by a guest who has not logged
			// in.
			foreach (string button in new[] {"rpt$ctl00$lnkbtnRep", "rpt$ctl00$lnkbtnDel"})
			{
				Sites.Page message = sites.Follow(guest, sites.Post(guest, "/default.aspx", list, "__EVENTTARGET", button), "/");
				Assert.Contains("<a href=login.aspx>登录</a>", message.Html);
			}
			// Neither click removed a message, so the table still holds seven rows.
			Assert.Equal("7", sites.Sql("root/guestbook.mdb", "select count(*) from guestbook"));
		}

		[Fact]
		public void TheAdminLogsInRepliesOnceAndDeletes()
		{
			Sites.Browser admin = new Sites.Browser();
			Sites.Page login = sites.Get(admin, "/login.aspx");
			Assert.Contains("管理员名称或密码错误", sites.Follow(admin, sites.Post(admin, "/login.aspx", login, "txtUsername", "admin", "txtPassword", "wrong", "btnLogin", "登录"), "/").Html);
			Assert.Contains("admin，欢迎您", sites.Follow(admin, sites.Post(admin, "/login.aspx", login, "txtUsername", "admin", "txtPassword", "admin", "btnLogin", "登录"), "/").Html);

			Sites.Page list = sites.Get(admin, "/default.aspx");
			Sites.Page toReply = sites.Post(admin, "/default.aspx", list, "__EVENTTARGET", "rpt$ctl00$lnkbtnRep");
			// The first listed row is the newest, with ID 7.
			Assert.Equal("/Reply.aspx?GuestID=7", toReply.Location);
			Sites.Page reply = sites.Follow(admin, toReply, "/");
			Assert.Contains("留言回复成功", sites.Follow(admin, sites.Post(admin, toReply.Location, reply, "txtReply", "谢谢来访", "btnReply", "回复"), "/").Html);
			Assert.Contains("谢谢来访", sites.Get(admin, "/default.aspx").Html);
			// Clicking reply on the same list page again now reports that the message has already
			// been answered.
			Assert.Contains("已经回复过了", sites.Follow(admin, sites.Post(admin, "/default.aspx", list, "__EVENTTARGET", "rpt$ctl00$lnkbtnRep"), "/").Html);

			// ctl04 is the fifth row of the first page, the message by 小张.
			Assert.Contains("留言删除成功", sites.Follow(admin, sites.Post(admin, "/default.aspx", list, "__EVENTTARGET", "rpt$ctl04$lnkbtnDel"), "/").Html);
			Assert.Equal("0", sites.Sql("root/guestbook.mdb", "select count(*) from guestbook where Author = '小张'"));
		}
	}
}
