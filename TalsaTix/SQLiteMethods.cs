/*
 * Reads, counts and trims rows in a SQLite database of license checkouts and history through
 * static helpers. Each helper opens its own connection and transaction on the file path it is
 * given. The checkout and history readers step through Checked_Out or History one ID at a time
 * with ExecuteScalar, then look up product, PC and user names in Products, PCs and Users to build
 * string arrays. History reads and cleanup compare History_Date against a cutoff date taken from
 * the local clock and written as a yyyy-MM-dd string. Exceptions inside the database work are
 * caught and logged as "SQL Error" to a file whose path comes from the registry; the readers then
 * return the rows built so far, and the count returns zero.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;

namespace TalsaTix
{
    /// <summary>
    /// Picks the cutoff in FilterAndReadRecordsTable: WEEK goes back 7 days, MONTH 30, and QUARTER
    /// or any other value 90.
    /// </summary>
    public enum HistoryFilter
    {
        WEEK,
        MONTH,
        QUARTER
    }
    public class SQLiteMethods
    {
        /// <summary>
        /// Reads entire Checked_Out table of database and stores information in a list which is returned
        /// </summary>
        /// <param name="DBTarget">Target DB</param>
        /// <returns>Checkout list</returns>
        public static List<string[]> ReadCheckoutTable(string DBTarget)
        {
            List<string[]> CheckoutList = new List<string[]>();            
            try
            {
                // The connection string is "Data Source =" followed by DBTarget, so DBTarget is
                // used as the database file path.
                using (SQLiteConnection connection = new SQLiteConnection("Data Source =" + DBTarget))
                {
                    connection.Open();
                    // All lookups share one transaction that is committed only after the loop
                    // ends; an exception skips Commit, and the using block disposes the
                    // transaction.
                    using (SQLiteTransaction trans = connection.BeginTransaction())
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(connection))
                        {
                            bool Finished = false;
                            cmd.Transaction = trans;
                            cmd.CommandText = "SELECT COUNT(*) FROM Checked_Out";
                            int TotalCheckoutsInTable = Convert.ToInt32(cmd.ExecuteScalar());

                            // Starting at 0 means the first query finds any ID above 0, so the
                            // walk assumes Checked_Out_ID values are positive.
                            int currentID = 0;
                            while (!Finished)
                            {
                                // ExecuteScalar gives the first column of the first row, or null
                                // when no row matches, and Convert.ToInt32 turns null into 0,
                                // which ends the loop. Example with IDs 3 and 7 returned in ID
                                // order: above 0 gives 3, above 3 gives 7, and above 7 gives no
                                // row, so the walk stops.
                                cmd.CommandText = "SELECT Checked_Out_ID FROM Checked_Out WHERE Checked_Out_ID>" + currentID.ToString();
                                int nextco = Convert.ToInt32(cmd.ExecuteScalar());
                                if (nextco == 0)
                                {
                                    Finished = true;
                                }
                                else
                                {                                    
                                    currentID = nextco;
                                    // Slot 0 holds the product name, slot 1 the PC name and slot 2
                                    // the user name.
                                    string[] record = new string[3];

                                    // Each foreign key is read by its own query on the current
                                    // row's ID.
                                    cmd.CommandText = "SELECT Product_ID FROM Checked_Out WHERE Checked_Out_ID='" + currentID.ToString() + "'";
                                    int ProdID = Convert.ToInt32(cmd.ExecuteScalar());
                                    cmd.CommandText = "SELECT PC_ID FROM Checked_Out WHERE Checked_Out_ID='" + currentID.ToString() + "'";
                                    int PCID = Convert.ToInt32(cmd.ExecuteScalar());
                                    cmd.CommandText = "SELECT User_ID FROM Checked_Out WHERE Checked_Out_ID='" + currentID.ToString() + "'";
                                    int UserID = Convert.ToInt32(cmd.ExecuteScalar());

                                    // If a lookup table has no matching row, ExecuteScalar returns
                                    // null and Convert.ToString turns it into an empty string, so
                                    // the record still gets added.
                                    cmd.CommandText = "SELECT Product_Name FROM Products WHERE Product_ID='" + ProdID.ToString() + "'";
                                    record[0] = Convert.ToString(cmd.ExecuteScalar());
                                    cmd.CommandText = "SELECT PC_Name FROM PCs WHERE PC_ID='" + PCID.ToString() + "'";
                                    record[1] = Convert.ToString(cmd.ExecuteScalar());
                                    cmd.CommandText = "SELECT User_Name FROM Users WHERE User_ID='" + UserID.ToString() + "'";
                                    record[2] = Convert.ToString(cmd.ExecuteScalar());

                                    CheckoutList.Add(record);
                                }                                
                            }
                        }
                        trans.Commit();
                    }                   
                }                
            }
            catch (SQLiteException)
            { RecordAction("SQL Error"); }
            catch (Exception)
            { RecordAction("SQL Error"); }
            
            // After a caught error, the list holds only the records completed before the failure.
            return CheckoutList;
        }

        /// <summary>
        /// Returns an empty list of users.
        /// </summary>
        /// <returns>Empty list</returns>
        public List<string[]> ReadUsersTable()
        {
            return new List<string[]>();
        }

        /// <summary>
        /// Returns an empty list of PCs.
        /// </summary>
        /// <returns>Empty list</returns>
        public List<string[]> ReadPCsTable()
        {
            return new List<string[]>();
        }

        /// <summary>
        /// Returns an empty list of products.
        /// </summary>
        /// <returns>Empty list</returns>
        public List<string[]> ReadProductsTable()
        {
            return new List<string[]>();
        }

        /// <summary>
        /// Generates and returns a list of history records.
        /// </summary>
        /// <param name="DBTarget">Target DB</param>
        /// <param name="histMode">Date range filter</param>
        /// <returns>List of history records</returns>
        public static List<string[]> ReadRecordsTable(string DBTarget, HistoryFilter histMode)
        {
            return FilterAndReadRecordsTable(DBTarget, histMode);
        }

        //Parse int into 4 char string
        private static string ParseToFour(string input)
        {
            string result = "";
            // Adds leading zeros until the text is four characters long; longer input comes back
            // unchanged because the loop does not run. Example: "987" becomes "0987".
            for (int i = (4 - input.Length);i > 0;i--)
            {
                result = result + "0";
            }
            result = result + input;
            return result;
        }

        //Parse int into 2 char string
        private static string ParseToTwo(string input)
        {
            string result = "";
            // Same padding to two characters, so month "3" becomes "03" and "12" stays "12".
            for (int i = (2 - input.Length); i > 0; i--)
            {
                result = result + "0";
            }
            result = result + input;
            return result;
        }

        /// <summary>
        /// Removes any history records older than 90 days from database.
        /// </summary>
        /// <param name="DBTarget">Target DB</param>
        public static void CleanRecordsTable(string DBTarget)
        {
            // The cutoff is 90 days before the local current time, and only its date part is kept
            // in the string below.
            DateTime thresholdDate = DateTime.Now;
            thresholdDate = thresholdDate.AddDays(-90);            
            // Padding gives the yyyy-MM-dd form that SQLite's strftime can parse.
            string thresholdDateString = ParseToFour(thresholdDate.Year.ToString()) + "-" + ParseToTwo(thresholdDate.Month.ToString()) + "-" + ParseToTwo(thresholdDate.Day.ToString());

            try
            {
                using (SQLiteConnection connection = new SQLiteConnection("Data Source =" + DBTarget))
                {
                    connection.Open();
                    using (SQLiteTransaction trans = connection.BeginTransaction())
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(connection))
                        {
                            cmd.Transaction = trans;
                            // strftime('%s') turns both sides into Unix seconds, so the comparison
                            // is numeric. The threshold is midnight at the start of the cutoff
                            // day, so rows later on that day are kept. A History_Date that
                            // strftime cannot parse gives NULL, and the comparison is then not
                            // true, so that row is kept.
                            cmd.CommandText = "DELETE FROM History WHERE strftime('%s', History_Date) < strftime('%s', @threshold)";
                            cmd.Parameters.AddWithValue("@threshold", thresholdDateString);
                            cmd.ExecuteNonQuery();
                        }
                        trans.Commit();
                    }
                }
            }
            catch (SQLiteException)
            { RecordAction("SQL Error"); }
            catch (Exception)
            { RecordAction("SQL Error"); }
        }        

        //Declare table as History and start counting rows, skipping any that are too old.
        //Item 0 is type of action. Item 1 is product. Item 2 is PC. Item 3 is user. Item 4 is time of action.
        private static List<string[]> FilterAndReadRecordsTable(string DBTarget, HistoryFilter histMode)
        {
            List<string[]> RecordsList = new List<string[]>();
            DateTime thresholdDate = DateTime.Now;
            if (histMode == HistoryFilter.WEEK)
            {
                thresholdDate = thresholdDate.AddDays(-7);
            }
            else if(histMode == HistoryFilter.MONTH)
            {
                thresholdDate = thresholdDate.AddDays(-30);
            }
            else
            {
                thresholdDate = thresholdDate.AddDays(-90);
            }
            
            // Built the same way as in CleanRecordsTable, so the cutoff is midnight at the start
            // of the chosen day.
            string thresholdDateString = ParseToFour(thresholdDate.Year.ToString()) + "-" + ParseToTwo(thresholdDate.Month.ToString()) + "-" + ParseToTwo(thresholdDate.Day.ToString());

            try
            {
                using (SQLiteConnection connection = new SQLiteConnection("Data Source =" + DBTarget))
                {
                    connection.Open();                    
                    using (SQLiteTransaction trans = connection.BeginTransaction())
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(connection))
                        {
                            bool Finished = false;
                            cmd.Transaction = trans;
                            // Finds only the lowest History_ID dated strictly after the cutoff.
                            // Every row from that ID upward is then read without any further date
                            // check, so the filter only sets where the walk starts.
                            cmd.CommandText = "SELECT History_ID FROM History WHERE strftime('%s', History_Date) > strftime('%s', @threshold) ORDER BY History_ID LIMIT 1";
                            cmd.Parameters.AddWithValue("@threshold", thresholdDateString);
                            // With no matching row, the null result converts to 0, the loop is
                            // skipped, and an empty list is returned.
                            int firstID = Convert.ToInt32(cmd.ExecuteScalar());
                            // The later queries reuse this command without @threshold, so the
                            // binding is cleared first.
                            cmd.Parameters.Clear();
                            if (firstID > 0)
                            {
                                int currentID = firstID;
                                while (!Finished)
                                {
                                    // The query uses >= together with currentID = nextHistory + 1,
                                    // so each ID is read once. Example: starting at 12, ID 12 is
                                    // read and the next search is for IDs of 13 or higher.
                                    cmd.CommandText = "SELECT History_ID FROM History WHERE History_ID>=" + currentID.ToString();
                                    int nextHistory = Convert.ToInt32(cmd.ExecuteScalar());
                                    if (nextHistory == 0)
                                    {
                                        Finished = true;
                                    }
                                    else
                                    {
                                        string[] record = new string[5];

                                        cmd.CommandText = "SELECT Action_Code FROM History WHERE History_ID='" + nextHistory.ToString() + "'";
                                        int code = Convert.ToInt32(cmd.ExecuteScalar());
                                        // The numeric code becomes a label through ActionType; the
                                        // raw code is still used for the branch below.
                                        record[0] = ActionType(code);

                                        cmd.CommandText = "Select History_Date FROM History WHERE History_ID='" + nextHistory.ToString() + "'";
                                        // The date is kept as the text stored in the table, not
                                        // reformatted.
                                        string hDate = Convert.ToString(cmd.ExecuteScalar());
                                        record[4] = hDate;

                                        // Codes 0 to 3 are the service start and stop actions in
                                        // ActionType. They get "N/A" for product, PC and user, and
                                        // no name lookups run for them.
                                        if (code == 0 || code == 1 || code == 2 || code == 3)
                                        {
                                            record[1] = "N/A";
                                            record[2] = "N/A";
                                            record[3] = "N/A";
                                        }
                                        else
                                        {
                                            // For every other code, including unmapped ones, the
                                            // names are fetched as in ReadCheckoutTable; a missing
                                            // row yields ID 0 or an empty name.
                                            cmd.CommandText = "SELECT Product_ID FROM History WHERE History_ID='" + nextHistory.ToString() + "'";
                                            int ProdID = Convert.ToInt32(cmd.ExecuteScalar());
                                            cmd.CommandText = "SELECT PC_ID FROM History WHERE History_ID='" + nextHistory.ToString() + "'";
                                            int PCID = Convert.ToInt32(cmd.ExecuteScalar());
                                            cmd.CommandText = "SELECT User_ID FROM History WHERE History_ID='" + nextHistory.ToString() + "'";
                                            int UserID = Convert.ToInt32(cmd.ExecuteScalar());

                                            cmd.CommandText = "SELECT Product_Name FROM Products WHERE Product_ID='" + ProdID.ToString() + "'";
                                            record[1] = Convert.ToString(cmd.ExecuteScalar());
                                            cmd.CommandText = "SELECT PC_Name FROM PCs WHERE PC_ID='" + PCID.ToString() + "'";
                                            record[2] = Convert.ToString(cmd.ExecuteScalar());
                                            cmd.CommandText = "SELECT User_Name FROM Users WHERE User_ID='" + UserID.ToString() + "'";
                                            record[3] = Convert.ToString(cmd.ExecuteScalar());
                                        }

                                        RecordsList.Add(record);
                                        currentID = nextHistory + 1;
                                    }
                                }
                            }
                        }
                        trans.Commit();
                    }                    
                }
            }
            catch (SQLiteException)
            { RecordAction("SQL Error"); }
            catch (Exception)
            { RecordAction("SQL Error"); }

            // On error, this holds the records finished before the exception.
            return RecordsList;
        }

        //Each number corresponds to a type of action.
        //Note that 4 is no longer used.
        private static string ActionType(int code)
        {
            // Codes 4 and 6, negative numbers and anything above 9 fall through to "Non-Standard
            // DB Entry".
            if (code == 0)
            {
                return "Service Start";
            }
            else if (code == 1)
            {
                return "Failed Service Start";
            }
            else if (code == 2)
            {
                return "Service Stop";
            }
            else if (code == 3)
            {
                return "Failed Service Stop";
            }
            else if (code == 5)
            {
                return "Checkout";
            }
            else if (code == 7)
            {
                return "Failed Checkout";
            }
            else if (code == 8)
            {
                return "Checkin";
            }
            else if (code == 9)
            {
                return "Failed Checkin";
            }
            return "Non-Standard DB Entry";
        }

        /// <summary>
        /// Get the current count of checkouts of a specified license in the database.
        /// </summary>
        /// <param name="DBTarget">Target DB</param>
        /// <param name="prodname">Name of license</param>
        /// <returns></returns>
        public static int GetCheckoutsCount(string DBTarget, string prodname)
        {
            int Result = 0;
            string Num = "";
            string Name = "";
            // Only Name is used in the query; Num is parsed but not read here. A null prodname
            // throws before the try, so the caller sees that exception.
            ParseProductName(prodname, out Num, out Name);

            try
            {
                using (SQLiteConnection connection = new SQLiteConnection("Data Source =" + DBTarget))
                {
                    connection.Open();
                    using (SQLiteTransaction trans = connection.BeginTransaction())
                    {
                        using (SQLiteCommand cmd = new SQLiteCommand(connection))
                        {
                            cmd.Transaction = trans;
                            // The product must match Product_Name exactly. With no match, the null
                            // result becomes 0, and the count below is taken for Product_ID 0.
                            cmd.CommandText = "SELECT Product_ID FROM Products WHERE Product_Name=@name";
                            cmd.Parameters.AddWithValue("@name", Name);
                            int prodid = Convert.ToInt32(cmd.ExecuteScalar());
                            cmd.Parameters.Clear();
                            // Counts Checked_Out rows that carry the resolved product ID.
                            cmd.CommandText = "SELECT COUNT(*) FROM Checked_Out WHERE Product_ID='" + prodid.ToString() + "'";
                            Result = Convert.ToInt32(cmd.ExecuteScalar());
                        }
                        trans.Commit();
                    }
                }
            }
            catch (SQLiteException)
            {
                RecordAction("SQL Error");
                // An error returns 0, the same value as having no checkouts, so callers cannot
                // tell the two apart.
                Result = 0;
            }
            catch (Exception)
            {
                RecordAction("SQL Error");
                Result = 0;
            }
                       
            return Result;
        }

        //Given a string, this function will pull out the product number by itself and this product name by itself
        private static void ParseProductName(string FullString, out string Num, out string Name)
        {
            // Names that start with a digit and hold a space are taken as "number name" pairs. The
            // rest (an empty name too) go to the special-case parser.
            if(FullString.IndexOf(' ') < 0 || !(Char.IsDigit(FullString[0])))
            {
                ParseProductName_NewProducts(FullString,out Num, out Name);
                return;
            }

            // Example: "1020 Alpha Beta" gives Num "1020" and Name "Alpha Beta".
            char[] delim = {' '};
            string[] Split;
            // A count of 2 splits only at the first space, so the name keeps its own spaces.
            Split = FullString.Split(delim, 2);            
            Num = Split[0];
            Name = Split[1];
        }

        //Need special cases for products that don't use the 10xx.xx.x-xx format (like Bentley)
        private static void ParseProductName_NewProducts(string FullString, out string Num, out string Name)
        {
            // The whole input becomes the name, and the number is set to the fixed text "UNKNOWN".
            Name = FullString;
            Num = "UNKNOWN";
               
        }

        //Adds a shorthand text of an error to the log path
        private static void RecordAction(string action)
        {
            try
            {
                // Registry.GetValue returns null when the key is missing and the empty default
                // when the value is missing. Either case makes AppendAllText throw, and the catch
                // below absorbs it.
                string logpath = (string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Garvavia\Paths", "FLMLogPath", string.Empty);
                // Each entry is the local time, ": ", the action text and a newline; AppendAllText
                // creates the file if it does not exist.
                File.AppendAllText(logpath, DateTime.Now.ToString() + ": " + action + "\n");
            }
            catch
            {
                // ignored
            }
        }
    }
}
