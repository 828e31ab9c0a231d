/*
 * Records a clock's status, accepting every data record and adding {CLOCKSTATUS}, {ENGINENAME} and
 * {LASTCOMMTIME} to the inherited system fields. GetSqlTableValues walks the configured fields.
 * For each, it borrows the delegate, type and flag from the system field of the same name, runs
 * the delegate against the clock and stores the field's value under its column, where the database
 * writer reads it.
 */
using System;
using System.Xml.Serialization;
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEUCSSqlWriter
{
  public class CUCSSqlClockStatusTransaction : CUCSSqlBaseTransaction
  {
    #region Constructor
    public CUCSSqlClockStatusTransaction()
    {
      {
        CUCSSqlTransactionField uf1 = new CUCSSqlTransactionField();

        uf1.Name = "{CLOCKSTATUS}";
        uf1.SystemDefined = true;
        uf1.SetFieldData = new UCSTransactionFieldDelegate(ClockStatusString);
        m_systemFields.Add(uf1);

        CUCSSqlTransactionField uf2 = new CUCSSqlTransactionField();
        uf2.Name = "{ENGINENAME}";
        uf2.SystemDefined = true;
        uf2.SetFieldData = new UCSTransactionFieldDelegate(ClockEngineName);
        m_systemFields.Add(uf2);

        CUCSSqlTransactionField uf3 = new CUCSSqlTransactionField();
        uf3.Name = "{LASTCOMMTIME}";
        uf3.SystemDefined = true;
        uf3.SetFieldData = new UCSTransactionFieldDelegate(LastClockCommTime);
        uf3.FieldType = typeof(DateTime);
        m_systemFields.Add(uf3);
      }
    }
    #endregion

    #region Field Delegates
    public static Object ClockStatusString(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      String status;
      // Active is written as "Connected", and every other status as its enum name.
      if (iClock.Status == ClockStatus.Active)
      {
        status = "Connected";
      }
      else
      {
        status = iClock.Status.ToString();
      }
      f.FieldString = status;
      return status;
    }


    public static Object ClockEngineName(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      // On any exception, for example a null engine, the method returns null and leaves
      // FieldString unchanged.
      try
      {
        String engineName = iClock.GetClockEngine().EngineName;
        f.FieldString = engineName;
        return engineName;
      }
      catch (Exception)
      {
        return null;
      }
    }


    public static Object LastClockCommTime(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      String lt = iClock.LastDataReceived.ToString();
      f.FieldString = lt;
      return lt;
    }
    #endregion


    #region Transaction Functions
    public override bool MatchesDataRecord(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      return true;
    }


    internal override CUCSSqlTableValueMap GetSqlTableValues(IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      String setFieldValue = null;
      CUCSSqlTableValueMap tableMap = new CUCSSqlTableValueMap();
      foreach (CUCSSqlTransactionField uf in UCSFields)
      {
        if (String.IsNullOrEmpty(uf.ColumnName))
        {
          String fs = AEUCSSqlWriter.Properties.Resources.ERR_COLNAME_MISSING;
          // A field with no column name aborts the whole map with an exception whose text combines
          // ERR_COLNAME_MISSING, the transaction name and the field name.
          throw new Exception(String.Format(fs, this.Name, uf.Name));
        }

        CUCSSqlTransactionField f = FindSystemTransactionField(uf);
        if (f != null)
        {
          // Copying these lets a configured {LASTCOMMTIME} field, for example, be computed by
          // LastClockCommTime.
          uf.FieldType = f.FieldType;
          uf.SetFieldData = f.SetFieldData;
          uf.SystemDefined = f.IsSystemDefined;
        }
        if (uf.SetFieldData != null)
        {
          // No data record is passed, so delegates called here can draw only on the clock and the
          // transaction.
          setFieldValue = (string)uf.SetFieldData(this, uf, iClock, null);
        }

        // For example, when the engine lookup throws, ClockEngineName returns null, and
        // FieldString is reset to "" here before the value is stored.
        if (String.IsNullOrEmpty(setFieldValue))
        {
          setFieldValue = "";
          uf.FieldString = "";
        }

        tableMap.ColumnValMap.Add(uf.ColumnName, uf.FieldValue);
      }
      // Kept on the transaction so the database writer can reach it through SqlTableValueMap.
      m_tableValueMap = tableMap;
      return tableMap;
    }
    #endregion

  }
}
