using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Text;

using GALVEFEN.AEComm;
using GALVEFEN.AEClocks;


namespace GALVEFEN.AEEngine
{
	/// <summary>
	/// Engine for Ethernet terminals. A background loop accepts TCP connections, identifies each
	/// terminal, runs queued script files and marks silent terminals offline.
	/// </summary>
	public class IxnoNorEnet:IxnoNor
	{
		/// <summary>
		/// Connect timeout in milliseconds (30 s) that ConnectClockCallback passes to
		/// IdentifyClock.
		/// </summary>
		private const int ENET_CONNECT_TIMEOUT = 30000;
		/// <summary>
		/// Async state for BeginAccept. ConnectClockCallback fills clockSocket from EndAccept, and
		/// clockName is not set here.
		/// </summary>
		private class ClockConnectRequestInfo
		{
			public string clockName;
			public Socket clockSocket;

			public ClockConnectRequestInfo()
			{
			}
		}

		protected Socket m_connectSocket;
		protected System.Threading.EventWaitHandle m_hSocketEvent;

		/// <summary>
		///default contructor
		/// </summary>
		public IxnoNorEnet(string enginename)
		{
			EngineName = enginename;
			m_engineConfig = new IxnoNorEnetConfig(EngineName);
			SetupEngineClockStorage();
		}

		/// <summary>
		/// initialize constructor with a IxnoNorEnetConfig
		/// </summary>
		/// <param name="cfg">engine configuration</param>
		public IxnoNorEnet(IxnoNorEnetConfig cfg): base(cfg)
		{
			EngineName = cfg.EngineName;
			SetupEngineClockStorage();
		}

		/// <summary>
		/// Finalizer. Exceptions are swallowed because a finalizer must not throw; EngineExec's
		/// finally block normally closes the socket first.
		/// </summary>
		~IxnoNorEnet()
		{
			try
			{
				if (m_connectSocket != null)
				{
					if (m_connectSocket.Connected)
					{
						m_connectSocket.Close();
					}
					m_connectSocket = null;
				}
			}
			catch (System.Exception)
			{
			}
		}
		
		/// <summary>
		/// Load all engine clocks
		/// </summary>
		/// <returns></returns>
		public override int LoadClocks () 
		{
			// Returns the number of Ethernet clocks loaded, 0 when the database returns no clock
			// list, and -1 on any error (which is logged).
			int count = 0;	
			try
			{
				using(AESQLiteClockDB appDB = new AESQLiteClockDB())
				{
					// open the sqlite application database file
					if (!appDB.OpenDBConnection(this.Configuration.ApplicationDBFile))
					{
						throw new Exception("Error opening IxnoNor database file:" + this.Configuration.ApplicationDBFile);
					}	
					
					// Check for data writer factory
					GALVEFEN.AEClocks.IAEClockDataWriter dataWriter = null;
					
					// reading the engine clock information
					GALVEFEN.AEClocks.AEClock[] clocks = null;
					clocks = appDB.GetEngineClocksInfo(this.EngineName);
	
					// The connection is closed before the clocks are wired up, so the loop below
					// works only on the returned array.
					appDB.CloseDBConnection();
					
					// Make sure any clocks are returned
					if (clocks == null)
					{
						return 0;
					}
	
					foreach(GALVEFEN.AEClocks.AEClock c in clocks)
					{
						// The clock base AEEthernetClock base
						if (c is GALVEFEN.AEClocks.AEEthernetClock)
						{
							c.SetClockEngine(this);

							//Add clock to list of clocks
							AddClock (c);
							
							// Check for and add a SQL data Writer
							if (m_ISQLDataWriterFactory != null)
							{
								// Get clock data writer for clock if necessary
								dataWriter = m_ISQLDataWriterFactory.GetClockDataWriter(c.ClockName);

								// Make sure SQL DB Factory returned a valid value
								if (dataWriter == null)
								{
									// A missing writer is logged but the clock stays loaded and
									// counted.
									this.WriteLog(AELogLevel.ERROR, string.Format("Unable to create SQL data writer for clock:{0}", c.ClockName)); 
								}
								else
								{
									// Add data writer to clock
									c.AddDataWriter(dataWriter);
								}
							}
							count = count + 1;
						}
					}
				}
				
				return count;

			}
			catch (System.Exception e)
			{
				WriteLog(AELogLevel.ERROR, e.Message);
				return -1;
			}
		}
		
