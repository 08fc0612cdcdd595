// Stand-in for Microsoft ADO (COM, not on this machine): Connection, Recordset and Command with
// only the members 003_EPTRegLib calls. A SQL Server connection string ("Provider=SQLOLEDB;...")
// is handed on to System.Data.SqlClient; recordsets are client-side (read at Open).
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

namespace ADODB
{
	public enum ConnectOptionEnum { adConnectUnspecified = -1, adAsyncConnect = 16 }
	public enum CursorLocationEnum { adUseNone = 1, adUseServer = 2, adUseClient = 3 }
	public enum DataTypeEnum { adInteger = 3, adVarWChar = 202 }
	public enum ParameterDirectionEnum { adParamInput = 1 }

	public class Connection
	{
		internal SqlConnection Sql;
		public string Provider { get; private set; }
		public CursorLocationEnum CursorLocation { get; set; }

		/// <summary>
		/// Options is ignored here, so adAsyncConnect still opens synchronously, unlike ADO, where
		/// that option opens the connection asynchronously.
		/// </summary>
		public void Open(string ConnectionString, string UserID, string Password, ConnectOptionEnum Options)
		{
			var parts = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
			Provider = parts.ContainsKey("Provider") ? (string)parts["Provider"] : "";
			parts.Remove("Provider");
			if (!string.IsNullOrEmpty(UserID)) parts["User ID"] = UserID;
			if (!string.IsNullOrEmpty(Password)) parts["Password"] = Password;
			Sql = new SqlConnection(parts.ConnectionString);
			Sql.Open();
		}

		/// <summary>
		/// Returns nothing in this stub, whereas ADO's Connection.Execute returns a Recordset.
		/// </summary>
		public void Execute(string CommandText)
		{
			new SqlCommand(CommandText, Sql).ExecuteNonQuery();
		}

		public void Close()
		{
			Sql.Close();
		}
	}

	public class Field
	{
		public object Value { get; internal set; }
	}

	public class Recordset
	{
		DataTable rows = new DataTable();
		int position;

		public void Open(string Source, Connection ActiveConnection)
		{
			Load(new SqlCommand(Source, ActiveConnection.Sql));
		}

		internal Recordset Load(SqlCommand command)
		{
			using (var reader = command.ExecuteReader()) rows.Load(reader);
			position = 0;
			return this;
		}

		public bool EOF { get { return position >= rows.Rows.Count; } }

		public void MoveNext() { position++; }

		public Field Fields(object Index)
		{
			var row = rows.Rows[position];
			return new Field { Value = Index is string ? row[(string)Index] : row[Convert.ToInt32(Index)] };
		}
	}

	public class Parameter
	{
		public object Value;
	}

	public class Parameters : List<Parameter>
	{
		public void Append(Parameter Object) { Add(Object); }
	}

	// A command whose text marks its parameters with "?", in the order they were appended.
	public class Command
	{
		public Connection ActiveConnection { get; set; }
		public string CommandText { get; set; }
		public Parameters Parameters { get; } = new Parameters();

		/// <summary>
		/// Only Value is kept; the name, type, direction and size that ADO stores on the parameter
		/// are dropped.
		/// </summary>
		public Parameter CreateParameter(string Name, DataTypeEnum Type, ParameterDirectionEnum Direction, int Size, object Value)
		{
			return new Parameter { Value = Value };
		}

		public Recordset Execute()
		{
			int n = 0;
			var command = new SqlCommand(Regex.Replace(CommandText, @"\?", m => "@p" + n++), ActiveConnection.Sql);
			for (int i = 0; i < Parameters.Count; i++) command.Parameters.AddWithValue("@p" + i, Parameters[i].Value ?? DBNull.Value);
			return new Recordset().Load(command);
		}
	}
}
