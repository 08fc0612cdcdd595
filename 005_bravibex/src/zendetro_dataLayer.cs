using System.Data;
using WhatNew;

namespace zendetro_datalayer
{
	/// <summary>
	/// Reads the product's own tables through the suite's shared connection classes: the catalog
	/// comes from the product folder's localdata.ini.
	/// </summary>
	public class zendetro_dataLayer
	{
		private classConnection SQLCONN;

		public zendetro_dataLayer(string productName)
		{
			if (common_connection.initializeConnectionObject(productName))
				SQLCONN = new classConnection(common_connection.getLocalData("DBName", "LOCAL"));
		}

		/// <summary>The product's messages, oldest first; the message text is the first column.</summary>
		public DataTable getmessageList()
		{
			return SQLCONN.GetDataTable("SELECT MML_MESSAGE, MML_ID FROM MED_MESSAGE_LIST ORDER BY MML_ID", null);
		}
	}
}
