using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Runtime.InteropServices;

namespace Welvidex.WelneRel
{
    // Custom string class to take Strings from Access Database for translation.
	[System.Runtime.InteropServices.ComVisible(false)]
	public class Strings
	{
        /// <summary>
        /// Static, so every Strings instance shares one connection field and each load replaces it.
        /// </summary>
        private static OleDbConnection m_con;
        private static OdbcConnection m_conODBC;
        private int m_nLanguageId;
        private Dictionary<Int32, string> m_Strings = new Dictionary<Int32, string>();

        /// <summary>
        /// Strings are read once, here. If loading fails, the dictionary stays empty or partly
        /// filled, and GetString then returns the caller's defaults.
        /// </summary>
        public Strings( int nLanguageId )
        {
            m_nLanguageId = nLanguageId;
            InitializeStringsODBC();
        }


        // Intialize Strings using OLE DB
        private bool InitializeStrings()
        {

            bool bReturn = false;

            // Used as the column name when the Languages lookup yields no string value, so the DEV
            // column is read twice.
            string strLanguage = "DEV";

            string strConnectionString = @"Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Environment.GetFolderPath( Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";
            // If we are on a 64 bit machine, we need another provider.
            if (IntPtr.Size != 4)
            {

                strConnectionString = @"Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";
            }

            string strLanguageQuery =  "SELECT LanguageName FROM Languages WHERE LANGID = " + m_nLanguageId.ToString();
            string strStringsQuery = "";

            try
            {
                // Create a connection to the server.
                m_con = new OleDbConnection();
                m_con.ConnectionString = strConnectionString;
                m_con.Open();

                // Create a command
                OleDbCommand cmd = new OleDbCommand();
                cmd.Connection = m_con;
                cmd.CommandText = strLanguageQuery;

                // Execute the command and read it.
                OleDbDataReader reader = cmd.ExecuteReader();
                // If several rows match, the last string value wins.
                while (reader.Read())
                {
                    Object value = reader.GetValue(0);
                    if (value is string)
                    {
                        strLanguage = value as string;
                    }
                }
                reader.Close();

                // Collect all the strings and store them in the dictionary.
                strStringsQuery = "SELECT IdPrompt, [" + strLanguage.Replace("]", "]]") + "], DEV FROM Strings";
                cmd.CommandText = strStringsQuery;
                reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    Object value = reader.GetValue(0);
                    // Rows whose IdPrompt is not an Int32 are skipped.
                    if (value is int)
                    {
                        // Get the string in the appropriate language
                        string strString = "";
                        Object objString = reader.GetValue(1);
                        // A database NULL arrives as DBNull, not null, and its ToString() is
                        // empty, so it falls through to the DEV column.
                        if (objString != null)
                            strString = objString.ToString();

                        // If we didn't have a translation, get the Dev string.
                        if (string.IsNullOrEmpty(strString))
                        {
                            objString = reader.GetValue(2);
                            if (objString != null)
                                strString = objString.ToString();
                        }

                        // If we have a string, add it to the dictionary.
                        if (!string.IsNullOrEmpty(strString))
                        {
                            // Add throws on a duplicate IdPrompt. The outer catch then stops
                            // loading, keeps the strings added so far, and returns false.
                            m_Strings.Add(Convert.ToInt32(value), strString);
                        }
                    }
                }
                // True only when every row was read without an exception.
                bReturn = true;

            }
            catch (Exception) 
            {               
            }
            finally
            {
                // Runs on both success and failure, so the connection is never left open after
                // loading.
                m_con.Close();
            }

            return bReturn;

        }


        // Intialize Strings using ODBC to access newer databases.
        private bool InitializeStringsODBC()
        {

            bool bReturn = false;

            string strLanguage = "DEV";

            // Tried first. The fallback driver below is used only when this one does not open.
            string strConnectionString = @"DRIVER={Welvidex ODBC Driver};UID=;PWD=;DBQ=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";
            string strFallbackConnectionString = @"DRIVER={Advance ODBC Driver};UID=;PWD=;DBQ=" + Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";
            string strLanguageQuery = "SELECT LanguageName FROM Languages WHERE LANGID = " + m_nLanguageId.ToString();
            string strStringsQuery = "";

            try
            {
                // Create a connection to the server.
                m_conODBC = new OdbcConnection();
                m_conODBC.ConnectionString = strConnectionString;
                // Only OdbcException is swallowed here, so the fallback can be tried. Any other
                // exception goes to the outer catch.
                try
                {
                    m_conODBC.Open();
                }
                catch (OdbcException)
                {
                }

                // If we could not connect with the regular driver, use the fallback connection string instead.
                if ( m_conODBC.State != System.Data.ConnectionState.Open )
                {
                    m_conODBC.ConnectionString = strFallbackConnectionString;
                    // If the fallback also fails, the outer catch returns false with no strings
                    // loaded.
                    m_conODBC.Open();
                }

                // Create a command
                OdbcCommand cmd = new OdbcCommand();
                cmd.Connection = m_conODBC;
                cmd.CommandText = strLanguageQuery;

                // Execute the command and read it.
                OdbcDataReader reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    Object value = reader.GetValue(0);
                    if (value is string)
                    {
                        strLanguage = value as string;
                    }
                }
                reader.Close();

                // Collect all the strings and store them in the dictionary.
                strStringsQuery = "SELECT IdPrompt, [" + strLanguage.Replace("]", "]]") + "], DEV FROM Strings";
                cmd.CommandText = strStringsQuery;
                reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    Object value = reader.GetValue(0);
                    if (value is int)
                    {
                        // Get the string in the appropriate language
                        string strString = "";
                        Object objString = reader.GetValue(1);
                        if (objString != null)
                            strString = objString.ToString();

                        // If we didn't have a translation, get the Dev string.
                        if (string.IsNullOrEmpty(strString))
                        {
                            objString = reader.GetValue(2);
                            if (objString != null)
                                strString = objString.ToString();
                        }

                        // If we have a string, add it to the dictionary.
                        if (!string.IsNullOrEmpty(strString))
                        {
                            m_Strings.Add(Convert.ToInt32(value), strString);
                        }
                    }
                }
                bReturn = true;

            }
            catch (Exception)
            {
            }
            finally
            {
                m_conODBC.Close();
            }

            return bReturn;

        }

        // Return a string from the dictionary.
        // If the string isn't there, return the default.
        public string GetString( int nId, string strDefault )
        {
            string strValue = "";
            // On a miss TryGetValue sets strValue to null, so the default must be assigned
            // explicitly.
            if (!m_Strings.TryGetValue(nId, out strValue))
            {
                strValue = strDefault;
            }
            return strValue;

        }
    }
}
