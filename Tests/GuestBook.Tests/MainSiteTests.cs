/*
 * Drives the main site under /Web/ over HTTP as guests and as the manager, checking the pages, the
 * SQLite file at Db and count.xml. It shares the "sites" fixture with RootSiteTests, so xUnit runs
 * the two classes one after the other against the same server and data, and a setting that others
 * depend on, such as HTML, is put back. Each constructor calls OpenMainSite, which does its work
 * only on the first call.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using Xunit;

namespace GuestBook.Tests
{
	// The main site (/Web/): view.aspx, Input.aspx with ModuleWrite, info.aspx, login.aspx, reply.aspx, setup.aspx.
	[Collection("sites")]
	public class MainSiteTests
	{
		private readonly Sites sites;
		private const string Db = "root/Web/DATA/data.aspx";
		/// <summary>
		/// Captures each listed author's name, in the order the list shows them.
		/// </summary>
		private const string Authors = "class=\"author\">([^<]*)<";

		public MainSiteTests(Sites sites)
		{
			this.sites = sites;
			sites.OpenMainSite();
		}

		private Sites.Page Write(Sites.Browser guest, string name, string email, string qq, string text)
		{
			// The form is fetched first so that Post can send back its hidden fields along with
			// the typed values.
			Sites.Page form = sites.Get(guest, "/Web/Input.aspx");
			return sites.Post(guest, "/Web/Input.aspx", form, "Write$name", name, "Write$sex", "mm", "Write$email", email, "Write$qq", qq,
				"Write$homepage", "", "Write$title", "问好", "Write$face", "face1.gif", "Content", text, "Write$btnSave", "提交留言");
		}

		private int Count()
		{
			return int.Parse(sites.Sql(Db, "select count(*) from 留言"));
		}

		private string Counted(string name)
		{
			return Regex.Match(File.ReadAllText(Path.Combine(sites.Dir, "root/Web/data/count.xml")), "<" + name + ">([^<]*)<").Groups[1].Value;
		}

		[Fact]
		public void TheFirstVisitFillsInTheConnectionStringAndTheMessagesArePaged()
		{
			Assert.Contains("<add key=\"ConnectionString\" value=\"\" />", sites.WebConfigBefore);
			Assert.Contains("Data Source=" + Path.Combine(sites.Dir, Db) + ";", File.ReadAllText(Path.Combine(sites.Dir, "root/Web/Web.config")));
			sites.Sql(Db, "insert into 留言 (作者, 标题, 内容, 头像) select 作者 || 'x', 标题, 内容, 头像 from 留言 union all " +
				"select '访客', '第' || n, '内容', 'face2.gif' from (select 1 n union select 2 union select 3 union select 4 union select 5 union select 6)");
			// Every existing message is copied with an x after the author, and six more are added,
			// giving several pages of five. pages is count over five rounded up: 23 messages give
			// (23 + 4) / 5 = 5 pages, and the last holds 23 - 5 × 4 = 3.
			int count = Count(), pages = (count + 4) / 5;
			Sites.Page first = sites.Get(new Sites.Browser(), "/Web/view.aspx");
			Assert.Equal(5, Sites.All(first.Html, Authors).Count);
			Assert.Equal(pages, Sites.All(first.Html, "href=\"view.aspx\\?page=(\\d+)\"").Count);
			Sites.Page last = sites.Get(new Sites.Browser(), "/Web/view.aspx?page=" + pages);
			Assert.Equal(count - 5 * (pages - 1), Sites.All(last.Html, Authors).Count);
		}

		[Fact]
		public void AGuestsMessageIsListedFirstAndCounted()
		{
			int today = int.Parse(Counted("今日留言"));
			Sites.Browser guest = new Sites.Browser();
			Sites.Page view = sites.Follow(guest, Write(guest, "路人甲", "jia@example.com", "12345", "大家好 [b]你好[/b] <i>斜体</i>"), "/Web/");
			Assert.Equal("路人甲", Sites.All(view.Html, Authors)[0]);
			// The [b] tag becomes HTML while the typed <i> is shown escaped, since HTML is not
			// allowed at this point.
			Assert.Contains("<b>你好</b> &lt;i&gt;斜体&lt;/i&gt;", view.Html);
			Assert.Equal((today + 1).ToString(), Counted("今日留言"));
			Assert.Equal(Count().ToString(), Counted("留言总数"));
		}

		[Fact]
		public void ARefusedMessageGoesToInfoWithItsReasonsAndSavesNothing()
		{
			int count = Count();
			Sites.Browser guest = new Sites.Browser();
			Sites.Page refused = Write(guest, "", "bad", "12a", "内容");
			// A refused message redirects to info.aspx with a code and a comma for each reason.
			// The content is filled in, so its reason is absent.
			Assert.EndsWith("info.aspx?ID=1,4,5,", refused.Location);
			string reasons = sites.Follow(guest, refused, "/Web/").Html;
			Assert.Contains("没有填写名字", reasons);
			Assert.Contains("信箱地址不正确", reasons);
			Assert.Contains("QQ号码不正确", reasons);
			Assert.DoesNotContain("没有填写留言内容", reasons);
			Assert.EndsWith("info.aspx?ID=3,2,", Write(guest, "admin", "", "", "").Location);
			Assert.Equal(count, Count());

			Assert.Contains("view.aspx", Write(guest, "路人乙", "yi@example.com", "", "第一条").Location);
			Sites.Page tooSoon = Write(guest, "路人乙", "yi@example.com", "", "第二条");
			// The same guest writing again at once is refused for posting too fast, and only the
			// first of the two messages is saved.
			Assert.EndsWith("info.aspx?ID=6,", tooSoon.Location);
			Assert.Contains("发贴太快", sites.Follow(guest, tooSoon, "/Web/").Html);
			Assert.Equal(count + 1, Count());
		}

		[Fact]
		public void TheManagerRepliesDeletesChangesASettingAndLogsOut()
		{
			sites.Sql(Db, "insert into 留言 (作者, 标题, 内容) values ('要回复的', '问', '请回复'), ('要删除的', '删', '请删除')");
			string toReply = sites.Sql(Db, "select ID from 留言 where 作者 = '要回复的'");
			string toDelete = sites.Sql(Db, "select ID from 留言 where 作者 = '要删除的'");
			Sites.Browser manager = new Sites.Browser();
			Sites.Page login = sites.Get(manager, "/Web/login.aspx");
			Sites.Page wrong = sites.Post(manager, "/Web/login.aspx", login, "Login$password", "wrong", "Login$Button1", "登录");
			Assert.Contains("密码错误", wrong.Html);
			sites.Follow(manager, sites.Post(manager, "/Web/login.aspx", wrong, "Login$password", "guestbook", "Login$Button1", "登录"), "/Web/");
			Sites.Page view = sites.Get(manager, "/Web/view.aspx");
			Assert.Contains("reply.aspx?id=" + toReply + "&page=1", view.Html);
			Assert.Contains("系统设置", view.Html);

			Sites.Page reply = sites.Get(manager, "/Web/reply.aspx?id=" + toReply + "&page=1");
			Assert.Contains("请回复", reply.Html);
			// the reply form sent back by a guest writes nothing
			sites.Post(new Sites.Browser(), "/Web/reply.aspx?id=" + toReply + "&page=1", reply, "TB", "路人的回复", "Button1", "回复");
			// The column stays empty because reply.aspx's Page_Load redirects a visitor who is not
			// the 站长 before Button1_Click runs.
			Assert.Equal("", sites.Sql(Db, "select 回复 from 留言 where ID = " + toReply));
			Assert.EndsWith("view.aspx?page=1", sites.Post(manager, "/Web/reply.aspx?id=" + toReply + "&page=1", reply, "TB", "已经回复[emot]em03.gif[/emot]", "Button1", "回复").Location);
			// The reply's [emot] tag is shown as an image from images/emot.
			Assert.Contains("站长回复：已经回复<img src=\"images/emot/em03.gif\"", sites.Get(manager, "/Web/view.aspx").Html);

			// only the view's own delete link, which carries the session's key, deletes
			sites.Get(manager, "/Web/view.aspx?del=" + toDelete);
			// A del without the session's key leaves the message in place.
			Assert.Equal("1", sites.Sql(Db, "select count(*) from 留言 where ID = " + toDelete));
			sites.Get(manager, "/Web/" + Regex.Match(view.Html, "view.aspx\\?del=" + toDelete + "&key=\\w+").Value);
			Assert.Equal("0", sites.Sql(Db, "select count(*) from 留言 where ID = " + toDelete));

			Sites.Page setup = sites.Get(manager, "/Web/setup.aspx");
			sites.Post(manager, "/Web/setup.aspx", setup, "s1", "站长的留言本", "s12", "YES", "Button1", "保存");
			Write(new Sites.Browser(), "路人丙", "bing@example.com", "", "允许 <i>HTML</i>");
			string guestView = sites.Get(new Sites.Browser(), "/Web/view.aspx").Html;
			// Setting s12 to YES allows HTML, so the guest's <i> is kept as markup; the table
			// holds 5 per page and 1 for 允许HTML.
			Assert.Contains("允许 <i>HTML</i>", guestView);
			Assert.Contains("站长的留言本", guestView);
			Assert.Equal("5|1", sites.Sql(Db, "select 每页留言数, 允许HTML from 设置"));
			// HTML is switched off again because the other tests share this database.
			sites.Post(manager, "/Web/setup.aspx", sites.Get(manager, "/Web/setup.aspx"), "s12", "NO", "Button1", "保存");

			// Opening login.aspx while logged in redirects to view.aspx and logs the manager out,
			// so the settings link is gone.
			Assert.EndsWith("view.aspx", sites.Get(manager, "/Web/login.aspx").Location);
			Assert.DoesNotContain("系统设置", sites.Get(manager, "/Web/view.aspx").Html);
		}
	}
}
