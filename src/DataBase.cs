/*
 * Wraps ADO.NET access to one SQL Server database whose connection string is read once, in the
 * constructor, from pos.ini beside the executable. Most helpers open a connection of their own for
 * each call and dispose it when done. The overloads that take a SqlConnection and SqlTransaction
 * run on the caller's connection instead, so several statements can share one transaction;
 * updateDataByDs builds on updateData that way. Every command comes from CreateCommand, and
 * GetSqlConnection and Close share the connection field.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace PosSync
{
    /// <summary>
    /// The shop's local SQL Server database. The connection string is the [DataBase]
    /// ConnectionString setting of the application folder's pos.ini.
    /// </summary>
    public class DataBase
    {
        /// <summary>
        /// Fixed at construction; it is "" when pos.ini, its DataBase section or the key is
        /// missing, because ReadIniData is given "" as the default.
        /// </summary>
        private string connectionString;
        /// <summary>
        /// Set only by GetSqlConnection and read by Close; while it is still null, Close does
        /// nothing.
        /// </summary>
        private SqlConnection connection;

        public DataBase()
        {
            connectionString = OperateIniFile.ReadIniData("DataBase", "ConnectionString", "", AppDomain.CurrentDomain.BaseDirectory + "pos.ini");
        }

        /// <summary>
        /// Opens this object's connection, which Close() closes.
        /// </summary>
        public SqlConnection GetSqlConnection()
        {
            connection = new SqlConnection(connectionString);
            connection.Open();
            return connection;
        }

        public void Close()
        {
            if (connection != null)
                connection.Close();
        }

        public object ExecuteScalar(string sql)
        {
            // A null parameter array makes CreateCommand add no parameters.
            return ExecuteScalar(sql, null);
        }

        public object ExecuteScalar(string sql, SqlParameter[] param)
        {
            // The scalar is read before the using block disposes the connection, so the returned
            // object does not depend on the connection.
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                return ExecuteScalar(sql, param, conn, null);
            }
        }

        public object ExecuteScalar(string sql, SqlParameter[] param, SqlConnection conn, SqlTransaction tran)
        {
            using (SqlCommand cmd = CreateCommand(sql, param, conn, tran))
            {
                object o = cmd.ExecuteScalar();
                // Detaches the parameters from this command so the same SqlParameter instances can
                // be added to another command, since a parameter can belong to only one collection
                // at a time.
                cmd.Parameters.Clear();
                return o;
            }
        }

        /// <summary>
        /// Runs a non-query on its own connection with no transaction and returns ExecuteNonQuery's
        /// affected-row count.
        /// </summary>
        public int update(string sql)
        {
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                return updateData(sql, null, conn, null);
            }
        }

        public int updateData(string sql, SqlParameter[] param, SqlConnection conn, SqlTransaction tran)
        {
            using (SqlCommand cmd = CreateCommand(sql, param, conn, tran))
            {
                int i = cmd.ExecuteNonQuery();
                cmd.Parameters.Clear();
                return i;
            }
        }

        /// <summary>
        /// Inserts every row of each table into the table of the same name, columns by name. A
        /// null value is left out of its row's INSERT, so the column's default applies.
        /// </summary>
        public void updateDataByDs(DataSet ds, SqlConnection conn, SqlTransaction tran)
        {
            foreach (DataTable dt in ds.Tables)
            {
                foreach (DataRow dr in dt.Rows)
                {
                    // The column list is rebuilt for each row because null values are skipped, so
                    // rows of one table can produce different INSERT statements.
                    List<string> columns = new List<string>();
                    List<SqlParameter> param = new List<SqlParameter>();
                    foreach (DataColumn dc in dt.Columns)
                    {
                        if (dr.IsNull(dc))
                            continue;
                        columns.Add(dc.ColumnName);
                        // Names follow the count of values kept so far: a row with values in A and
                        // C but null in B binds @P0 to A and @P1 to C.
                        param.Add(new SqlParameter("@P" + param.Count, dr[dc]));
                    }
                    string sql = "insert into " + dt.TableName + " (" + string.Join(",", columns) + ") values ("
                        + string.Join(",", param.ConvertAll(p => p.ParameterName)) + ")";
                    // Runs on the caller's connection and transaction, so a failing row throws out
                    // of both loops and the caller decides whether to roll back.
                    updateData(sql, param.ToArray(), conn, tran);
                }
            }
        }

        public DataTable GetDataTable(string sql)
        {
            // SqlDataAdapter.Fill opens the closed connection itself and closes it again, so no
            // Open call is needed here.
            using (SqlConnection conn = new SqlConnection(connectionString))
            using (SqlDataAdapter da = new SqlDataAdapter(sql, conn))
            {
                DataTable dt = new DataTable();
                da.Fill(dt);
                return dt;
            }
        }

        public List<Dictionary<string, object>> getDictionaryList(string sql)
        {
            List<Dictionary<string, object>> list = new List<Dictionary<string, object>>();
            foreach (DataRow dr in GetDataTable(sql).Rows)
            {
                Dictionary<string, object> row = new Dictionary<string, object>();
                // Every column of the row becomes a key, and a database null is stored as
                // DBNull.Value, not as null.
                foreach (DataColumn dc in dr.Table.Columns)
                {
                    row[dc.ColumnName] = dr[dc];
                }
                list.Add(row);
            }
            return list;
        }

        /// <summary>
        /// The rows of the query as T, each property of T set from the column of its name.
        /// </summary>
        public List<T> GetDataSql<T>(string sql, SqlParameter[] param) where T : new()
        {
            List<T> list = new List<T>();
            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                using (SqlCommand cmd = CreateCommand(sql, param, conn, null))
                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        T item = new T();
                        // Each public property of T needs a column of the same name, or GetOrdinal
                        // throws IndexOutOfRangeException. SetValue also throws when a column's
                        // type differs from its property's type.
                        foreach (var property in typeof(T).GetProperties())
                        {
                            int i = reader.GetOrdinal(property.Name);
                            // A null column leaves the property at the value new T() gave it.
                            if (!reader.IsDBNull(i))
                                property.SetValue(item, reader.GetValue(i));
                        }
                        list.Add(item);
                    }
                }
            }
            return list;
        }

        private SqlCommand CreateCommand(string sql, SqlParameter[] param, SqlConnection conn, SqlTransaction tran)
        {
            SqlCommand cmd = new SqlCommand(sql, conn, tran);
            // tran may be null for a command that runs outside a transaction.
            if (param != null)
                cmd.Parameters.AddRange(param);
            return cmd;
        }
    }
}
