/*
 * Helpers the pages share: a check for whole numbers typed in forms or query strings, and the
 * translation of the guest book's UBB tags into HTML.
 */
namespace GuestBook.Common
{
	using System;
	using System.Text.RegularExpressions;

	public class CommonFun
	{
		//UBB 标记与对应的 HTML；[url] 只链接网页地址
		private static readonly string[,] UBBTAGS = {
			{@"\[b\](.*?)\[/b\]", "<b>$1</b>"},
			{@"\[i\](.*?)\[/i\]", "<i>$1</i>"},
			{@"\[u\](.*?)\[/u\]", "<u>$1</u>"},
			{@"\[color=([#\w]+)\](.*?)\[/color\]", "<font color=\"$1\">$2</font>"},
			{@"\[url\](https?://.*?)\[/url\]", "<a href=\"$1\" target=\"_blank\">$1</a>"},
			{@"\[url=(https?://[^\]""]+)\](.*?)\[/url\]", "<a href=\"$1\" target=\"_blank\">$2</a>"},
			{@"\[email\](.*?)\[/email\]", "<a href=\"mailto:$1\">$1</a>"},
			{@"\[img\]([^\[""]+)\[/img\]", "<img src=\"$1\" border=\"0\">"},
			{@"\[emot\]([\w.-]+)\[/emot\]", "<img src=\"images/emot/$1\" border=\"0\">"},
			{@"\r?\n", "<br>"}
		};

		public static bool IsNumeric(string text)
		{
			return text != null && Regex.IsMatch(text, "^[0-9]+$");
		}

		public static string SqBCode(string text)
		{
			for (int i = 0; i < UBBTAGS.GetLength(0); i++)
				text = Regex.Replace(text, UBBTAGS[i, 0], UBBTAGS[i, 1], RegexOptions.IgnoreCase | RegexOptions.Singleline);
			return text;
		}
	}
}
