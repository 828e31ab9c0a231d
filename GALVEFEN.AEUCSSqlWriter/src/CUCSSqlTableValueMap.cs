using System.Collections.Generic;



namespace GALVEFEN.AEUCSSqlWriter
{
    // This represents the collection of table values for a row



    public class CUCSSqlTableValueMap
    {
        /// <summary>
        /// Public field keyed by column name. Values are boxed, so the database layer must handle
        /// their runtime types.
        /// </summary>
        public Dictionary<string,object> ColumnValMap;   // this is a mapping from column name to its value, stored
        // as a boxed object . 

        protected bool m_update;

        public CUCSSqlTableValueMap()
        {
            ColumnValMap = new Dictionary<string,object>();
            m_update = false;           
        }

        /// <summary>
        /// Flags the row for update rather than insert; it starts false.
        /// </summary>
        public bool UpdateMode
        {
            get { return m_update; }
            set { m_update = value; }
        }

    }


}
