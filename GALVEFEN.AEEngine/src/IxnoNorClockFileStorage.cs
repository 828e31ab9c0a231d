/*
 * Appends clock data to files on disk and keeps its settings in the Windows registry under a key
 * built from the engine name. ReadSettings loads the data directory, common-file name, date-suffix
 * format and extension, and seeds the registry with defaults where values are missing or empty;
 * WriteSettings stores the current values back. Write picks a target path, either one shared file
 * or one file per clock, optionally suffixed with the current date, and hands the bytes to a
 * per-name ClockFileStorageItem that owns the open FileStream. Every property setter marks the
 * object modified, which makes IsReady false until settings are read or written again or
 * Initialize runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;
using Microsoft.Win32;
using System.IO;
using GALVEFEN.AEWork;

namespace GALVEFEN.AEEngine {
	[DataContract]
	public class IxnoNorClockFileStorage : IAEClockDataStorage {
		/// <summary>
		/// Used when the registry DateFormat value is empty and by the DateFormat getter: a
		/// two-digit day, an abbreviated month name and a two-digit year, passed to
		/// DateTime.ToString.
		/// </summary>
		protected static String DefaultFileDateFormat = "ddMMMyy";
		protected bool m_bDataFileCommon;
		protected bool m_bAppenDatetoDataFile;
		protected String m_commonDataFileName;
		protected String m_commonDataFileBaseName;
		protected String m_dataURL;
		/// <summary>
		/// Guards the settings reads and writes and the name properties; the clock dictionary is
		/// locked on itself instead, and each storage item is locked on itself during a write.
		/// </summary>
		protected Object m_syncLock;
		public static String FileStorageKeyName = "FileStorage";
		#region ClockFileStorageItem
		/// <summary>
		/// Wraps one append-only stream and remembers the path it was opened with, so Write can
		/// tell whether the target file has changed since the last call.
		/// </summary>
		class ClockFileStorageItem {
			String m_clockName;
			Stream m_fs;
			String m_fileURL;
			DateTime m_createTime;
			DateTime m_lastWrite;

			public ClockFileStorageItem(String name) {
				m_clockName = name;
				m_fs = null;
				m_createTime = DateTime.MinValue;
				m_lastWrite = DateTime.MinValue;
			}
			/// <summary>
			/// The finalizer closes the stream so that an item dropped without Release does not
			/// keep its file handle.
			/// </summary>
			~ClockFileStorageItem() {
				this.Close();
			}
			public String FileURL {
				get { return m_fileURL; }
			}
			public bool IsOpen {
				get {
					if(m_fs != null) {
						return true;
					} else {
						return false;
					}
				}
			}
			/// <summary>
			/// Closes any current stream first, then opens the path for appending, creating the
			/// file if it is absent, while still letting other processes read it. Any exception,
			/// such as a bad path, denied access or a sharing clash, leaves the item closed and
			/// returns false instead of throwing.
			/// </summary>
			public bool Open(String url) {
				if(this.IsOpen) {
					Close();
				}
				try {
					m_fs = new FileStream(url, FileMode.Append, FileAccess.Write, System.IO.FileShare.Read);
					if(m_fs != null) {
						m_fileURL = url;
						return true;
					} else {
						return false;
					}
				} catch(Exception) {
					m_fs = null;
					return false;
				}
			}

			/// <summary>
			/// Errors while flushing or closing are swallowed. The remembered path is cleared even
			/// when no stream was open, so FileURL is null after every Close.
			/// </summary>
			public void Close() {
				if(m_fs != null) {
					try {
						m_fs.Flush();
						m_fs.Close();
					} catch(Exception) { /* ignore*/  }
					m_fs = null;
				}
				m_fileURL = null;
			}

			/// <summary>
			/// Flushes after each write so the bytes reach the file right away. Returns cnt on
			/// success, and -1 when the item is closed or on any I/O error, never a partial count.
			/// </summary>
			public int Write(byte[] data, int start, int cnt) {
				try {
					if(!IsOpen) {
						return -1;
					}
					m_fs.Write(data, start, cnt);
					m_fs.Flush();
					return cnt;
				} catch(Exception) {
					return -1;
				}
			}
			public int Write(byte[] data) {
				return Write(data, 0, data.Length);
			}
		}
		/// <summary>
		/// Maps a clock name, or the common file name, to its storage item. Entries are added on
		/// first use; Release and ReleaseAll only close them, and only the finalizer clears the
		/// map.
		/// </summary>
		private Dictionary<String, ClockFileStorageItem> m_ClockFileStorageInfo;
		
		#endregion ClockFileStorageItem
		
		/// <summary>
		/// ReadSettings never sets the ready flag, so a new instance reports IsReady false until
		/// Initialize succeeds.
		/// </summary>
		public IxnoNorClockFileStorage(String enginename) {
			this.EngineName = enginename;
			this.SetDefaults();
			this.ReadSettings(null);
		}
		/// <summary>
		/// The url argument is passed to ReadSettings; a null or empty url uses the engine's
		/// settings key.
		/// </summary>
		public IxnoNorClockFileStorage(String enginename, String url) {
			this.SetDefaults();
			this.EngineName = enginename;
			this.ReadSettings(url);
		}
		/// <summary>
		/// Closes every item's file before clearing the map.
		/// </summary>
		~IxnoNorClockFileStorage() {
			lock(m_ClockFileStorageInfo) {
				this.ReleaseAll();
				m_ClockFileStorageInfo.Clear();
			}
		}
		/// <summary>
		/// Creates the dictionary and the lock object, which must exist before any member that
		/// locks them runs.
		/// </summary>
		protected virtual void SetDefaults() {
			try {
				m_bReady = false;
				m_bIsModified = false;
				m_ClockFileStorageInfo = new Dictionary<string, ClockFileStorageItem>();
				m_syncLock = new Object();
			} catch(Exception) {
				m_bReady = false;
			}
		}
		protected Object GetSyncObject() {
			return this.m_syncLock;
		}

		protected
		String SettingsUrl {
			get {
				// Gives a path of the form root\key\<engine name>\FileStorage, used by
				// ReadSettings and WriteSettings when they get no url.
				return IxnoNor.ATSAERegRoot + "\\" + IxnoNor.ATSAERegKey + "\\" + this.EngineName + "\\" + IxnoNorClockFileStorage.FileStorageKeyName;
			}
		}
		/// <summary>
		/// DataContract deserialization does not run a constructor, so this hook creates the
		/// dictionary and lock before any members are filled in.
		/// </summary>
		[OnDeserializing]
		void SetValuesOnDeserializing(StreamingContext context) {
			this.SetDefaults();
		}
		/// <summary>
		/// The only place that marks the storage ready. It creates the data directory if it is
		/// missing; if DataDirectory is null or creation fails, it returns false and stays not
		/// ready.
		/// </summary>
		public bool Initialize(String initStr = null) {
			m_bReady = false;
			try {
				if(!System.IO.Directory.Exists(DataDirectory)) {
					System.IO.Directory.CreateDirectory(DataDirectory);
				}
				m_bReady = true;
				IsModified = false;
				return m_bReady;
			} catch(Exception) {
				m_bReady = false;
				return m_bReady;
			}
		}
		/// <summary>
		/// Returns 1 on success or -1 on any failure. Open files are closed first, so no stream
		/// stays bound to a directory or name that the new values may change.
		/// </summary>
		public int ReadSettings(String url = null) {
			lock(GetSyncObject()) {
				String key;
				Int32 val;
				String tmpstr;
				try {
					if(String.IsNullOrEmpty(url)) {
						url = this.SettingsUrl;
					}
					this.m_bReady = false;
					this.ReleaseAll();

					// Appends the FileStorage subkey unless the url already ends with it; for
					// example, both ...\Engine1 and ...\Engine1\ become ...\Engine1\FileStorage.
					tmpstr = "\\" + IxnoNorClockFileStorage.FileStorageKeyName;
					if(!url.EndsWith(tmpstr)) {
						if(url.EndsWith("\\")) {
							key = url + IxnoNorClockFileStorage.FileStorageKeyName;
						} else {
							key = url + "\\" + IxnoNorClockFileStorage.FileStorageKeyName;
						}
					} else {
						key = url;
					}
					String dfltDataDir = IxnoNor.ATSAEAppDir + "\\" + this.EngineName + "\\Data";

					// Registry.GetValue returns null when the key itself does not exist. Writing
					// the default value here creates the key, so the reads below get their
					// supplied defaults rather than null.
					tmpstr = (String)Registry.GetValue(key, "", "");
					if(string.IsNullOrEmpty(tmpstr)) {
						Registry.SetValue(key, "", "");
					}
					// A missing value reads as -1 and is stored as 0, so the common file is off by
					// default; any nonzero value turns it on.
					val = (Int32)Registry.GetValue(key, "EnableCommonDataFile", -1);
					if(val == -1) {
						Registry.SetValue(key, "EnableCommonDataFile", 0, RegistryValueKind.DWord);
						m_bDataFileCommon = false;
					} else {
						m_bDataFileCommon = (val != 0) ? true : false;
					}
					// Unlike the common-file flag, a missing AppendDate defaults to on and is
					// stored as 1.
					val = (Int32)Registry.GetValue(key, "AppendDate", -1);
					if(val == -1) {
						Registry.SetValue(key, "AppendDate", 1, RegistryValueKind.DWord);
						m_bAppenDatetoDataFile = true;
					} else {
						m_bAppenDatetoDataFile = (val != 0) ? true : false;
					}
					// An empty string is replaced by the default and written back, so later reads
					// find a usable value.
					tmpstr = (String)Registry.GetValue(key, "DateFormat", IxnoNorClockFileStorage.DefaultFileDateFormat);
					if(string.IsNullOrEmpty(tmpstr)) {
						tmpstr = IxnoNorClockFileStorage.DefaultFileDateFormat;
						Registry.SetValue(key, "DateFormat", tmpstr, RegistryValueKind.String);
					}
					this.m_dateFormat = tmpstr;

					tmpstr = (String)Registry.GetValue(key, "DefaultExtension", ".dat");
					if(string.IsNullOrEmpty(tmpstr)) {
						tmpstr = ".dat";
						Registry.SetValue(key, "DefaultExtension", tmpstr, RegistryValueKind.String);
					}
					this.m_defaultExt = tmpstr;

					tmpstr = (String)Registry.GetValue(key, "CommonDataFile", this.EngineName + "_Data");
					if(string.IsNullOrEmpty(tmpstr)) {
						tmpstr = this.EngineName + "_Data";
						Registry.SetValue(key, "CommonDataFile", tmpstr, RegistryValueKind.String);
					}
					this.m_commonDataFileName = tmpstr;

					tmpstr = (String)Registry.GetValue(key, "DataDirectory", dfltDataDir);
					if(string.IsNullOrEmpty(tmpstr)) {
						tmpstr = dfltDataDir;
						Registry.SetValue(key, "DataDirectory", tmpstr, RegistryValueKind.String);
					}
					// Trailing backslashes and spaces are trimmed; for example, "C:\Data\ "
					// becomes "C:\Data", which Path.Combine joins cleanly.
					this.m_dataURL = tmpstr.TrimEnd(new char[] { '\\', ' ' });

					IsModified = false;
					return 1;
				} catch(Exception) {
					return -1;
				}
			}
		}
		/// <summary>
		/// Stores every setting, including EngineName, and clears the modified flag; it does not
		/// close open files. Returns 1 on success or -1 on any failure.
		/// </summary>
		public int WriteSettings(String url = null) {
			lock(GetSyncObject()) {
				String key;
				try {
					if(String.IsNullOrEmpty(url)) {
						url = this.SettingsUrl;
					}
					if(!url.EndsWith(IxnoNorClockFileStorage.FileStorageKeyName)) {
						if(url.EndsWith("\\")) {
							key = url + IxnoNorClockFileStorage.FileStorageKeyName;
						} else {
							key = url + "\\" + IxnoNorClockFileStorage.FileStorageKeyName;
						}
					} else {
						key = url;
					}
					Registry.SetValue(key, "EnableCommonDataFile", this.UseCommonDataFile, RegistryValueKind.DWord);
					Registry.SetValue(key, "CommonDataFile", this.CommonDataFile, RegistryValueKind.String);
					Registry.SetValue(key, "AppendDate", this.AppendDatetoDataFile, RegistryValueKind.DWord);
					Registry.SetValue(key, "DateFormat", this.DateFormat, RegistryValueKind.String);
					Registry.SetValue(key, "DefaultExtension", this.DefaultExtension, RegistryValueKind.String);
					Registry.SetValue(key, "DataDirectory", this.DataDirectory, RegistryValueKind.String);
					Registry.SetValue(key, "EngineName", this.EngineName, RegistryValueKind.String);
					IsModified = false;
					return 1;
				} catch(Exception) {
					return -1;
				}
			}
		}

		/// <summary>
		/// Closes the named item's file but keeps its entry. Returns 1 if the name is known, 0 if
		/// it is not, and -1 on error, including a null name.
		/// </summary>
		public int Release(String clockname) {
			try {
				if(this.m_ClockFileStorageInfo.ContainsKey(clockname)) {
					m_ClockFileStorageInfo[clockname].Close();
					return 1;
				}
				return 0;
			} catch(Exception) {
				return -1;
			}
		}
		public int ReleaseAll() {
			lock(this.m_ClockFileStorageInfo) {
				foreach(KeyValuePair<String, ClockFileStorageItem> kvp in m_ClockFileStorageInfo) {
					kvp.Value.Close();
				}
			}
			return 1;
		}

		/// <summary>
		/// True only after Initialize has succeeded and no setting has changed since then.
		/// </summary>
		public bool IsReady {
			get {
				if(IsModified) {
					return false;
				}
				return m_bReady;
			}
		}

		public bool IsModified {
			get { return m_bIsModified; }
			set { m_bIsModified = value; }
		}
		bool m_bIsModified;

		[DataMember]
		public bool UseCommonDataFile {
			get { return m_bDataFileCommon; }
			set {
				m_bDataFileCommon = value;
				IsModified = true;
			}
		}
		[DataMember]
		public bool AppendDatetoDataFile {
			get { return m_bAppenDatetoDataFile; }
			set {
				m_bAppenDatetoDataFile = value;
				IsModified = true;
			}
		}
		/// <summary>
		/// Gives a bare file name with no directory; for example, base Engine1_Data with extension
		/// .dat becomes Engine1_Data_&lt;formatted date&gt;.dat, or Engine1_Data.dat when the date
		/// is off.
		/// </summary>
		public String GetCommonDataFileName() {
			String commondatafile = null;
			lock(GetSyncObject()) {
				if(this.AppendDatetoDataFile) {
					StringBuilder buf = new StringBuilder(m_commonDataFileName);
					buf.AppendFormat("_{0}{1}", DateTime.Now.ToString(this.DateFormat), this.DefaultExtension);
					commondatafile = buf.ToString();
				} else {
					commondatafile = m_commonDataFileName + this.DefaultExtension;
				}
				return commondatafile;
			}
		}
		[DataMember]
		public String CommonDataFile {
			get
			{
				lock (GetSyncObject())
				{
					return (this.m_commonDataFileName);
				}
			}
			set
			{
				lock (GetSyncObject())
				{
					this.m_commonDataFileName = value;
					this.IsModified = true;
				}
			}
		}
		[DataMember]
		public String DataDirectory
		{ //default location for data files: <app dir>\<engine name>\Data directory
			get
			{
				lock (GetSyncObject())
				{
					return (this.m_dataURL);
				}
			}
			set
			{
				// A null or empty value is ignored, so the previous directory stays.
				if(!String.IsNullOrEmpty(value)) {
					lock(GetSyncObject()) {
						this.m_dataURL = value;
						this.IsModified = true;
					}
				}
			}
		}

		/// <summary>
		/// The getter restores .dat whenever the stored value is empty, so setting an empty string
		/// reads back as .dat.
		/// </summary>
		public String DefaultExtension {
			get {
				if(String.IsNullOrEmpty(this.m_defaultExt)) {
					this.m_defaultExt = ".dat";
				}
				return m_defaultExt;
			}	//file name extension
			set {
				m_defaultExt = value;
				IsModified = true;
			}
		}
		/// <summary>
		/// Like DefaultExtension, an empty format falls back to the default on read.
		/// </summary>
		private String DateFormat {
			get {
				if(String.IsNullOrEmpty(this.m_dateFormat)) {
					this.m_dateFormat = IxnoNorClockFileStorage.DefaultFileDateFormat;
				}
				return this.m_dateFormat;
			}
			set
			{
				this.m_dateFormat = value;
				this.IsModified = true;
			}
		} //date format in data file namme
		public String EngineName
		{
			get { return m_engineName; }
			set { m_engineName = value; IsModified = true; }
		}
		private String m_dateFormat;//date format in data file namme
		private String m_defaultExt;//file name extension
		private bool m_bReady;
		private String m_engineName;

		#region Private functions
		/// <summary>
		/// Dictionary.Add throws on a duplicate name, so callers check ContainsKey under the same
		/// lock first.
		/// </summary>
		ClockFileStorageItem AddClockFileStorage(String clockname) {
			lock(this.m_ClockFileStorageInfo) {
				ClockFileStorageItem cfi = new ClockFileStorageItem(clockname);
				m_ClockFileStorageInfo.Add(clockname, cfi);
				return cfi;
			}
		}
		/// <summary>
		/// Returns the existing item or creates one, so each name maps to exactly one item and one
		/// stream. A null name makes ContainsKey throw ArgumentNullException, which passes out to
		/// the caller.
		/// </summary>
		ClockFileStorageItem GetClockStorageItem(String clockname) {
			try {
				lock(this.m_ClockFileStorageInfo) {
					if(this.m_ClockFileStorageInfo.ContainsKey(clockname)) {
						return m_ClockFileStorageInfo[clockname];
					}
					return this.AddClockFileStorage(clockname);
				}
			} catch(KeyNotFoundException) {
				return null;
			}
		}
		protected
		String CreateClockDataFileName(String clockname) {
			String filename = null;
			String dir;
			String ext;
			String basename;
			if(this.UseCommonDataFile) {
				if(String.IsNullOrEmpty(this.CommonDataFile)) {
					throw new Exception("Common data file enabled without specifying common data file name");
				}
				dir = Path.GetDirectoryName(this.CommonDataFile);
				ext = Path.GetExtension(this.CommonDataFile);
				basename = Path.GetFileNameWithoutExtension(this.CommonDataFile);
				if(String.IsNullOrEmpty(dir)) {
					dir = this.DataDirectory;
				}
				if(String.IsNullOrEmpty(ext)) {
					ext = this.DefaultExtension;
				}
				if(String.IsNullOrEmpty(basename)) {
					basename = "GALVEFENClockData";
				}
			} else {
				if(String.IsNullOrEmpty(clockname)) {
					return null;
				}
				dir = this.DataDirectory;
				ext = this.DefaultExtension;
				basename = clockname;
			}
			if(String.IsNullOrEmpty(dir) || String.IsNullOrEmpty(basename) || String.IsNullOrEmpty(ext)) {
				StringBuilder buf = new StringBuilder("Error constructing clock data file name:");
				buf.AppendFormat("directory= {0}, filename = {1}, extension = {2}", dir, basename, ext);
				throw new Exception(buf.ToString());
			}
			if(this.AppendDatetoDataFile) {
				try {
					DateTime now = DateTime.Now;
					StringBuilder buf = new StringBuilder(basename);
					buf.AppendFormat("_{0}{1}", now.ToString(this.DateFormat), ext);
					filename = System.IO.Path.Combine(dir, buf.ToString());
				} catch(Exception) {
					return null;
				}
			} else {
				filename = System.IO.Path.Combine(dir, basename + ext);
			}
			return filename;
		}

		/// <summary>
		/// Encodes as ASCII, so characters outside that range are written as '?'. Null or empty
		/// text writes nothing and returns 0.
		/// </summary>
		public int Write(String clockname, String url, String dataStr) {
			if(String.IsNullOrEmpty(dataStr)) {
				return 0;
			}
			Byte[] data = Encoding.ASCII.GetBytes(dataStr);
			return Write(clockname, url, data);
		}
		/// <summary>
		/// Writes data to file storage.  If UseCommonDataFile is true, then use common data storage.  Otherwise, use clockname if url is null, otherwise use clockname and url
		/// </summary>
		/// <param name="clockname"></param>
		/// <param name="url"></param>
		/// <param name="data"></param>
		/// <returns></returns>
		public int Write(String clockname, String url, Byte[] data) {
			// Returns the number of bytes written, or -1 on any failure, including a name that
			// cannot be resolved or a file that does not open.
			ClockFileStorageItem cfsi = null;
			int n = 0;
			String fn;
			try {
				if(this.UseCommonDataFile) {
					// Every clock shares one item keyed by the common file name, and locking that
					// item serialises writers. Because Close clears FileURL, the file is reopened
					// on each call and closed again after the write.
					cfsi = this.GetClockStorageItem(CommonDataFile);
					lock(cfsi) {
						fn = this.CreateClockDataFileName(CommonDataFile);
						if(cfsi.FileURL != fn) {
							cfsi.Open(fn);
						}
						n = cfsi.Write(data);
						cfsi.Close();
						return n;
					}
				}
				cfsi = this.GetClockStorageItem(clockname);
				lock(cfsi) {
					// With an explicit url the stream stays open between writes and is only
					// reopened when the url differs, so repeated writes reuse one handle until
					// Release or ReleaseAll. If Open fails, Write returns -1 because the item is
					// not open.
					if(url != null) {
						if(cfsi.IsOpen) {
							if(cfsi.FileURL != url) {
								cfsi.Open(url);
							}
						} else {
							cfsi.Open(url);
						}
						n = cfsi.Write(data);
						return n;
					} else {
						// The dated name is recomputed on each call, so writes after the date
						// changes go to a new file. A null name makes Open fail, and the write
						// returns -1.
						fn = this.CreateClockDataFileName(clockname);
						if(cfsi.FileURL != fn) {
							cfsi.Open(fn);
						}
						n = cfsi.Write(data);
						cfsi.Close();
						return n;
					}
				}
			} catch(IOException) {
				// Closes any stream left open by a failed step so the next call starts clean.
				if(cfsi != null && cfsi.IsOpen) {
					cfsi.Close();
				}
				return -1;
			} catch(Exception) {
				if(cfsi != null && cfsi.IsOpen) {
					cfsi.Close();
				}
				return -1;
			}
		}
		#endregion Private functions
	}
}
