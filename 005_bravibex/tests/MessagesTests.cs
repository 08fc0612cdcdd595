/*
 * Checks that messages.Main prints the product's first message: it writes localdata.ini one folder
 * above the test's base directory, refills MED_MESSAGE_LIST with two rows, captures console output
 * and compares it.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using Xunit;

namespace bravibex.Tests
{
	public class MessagesTests
	{
		static readonly string Server = Environment.GetEnvironmentVariable("SQLSTANDIN") ?? "127.0.0.1,14333";

		[Fact]
		public void Main_prints_the_first_message_of_the_products_list()
		{
			// The product folder is the parent of the programs' bin folder.
			File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "localdata.ini"),
				"[LOCAL]\nProductName=RPOS6\nServerName=" + Server + "\nDBName=medishopdb\n");
			using (var conn = new SqlConnection("data source=" + Server + ";Initial Catalog=medishopdb;User Id=sa;Password=x"))
			{
				conn.Open();
				new SqlCommand("DELETE FROM MED_MESSAGE_LIST; INSERT INTO MED_MESSAGE_LIST(MML_MESSAGE) VALUES (N'Price revision from Monday'); " +
					"INSERT INTO MED_MESSAGE_LIST(MML_MESSAGE) VALUES (N'Second message')", conn).ExecuteNonQuery();
			}
			var output = new StringWriter();
			Console.SetOut(output);

			messages.Main();

			// Trim only drops surrounding whitespace such as the line break, so any extra output,
			// the second message included, fails the check.
			Assert.Equal("Price revision from Monday", output.ToString().Trim());
		}
	}
}