		/// <summary>
		/// Add a user clock
		/// </summary>
		/// <param name="details"></param>
		/// <returns></returns>
		public override bool AddUserClock (ClockDetails details)
		{
			// Returns the result of the database update, or false for null details, an empty name
			// or an exception.
			try
			{
				// Declare
				GALVEFEN.AEClocks.AEClock temp;
				GALVEFEN.AEClocks.AEEthernetClock newClock;
				bool success = false;
				bool blExist = false;

				if (details == null)
				{
					return false;
				}
				
				// Try to find clock
				if (string.IsNullOrEmpty(details.Name))
				{
					return false;
				}
				
				// Names are matched in upper case, so "abc" and "ABC" refer to the same clock.
				details.Name = details.Name.ToUpperInvariant();
				
				// Try to find it in the current list
				temp = FindClockByName(details.Name);
				
				// if temp is null, try to find it in the current database
				if (temp == null)
				{
					// Not in memory, so the stored record is used if there is one; it is then
					// added to the in-memory list below.
					temp = AESQLiteClockDB.GetEngineClock(this.Configuration.ApplicationDBFile, this.EngineName, details.Name);
				}
				else
				{
					// Only a clock already in memory is skipped by AddClock below, so it is never
					// added twice.
					blExist = true;
				}

				// if temp is not null, update its properties
				if (temp != null)
				{
					// Assumes every clock this engine stores is an AEEthernetClock; any other type
					// throws here and false is returned.
					newClock = ((AEEthernetClock)temp);
					newClock.SetClockDetails(details, true);
				}
				else
				{
					// Otherwise we must create the clock
					// Need to generate a unique clock ID
					details.ClockID = Guid.NewGuid().ToString();
					// A brand-new clock gets a fresh GUID as its ClockID.
					newClock = new AEEthernetClock(this, details);
				}	
				
				// The clock is written to the database before it is added to memory. It is added
				// even if this write returns false.
				success = AESQLiteClockDB.UpdateClock(this.Configuration.ApplicationDBFile, newClock);
				
				// Add the clock record
				if (blExist == false)
					this.AddClock(newClock);
				
				return success;
			}
			catch (System.Exception e)
			{
				WriteLog(AELogLevel.ERROR, e.Message);
				return false;
			}
		}

