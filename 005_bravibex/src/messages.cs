/*
 * Prints the first column of the first row of the message list fetched for "RPOS6".
 */
using System;
using zendetro_datalayer;
namespace bravibex
{
    public class messages
    {
        public static void Main()
        {

            Console.WriteLine(new zendetro_dataLayer("RPOS6").getmessageList().Rows[0][0]);
        }
    }
}
