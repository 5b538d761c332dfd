/*
 * Loads the prompts of one language from the WelneRel2020.mdb database under the common
 * application data folder into a dictionary keyed by prompt id, and serves them by id with a
 * fallback supplied by the caller. The constructor reads through ODBC, and a second loader does
 * the same through OLE DB. Both first look up the language's column name in the Languages table,
 * then read every row of Strings, taking the language column and falling back to the DEV column
 * when it is empty. Any failure is swallowed and leaves the dictionary with whatever rows were
 * added before it, so GetString returns the default for the rest.
 */
using System;
using System.Collections.Generic;

namespace Welvidex.WelneRel
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class Strings
    {

        //
        // The database access is using ODBC or OLE-DB
        // ODBC is used to navigate between 32bits programs and 64bits programs


        // To deal with the 32bits/64bits environment, this class is used.
        // Typically, WelneRel uses ODBC to read the MDB database



        private static System.Data.OleDb.OleDbConnection m_con;
        /// <summary>
        /// Both connections are static, so all instances share them and each load replaces them.
        /// </summary>
        private static System.Data.Odbc.OdbcConnection m_conODBC;

        private int m_nLanguageId;

        // Vector of strings
        private Dictionary<int, string> m_Strings = new Dictionary<int, string>();


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="nLanguageId"> Language id prompt</param>
        public Strings(int nLanguageId)
        {
            m_nLanguageId = nLanguageId;
            // The success flag is ignored, so a failed load just leaves m_Strings partly or wholly
            // empty.
            InitializeStringsODBC();
        }

        // Read the database with the specified access
        private bool InitializeStrings()
        {
            bool bRes = false;


            string strLanguageName = "DEV";

            string strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" +
                                    System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)+
                                    @"\Welvidex\Data\WelneRel2020.mdb;";

            // A process with 8-byte pointers is 64-bit, and the Jet 4.0 provider is not available
            // there, so the ACE 12.0 provider opens the same file instead.
            if (IntPtr.Size != 4)
            {
                strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" +
                                 System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) +
                                 @"\Welvidex\Data\WelneRel2020.mdb;";
            }
            string strSelect1 = "SELECT LanguageName FROM Languages WHERE LANGID = " + m_nLanguageId.ToString(); 
            string strSelect2 = "";

            try
            {
                m_con = new System.Data.OleDb.OleDbConnection();
                m_con.ConnectionString = strConnection;
                m_con.Open();

                System.Data.OleDb.OleDbCommand myCommand = new System.Data.OleDb.OleDbCommand();
                myCommand.Connection = m_con;
                myCommand.CommandText = strSelect1;

                System.Data.OleDb.OleDbDataReader myReader = myCommand.ExecuteReader();
                // If several rows match, the last string value wins. If none match, or the value
                // is not a string, DEV stays as the column name.
                while (myReader.Read())
                {
                    var id = myReader.GetValue(0);

                    if (id is string)
                        strLanguageName = id as string;
                }
                myReader.Close();

                // The language name is used as a column name: accept only a plain identifier
                if (!System.Text.RegularExpressions.Regex.IsMatch(strLanguageName, "^[A-Za-z0-9_]+$"))
                    strLanguageName = "DEV";

                strSelect2 = "SELECT IdPrompt, " + strLanguageName + ", DEV FROM Strings";
                myCommand.CommandText = strSelect2;
                myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    var id = myReader.GetValue(0);

                    if (id is int)
                    {
                        string strString = "";

                        var str = myReader.GetValue(1);
                        if (str != null)
                            strString = str.ToString();

                        // A null column comes back as DBNull, whose ToString is empty, so a
                        // missing translation also falls back to the DEV text.
                        if (string.IsNullOrEmpty(strString))
                        {
                            str = myReader.GetValue(2);
                            if (str != null)
                                strString = str.ToString();
                        }

                        // Rows that are empty in both columns are skipped. A repeated IdPrompt
                        // makes Add throw, which ends the loop in the catch below with bRes still
                        // false.
                        if (!string.IsNullOrEmpty(strString))
                            m_Strings.Add(Convert.ToInt32(id), strString);
                    }
                }
                bRes = true;
            }
            catch (Exception)
            {
                ;
            }
            finally
            {
                m_con.Close();
            }

            return bRes;
        }

        // Read the database through ODBC
        private bool InitializeStringsODBC()
        {
            bool bRes = false;

            string strLanguageName = "DEV";

            string strConnection = "DRIVER={Welvidex ODBC Driver};UID=;PWD=;DBQ=" + 
                System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";

            string strConnectionAdvance = "DRIVER={Advance ODBC Driver};UID=;PWD=;DBQ=" + 
                System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Welvidex\Data\WelneRel2020.mdb;";

            string strSelect1 = "SELECT LanguageName FROM Languages WHERE LANGID = " + m_nLanguageId.ToString();

            string strSelect2 = "";

            try
            {
                m_conODBC = new System.Data.Odbc.OdbcConnection();
 
                m_conODBC.ConnectionString = strConnection;

                try
                {
                    // A failure with the first driver is swallowed here and detected through the
                    // connection state below, so the second driver gets a try. If that one also
                    // fails, the outer catch returns false.
                    m_conODBC.Open();
                }
                catch (System.Data.Odbc.OdbcException)
                {
                    ;
                }

                if (m_conODBC.State != System.Data.ConnectionState.Open)
                {
                    m_conODBC.ConnectionString = strConnectionAdvance;

                    m_conODBC.Open();
                }

                System.Data.Odbc.OdbcCommand myCommand = new System.Data.Odbc.OdbcCommand();
                myCommand.Connection = m_conODBC;
                myCommand.CommandText = strSelect1;

                System.Data.Odbc.OdbcDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    var id = myReader.GetValue(0);

                    if (id is string)
                    {
                        strLanguageName = id as string;
                    }
                }

                myReader.Close();

                // The language name is used as a column name: accept only a plain identifier
                if (!System.Text.RegularExpressions.Regex.IsMatch(strLanguageName, "^[A-Za-z0-9_]+$"))
                    strLanguageName = "DEV";

                // For a language named FRA this reads SELECT IdPrompt, FRA, DEV FROM Strings, so
                // column 1 is the translation and column 2 is the DEV text used as fallback.
                strSelect2 = "SELECT IdPrompt, " + strLanguageName + ", DEV FROM Strings";

                myCommand.CommandText = strSelect2;

                myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    // Rows whose id is not read as an int are ignored, such as a row with a null
                    // IdPrompt.
                    var id = myReader.GetValue(0);

                    if (id is int)
                    {
                        string strString = "";

                        var str = myReader.GetValue(1);
                        if (str != null)
                            strString = str.ToString();

                        if (string.IsNullOrEmpty(strString))
                        {
                            str = myReader.GetValue(2);
                            if (str != null)
                                strString = str.ToString();
                        }

                        if (!string.IsNullOrEmpty(strString))
                            m_Strings.Add(Convert.ToInt32(id), strString);
                    }
                }

                bRes = true;

            }
            catch (Exception)
            {
                ;
            }
            finally
            {
                // Runs on both success and failure, so the connection is closed even after a
                // partial read.
                m_conODBC.Close();
            }

            return bRes;
        }

        // Get the prompt of the specified language
        public string GetString(int nId, string strDefault)
        {
            string strRes = "";

            // On a miss TryGetValue leaves strRes null, so it is replaced: GetString(7, "Open")
            // returns "Open" when prompt 7 was not loaded.
            if (!m_Strings.TryGetValue(nId, out strRes))
                strRes = strDefault;

            return strRes;
        }
    }
}
