/*
 * What the pages call to work with messages: a new message goes through the business rules, the
 * rest straight to the data access.
 */
namespace GuestBook.BusinessFacade
{
	using System;
	using System.Data;
	using GuestBook.DataAccess;
	using GuestBook.Common.Data;

	public class GuestBookSystem
	{
		/// <summary>
		/// Builds a one-row GuestBookData from the form values and leaves ID and 时间 unset. It
		/// returns whatever the business rules' Insert returns, which DataTests shows is false,
		/// with column errors on the row, when a field breaks a rule.
		/// </summary>
		public bool CreateGuestBook(string ip, string qq, string title, string reply, string content,
			string face, string email, string sex, string homepage, string author)
		{
			GuestBookData guestbook = new GuestBookData();
			DataRow row = guestbook.Tables["留言"].NewRow();
			row["IP"] = ip;
			row["QQ"] = qq;
			row["标题"] = title;
			row["回复"] = reply;
			row["内容"] = content;
			row["头像"] = face;
			row["信箱"] = email;
			row["性别"] = sex;
			row["主页"] = homepage;
			row["作者"] = author;
			guestbook.Tables["留言"].Rows.Add(row);
			return new global::GuestBook.BusinessRules.GuestBook().Insert(guestbook);
		}

		/// <summary>
		/// Per DataTests, an id of -1 lists messages newest first, skipping srecord of them and
		/// returning at most mrecord; a real id returns that message.
		/// </summary>
		public DataView GetGuestBook(int srecord, int mrecord, int id)
		{
			using (GuestBooks guestbooks = new GuestBooks())
				return guestbooks.GetGuestBookData(srecord, mrecord, id).Tables["留言"].DefaultView;
		}

		public int GetCount()
		{
			using (GuestBooks guestbooks = new GuestBooks())
				return guestbooks.GetCount();
		}

		/// <summary>
		/// Returns false when no message has that id, as a second delete of the same id shows.
		/// </summary>
		public bool DeleteByID(int id)
		{
			using (GuestBooks guestbooks = new GuestBooks())
				return guestbooks.DeleteByID(id);
		}

		public bool ReplyGuestBook(GuestBookData guestbook)
		{
			using (GuestBooks guestbooks = new GuestBooks())
				return guestbooks.ReplyGuestBook(guestbook);
		}
	}
}
