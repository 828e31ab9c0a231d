/*
 * Keeps the email notification settings in memory and persists them in the executable's .config
 * file. ReadNotificationSettings builds an instance from the system.net SMTP section and the
 * Notifications, NotifyClockOffline, Recipients and ClientDomain appSettings keys, and
 * WriteNotificationSettings stores an instance back into the same places. The SMTP password is
 * stored in the file as Base64 of AES ciphertext made with the class's static Key and AesIV, so
 * both directions must use the same pair. Both static methods catch every exception, so a failure
 * reaches the caller only as null or false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Mail;
using System.Configuration;
using System.Net.Configuration;
using System.Security.Cryptography;
using System.IO;

namespace GalveLor
{
    public class IxnoNorNotificationSettings
    {
        public string EmailServer;
        public bool Enabled;
        public int ClockOffLineTime;

        public string UserName;
        public string Password;
        public string DomainName;

        /// <summary>
        /// SynchronizedCollection locks on each call, so adds and clears from different threads are
        /// serialized; readers get a copy through Recipients.
        /// </summary>
        protected System.Collections.Generic.SynchronizedCollection<string> m_Recipients;

        /// <summary>
        /// Defaults used when no config values exist: a localhost SMTP server, notifications off,
        /// and no credentials, which WriteNotificationSettings turns into DefaultCredentials =
        /// true.
        /// </summary>
        public IxnoNorNotificationSettings()
        {
            EmailServer = "localhost";
            Enabled = false;
            ClockOffLineTime = 10;   //10 seconds default
            m_Recipients = new System.Collections.Generic.SynchronizedCollection<string>();

            UserName = null;
            Password = null;
            DomainName = null;
        }

        /// <summary>
        /// Copies the recipients into a new collection rather than sharing src's, so later changes
        /// to either instance do not reach the other; a null src throws.
        /// </summary>
        public IxnoNorNotificationSettings(IxnoNorNotificationSettings src)
        {
            EmailServer = src.EmailServer;
            Enabled = src.Enabled;
            ClockOffLineTime = src.ClockOffLineTime;

            UserName = src.UserName;
            Password = src.Password;
            DomainName = src.DomainName;

            m_Recipients = new System.Collections.Generic.SynchronizedCollection<string>();
            foreach (string n in src.m_Recipients)
            {
                m_Recipients.Add(n);
            }
        }

        /// <summary>
        /// Parsing is left to the MailAddress constructor, which throws on null, empty or malformed
        /// text; any such exception becomes false.
        /// </summary>
        public bool IsValidAddress(string s)
        {
            try
            {
                MailAddress address = new MailAddress(s);
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Only addresses that pass IsValidAddress are stored; an invalid one returns false and
        /// leaves the list unchanged.
        /// </summary>
        public bool AddRecipient(string s)
        {
            try
            {
                if (IsValidAddress(s) == true)
                {
                    m_Recipients.Add(s);
                    return true;
                }
                else
                    return false;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return false;
            }
        }

        public void ClearRecipients()
        {
            m_Recipients.Clear();
        }

        /// <summary>
        /// The getter returns a snapshot array. The setter clears first, so assigning null empties
        /// the list, and unlike AddRecipient it stores each entry without checking the address.
        /// </summary>
        public string[] Recipients
        {
            get
            {
                return m_Recipients.ToArray();
            }
            set
            {
                m_Recipients.Clear();
                if (value == null)
                {
                    return;
                }
                foreach(string email in value)
                {
                    m_Recipients.Add(email);
                }
            }
        }
        /// <summary>
        /// Returns null on any failure, including a missing system.net section, a password that is
        /// not valid Base64, and ciphertext that does not decrypt under the current Key and AesIV.
        /// </summary>
        public static IxnoNorNotificationSettings ReadNotificationSettings()
        {
            try
            {
                IxnoNorNotificationSettings settings = new IxnoNorNotificationSettings();
                Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                NetSectionGroup netSection = (NetSectionGroup)config.GetSectionGroup("system.net");
                SmtpSection smtpSection = netSection.MailSettings.Smtp;
                settings.EmailServer = smtpSection.Network.Host;

                string s = smtpSection.Network.Password;
                if (!string.IsNullOrEmpty(s))
                {
                    // The stored password is Base64 of the bytes produced by
                    // EncryptStringToBytes_Aes in WriteNotificationSettings.
                    byte[] bytes = Convert.FromBase64String(s);
                    settings.Password = DecryptStringFromBytes_Aes(bytes, Key, AesIV);
                }
                settings.UserName = smtpSection.Network.UserName;
                // The null-conditional leaves DomainName null when the ClientDomain key is absent.
                settings.DomainName = config.AppSettings.Settings["ClientDomain"]?.Value;

                AppSettingsSection appSection = config.AppSettings;
                KeyValueConfigurationElement element = appSection.Settings["Notifications"];
                if (element != null)
                {
                    // A value that does not parse makes TryParse set Enabled to false, so
                    // notifications stay off.
                    bool.TryParse(element.Value, out settings.Enabled);
                }

                KeyValueConfigurationElement elementOffLine = appSection.Settings["NotifyClockOffline"];
                if (elementOffLine != null)
                {
                    int nTime;
                    if (int.TryParse(elementOffLine.Value, out nTime))
                    {
                        // Values of 1 or less fall back to 10: "5" gives 5, while "1" or "0" gives
                        // 10. Text that is not a number keeps the constructor's 10.
                        settings.ClockOffLineTime = (nTime > 1) ? nTime : 10;
                    }
                }


                KeyValueConfigurationElement recptElement = appSection.Settings["Recipients"];
                if (recptElement != null)
                {
                    string[] items = recptElement.Value.Split(" ,;".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    foreach (string s1 in items)
                    {
                        if (settings.AddRecipient(s1) == false)
                        {
                            Console.WriteLine("Invalid Email Address: " + s1);
                        }
                    }
                }
                return settings;

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Updates the SMTP network element and three appSettings keys, then saves the file once at
        /// the end; on any exception it returns false, and nothing has been saved.
        /// </summary>
        public static bool WriteNotificationSettings(IxnoNorNotificationSettings settings)
        {
            try
            {
                Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                NetSectionGroup netSection = (NetSectionGroup)config.GetSectionGroup("system.net");

                SmtpSection smtpSection = netSection.MailSettings.Smtp;
                smtpSection.Network.Host = settings.EmailServer;

                smtpSection.Network.UserName = settings.UserName;
                // An empty or null password is not encrypted, because EncryptStringToBytes_Aes
                // throws on empty text; instead the stored password is cleared.
                if (!string.IsNullOrEmpty(settings.Password))
                {
                    byte[] bytes = EncryptStringToBytes_Aes(settings.Password, Key, AesIV);
                    smtpSection.Network.Password = Convert.ToBase64String(bytes);
                }
                else
                {
                    smtpSection.Network.Password = null;
                }

                // Mono's smtp network element has no clientDomain, so the domain is kept in appSettings.
                config.AppSettings.Settings.Remove("ClientDomain");
                // Removing the key before adding it ensures the key holds only the new value.
                config.AppSettings.Settings.Add("ClientDomain", settings.DomainName);
                
                // Without both a user name and a password, the SMTP client is set to use the
                // process's default credentials.
                if (string.IsNullOrEmpty(settings.UserName) ||
                    string.IsNullOrEmpty(settings.Password))
                {
                    smtpSection.Network.DefaultCredentials = true;
                }
                else
                {
                    smtpSection.Network.DefaultCredentials = false;
                }

                AppSettingsSection appSection = config.AppSettings;
                KeyValueConfigurationElement element = appSection.Settings["Notifications"];
                if (element == null)
                {
                    appSection.Settings.Add("Notifications", settings.Enabled.ToString());
                }
                else
                {
                    element.Value = settings.Enabled.ToString();
                }

                KeyValueConfigurationElement elementOffLine = appSection.Settings["NotifyClockOffline"];
                if (elementOffLine == null)
                {
                    appSection.Settings.Add("NotifyClockOffline", settings.ClockOffLineTime.ToString());
                }
                else
                {
                    elementOffLine.Value = settings.ClockOffLineTime.ToString();
                }

                string[] list = settings.Recipients;
                StringBuilder sb = new StringBuilder();
                if (list != null && list.Length > 0)
                {
                    foreach (string s in list)
                    {
                        sb.Append(s);
                        sb.Append(" ");
                    }
                }

                KeyValueConfigurationElement recptElement = appSection.Settings["Recipients"];
                if (recptElement == null)
                {
                    appSection.Settings.Add("Recipients", sb.ToString());
                }
                else
                {
                    recptElement.Value = sb.ToString();
                }

                // Modified mode writes only the sections changed above back to the config file.
                config.Save(ConfigurationSaveMode.Modified);

                return true;

            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                return false;
            }
           
        }
        
        /// <summary>
        /// The sizes match AES: 16 bytes is the block size that the IV needs, and 32 bytes is a
        /// 256-bit key. The same pair both encrypts and decrypts the stored password.
        /// </summary>
        private static byte[] AesIV = new byte[16];
        private static byte[] Key = new byte[32];

        /// <summary>
        /// AesManaged uses CBC with PKCS7 padding by default, and the StreamWriter encodes the text
        /// as UTF-8 before encryption.
        /// </summary>
        static byte[] EncryptStringToBytes_Aes(string plainText, byte[] Key, byte[] IV)
        {
            if (plainText == null || plainText.Length <= 0)
            {
                throw new ArgumentNullException("plainText");
            }
            if (Key == null || Key.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }
            if (IV == null || IV.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }

            byte[] encrypted;
            using (AesManaged aesAlg = new AesManaged())
            {
                aesAlg.Key = Key;
                aesAlg.IV = IV;
                ICryptoTransform encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);
                using (MemoryStream msEncrypt = new MemoryStream())
                {
                    using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                    {
                        using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
                        {
                            swEncrypt.Write(plainText);
                        }
                        // This must follow the end of the StreamWriter's using block. Disposing
                        // the writer closes the CryptoStream, which flushes the final padded
                        // block; reading the MemoryStream earlier would lose that block.
                        encrypted = msEncrypt.ToArray();
                    }
                }
            }
            return encrypted;
        }

        /// <summary>
        /// Undoes EncryptStringToBytes_Aes with the same Key and IV. A wrong key, wrong IV or
        /// damaged ciphertext surfaces as a padding CryptographicException.
        /// </summary>
        static string DecryptStringFromBytes_Aes(byte[] cipherText, byte[] Key, byte[] IV)
        {
            if (cipherText == null || cipherText.Length <= 0)
            {
                throw new ArgumentNullException("cipherText");
            }
            if (Key == null || Key.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }
            if (IV == null || IV.Length <= 0)
            {
                throw new ArgumentNullException("Key");
            }

            string plaintext = null;
            using (AesManaged aesAlg = new AesManaged())
            {
                aesAlg.Key = Key;
                aesAlg.IV = IV;
                ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);
                using (MemoryStream msDecrypt = new MemoryStream(cipherText))
                {
                    using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                    {
                        using (StreamReader srDecrypt = new StreamReader(csDecrypt))
                        {
                            // ReadToEnd reads the whole stream, so the CryptoStream strips the
                            // padding and only the original text is returned.
                            plaintext = srDecrypt.ReadToEnd();
                        }
                    }
                }
            }

            return plaintext;
        }
    }

}
