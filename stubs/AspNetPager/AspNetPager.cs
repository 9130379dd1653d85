/*
 * Stand-in for the Wuqi.Webdiyer.AspNetPager control, which NuGet does not serve: only what the
 * root site's list uses. It renders a numbered link for each page (counted from 1) that posts back
 * and raises PageChanged with the page clicked.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Wuqi.Webdiyer
{
	public delegate void PageChangedEventHandler(object src, PageChangedEventArgs e);

	public class PageChangedEventArgs : EventArgs
	{
		public readonly int NewPageIndex;

		public PageChangedEventArgs(int newPageIndex)
		{
			NewPageIndex = newPageIndex;
		}
	}

	public class AspNetPager : WebControl, IPostBackEventHandler
	{
		public event PageChangedEventHandler PageChanged;

		public int RecordCount
		{
			get { return ViewState["RecordCount"] == null ? 0 : (int)ViewState["RecordCount"]; }
			set { ViewState["RecordCount"] = value; }
		}

		public int PageSize
		{
			get { return ViewState["PageSize"] == null ? 10 : (int)ViewState["PageSize"]; }
			set { ViewState["PageSize"] = value; }
		}

		public int CurrentPageIndex
		{
			get { return ViewState["CurrentPageIndex"] == null ? 1 : (int)ViewState["CurrentPageIndex"]; }
			set { ViewState["CurrentPageIndex"] = value; }
		}

		public void RaisePostBackEvent(string eventArgument)
		{
			if (PageChanged != null)
				PageChanged(this, new PageChangedEventArgs(int.Parse(eventArgument)));
		}

		protected override void RenderContents(HtmlTextWriter writer)
		{
			int pages = (RecordCount + PageSize - 1) / PageSize;
			for (int i = 1; i <= pages; i++)
			{
				if (i == CurrentPageIndex)
					writer.Write("<span>" + i + "</span> ");
				else
					writer.Write("<a href=\"" + Page.ClientScript.GetPostBackClientHyperlink(this, i.ToString()) + "\">" + i + "</a> ");
			}
		}
	}
}
