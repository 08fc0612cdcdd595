// Stand-in for the dhSQLite COM wrapper (not on this machine): cConnection, cRecordset and
// cSelectCommand with only the members 003_EPTRegLib calls, over SQLite (Mono.Data.Sqlite).
// SQL Server's N'...' literals, which the form sends, are taken as plain SQLite literals.
using System;
using System.Data;
using System.Text;
using Mono.Data.Sqlite;

namespace dhSQLite
{
	public class cConnection
	{
		internal SqliteConnection Db;

		public void OpenDB(string FileName, object EncrKey, bool CreateIfNotExists)
		{
			if (!CreateIfNotExists && !System.IO.File.Exists(FileName)) throw new System.IO.FileNotFoundException(FileName);
			Db = new SqliteConnection("Data Source=" + FileName);
			Db.Open();
		}

		public void Execute(string SQL)
		{
			using (var command = new SqliteCommand(PlainLiterals(SQL), Db)) command.ExecuteNonQuery();
		}

		public cSelectCommand CreateSelectCommand(string SQL)
		{
			return new cSelectCommand { Command = new SqliteCommand(PlainLiterals(SQL), Db) };
		}

		// Ends the work on the connection: the form calls it when it closes.
		public void Cancel()
		{
			Db.Close();
		}

		// Drops the N of N'...' outside string literals.
		internal static string PlainLiterals(string sql)
		{
			var sb = new StringBuilder();
			bool inLiteral = false;
			for (int i = 0; i < sql.Length; i++)
			{
				char c = sql[i];
				if (!inLiteral && (c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\'' &&
					(i == 0 || !char.IsLetterOrDigit(sql[i - 1]) && sql[i - 1] != '_'))
					continue;
				if (c == '\'') inLiteral = !inLiteral;
				sb.Append(c);
			}
			return sb.ToString();
		}
	}

	public class cField
	{
		public object Value { get; internal set; }
	}

	public class cRecordset
	{
		DataTable rows = new DataTable();
		int position;

		public void OpenRecordset(string SQL, cConnection Cnn, bool ReadOnly)
		{
			Load(new SqliteCommand(cConnection.PlainLiterals(SQL), Cnn.Db));
		}

		internal cRecordset Load(SqliteCommand command)
		{
			using (command)
			using (var reader = command.ExecuteReader()) rows.Load(reader);
			position = 0;
			return this;
		}

		public bool EOF { get { return position >= rows.Rows.Count; } }

		public void MoveNext() { position++; }

		public cField Fields(object Index)
		{
			var row = rows.Rows[position];
			return new cField { Value = Index is string ? row[(string)Index] : row[Convert.ToInt32(Index)] };
		}
	}

	// A select command whose parameters are "?" marks, set by their 1-based index.
	public class cSelectCommand
	{
		internal SqliteCommand Command;

		public void SetInt32(int Index, int Value)
		{
			while (Command.Parameters.Count < Index) Command.Parameters.Add(new SqliteParameter());
			Command.Parameters[Index - 1].Value = Value;
		}

		public cRecordset Execute()
		{
			return new cRecordset().Load(Command);
		}
	}
}