		/// <summary>
		/// Main engine loop. Runs until RunEnabled goes false, and always closes the listener and
		/// signals m_hEndEvent on the way out.
		/// </summary>
		protected override void EngineExec ()
		{
			// acclog service publish uses this
			GALVEFEN.AEZConfig.ZConfigService zservice = null;
			string logEntry = null;

			try
			{
				// First set flags -
				this.EngineStartTime = System.DateTime.Now;
				// State is RUNNING before the socket is bound. A bind failure lands in the finally
				// block, which sets it back to STOPPED.
				this.EngineState = EngineStateType.RUNNING;
				logEntry = this.EngineName + " engine task started at " +  this.EngineStartTime.ToString();
				
				Console.WriteLine(logEntry);
				
				// Delete any pending scripts.
				DeletePendingScripts();
				
				IAsyncResult pendingAccept = null;

				this.m_connectSocket = new Socket (AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
				IPEndPoint listen_point = new IPEndPoint(IPAddress.Any, ((GALVEFEN.AEEngine.IxnoNorEnetConfig)m_engineConfig).ListenPort);
				// Not exclusive, so other sockets may share this address and port.
				m_connectSocket.ExclusiveAddressUse = false;
				m_connectSocket.Bind(listen_point);
				// Backlog of 500 queued connections waiting to be accepted.
				m_connectSocket.Listen(500);
				
				//  Engine is started so set run event
				m_hRunEvent.Set();
				
				//  Handle zeroconfig registration
				if (((GALVEFEN.AEEngine.IxnoNorEnetConfig)(this.m_engineConfig)).Discoverable)
				{
					zservice = new GALVEFEN.AEZConfig.ZConfigService();

					//
					// To have python dns clients working, service name must not contain any space char...TimeServer_2 won't work
					//
					if (!zservice.Publish("IxnoNor_" + System.Net.Dns.GetHostName(), this.EngineName, "_ucs._tcp", "local", ((GALVEFEN.AEEngine.IxnoNorEnetConfig)this.m_engineConfig).ListenPort))
					{
						Console.WriteLine(zservice.LastErrorMessage);
						this.WriteLog(AELogLevel.INFO, "Unable to register with zero config service: " + zservice.LastErrorMessage);
						zservice = null;
					}
				}
	
				// Each pass is throttled by a one-second sleep, so script checks and offline
				// checks run about once a second.
				while (this.RunEnabled)
				{
					// While paused, no new accept is started and neither scripts nor connections
					// are checked.
					if (IsPaused)
					{
						Thread.Sleep(1000);
						continue;
					}
					#region pause	

					// Only one accept is outstanding at a time. A new one is started only after
					// the previous one completes.
					if (pendingAccept == null || pendingAccept.IsCompleted)
					{
						ClockConnectRequestInfo connectRequest = new ClockConnectRequestInfo();
						
						// The disconnect clock is done when the async call completes.
						// There are no references left to the clock so it will be 
						// Garbage collected.
						pendingAccept = m_connectSocket.BeginAccept(new AsyncCallback(ConnectClockCallback), connectRequest );
					}
					
					// Check for clock scripts to execute
					this.CheckForScripts();
					
					// Check for any disconnected clocks
					this.CheckClockConnections();

					// Do a 1 second sleep
					Thread.Sleep(1000);
					#endregion pause

				}
				// Disposing zservice is expected to withdraw the service registration when the
				// loop ends normally.
				if (zservice != null) {
					zservice.Dispose();
					zservice = null;
				}
			}
			catch (Exception e)
			{
				WriteLog (AELogLevel.ERROR, e.Message);
			}
			finally
			{
				if (m_connectSocket != null)
				{
					// Closing the listener makes a pending BeginAccept complete. Its EndAccept
					// then throws ObjectDisposedException, which ConnectClockCallback ignores.
					m_connectSocket.Close();
					m_connectSocket.Dispose();
					m_connectSocket = null;
				}
				// Signalled in all cases, including a failed bind, so anything waiting for the
				// engine to end is released.
				m_hEndEvent.Set();
				this.EngineState = EngineStateType.STOPPED;
				this.EngineStartTime = System.DateTime.MinValue;
				logEntry = this.EngineName + " engine task stopped at " +  System.DateTime.Now.ToString();
				WriteLog(AELogLevel.INFO, logEntry);
				Console.WriteLine(logEntry);
			}
		}
		
		/// <summary>
		/// Handshake with a newly accepted terminal. Returns 1 when identified, 0 when rejected or
		/// incomplete (status set to ERROR on most paths), and -1 on an exception. tempDataFileName
		/// is the file that holds data received during the handshake; it stays null if the
		/// handshake fails before it is named.
		/// </summary>
		protected int IdentifyClock (AEEthernetClock clock, WaitHandle hCancel,int timeout, out string tempDataFileName)
		{
			int iRet = 0;
			string clockname = null;
			string macaddress = null;
			bool connectSuccess = false;
			bool cmdAcked = false;
			bool gotSerialNum = false, gotOSVer = false, gotAppID = false, gotMAC = false, gotTWAA = false, gotProdId = false, gotTimeZone = false;
			IAEClockCommChan comm = clock.GetClockCommChannel();
			ClockUCSEnetDataRecord data;
			ClockUCSEnetDataRecord data2;
			// Socket connects more time for read data
			int timeout_value = 10000;
			tempDataFileName = null;

			try
			{
				// Call Connect to exchange data
				iRet = 0;
				// A failed connect reports 0, not -1, so the caller simply drops the socket.
				if (clock.Connect(hCancel, timeout) < 0)
				{
					clock.SetClockStatus(ClockStatus.ERROR);
					return 0;
				}

				// Assume we failed until we connect sucessfully
				connectSuccess = false;
				// gotSerialNum starts false, so the SR11 serial-number request below is always sent.
				gotSerialNum = false;
				gotOSVer = false;
				gotAppID = false;
				gotProdId = false;
				gotMAC = false;
				cmdAcked = false;
				gotTimeZone = false;

				// next recorded returned should be RS data.
				data = (ClockUCSEnetDataRecord) clock.GetNextDataRecord(hCancel, true);
					
				// The first record must be RS. Anything else skips straight to the failure exit
				// and returns 0.
				if (data != null && data.CommRecordType == ClockUCSEnetDataRecord.RecordType.RS)
				{
					// extract rs data
					clockname = null;
					byte[] raw = data.GetRecordData(1);
					
					if (raw != null)
						clockname = System.Text.Encoding.ASCII.GetString(raw);
						
					if (clockname != null)
						clockname = clockname.Trim();
					
					// verify we have a server id.
					if (string.IsNullOrEmpty(clockname))
					{
						clock.SetClockStatus(ClockStatus.ERROR);
						return 0;
					}

					// the server id names the terminal's files, so it must be a plain file name.
					if (clockname.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || clockname == "." || clockname == "..")
					{
						clock.SetClockStatus(ClockStatus.ERROR);
						return 0;
					}

					// extract mac data
					byte[] raw_mac = data.GetRecordData(3);

					if (raw_mac != null)
					{
						string macstr = System.Text.Encoding.ASCII.GetString(raw_mac);
                        if (!string.IsNullOrEmpty(macstr))
                        {
                            // Needs at least 12 characters; a shorter string throws and the method
                            // returns -1. Example: "001122AABBCC" becomes "00:11:22:AA:BB:CC".
                            macaddress = string.Format("{0}:{1}:{2}:{3}:{4}:{5}", macstr.Substring(0, 2), macstr.Substring(2, 2),
                                                    macstr.Substring(4, 2), macstr.Substring(6, 2), macstr.Substring(8, 2), macstr.Substring(10, 2));
                            gotMAC = true;
                        }
					}

					// Set even when null, so the MAC-lookup step further down is what fills it in
					// that case.
					clock.MAC = macaddress;

					// In these modes only terminals already in the database are admitted. In
					// KnownMAC mode a terminal without a MAC in the RS record is always rejected.
					if (Configuration.AllowedConnections == EngineAllowedConnections.KnownHost ||
						Configuration.AllowedConnections == EngineAllowedConnections.KnownMAC)
					{
						// We need to retrieve details about this clock.
						try
						{
							AEClock temp = null;
							if (Configuration.AllowedConnections == EngineAllowedConnections.KnownHost)
							{
								temp = AESQLiteClockDB.GetEngineClock(this.Configuration.ApplicationDBFile, this.EngineName, clockname);
							}
							else
							{
								if (!string.IsNullOrEmpty(macaddress))
								{
									temp = AESQLiteClockDB.GetEngineClockbyMAC(this.Configuration.ApplicationDBFile, this.EngineName, macaddress);
								}
							}				
							
							// if temp is null, the clock is not allowed to connect
							if (temp == null)
							{
								Console.WriteLine("Clock " + clockname + " connection rejected");
								// A rejected terminal returns 0 without setting ERROR status.
								return 0;
							}
						}
						catch (System.Exception e1)
						{
							WriteLog(AELogLevel.ERROR, e1.Message);
							return -1;
						}
					}
					
					//  Db Update is delayed until later....when we know we have a valid clock

					// Add clock information to the AEEthernetClock object
					clock.ClockName = clockname;
					clock.TerminalAppID = data.TerminalAppID;
					clock.TerminalAddress = data.TerminalAddress;

					// Clear the comm channel for the response to command NCSR11(terminal ID)
					comm.ClearBuffer();

					// The file name is fixed before any data arrives, because both the TWAA loop
					// and every SendRcvClockCommand below write into it.
					tempDataFileName = GetTempClockStorageName(clock);

					// Send the TWAA command
					if (clock.SendTWA(hCancel) <= 0)
					{
						string clockMsg = string.Format("Error sending TWAA command during clock {0} connection",clock.ClockName);
						WriteLog(AELogLevel.ERROR, clockMsg);
						clock.SetClockStatus(ClockStatus.ERROR);
						return 0;
					}

					// Assume it doesn't get there
					gotTWAA = false;
					
					// get data
					for (data2 = (ClockUCSEnetDataRecord) clock.GetNextDataRecord(hCancel, true);
						data2 != null;
						data2 = (ClockUCSEnetDataRecord) clock.GetNextDataRecord(hCancel, true))
					{
						// Set clock status to Receiving
						clock.SetClockStatus(ClockStatus.RECEIVING);

						// See what type of record we got
						if (data2.CommRecordType == ClockUCSEnetDataRecord.RecordType.NACK)
						{
							// the TWAA response is complete
							gotTWAA = true;
						}
						else if (data2.CommRecordType == ClockUCSEnetDataRecord.RecordType.DATA)
						{
							// Write the data record to file
							if (this.WriteConnectData(clock, data2, tempDataFileName) > 0)
							{
								// Send back an ack
								clock.SendAck(hCancel);
							}
							else
							{
								// Error while writing file.
								string logmsg = string.Format("Error while connecting {0}. Unable to write data to {1}.", clock.ClockName, tempDataFileName);
								WriteLog(AELogLevel.ERROR, logmsg);
								// A write failure stops the loop. Unless a NACK was already seen,
								// the method then returns 0.
								data2 = null;
								break;
							}
						}
					}
					// Didn't get a response to TWAA
					if (!gotTWAA)
					{
						string clockMsg = string.Format("No response to TWAA command during clock {0} connection",clock.ClockName);
						WriteLog(AELogLevel.INFO, clockMsg);
						clock.SetClockStatus(ClockStatus.ERROR);
						return 0; 
					}

					// Get the serial number if we don't have it
					if (gotSerialNum == false && !IxnoNor.IsCanceled(hCancel))
					{
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("SR11", "SR11", hCancel, timeout_value, WriteConnectData, tempDataFileName, ref cmdAcked);
						if (data != null)
						{
							byte[] raw2 = data.GetRecordData(2);
							
							// verify there is data there
							if (raw2 != null)
							{
								string serialNumStr;
								serialNumStr = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
								
								// verify what we got matches
								if (serialNumStr.IndexOf("Serial#", 0, StringComparison.InvariantCultureIgnoreCase) >= 0)
								{
									//get new index!!!
									raw2 = data.GetRecordData(3);
									if (raw2 != null)
                                    {
                                        serialNumStr = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
                                        // Got the serial number so save it to the clock.
                                        clock.SerialNumber = serialNumStr;
										Console.WriteLine("Clock Serial Number: " + serialNumStr + " Found.");
										gotSerialNum = true;
									}
								}
							}
						}
					}
					// Get the OS version
					if (gotOSVer == false && !IxnoNor.IsCanceled(hCancel))
					{
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("SR1K", "SR1K", hCancel, timeout_value, WriteConnectData, tempDataFileName, ref cmdAcked);
						if (data != null)
						{
							byte[] raw2 = data.GetRecordData(3);
							
							// verify there is data there
							if (raw2 != null)
							{
								// Os version should be formatted like "OS version V3.6Ct4"
								// We'll be lazy scanning for the first number.
								
								// extract string
								string ostring;
								int indx;
								int indx2;
								
								ostring = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
								
								// Example: "OS version V3.6Ct4" gives indx at '3' and no later
								// space, so OSVersion is "3.6Ct4". With no digit at all, the whole
								// string from position 0 up to the first space is used.
								indx = ostring.IndexOfAny("0123456789".ToCharArray());
								
								if (indx < 0)
								{
									indx = 0;
								}
								
								indx2 = ostring.IndexOf(' ', indx);
								
								if (indx2 < 0)
								{
									clock.OSVersion = ostring.Substring(indx);
								}
								else
								{
									clock.OSVersion = ostring.Substring(indx, indx2 - indx);
								}
								
								gotOSVer = true;
							}
						}
					}
					// Get the clock product ID
					if (gotProdId == false && IxnoNor.IsCanceled(hCancel) == false)
					{
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("SR00", "SR00", hCancel, timeout_value, WriteConnectData, tempDataFileName, ref cmdAcked);
						if (data != null)
						{
							byte[] raw2 = data.GetRecordData(3);
							
							// verify there is data there
							if (raw2 != null)
							{
								string outstr;
								
								outstr = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
								gotProdId = true;
								clock.ClockProductID = outstr;
							}
						}
					}
					// Get the AppID
					if (gotAppID == false && IxnoNor.IsCanceled(hCancel) == false)
					{
						// Uses a 20 s timeout, twice the 10 s used by the other requests.
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("SR1A", "SR1A", hCancel, 20000, WriteConnectData, tempDataFileName, ref cmdAcked);
						
						// If we get back nothing or an RS record try again
						if (data == null || data.CommRecordType == ClockUCSEnetDataRecord.RecordType.RS)
						{
							data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand(null, "SR1A", hCancel, 20000, WriteConnectData, tempDataFileName, ref cmdAcked);
						}
						
						if (data != null)
						{
							byte[] raw2 = data.GetRecordData(2);
							
							// verify there is data there
							if (raw2 != null)
							{
								string outstr;
								
								outstr = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
								gotAppID = true;
								// Field 2 of the SR1A reply is stored as AuxDevice.
								clock.AuxDevice = outstr;
							}
						}
					}
					// Get local mac address
					if (gotMAC == false && !IxnoNor.IsCanceled(hCancel))
					{
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("DISPCFG", "ENETCFG", hCancel, timeout_value, WriteConnectData, tempDataFileName, ref cmdAcked);
						if (data != null && data.CommRecordType == ClockUCSEnetDataRecord.RecordType.DATA)
						{
							byte[] raw2 = data.DataBytes;
							
							if (raw2 != null)
							{
								string rawMacStr = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
								
								int pos = rawMacStr.IndexOf("mac:", 0, StringComparison.InvariantCultureIgnoreCase);
								
								if (pos >= 0)
								{
									// Takes the 12 characters after "mac:". Fewer than that
									// throws, and the method returns -1.
									string raw2str = rawMacStr.Substring(pos+4, 12);

									string strmac = string.Format("{0}:{1}:{2}:{3}:{4}:{5}", raw2str.Substring(0, 2), raw2str.Substring(2, 2),
											raw2str.Substring(4, 2), raw2str.Substring(6, 2), raw2str.Substring(8, 2), raw2str.Substring(10, 2));
									
									clock.MAC = strmac;
									Console.WriteLine("Clock MAC: " + clock.MAC);
									gotMAC = true;
								}	
							}	
						}
					}
					// Get the time zone offset
					if (gotTimeZone == false && IxnoNor.IsCanceled(hCancel) == false)
					{
						// just want to send the command! don't care about the response.
						gotTimeZone = true;
						data = (ClockUCSEnetDataRecord) clock.SendRcvClockCommand("TZR00", "TZR00", hCancel, 5000, WriteConnectData, tempDataFileName, ref cmdAcked);
						if (data != null)
						{
							// check if the clock supports tz suspoort
							byte[] raw2 = data.GetRecordData(2);
							
							// verify there is data there
							if (raw2!=null)
							{
                                string timeZone;
                                timeZone = System.Text.Encoding.ASCII.GetString(raw2, 0, raw2.Length);
                                clock.TimeZone = timeZone;
							}
						}
					}
					// Check for success
					if (gotSerialNum)
					{
						if (gotOSVer)
						{
							if (gotAppID)
							{
								iRet = 1;
								connectSuccess = true;
								clock.SetClockStatus(ClockStatus.IDLE);
							}
						}						
					}
				}

				// Check for error
				if (connectSuccess == false)
				{
					iRet = 0;
					clock.SetClockStatus(ClockStatus.ERROR);
				}
				
				return iRet;
			}
			catch (System.Exception e)
			{
				WriteLog(AELogLevel.ERROR,e.Message);
				return -1;
			}
		}
		
		/// <summary>
		/// Completion callback for BeginAccept. It identifies the terminal, then either adds it as
		/// a new clock, hands the socket to the known clock object, or drops it. All exceptions are
		/// swallowed, so a failure never reaches the accept loop.
		/// </summary>
		public void ConnectClockCallback ( IAsyncResult result )
		{
			try
			{
				// After shutdown starts, the accept is left unfinished and EndAccept is never
				// called.
				if (IsShuttingDown == true)
				{
					return;
				}
				
				ClockConnectRequestInfo request = (ClockConnectRequestInfo) result.AsyncState;
				
				// Get Socket & build ClockTCPCommChan
				request.clockSocket = m_connectSocket.EndAccept(result);
				
				Console.WriteLine ("Socket Connect Attempt by socket {0}", request.clockSocket.RemoteEndPoint.ToString());
				
				//Create and Initialize the Ethernet communications channel
				CAECommChanEnetArgs args = new CAECommChanEnetArgs( request.clockSocket);
				args.ReadTimeOut = this.Configuration.DefaultReadTimeout;
				args.WriteTimeOut = this.Configuration.DefaultWriteTimeout;
				ClockEnetCommChan newcomm = new ClockEnetCommChan(args);
				
				// Put the comm channel in a temporary clock
				// I may want to make this a static
				AEEthernetClock tempclock = new AEEthernetClock(this);
				tempclock.SetClockCommChannel(newcomm);
				
				// identify the clock
				string tempDataFile;
				// A null cancel handle is passed, so this identification cannot be cancelled from
				// outside.
				if (IdentifyClock(tempclock, null, ENET_CONNECT_TIMEOUT, out tempDataFile) > 0)
				{
					// Lookup by the reported name. A terminal with a known name reuses its
					// existing clock object and keeps its scripts and writers.
					AEEthernetClock clock = (AEEthernetClock) FindClockByName(tempclock.ClockName);
					
					// Check for existing clock
					if (clock == null)
					{
						//Check Max
						if (ClockCount < this.Configuration.MaxTerminals)
						{
							clock = tempclock;
							
							// Delete Pending scripts for this terminal.
							
							IxnoNor.EngineScriptHelper.DeleteClockPendingScripts(this.Configuration.ScriptPath, clock.ClockName);
							
							//  Hook up a data writer if available
							if (m_ISQLDataWriterFactory != null)
							{
								GALVEFEN.AEClocks.IAEClockDataWriter dataWriter = m_ISQLDataWriterFactory.GetClockDataWriter(clock.ClockName);
								
								// Make sure SQL DB Factory returned a valid value
								if (dataWriter == null)
								{
									WriteLog(AELogLevel.ERROR, 
										string.Format("Unable to create SQL data writer for clock:{0}", clock.ClockName)); 
								}
								else
								{
									// Add data writer to clock
									clock.AddDataWriter(dataWriter);
								}
							}
							
							// Clock is not in DB so Set the clock object to online status
							clock.SetClockStatus( ClockStatus.IDLE, "Terminal connected at:" + DateTime.Now);
							//Add it
							AddClock(clock);

							Console.WriteLine("Terminal " + clock.ClockName + " connection accepted from:" + request.clockSocket.RemoteEndPoint.ToString());

							this.WriteLog(AELogLevel.INFO, string.Format("Terminal connection accepted from: {0} at {1}.", 
								clock.ClockName, request.clockSocket.RemoteEndPoint.ToString()));
						}
						else
						{
							Console.WriteLine("Terminal " + tempclock.ClockName + " connection denied from:" + request.clockSocket.RemoteEndPoint.ToString() + " Max number of terminals reached.");
							this.WriteLog(AELogLevel.INFO, string.Format("Terminal connection denied from: {0} at {1}. Max number of terminals reached.", 
								tempclock.ClockName, request.clockSocket.RemoteEndPoint.ToString()));
							
							// Dispose the clock 
							tempclock.SetClockCommChannel(null);
							return;
						}
					}
					else
					{
						// Update the clock connection parameters
						clock.TerminalAddress = tempclock.TerminalAddress;
						clock.TerminalAppID = tempclock.TerminalAppID;
						clock.OSVersion = tempclock.OSVersion;
						clock.AuxDevice = tempclock.AuxDevice;
						clock.ClockProductID = tempclock.ClockProductID;
						clock.ClockModel = tempclock.ClockModel;
						clock.SerialNumber = tempclock.SerialNumber;
						clock.LastDataReceived = DateTime.Now;
						
						// Update time zone & daylight flags if possible
						if (!string.IsNullOrEmpty(tempclock.TimeZone))
						{
							clock.TimeZone = tempclock.TimeZone;
						}
						
						// See if may already be connected so we should drop prior connection
						if (clock.Status == ClockStatus.RUNNING)
						{
							// Request the work / clock to stop
							int secondsWaited = 0;
							int maxWaitSeconds = 10;
							
							clock.StopWork();
							
							// Wait until it stops
							while (clock.Status == ClockStatus.RUNNING && secondsWaited < maxWaitSeconds)
							{
								secondsWaited++;
								Thread.Sleep(1000);
							}
						}

						// Delete Pending scripts for this terminal.
						IxnoNor.EngineScriptHelper.DeleteClockPendingScripts(this.Configuration.ScriptPath, clock.ClockName);

						// Close the temp clock - which has the communication channel from the new connect.
						tempclock.ReleaseClockCommChannel();
						
						// Set the comm channel	for the closed clock
						if (clock.SetClockCommChannel(newcomm))
						{
							Console.WriteLine("Terminal " + clock.ClockName + " reconnecting from:" + request.clockSocket.RemoteEndPoint.ToString());
							
							// Set the clock to RECEIVING
							clock.SetClockStatus( ClockStatus.RECEIVING, "Terminal connecting at:" + DateTime.Now);

							this.WriteLog(AELogLevel.INFO, string.Format("Terminal " + clock.ClockName + " reconnecting from:" + request.clockSocket.RemoteEndPoint.ToString(),""));		

							// Set the clock to IDLE
							clock.SetClockStatus( ClockStatus.IDLE, "Terminal connected at:" + DateTime.Now);
						}
						else
						{
							this.WriteLog(AELogLevel.FATAL, 
								string.Format("Unable to set comm channel for terminal {0} during reconnect attempt. Reconnecting from: {1}",
									clock.ClockName, request.clockSocket.RemoteEndPoint.ToString()));
							Console.WriteLine(string.Format("Error: Unable to set comm channel for terminal {0} during reconnect attempt. Reconnecting from: {1}",
								clock.ClockName, request.clockSocket.RemoteEndPoint.ToString()));
						}
					}
					
					// The identified clock goes into the clock database (the delayed update above)
					AESQLiteClockDB.UpdateClock(this.Configuration.ApplicationDBFile, clock);

					// Process the unprocessed data
					if (ProcessConnectData ( clock,tempDataFile) < 0)
					{
						WriteLog (AELogLevel.ERROR, String.Format("An error occurred processing terminal connect data for clock " + clock.ClockName + "."));
						clock.LastErrorMessage = "Error processing connect data";
						
						// Don't change the data set the same value
						clock.SetClockStatus (clock.Status);
					}					
				}
				else
				{
					// Failed to identify the clock - close comms channel...
					Console.WriteLine("Error: Unable to connect to terminal at: " + request.clockSocket.RemoteEndPoint.ToString());
					tempclock.SetClockCommChannel(null);
				}
				
			}
			catch (ObjectDisposedException)
			{
				return;
			}
			catch (System.Exception)
			{
				return;
			}
		}

		/// <summary>
		/// This method is for IP Clocks with the Ethernet interface.
		/// </summary>
		/// <param name="scriptPath"></param>
		/// <returns></returns>
		public override GALVEFEN.AEClocks.AEClock MapScriptFiletoClock (string scriptPath)
		{
			return base.MapScriptFiletoClock(scriptPath);
		}
		
		/// <summary>
		/// Checks for files that need to be executed.
		/// </summary>
		protected bool CheckForScripts ()
		{
			try
			{
				string logText;
				string searchPattern = "*" + IxnoNor.ScriptFileExtension;
				string [] scriptFiles = Directory.GetFiles(this.Configuration.ScriptPath, searchPattern);
							
				// Get list of files
				for (int i = 0; i < scriptFiles.Length; i++)
				{
					AEClock terminal = null;
					IxnoNor.EngineScriptHelper helper = null;
					
					// Try to map the script file to a clock
					terminal = MapScriptFiletoClock(scriptFiles[i]);
					
					// If we found one, handle further processing.
					if (terminal != null)
					{
						// Got a valid clock and script...
						
						// Default - no error log
						logText = "";
						
						// Setup script helper
						helper = new IxnoNor.EngineScriptHelper(terminal, this.Configuration.ProblemPath);
							
						// Check for pending scripts
						if (helper.IsScriptPending(scriptFiles[i]))
						{
							// Defualt is pending script
							bool pendingscript = true;
							
							// An IDLE terminal is not running anything, so its pending copy is
							// treated as orphaned and deleted, and the script is loaded again
							// below. If the delete throws, the script stays pending and is
							// skipped.
							if (terminal.Status == ClockStatus.IDLE)
							{
								try
								{
									// Check for orphaned pending scripts
									string pendingFileName = helper.GetScriptPendingFileName(scriptFiles[i]);
									File.Delete(pendingFileName);
									WriteLog(AELogLevel.INFO, "Orphaned script file removed - " + pendingFileName);
									pendingscript = false;
								}
								catch (System.Exception) {}
							}
							
							if (pendingscript)
							{
								// Nothing to do here so continue
								continue;
							}
						}
							
						// Load the new script
						ClockTaskSequence newScript = helper.LoadTargetScript(scriptFiles[i]);
						
						if (newScript != null)
						{
							newScript.Name = System.IO.Path.GetFileName(scriptFiles[i]);
							
							// set the retry parameters
							newScript.MaxRetry = this.Configuration.ScriptMaxRetry;
							newScript.RetryInterval = this.Configuration.ScriptRetryInterval;
							
							WriteLog(AELogLevel.INFO, string.Format("Terminal {0} loaded scriptfile {1}", terminal.ClockName, scriptFiles[i]));
							
							// Move script file to pending
							if (helper.MoveScripttoPending(null))
							{
								// Add events for clock error
								// For right we need to add these - remove them
								// when we are complete with work item.
								terminal.ClockStatusEvent += helper.OnClockEvent;
								
								// Add the new script to the clock and re-execute
								terminal.AppendWork(newScript);
							}
							else
							{
								WriteLog(AELogLevel.ERROR,
									string.Format("Unable to move script file {0} to pending state",
									scriptFiles[i]));
							}
						}
						else
						{
							// Get last error message
							if (!string.IsNullOrEmpty(terminal.LastErrorMessage))
							{
								logText = terminal.LastErrorMessage;
							}
							else
							{
								logText = string.Format("Error loading script: {0}", Path.GetFileName(scriptFiles[i]));
							}

							// fire alert so that engine can enqueue an alert
							IxnoNorClockEventArg newEvent = new IxnoNorClockEventArg(this, EngineEventType.ClockUpdate, terminal);
							
							// Add the log message
							newEvent.ClockStatusInfo.ClockErrorMessage = logText;
							
							// Fire the error
							FireEngineClockEvent(newEvent);
							
							// Log the entry here.
							WriteLog(AELogLevel.ERROR, logText);
							
							// move it to problem directory.	
							helper.MoveScriptToProblemDir(scriptFiles[i], true);
						}
					}
				}
				
				return true;
			}
			catch (System.Exception)
			{
				return false;
			}
		}
		
		/// <summary>
		/// Checks for clock connections that need closed.
		/// </summary>
		protected void CheckClockConnections()
		{
			// Get an copy of clock list.
			AEClock[] clocks = this.Clocks;
			if (clocks == null)
			{
				// Null so return
				return;
			}
			
			// Check the clocks
			foreach (AEClock c in clocks)
			{
				if (IsPaused)
				{
					break;
				}
				
				if (!RunEnabled)
				{
					return;
				}
			
				// Check to see if the clock is actively running a script.
				if (c.IsRunning == false)
				{
					// get the amount of time that's past and see if it's too much.
					TimeSpan delt = System.DateTime.Now - c.LastDataReceived;
			
					// Q this against the config value ClockOfflineTimeout
					if (delt.TotalSeconds > m_engineConfig.OfflineTimeout && c.Status != ClockStatus.ERROR)
					{
						Console.WriteLine (System.DateTime.Now.ToString() + " " + c.ClockName + " not responding. Setting terminal offline");
						
						// Disconnect in comm chan and set the status to label offline
						c.SetClockCommChannel(null);
						c.SetClockStatus(ClockStatus.ERROR, "No response from terminal at:" + DateTime.Now);
					}
					
					// Check for terminal time sync if requested.
					if (c.Status == ClockStatus.IDLE && this.Configuration.TimeServer)
					{
						// get the amount time since the last clock check
						delt = System.DateTime.Now - c.LastClockTimeSync;
						
						// Time sync if needed duration
						if (delt.TotalMinutes > GALVEFEN.AEEngine.IxnoNor.TimeSyncCheckInterval)
						{
							SyncClockTime(c);
						}
					}
				}
			}
			
			return;
		}
	}
}
