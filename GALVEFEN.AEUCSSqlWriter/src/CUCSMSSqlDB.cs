/*
 * Writes transaction values into SQL Server tables with ADO.NET. WriteTable uses the transaction's
 * flags to choose one of three paths: a parameterized DELETE on the key columns, an upsert that
 * selects the keyed rows and lets a SqlCommandBuilder generate an INSERT or UPDATE, or a plain
 * insert of one new row. Each path reads column values from the transaction's SqlTableValueMap, so
 * GetSqlTableValues must have filled it first. Each call opens its own connection from the given
 * string and disposes it, and apart from TestDBConnection, exceptions reach the caller.
 */
using System;
using System.Data;
using System.Text;
using System.Data.Common;
using System.Data.SqlClient;
using System.Collections.Generic;

namespace GALVEFEN.AEUCSSqlWriter
{
  internal class CUCSMSSqlDB
  {
    /// <summary>
    /// Any failure, from a malformed connection string to an unreachable server, comes back as
    /// false instead of an exception.
    /// </summary>
    public bool TestDBConnection(String connectionString)
    {
      try
      {
        using (SqlConnection dConn = new SqlConnection(connectionString))
        {
          dConn.Open();
          dConn.Close();
          return true;
        }
      }
      catch (Exception)
      {
        return false;
      }
    }


    /// <summary>
    /// Returns true for any list, including null, without reading it.
    /// </summary>
    public bool InitializeTransactionFields(List<CUCSSqlBaseTransaction> tranactions)
    {
      try
      {
        return true;
      }
      catch (Exception)
      {
        return false;
      }
    }


    protected bool DoDeleteTable ( string connectionString, CUCSSqlBaseTransaction t )
    {
      // A transaction not flagged for delete returns false before any connection is made.
      if (!t.IsDelete) return false;

      using (SqlConnection dConn = new SqlConnection(connectionString))
      {
        SqlCommandBuilder sqlBuilder = new SqlCommandBuilder();
        bool bFirst = true;
        Dictionary<string, object> keyParams = new Dictionary<string, object>();
        // Each IsUpdateKey field adds one quoted column and one parameter, so key fields OrderId
        // and Line on table T give DELETE FROM T WHERE [OrderId] = @key0 AND [Line] = @key1. With
        // no key field the text ends in a bare WHERE and execution throws.
        StringBuilder aSqlDelete = new StringBuilder("DELETE FROM " + t.SqlTable + " WHERE");
        foreach (CUCSSqlTransactionField field in t.UCSFields)
        {
          if (field.IsUpdateKey)
          {
            // Names come from the running count, so they are unique and numbered from zero in
            // field order.
            string paramName = "@key" + keyParams.Count;
            object keyValue = t.SqlTableValueMap.ColumnValMap[field.ColumnName];
            keyParams.Add(paramName, keyValue);
            if (!bFirst)
              aSqlDelete.AppendFormat(" AND {0} = {1}", sqlBuilder.QuoteIdentifier(field.ColumnName), paramName);
            else
            {
              aSqlDelete.AppendFormat(" {0} = {1}", sqlBuilder.QuoteIdentifier(field.ColumnName), paramName);
              bFirst = false;
            }
          }
        }
        SqlCommand dCommand = new SqlCommand(aSqlDelete.ToString(), dConn);
        foreach (KeyValuePair<string, object> kp in keyParams)
        {
          // A null value is sent as DBNull.Value because a parameter whose value is null counts as
          // not supplied and the command fails.
          dCommand.Parameters.AddWithValue(kp.Key, kp.Value ?? DBNull.Value);
        }
        dCommand.Connection.Open();
        dCommand.ExecuteNonQuery();
        dCommand.Connection.Close();
        return true;
      }
    }


