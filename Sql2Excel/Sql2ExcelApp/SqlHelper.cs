/*
 * Wraps a shared SqlConnectionStringBuilder to list databases and user tables and to load one
 * whole table into a DataSet. Every query goes through GetData, which opens a new connection from
 * the builder's current string, so a ChangeDatabase call affects all later queries. GetTableData
 * checks the requested name against GetTableNames before putting it into SQL.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Data;
using System.Data.SqlClient;

namespace Sql2Excel
{
    class SqlHelper
    {
        /// <summary>
        /// Stores the caller's builder reference, so changes made to it outside this class also
        /// reach later queries.
        /// </summary>
        private SqlConnectionStringBuilder sqlConnectionStringBuilder;
        public SqlHelper(SqlConnectionStringBuilder connectionStringBuilder)
        {
            sqlConnectionStringBuilder = connectionStringBuilder;
        }

        public void ChangeDatabase(string databaseName)
        {
            sqlConnectionStringBuilder.InitialCatalog = databaseName;
        }

        public object[] GetDatabaseNames()
        {
            string sql = "select name from sys.databases";
            DataSet ds = this.GetData(sql);
            string[] databaseNames = new string[ds.Tables[0].Rows.Count];
            for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
            {
                databaseNames[i] = ds.Tables[0].Rows[i][0].ToString();
            }
            return databaseNames;
        }

        public object[] GetTableNames()
        {
            // Each name comes back bracketed as [schema].[name], e.g. [dbo].[Orders], the exact
            // form GetTableData accepts; type='U' keeps only user tables.
            string sql = "select '[' + SCHEMA_NAME(schema_id) + '].[' + name + ']' from sys.objects where type='U'";
            DataSet ds = this.GetData(sql);
            string[] tableNames = new string[ds.Tables[0].Rows.Count];
            if (tableNames.Length > 0)
            {
                for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
                {
                    tableNames[i] = ds.Tables[0].Rows[i][0].ToString();
                }
            }
            return tableNames;
        }

        public DataSet GetTableData(string tableName)
        {
            // Needs an exact, case-sensitive match with the bracketed list, so "dbo.Orders"
            // throws; each call runs one extra query for the list.
            if (!this.GetTableNames().Contains(tableName))
            {
                throw new ArgumentException("Unknown table.", "tableName");
            }
            string sql = string.Format(CultureInfo.InvariantCulture, "select * from {0}", tableName);
            DataSet tableData = this.GetData(sql);
            // Names the result table after the bracketed table name.
            tableData.Tables[0].TableName = tableName;
            return tableData;
        }
        internal DataSet GetData(string sql)
        {
            DataSet dataSet = new DataSet();
            // The connection is closed when the using block ends, but the filled DataSet is still
            // returned.
            using (SqlConnection sqlConnection = new SqlConnection(sqlConnectionStringBuilder.ConnectionString))
            {
                sqlConnection.Open();
                SqlCommand sqlCommand = new SqlCommand(sql,sqlConnection);
                SqlDataAdapter dataAdapter = new SqlDataAdapter(sqlCommand);
                dataAdapter.Fill(dataSet);
            }
            return dataSet;
        }
        
    }
}
