/*
 * What the pages call to read and save the settings.
 */
namespace GuestBook.BusinessFacade
{
	using System;
	using System.Data;
	using GuestBook.DataAccess;
	using GuestBook.Common.Data;

	public class SysConfigSystem
	{
		public DataView GetSysConfig()
		{
			using (SysConfigs sysconfigs = new SysConfigs())
				return sysconfigs.GetSysConfigData().Tables["设置"].DefaultView;
		}

		//保存该行所在的设置数据集
		public bool UpDateSysConfig(DataRowView sysconfigRow)
		{
			// Values set through the DataRowView stay proposed until EndEdit, so without it the
			// DataSet passed to UpdateSysConfig would still carry the old settings.
			sysconfigRow.EndEdit();
			using (SysConfigs sysconfigs = new SysConfigs())
				return sysconfigs.UpdateSysConfig((SysConfigData)sysconfigRow.Row.Table.DataSet);
		}
	}
}
