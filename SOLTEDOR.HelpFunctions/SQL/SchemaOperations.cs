/*
 * Checks SQL Server catalog views for tables, columns, indexes and other objects, and runs DDL
 * such as dropping or truncating only after such a check succeeds. Each public method builds one
 * statement and hands it to ExecuteQuery on the caller's connection, which returns the first
 * column of the last row read. Names compared against the catalog go in as NVarChar parameters,
 * while names placed into DDL text are wrapped in brackets after QuoteIdentifier doubles any
 * closing bracket. The drop and truncate methods run two commands one after the other on the same
 * connection: the existence query, then the statement.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Data.SqlClient;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools.SQL
{
    public static class SchemaOperations
    {
        static private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        public static bool ExistsColum(SqlConnection con, string table, string colum)
        {
            var queryString = "SELECT COUNT(*) FROM [sys].[columns] WHERE [name] = @colum AND Object_ID = Object_ID(@table)";
            return (int) ExecuteQuery(con, queryString, CreateParameter("@colum", colum), CreateParameter("@table", table)) > 0;
        }

        /// <summary>
        /// Counts user tables (xtype 'U') with the given name in any schema; the cast to int fits
        /// because COUNT(*) returns an int.
        /// </summary>
        public static bool ExistsTable(SqlConnection con, string table)
        {
            var queryString = "SELECT COUNT(*) FROM [sys].[sysobjects] WHERE [name] = @table AND xtype = N'U'";
            return (int) ExecuteQuery(con, queryString, CreateParameter("@table", table)) > 0;
        }

        public static bool ExistsIndex(SqlConnection con, string index)
        {
            // LIKE matches across all tables, so '%' and '_' in the name act as wildcards.
            var queryString = "SELECT COUNT(*) FROM [sys].[indexes] WHERE [name] like @index";
            return (int) ExecuteQuery(con, queryString, CreateParameter("@index", index)) > 0;
        }

        /// <summary>
        /// The table becomes "[dbo].[name]" before Object_ID resolves it, so for table "T" and
        /// index "IX_T" the count is 1 only when IX_T belongs to dbo.T.
        /// </summary>
        private static bool ExistsIndexOnTable(SqlConnection con, string table, string index)
        {
            var queryString = "SELECT COUNT(*) FROM [sys].[indexes] WHERE [name] = @index AND [object_id] = Object_ID(@table)";
            return (int) ExecuteQuery(con, queryString, CreateParameter("@index", index), CreateParameter("@table", "[dbo].[" + QuoteIdentifier(table) + "]")) > 0;
        }

        /// <summary>
        /// LIKE treats '%' and '_' in objectName as wildcards and searches all object types, so
        /// "FK_%" counts every object whose name starts with "FK_".
        /// </summary>
        public static bool ExistsObject(SqlConnection con, string objectName)
        {
            var queryString = "SELECT COUNT(*) FROM [sys].[objects] WHERE [name] like @objectName";
            return (int) ExecuteQuery(con, queryString, CreateParameter("@objectName", objectName)) > 0;
        }

        /// <summary>
        /// The update has no WHERE clause, so the column is cleared in every row.
        /// </summary>
        public static void SetColumnToNull(SqlConnection con, string table, string column)
        {
            var queryString = $"update [dbo].[{QuoteIdentifier(table)}] set [{QuoteIdentifier(column)}] = null;";
            ExecuteQuery(con, queryString);
            logger.Info("Column {0} from table {1} set to NULL.", column, table);
        }

        public static void DropForeignKeyIfItExists(SqlConnection con, string table, string foreignKey)
        {
            if (ExistsObject(con, foreignKey))
            {
                var queryString = $"ALTER TABLE [dbo].[{QuoteIdentifier(table)}] DROP CONSTRAINT [{QuoteIdentifier(foreignKey)}];";
                ExecuteQuery(con, queryString);
                logger.Info("ForeignKey {0} dropped from Table {1}.", foreignKey, table);
            }
        }

        public static void DropIndexIfItExists(SqlConnection con, string table, string index)
        {
            if (ExistsIndexOnTable(con, table, index))
            {
                var queryString = $"DROP INDEX [{QuoteIdentifier(index)}] ON [dbo].[{QuoteIdentifier(table)}];";
                ExecuteQuery(con, queryString);
                logger.Info("Index {0} dropped from table {1}.", index, table);
            }
        }

        /// <summary>
        /// Spalte aus einer Tabelle löschen
        /// </summary>
        /// <param name="table"></param>
        /// <param name="column"></param>
        public static void DropColumnIfItExists(SqlConnection con, string table, string column)
        {
            if (ExistsColum(con, table, column))
            {
                var queryString = $"ALTER TABLE [dbo].[{QuoteIdentifier(table)}] DROP COLUMN [{QuoteIdentifier(column)}];";
                ExecuteQuery(con, queryString);
                logger.Info("Column {0} dropped from table {1}.", column, table);
            }
        }

        public static void TruncateTableIfItExists(SqlConnection con, string table)
        {
            if (ExistsTable(con, table))
            {
                var queryString = $"TRUNCATE TABLE [dbo].[{QuoteIdentifier(table)}];";
                ExecuteQuery(con, queryString);
                logger.Info("Table {0} truncated.", table);
            }
        }

        public static void DropTableIfItExists(SqlConnection con, string table)
        {
            if (ExistsTable(con, table))
            {
                var queryString = $"DROP TABLE [dbo].[{QuoteIdentifier(table)}];";
                ExecuteQuery(con, queryString);
                logger.Info("Table {0} dropped.", table);
            }
        }

        private static SqlParameter CreateParameter(string name, string value)
        {
            // A null value is sent as an empty string rather than as DBNull.
            return new SqlParameter(name, System.Data.SqlDbType.NVarChar) { Value = value ?? string.Empty };
        }

        private static string QuoteIdentifier(string identifier)
        {
            // Inside brackets only ']' needs escaping; doubling it keeps the name one identifier,
            // so "a]b" becomes "a]]b" and is read back as [a]]b]. A null name gives an empty
            // string.
            return identifier == null ? string.Empty : identifier.Replace("]", "]]");
        }

        /// <summary>
        /// ExecuteReader needs the connection to be open already; the method neither opens nor
        /// closes it.
        /// </summary>
        private static object ExecuteQuery(SqlConnection con, string queryString, params SqlParameter[] parameters)
        {
            var command = new SqlCommand
            {
                CommandText = queryString,
                CommandType = System.Data.CommandType.Text,
                Connection = con
            };
            command.Parameters.AddRange(parameters);
            var thisReader = command.ExecuteReader();

            object ret = null;
            try
            {
                // Every row is read and only the last row's first column is kept; the COUNT
                // queries give exactly one row, while DDL and UPDATE statements give none and
                // leave null.
                while (thisReader.Read())
                {
                    ret = thisReader[0];
                }
            }
            finally
            {   // Always call Close when done reading.
                // Closing frees the connection for the next command; without it, the follow-up DDL
                // in the drop and truncate methods would fail on the still-open reader unless the
                // connection allows multiple active result sets.
                thisReader.Close();
            }

            return ret;
        }
    }
}