    protected bool DoUpdateTable(string connectionString, CUCSSqlBaseTransaction t)
    {
      if (!t.IsUpdate) return false;

      using (SqlConnection dConn = new SqlConnection(connectionString))
      {
        bool bFirst = true;
        Dictionary<string, object> keyParams = new Dictionary<string, object>();
        // The WHERE clause is built the same way as in DoDeleteTable, but here it selects the
        // keyed rows so the adapter can compare against them.
        StringBuilder aSqlSelect = new StringBuilder("SELECT * FROM " + t.SqlTable + " WHERE");
        SqlCommandBuilder sqlBuilder = new SqlCommandBuilder();
        foreach (CUCSSqlTransactionField field in t.UCSFields)
        {
          if (field.IsUpdateKey)
          {
            string paramName = "@key" + keyParams.Count;
            object keyValue = t.SqlTableValueMap.ColumnValMap[field.ColumnName];
            keyParams.Add(paramName, keyValue);
            if (!bFirst)
              aSqlSelect.AppendFormat(" AND {0} = {1}", sqlBuilder.QuoteIdentifier(field.ColumnName), paramName);
            else
            {
              aSqlSelect.AppendFormat(" {0} = {1}", sqlBuilder.QuoteIdentifier(field.ColumnName), paramName);
              bFirst = false;
            }
          }
        }

        SqlDataAdapter dAdapter = new SqlDataAdapter(aSqlSelect.ToString(), dConn);
        foreach (KeyValuePair<string, object> kp in keyParams)
        {
          dAdapter.SelectCommand.Parameters.AddWithValue(kp.Key, kp.Value ?? DBNull.Value);
        }
        DataTable dTable = new DataTable(t.SqlTable);
        // Attaching the builder lets Update generate INSERT and UPDATE statements from this
        // select. The UPDATE can only be generated when the select returns a primary key or unique
        // column.
        sqlBuilder.DataAdapter = dAdapter;
        int iRowsFilled = dAdapter.Fill(dTable);

        if (iRowsFilled == 0) // Add new item
        {
          DataRow dNewRow = dTable.NewRow();
          foreach (KeyValuePair<string, object> kv in t.SqlTableValueMap.ColumnValMap)
          {
            dNewRow[kv.Key] = kv.Value;
          }
          dTable.Rows.Add(dNewRow);
          dAdapter.Update(dTable);
          dTable.AcceptChanges();
        }
        else // Update existing table values
        {
          // Every matching row, even if several match, receives all mapped values, key columns
          // included.
          foreach (DataRow dRow in dTable.Rows)
          {
            foreach (KeyValuePair<string, object> kv in t.SqlTableValueMap.ColumnValMap)
            {
              dRow[kv.Key] = kv.Value;
            }
          }
          dAdapter.Update(dTable);
          dTable.AcceptChanges();
        }
        return true;
      }
    }


    /// <summary>
    /// Inserts without any key check, so calling it twice for the same values adds two rows unless
    /// table constraints refuse the second.
    /// </summary>
    public bool DoWriteTable ( string connectionString, CUCSSqlBaseTransaction t )
    {
      using (SqlConnection dConn = new SqlConnection(connectionString))
      {
        string sSQLSelect = "SELECT * FROM " + t.SqlTable;
        SqlCommand dCmd = new SqlCommand(sSQLSelect, dConn);
        SqlDataAdapter dAdapter = new SqlDataAdapter(dCmd);
        SqlCommandBuilder dBuilder = new SqlCommandBuilder(dAdapter);

        DataTable dTable = new DataTable(t.SqlTable);
        // FillSchema loads column definitions but no rows, which gives the new row typed columns
        // and gives the builder a schema for the INSERT. Columns absent from the map keep the
        // row's default.
        dAdapter.FillSchema(dTable, SchemaType.Mapped);
        // Get the new row and apply it to the in-memory table
        DataRow dNewRow = dTable.NewRow();
        
        foreach ( KeyValuePair<string, object> kv in t.SqlTableValueMap.ColumnValMap )
        {
          dNewRow[kv.Key] = kv.Value;
        }
        dTable.Rows.Add(dNewRow);
        dAdapter.Update(dTable);
        dTable.AcceptChanges();
      }

      return true;
    }


    public bool WriteTable(string connectionString, CUCSSqlBaseTransaction t)
    {
      // Delete takes precedence over update, and update over insert.
      if (t.IsDelete)
      {
        return DoDeleteTable(connectionString, t);
      }
      else if (t.IsUpdate)
      {
        return DoUpdateTable(connectionString, t);
      }
      else
      {
        return DoWriteTable(connectionString, t);
      }
    }


    /// <summary>
    /// The statement has no WHERE clause, so it removes every row of the named table. The name is
    /// inserted into the SQL without quoting.
    /// </summary>
    public bool ClearTable ( string connectionString, string table )
    {
      using (SqlConnection dConn = new SqlConnection(connectionString))
      {
        SqlCommandBuilder sqlBuilder = new SqlCommandBuilder();
        string sqlDelete = "DELETE FROM " + table;
        SqlCommand dCommand = new SqlCommand(sqlDelete, dConn);
        dCommand.Connection.Open();
        dCommand.ExecuteNonQuery();
        dCommand.Connection.Close();
        return true;
      }
    }

    
  }
}
