/*
 * Checks the first row of the 留言 table and hands the whole set to GuestBooks for saving only when
 * every field passes; failing columns and the row are marked with errors.
 */
namespace GuestBook.BusinessRules {
using System;
using System.Data;
using System.Text.RegularExpressions;
using global::GuestBook.DataAccess;
using global::GuestBook.Common.Data;


///////////////////////////////////////////////////////////////////////////////
//Facet:    GuestBook 。用以实现表 guestbook 所需的业务逻辑，它是应用程
//          序的重要组成部分。客户端和下面的数据层中间层。
///////////////////////////////////////////////////////////////////////////////
public class GuestBook{

	private const string REGEXP_ISVALIDEMAIL 
				= "^\\w+((-\\w+)|(\\.\\w+))*\\@\\w+((\\.|-)\\w+)*\\.\\w+$";

	public GuestBook() {}

	public bool Insert(GuestBookData guestbook) {
		DataRow guestbookRow 
			= guestbook.Tables["留言"].Rows[0];
		bool isOK = Validate(guestbookRow);

		// When validation fails, the insert is skipped and false is returned with the row's errors
		// left for the caller.
		if(isOK) {
			using(GuestBooks _GuestBooks = new GuestBooks()) {
				isOK = _GuestBooks.InsertGuestBook(guestbook);
			}
		}
			
		return isOK;
	}
	

	private bool Validate(DataRow guestbookRow) {
		//首先清除字段列与行中的所有错误。
		guestbookRow.ClearErrors();
		//接着检验邮箱地址的正确性
		bool isOK = IsValidEmail(guestbookRow);
		//然后检验作者、QQ、标题、网址字段是否有错
		isOK &= IsValidField(guestbookRow, "作者", 40);
		// &= does not short-circuit, so every field is checked and marked even after an earlier
		// one fails.
		isOK &= IsValidField(guestbookRow, "QQ", 20);
		isOK &= IsValidField(guestbookRow, "标题", 50);
		isOK &= IsValidField(guestbookRow, "主页", 50);

		if(!isOK) guestbookRow.RowError = "无效的字段";

		return isOK;
	}


	private bool IsValidField(
		DataRow guestbookRow, string fieldName, short maxLen) {
		// The length is taken after trimming, so whitespace-only text fails: "  " gives 0, which
		// is below 1.
		short fieldLen 
			= (short)guestbookRow[fieldName].ToString().Trim().Length;

		if (fieldLen < 1 || fieldLen > maxLen) {
			guestbookRow.SetColumnError(fieldName, "无效的字段");
			return false;		}
		else
			return true;
	}


	private bool IsValidEmail(DataRow guestbookRow) {
		bool isOk = IsValidField(guestbookRow, "信箱", 50);
		// The pattern is tested only after the length check passes, so the 信箱 column gets at most
		// one error.
		if(isOk) {
			isOk = new Regex(REGEXP_ISVALIDEMAIL).
				IsMatch(guestbookRow["信箱"].ToString());
			if(!isOk) guestbookRow.SetColumnError("信箱", "不正确的邮箱地址");
		}

		return isOk;
	}

}
}
