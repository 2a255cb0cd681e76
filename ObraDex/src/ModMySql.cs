using Microsoft.VisualBasic.CompilerServices;
using MySql.Data.MySqlClient;
using System;

namespace ObraDex
{
    [StandardModule]
    internal sealed class ModMySql
    {
        private static MySqlConnection ConnectDtb;
        private static MySqlCommand CommandDtb;

        /// <summary>
        /// Builds the connection from the strDtb values as they are now, so each tick uses the
        /// settings it has just read.
        /// </summary>
        public static void CreateConnection()
        {
            ConnectDtb = new MySqlConnection("Database=" + ModSystem.strDtbMeno + ";" + "Data Source=" + ModSystem.strDtbIp + ";" + "User Id=" + ModSystem.strDtbPrMeno + ";" + "Password=" + ModSystem.strDtbHeslo + ";");
        }

        /// <summary>
        /// Errors are reported through erro and never thrown, so callers cannot tell whether the
        /// statement ran.
        /// </summary>
        public static void ExecSql(string SQLString)
        {
            try
            {
                CommandDtb = new MySqlCommand(SQLString, ConnectDtb);
                ConnectDtb.Open();
                CommandDtb.ExecuteScalar();
                ConnectDtb.Close();
            }
            catch (Exception ex)
            {
                ConnectDtb.Close();
                ModSystem.erro(ex.Message, ex.StackTrace);
            }
        }
    }
}
