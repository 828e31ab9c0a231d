/*
 * Holds the configuration and built-in fields shared by every SQL transaction. The constructor
 * registers {CLOCKID} and {SYSTEMTIME} as system fields whose delegates compute values at write
 * time, and subclasses add their own. FindSystemTransactionField matches configured fields to
 * these by name. XML serialization fills the attributes and the UCSFields list, while IsDelete,
 * ClockName and the value map are set only from code. Subclasses decide which records apply and
 * build the SqlTableValueMap that the database writer reads.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEUCSSqlWriter
{
  public abstract class CUCSSqlBaseTransaction
  {
    #region Variables
    protected String m_transName;
    protected String m_transDesc;
    protected CUCSSqlConnection m_ucsSqlConnection;
    /// <summary>
    /// Fields read from configuration, each naming a target column.
    /// </summary>
    protected List<CUCSSqlTransactionField> m_transFields;
    /// <summary>
    /// Built-in fields with braced names, looked up by name for each configured field.
    /// </summary>
    protected List<CUCSSqlTransactionField> m_systemFields;
    protected String m_sqlTableName;
    protected String m_clockName;
    protected bool m_bIsUpdate;
    protected bool m_bIsDelete;
    protected String m_connectionName;
    /// <summary>
    /// Stays null until a subclass's GetSqlTableValues assigns it.
    /// </summary>
    protected CUCSSqlTableValueMap m_tableValueMap;
    #endregion

    #region Constructor
    public CUCSSqlBaseTransaction ()
    {
      // Transaction member fields
      m_transFields = new List<CUCSSqlTransactionField>();
      // System member fields
      m_systemFields = new List<CUCSSqlTransactionField>();

      m_clockName = "";
      m_bIsUpdate = false;
      m_bIsDelete = false;

      {
        CUCSSqlTransactionField uf1 = new CUCSSqlTransactionField();
        uf1.Name = "{CLOCKID}";
        uf1.SystemDefined = true;
        uf1.SetFieldData = new UCSTransactionFieldDelegate(TransactionClockID);
        m_systemFields.Add(uf1);

        CUCSSqlTransactionField uf2 = new CUCSSqlTransactionField();
        uf2.Name = "{SYSTEMTIME}";
        uf2.SystemDefined = true;
        uf2.SetFieldData = new UCSTransactionFieldDelegate(TransactionUpdateTime);
        uf2.FieldType = typeof(DateTime);
        m_systemFields.Add(uf2);
      }
    }
    #endregion

    #region Field Delegates
    public static Object TransactionClockID(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      String ret;
      // A live clock's name wins. Otherwise ClockName is used, which is an empty string unless
      // code has set it.
      if (iClock != null)
      {
        ret = iClock.ClockName;
      }
      else
      {
        ret = t.ClockName;
      }
      // Each delegate stores its text in FieldString and returns that same string, which callers
      // cast back to string.
      f.FieldString = ret;
      return ret;
    }


    public static Object TransactionUpdateTime(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec)
    {
      // Local time, formatted by the current culture's default pattern.
      f.FieldString = DateTime.Now.ToString();
      return f.FieldString;
    }
    #endregion

    #region Transaction Properties
    [XmlAttribute("connection")]
    public String Connection
    {
      get { return m_connectionName; }
      set { m_connectionName = value; }
    }
    

    [XmlAttribute("name")]
    public String Name
    {
      get { return m_transName; }
      set { m_transName = value; }
    }


    [XmlAttribute("sqltable")]
    public String SqlTable
    {
      get { return m_sqlTableName; }
      set { m_sqlTableName = value; }
    }


    [XmlAttribute("description")]
    public String Description
    {
      get { return m_transDesc; }
      set { m_transDesc = value; }
    }


    [XmlAttribute("update")]
    public bool IsUpdate
    {
      get { return m_bIsUpdate; }
      set { m_bIsUpdate = value; }
    }

    /// <summary>
    /// Not serialized, so delete mode can only be switched on in code.
    /// </summary>
    [XmlIgnore]
    public bool IsDelete
    {
      get { return m_bIsDelete; }
      set { m_bIsDelete = value; }
    }


    [XmlArray("UCSFields"), XmlArrayItem(ElementName = "UCSField", Type = typeof(CUCSSqlTransactionField))]
    public List<CUCSSqlTransactionField> UCSFields
    {
      get { return m_transFields; }
      set { m_transFields = value; }
    }


    [XmlIgnore]
    public String ClockName
    {
      set { m_clockName = value; }
      get { return m_clockName; }
    }
    
    [XmlIgnore]
    public CUCSSqlTableValueMap SqlTableValueMap
    {
      get { return m_tableValueMap; }
    }
    #endregion

    #region System Methods
    protected virtual CUCSSqlTransactionField FindSystemTransactionField(CUCSSqlTransactionField t)
    {
      foreach (CUCSSqlTransactionField f in m_systemFields)
      {
        // String.Compare here is case-sensitive, so a field named {clockid} finds no system field
        // and the method returns null.
        if (String.Compare(t.Name, f.Name) == 0)
          return f;
      }
      return null;
    }

    public abstract bool MatchesDataRecord(IAEClock iClock, IAEClockUCSDataRecord iDataRec);

    internal abstract CUCSSqlTableValueMap GetSqlTableValues ( IAEClock iClock, IAEClockUCSDataRecord iDataRec );
    #endregion
  }
}
