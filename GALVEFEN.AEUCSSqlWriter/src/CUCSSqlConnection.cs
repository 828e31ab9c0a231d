/*
 * Describes one named database connection as three XML attributes of a UCSSqlConnection element;
 * the writer finds an entry by name, case-insensitively, and passes its connection string on for
 * testing and writing.
 */
using System.Xml;
using System.Xml.Serialization;


namespace GALVEFEN.AEUCSSqlWriter
{
    public class CUCSSqlConnection
    {
        protected string m_connectionString ;
        protected string m_connectionName;
        protected string m_providerName; 


        [XmlAttribute(AttributeName="name")]
        public string ConnectionName 
        {
            get { return m_connectionName; }
            set { m_connectionName = value; }
        }

        [XmlAttribute(DataType="string",AttributeName="connectionstring")]
        public string ConnectionString 
        {
            get { return m_connectionString; }
            set { m_connectionString = value; }
        }

        [XmlAttribute(DataType = "string", AttributeName = "providerName")]
        public string ProviderName
        {
            get { return m_providerName; }
            set { m_providerName = value; }
        }


        /// <summary>
        /// Parameterless constructor required by XmlSerializer.
        /// </summary>
        public CUCSSqlConnection()
        {

        }

    }
}
