/*
 * Loads and saves the service's list of engine configurations as XML. ReadConfiguration
 * deserializes a file, trims the list to at most two entries of distinct EngineConfigType, and
 * clears each entry's IsModified flag. WriteConfiguration serializes the list and clears the flags
 * only after the write succeeds. Both log failures and return null or false instead of throwing,
 * and both get their serializer from CreateOverrider so FormatVersion is written as an attribute.
 */
using System;
using System.Collections;
using System.Xml.Serialization;
using System.IO;

using GALVEFEN.AEClocks;
using GALVEFEN.AEEngine.CommDevice;
using GALVEFEN.AEEngine;

namespace GalveLor
{
    public class GalveLorConfig
    {
        private const int _FORMATVERSION = 1;

        [XmlAttribute]
		public int FormatVersion
		{
			get{ return _FORMATVERSION;}
			// The empty setter lets XmlSerializer read the attribute, but the stored value is
			// discarded, so a loaded configuration always reports format 1.
			set{}
		}

        /// <summary>
        /// Listing both concrete types lets IxnoNorEnetConfig and IxnoNorSerialConfig entries sit
        /// in one untyped list and round-trip with their own element names.
        /// </summary>
        [XmlArrayItem(Type = typeof(IxnoNorEnetConfig)),
         XmlArrayItem(Type = typeof(IxnoNorSerialConfig)),
         XmlArray(ElementName = "EngineConfigurations")]
        public ArrayList EngineConfigurations;
        public GalveLorConfig()
        {
            EngineConfigurations = new ArrayList();
        }

        public static GalveLorConfig ReadConfiguration(string configPath)
        {
            try
            {
                string msg = string.Format("Loading configuration file {0}", configPath);
                GalveLor.WriteLog(NLog.LogLevel.Info, msg, null);
                // A missing file returns null without logging an error, which is the same result a
                // failed read gives.
                if (!File.Exists(configPath))
                {
                    return null;
                }
                XmlSerializer xs = CreateOverrider();
                TextReader tr = new StreamReader(configPath);
                GalveLorConfig cfg = (GalveLorConfig)xs.Deserialize(tr);
                tr.Close();

                // keep at most one configuration of each type

                int count = cfg.EngineConfigurations.Count;
                // For example, five entries are cut to the first two, and if those two share an
                // EngineConfigType the second is dropped, leaving one.
                if (count > 2)
                {
                    cfg.EngineConfigurations.RemoveRange(2, count - 2);
                    count = cfg.EngineConfigurations.Count;
                }

                if (count == 2)  //only one configuration of each type is allowed
                {
                    IxnoNorConfig first = (IxnoNorConfig)cfg.EngineConfigurations[0];
                    IxnoNorConfig second = (IxnoNorConfig)cfg.EngineConfigurations[1];
                    if (first.EngineConfigType == second.EngineConfigType)
                    {
                        cfg.EngineConfigurations.RemoveAt(1);
                    }
                }

                //set the modified flag back
                foreach (IxnoNorConfig config in cfg.EngineConfigurations)
                {
                    // Cleared so that a freshly loaded configuration reads as unchanged to any
                    // later check of IsModified.
                    config.IsModified = false;
                }
                return cfg;
            }
            catch (Exception ex)
            {
                GalveLor.WriteLog(NLog.LogLevel.Error, "Reading service configuration file", ex);
            }
            return null;
        }

        public static bool WriteConfiguration(string configPath, GalveLorConfig cfg)
        {
            try
            {
                XmlSerializer xs = CreateOverrider();

                // Passing false overwrites any existing file instead of appending to it.
                TextWriter tw = new StreamWriter(configPath, false);
                xs.Serialize(tw, cfg);
                tw.Close();

                //reset modified flag after successful save
                foreach (IxnoNorConfig eng in cfg.EngineConfigurations)
                {
                    // Flags are reset only after Serialize returns, so a save that throws leaves
                    // the entries marked as modified.
                    if (eng != null)
                    {
                        eng.IsModified = false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                GalveLor.WriteLog(NLog.LogLevel.Error, "Cannot save service configuration", ex);
            }
            return false;
        }

        public static XmlSerializer CreateOverrider()
        {
            XmlAttributeOverrides xOver = new XmlAttributeOverrides();

            XmlAttributes att = new XmlAttributes();
            // The override gives the attribute the name FormatVersion, the same as the
            // [XmlAttribute] on the property.
            XmlAttributeAttribute atAttr = new XmlAttributeAttribute("FormatVersion");
            att.XmlAttribute = atAttr;
            xOver.Add(typeof(GalveLorConfig), "FormatVersion", att);

            return new XmlSerializer(typeof(GalveLorConfig), xOver);
        }
    }

}
