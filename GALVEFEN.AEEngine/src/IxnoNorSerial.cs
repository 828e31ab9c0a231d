using System;
using System.Collections.Generic;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;
using System.ComponentModel;
using System.Globalization;
using GALVEFEN.AEComm;
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEEngine
{
	/// <summary>
	/// Terminal Data Collection Engine based on GALVEFEN Server 1.0 Serial IxnoNor collection engine
	/// </summary>
	public class IxnoNorSerial : IxnoNor 
	{
		#region VariableDefinitions	
		protected List<ClockSerialCommChan> m_commPortList;
		protected List<ClockSerialCommChan> m_excludeCommPorts;
		protected int m_clockScanRunning;
		protected int m_connectionCheckRunning;
		protected CAECommChanSerialArgs[] m_userPortSettings;
		#endregion
		#region ProperyDefinitions		
		#endregion
		#region Method
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="enginename">IxnoNor Name</param>
		public IxnoNorSerial(string enginename) : base()
		{
			EngineName = enginename;
			m_engineConfig = new IxnoNorSerialConfig(EngineName);
			m_commPortList = new List<ClockSerialCommChan>();
			m_excludeCommPorts = new List<ClockSerialCommChan>();
			SetupEngineClockStorage();
			m_clockScanRunning = m_connectionCheckRunning = 0;
			Initialize();
		}
		/// <summary>
		/// Constructor used for remote creation
		/// </summary>
		/// <param name="cfg"></param>
		public IxnoNorSerial(IxnoNorSerialConfig cfg) : base(cfg)
		{
			EngineName = cfg.EngineName;
			m_commPortList = new List<ClockSerialCommChan>();
			m_excludeCommPorts = new List<ClockSerialCommChan>();
			SetupEngineClockStorage();
			m_clockScanRunning = m_connectionCheckRunning = 0;

		}
		/// <summary>
		/// Override for engine specific start activity
		/// </summary>
		/// <returns></returns>
		public override bool OnEngineStarting()
		{
			// Order matters: ports are freed, user settings are reloaded before the list is built
			// so new ports get them, and clocks are mapped only once the ports exist.
			FreeCommportList();

			UpdateUserPortSettings();

			BuildCommPortList();
			AssignClockCommChannels();
			return true;
		}
		/// <summary>
		/// Returns the number of serial clocks loaded, 0 when the database has none, and -1 on any
		/// error. Clocks of other types are ignored.
		/// </summary>
		public override int LoadClocks()
		{
			int totalClocks = 0;
			try
			{
				using (AESQLiteClockDB appDB = new AESQLiteClockDB())
				{
					if (!appDB.OpenDBConnection(Configuration.ApplicationDBFile))
					{
						throw new Exception("Error opening IxnoNor database file:" + Configuration.EngineDBFile);
					}
					AEClock[] clocks = appDB.GetEngineClocksInfo(EngineName);
					appDB.CloseDBConnection();
					if (clocks == null)
					{
						return 0;
					}

					//os comm device mapping is no longer done at clock creation
					//the clock connectionw wiill be established later during operations
					foreach (AEClock clk in clocks)
					{
						if (clk is AESerialClock)
						{
							clk.SetClockEngine(this);
							AddClock(clk);
							//add the clock data writer to the clock
							if (m_ISQLDataWriterFactory != null)
							{
								IAEClockDataWriter dataWriter = m_ISQLDataWriterFactory.GetClockDataWriter(clk.ClockName);
								if (dataWriter == null)
								{
									WriteLog(AELogLevel.WARNING, string.Format( "Unable to create SQL data writer for clock:{0}", clk.ClockName));
								}
								else
								{
									clk.AddDataWriter(dataWriter);

								}
							}
							totalClocks++;
						}
					}
				}
				return totalClocks;
			}
			catch (Exception ex)
			{
				WriteLog(AELogLevel.WARNING, ex.Message);
				return -1;
			}
		}

        /// <summary>
        /// Maps a script to a clock that it corresponds to
        /// </summary>
        /// <param name="scriptPath">script file path</param>
        /// <returns>Reference to the clock corresponding to the script</returns>
        public override AEClock MapScriptFiletoClock(string scriptPath)
		{
			//match the script file to engine clock 
			AEClock clk = base.MapScriptFiletoClock(scriptPath);
			//map by clock name - occurs for newly added clocks
			if (clk == null)
			{
				string clkName = System.IO.Path.GetFileNameWithoutExtension(scriptPath);
				clk = FindClockByName(clkName);
				
			}

			return clk;
		}

		#region SerialCommChannelHandlers
		protected void UpdateSystemCommPorts()
		{
			string[] portnames = SerialPort.GetPortNames();
			List<ClockSerialCommChan> portsToBeRemoved = new List<ClockSerialCommChan>();
			//hold a pending removal list
			foreach (string name in portnames)
			{
				// Ports are added only once per device name. Modem ports are excluded from
				// scanning as soon as they are found.
				if (FindPort(m_commPortList, name) == null)
				{
					CAECommChanSerialArgs cp = GetPortSettings(name);
					if (cp != null)
					{
						ClockSerialCommChan port = new ClockSerialCommChan(cp);
						m_commPortList.Add(port);
						if (port.IsModem)
						{
							m_excludeCommPorts.Add(port);
						}
					}
				}
			}

			//make list of ports to be removed
			foreach (ClockSerialCommChan port in m_commPortList)
			{
				if (!portnames.Contains(port.GetCommParams().DeviceName))
				{
					portsToBeRemoved.Add(port);
				}
			}

			// Removal is done in a second pass because the port list cannot be changed while it is
			// being walked. A port owned by a clock is disconnected through the clock so the clock
			// drops its channel.
			foreach (ClockSerialCommChan port in portsToBeRemoved)
			{
				if (m_commPortList.Contains(port))
				{
					AEClock clk = CommPortClock(port);
					if (clk != null)
					{
						clk.Disconnect();
						clk.SetClockCommChannel(null);
					}
					else
					{
						port.Disconnect();
					}
					m_commPortList.Remove(port);
				}
			}
		}

		/// <summary>
		/// Find the port associated with a name
		/// </summary>
		/// <param name="devName">the device name associated with the port</param>
		/// <returns>port or null</returns>
		ClockSerialCommChan FindPort(string devName)
		{
			// Device names are compared case sensitively here, while GetPortSettings ignores case.
			return (m_commPortList.Find(delegate(ClockSerialCommChan x) { return x.GetCommParams().DeviceName == devName; }));
		}

		/// <summary>
		/// fine the port associated with a name in the given list
		/// </summary>
		/// <param name="commList">commport list</param>
		/// <param name="devName">the device name associated with the port</param>
		/// <returns>null or the port</returns>
		ClockSerialCommChan FindPort(List<ClockSerialCommChan> commList, string devName)
		{
			return (commList.Find(delegate(ClockSerialCommChan x) { return x.GetCommParams().DeviceName == devName; }));
		}

		/// <summary>
		/// builds the logic comm port list with connected clocks
		/// </summary>
		protected void AssignClockCommChannels()
		{
			//assume a saved list of commport clock mappings
			try
			{
				AEClock[] clks = Clocks;
				if (clks == null)
				{
					return;
				}
				//free any comm ports associated with AE clocks
				m_excludeCommPorts.Clear();
				ClockSerialCommChan cp;
				foreach (AEClock clk in clks)
				{
					if (!string.IsNullOrEmpty(clk.CommChannelName))
					{
						cp = FindPort(clk.CommChannelName);
						if (cp != null)
						{
							clk.SetClockCommChannel(cp);
							m_excludeCommPorts.Add(cp);
						}
					}
				}
			}
			catch (Exception )
			{

			}
		}

		protected int FreeCommportList()
		{
			foreach (ClockSerialCommChan cp in m_commPortList)
			{
				if (cp.IsConnected)
				{
					cp.Disconnect();
				}
			}
			m_commPortList.Clear();
			return 0;
		}
		AEClock CommPortClock(ClockSerialCommChan commPort)
		{
			AEClock[] clocks = Clocks;
			if (clocks == null)
			{
				return null;
			}

			foreach (AEClock clk in clocks)
			{
				if (ReferenceEquals(clk.GetClockCommChannel(), commPort))
				{
					return clk;
				}
			}
			return null;
		}

		/// <summary>
		/// User settings from the database take precedence, matched without regard to case.
		/// Otherwise the port gets the configuration defaults. Null is returned if the defaults
		/// cannot be converted, and that port is skipped.
		/// </summary>
		protected CAECommChanSerialArgs GetPortSettings(string portName)
		{
			try
			{
				int i;
				if (m_userPortSettings != null)
				{
					for (i = 0; i < m_userPortSettings.Length; i++)
					{
						if (string.Compare(portName, m_userPortSettings[i].DeviceName, true) == 0)
						{
							return m_userPortSettings[i];
						}
					}
				}

			
				IxnoNorSerialConfig cg = (IxnoNorSerialConfig)(Configuration);
				CAECommChanSerialArgs cp = new CAECommChanSerialArgs();
				cp.DeviceName = portName;
				cp.BaudRate = cg.DefaultBaudRate;
				cp.AutoAnswer = cg.DefaultAutoAnswer;
				cp.DataBits = cg.DefaultDataBits;
				cp.DTREnable = cg.DefaultDTREnable;
				cp.HandShake = cg.DefaultHandShake.ToString();
				cp.ModemInitString = cg.DefaultModemInit;
				cp.Parity = ((IConvertible)cg.DefaultParity).ToInt32(CultureInfo.InvariantCulture);
				cp.PhoneNumber = null;
				cp.ReadTimeOut = cg.DefaultReadTimeout;
                cp.WriteTimeOut = cg.DefaultWriteTimeout;
				cp.RTSEnable = cg.DefaultRTSEnable;
				cp.StopBits = ((IConvertible)cg.DefaultStopBits).ToInt32(CultureInfo.InvariantCulture);
				return cp;
			}
			catch (Exception )
			{
				return null;
			}
		}

		/// <summary>
		/// loads the comm port's user defined settings from file
		/// </summary>
		protected void UpdateUserPortSettings()
		{
			try
			{
				using (AESQLiteClockDB appDB = new AESQLiteClockDB())
				{
					if (!appDB.OpenDBConnection(Configuration.ApplicationDBFile))
					{
						throw new Exception("Error OpenDefinedPorts failed to open IxnoNor database file:" + Configuration.EngineDBFile);
					}
					string sql = "Select * from CommInterface WHERE CommType IN (2,3)";
					m_userPortSettings = (CAECommChanSerialArgs[])appDB.GetCommChannelArgs(sql);
				}
			}
			catch (Exception ex)
			{
				WriteLog(AELogLevel.WARNING, ex.Message);
				m_userPortSettings = null;
			}

		}
		/// <summary>
		/// update the list of comm ports on the system
		/// </summary>
		protected int BuildCommPortList()
		{
			try
			{
				UpdateSystemCommPorts();
				return m_commPortList.Count();
			}
			catch (Exception ex)
			{
				WriteLog(AELogLevel.WARNING, ex.Message);
				return -1;
			}
		}
		

		#endregion
		#region terminalConnectScan

		/// <summary>
		/// Scan for new clock active on the network
		/// </summary>
		/// <param name="o"></param>
		/// <returns>the number of new clocks found</returns>
		public int ScanForClocks(Object o)
		{
			int connections = 0;
			ClockSerialCommChan port = null;
			bool portLocked = false;

			try
			{
				// Marks the scan busy so EngineExec does not start an overlapping scan and
				// shutdown can wait for it. Every return path resets it to 0.
				Interlocked.Exchange(ref m_clockScanRunning, 1);
				connections = 0;

				BuildCommPortList();

				//foreach comm port attempt to find new clocks
				foreach (ClockSerialCommChan cp in m_commPortList)
				{
					//if paused or forced termination, break out
					if (IsPaused || !RunEnabled)
					{
						break;
					}
					// Ports already assigned to known clocks, and modem ports, are never probed.
					if (m_excludeCommPorts.Contains(cp))
					{
						continue;
					}
					if (cp.IsConnected)
					{
						AEClock clck = CommPortClock(cp);
						if (clck != null)
						{
							continue;
						}
					}

					// The lock keeps the connection check and other users off the port while it is
					// probed. Ports still busy after one second are skipped until the next scan.
					portLocked = cp.AcquireLock(1000);
					if (portLocked == false)
					{
						continue;
					}
					port = cp;
					AESerialClock tempclock = new AESerialClock(this);
					// Placeholder name; IdentifyClock replaces it with the MAC-based name that
					// FindClockByName matches below.
					tempclock.ClockName = "Terminal";
					tempclock.SetClockCommChannel(cp);

					string termDataFile;
					int identify = IdentifyClock(tempclock, null, 15, out termDataFile);
					if (identify >= 0)
					{
						//attach to an existing clock for updates
						AEClock clk = FindClockByName(tempclock.ClockName);
						//handle reconnect
						if (clk != null)
						{
							// A running clock is asked to stop, and the scan waits up to 10 x 1 s
							// for it. If it is still running, the reconnect is refused and the
							// port is left as it is.
							if (clk.Status == ClockStatus.RUNNING)
							{
								int retryCount = 0;
								int retryMax = 10;
								clk.StopWork();
								while (clk.Status == ClockStatus.RUNNING && retryCount < retryMax)
								{
									Thread.Sleep(1000);
									retryCount++;
								}
							}
							if (!clk.IsRunning)
							{
								clk.OSVersion = tempclock.OSVersion;
								clk.AuxDevice = tempclock.AuxDevice;
								clk.ClockProductID = tempclock.ClockProductID;
								clk.ClockModel = tempclock.ClockModel;
								clk.SerialNumber = tempclock.SerialNumber;
								clk.LastDataReceived = DateTime.Now;
								clk.Disconnect();
								if (!string.IsNullOrEmpty(tempclock.TimeZone))
								{
								    clk.TimeZone = tempclock.TimeZone;
								}

								//deleted any outstanding script files for reconnecting clock
								EngineScriptHelper.DeleteClockPendingScripts(Configuration.ScriptPath, clk.ClockName);
								// The temp clock's hold on the channel is released first so the
								// existing clock can take the same port.
								tempclock.ReleaseClockCommChannel();
								if (!clk.SetClockCommChannel(cp))
								{
									WriteLog(AELogLevel.ERROR, string.Format("Unable to set comm channel for terminal {0} during reconnect.", clk.ClockName));
									clk.LastErrorMessage = "Unable to set communication channel";
									clk.SetClockStatus( ClockStatus.IDLE);
								}
								else
								{
									WriteLog(AELogLevel.INFO, string.Format("Terminal {0} reconnecting on {1}.", clk.ClockName, cp.GetCommChanParms().DeviceName));
									clk.SetClockStatus(ClockStatus.CONNECTED);
								}
							}
							else
							{
								WriteLog(AELogLevel.ERROR, string.Format("Terminal {0} was running during connection attempt. Connection refused.", clk.ClockName));
							}
						}
						else
						{
							//connect a new clock						
							clk = tempclock;

							//deleted any outstanding script files for reconnecting clock
							EngineScriptHelper.DeleteClockPendingScripts(Configuration.ScriptPath, clk.ClockName);

							AddClock(clk);
							//add the clock data writer to the clock
							if (m_ISQLDataWriterFactory != null)
							{
								IAEClockDataWriter dataWriter = m_ISQLDataWriterFactory.GetClockDataWriter(clk.ClockName);
								if (dataWriter == null)
								{
									WriteLog(AELogLevel.WARNING, string.Format( "Unable to create SQL data writer for clock:{0}",clk.ClockName));
								}
								else
								{
									clk.AddDataWriter(dataWriter);

								}
							}
							WriteLog(AELogLevel.INFO, string.Format("Terminal connection accepted from: {0} on {1}.", clk.ClockName, cp.GetCommChanParms().DeviceName));
							clk.SetClockStatus(clk.Status, DateTime.Now.ToString() + " :Connected");
							connections++;
						}

						//save the new clock to the database
						AESQLiteClockDB.UpdateClock(Configuration.ApplicationDBFile, clk);
						if (ProcessConnectData(clk, termDataFile) < 0)
						{
							WriteLog(AELogLevel.WARNING, string.Format("An error occurred processing connection data for terminal " + clk.ClockName + "."));
							clk.LastErrorMessage = "Error processing connect data";
							clk.SetClockStatus(clk.Status);
						}
						
					}
					// Clearing port and portLocked before release keeps the catch block from
					// releasing the lock a second time.
					tempclock = null;
					port = null;
					portLocked = false;
					cp.ReleaseLock();
				}

				Interlocked.Exchange(ref m_clockScanRunning, 0);

				return connections;

			}
			catch (Exception )
			{
				Interlocked.Exchange(ref m_clockScanRunning, 0);
				if (port != null)
				{
					if (portLocked)
					{
						port.ReleaseLock();
					}
				}
				return -1;

			}
		}




		#endregion
		#region CheckOnlineStatus
		/// <summary>
		/// check the connection status of all clocks
		/// </summary>
		/// <returns>1 - good 0 - should not happen</returns>
		protected int CheckClockConnections(Object o)
		{
			ClockUCSSerialDataRecord record = null;
			ClockUCSSerialDataRecord replyRecord;
			bool gotRecord = false;
			bool checkPollingData = true;


			AEClock[] clocks = Clocks;
			if (clocks == null)
			{
				return 0;
			}
			// Set only after the null check, so a return with no clocks never leaves the flag set.
			Interlocked.Exchange(ref m_connectionCheckRunning, 1);

			foreach (AEClock tempClock in clocks)
			{
				//if paused or forced termination, break out
				if (IsPaused || !RunEnabled)
				{
					break;
				}
				AESerialClock clock = (AESerialClock)tempClock;
				if (clock.IsRunning)
				{
					continue;
				}
				
				gotRecord = false;
				//clock must be connected and not running scripts
				TimeSpan ts = (DateTime.Now - clock.LastDataReceived);
				// Only clocks silent for longer than OfflineTimeout are pinged. Recently active
				// clocks are left alone.
				if (ts.TotalSeconds > m_engineConfig.OfflineTimeout)
				{
					IAEClockSerialComm commChannel = clock.GetClockCommChannel() as IAEClockSerialComm;
					if (commChannel != null && commChannel.IsConnected)
					{
						if (!commChannel.IsModem)
						{
                            bool locked = false;
							try
							{

                                locked = commChannel.AcquireLock(1000);
                                if (locked)
                                {
                                    //see if we can send to the clock
                                    Console.WriteLine("Pinging clock: " + clock.ClockName);
                                    //synch the clock anyway to synch and wake him up...
                                    clock.SendNoReplyCode((int)ClockUCSDataRecord.MessageCodes.EOT, null);
                                    // A failed send, or no record afterwards, marks the clock
                                    // offline and drops its channel, so the next scan can find it
                                    // again.
                                    if (clock.SendCode((int)ClockUCSDataRecord.MessageCodes.SELECT, null, ref record) < 0)
                                    {
                                         DateTime now = DateTime.Now;

                                       Console.WriteLine( now.ToString() + " "+ clock.ClockName + " not responding. Setting terminal offline");
                                        clock.SetClockCommChannel(null);
                                        clock.SetClockStatus(ClockStatus.DISCONNECTED, "No response from terminal at:" + DateTime.Now);
                                    }
                                    else
                                    {
                                        //get the record but disgard it. This will clear the buffer of data and protect the channel lock in case of next write
                                        // (note this does not effect the data card reader in separate thread which will import this data anyway...) 
                                        replyRecord = (ClockUCSSerialDataRecord)clock.GetNextDataRecord(null, true);
                                        if (replyRecord == null)
                                        {
                                            DateTime now = DateTime.Now;

                                            Console.WriteLine( now.ToString() + " "+ clock.ClockName + " not responding. Setting terminal offline");
                                            clock.SetClockCommChannel(null);
                                            clock.SetClockStatus(ClockStatus.DISCONNECTED, "No response from terminal at:" + DateTime.Now);
                                        }
                                        else
                                        {

                                            clock.SetClockStatus(clock.Status, DateTime.Now.ToString() + " :Status Check");
                                            gotRecord = true;
                                        }
                                    }
                                    // Cleared before release so the catch block cannot release the
                                    // lock a second time.
                                    locked = false;
                                    commChannel.ReleaseLock();
                                }

                                if (checkPollingData)
                                {
                                    if (gotRecord)
                                    {
                                        Console.WriteLine("Auto polling clock for data: " + clock.ClockName);
                                        //create a work item to poll data from the clock
                                        ClockPollDataTaskArgs pollDataArgs = new ClockPollDataTaskArgs();
                                        pollDataArgs.PollDataAttempts = 1;
                                        ClockPollDataTask pollDataWork = new ClockPollDataTask(pollDataArgs);
                                        pollDataWork.TaskName = "Poll Data";
                                        pollDataWork.Description = "Polling clock for available data";
                                        ClockTaskSequence workSeq = new ClockTaskSequence(ClockTaskSequeceType.IDLE);
                                        workSeq.Append(pollDataWork);
                                        workSeq.Name = "Auto Data Poll";
                                        workSeq.Description = "Engine data poll sequence";
                                        clock.AppendWork(workSeq);
                                    }
                                }
                                // The time is synced only after a good reply, and only when
                                // TimeSyncCheckInterval minutes have passed since the last sync.
                                if (gotRecord && Configuration.TimeServer)
                                {
                                    ts = (DateTime.Now - clock.LastClockTimeSync);
                                    if (ts.TotalMinutes > IxnoNor.TimeSyncCheckInterval)
                                    {
                                        SyncClockTime(clock);
                                    }
                                }
							}
							catch (Exception)
							{
								if (locked && commChannel != null)
								{
									commChannel.ReleaseLock();
								}
							}
						}

					}
					else
					{
						// A clock with no connected channel is marked offline only once; the
						// status check stops repeated updates.
						if (clock.Status != ClockStatus.DISCONNECTED)
						{
							Console.WriteLine(clock.ClockName + " not responding. Setting terminal offline");
							clock.SetClockCommChannel(null);
							clock.SetClockStatus(ClockStatus.DISCONNECTED);
						}
					}
				}
			}
			Interlocked.Exchange(ref m_connectionCheckRunning, 0);
			return 1;
		}
		#endregion
		#region scriptMonitor
		protected bool CheckForScripts()
		{
            string[] scriptFiles = System.IO.Directory.GetFiles(Configuration.ScriptPath, "*" + IxnoNor.ScriptFileExtension);
			for (int i = 0; i < scriptFiles.Length; i++)
			{
				IxnoNorClockEventArg clkEvent;
				AEClock clk = MapScriptFiletoClock(scriptFiles[i]);
				if (clk != null)
				{
					string errorMsg = "";
					//determine if the script is pending or of a new version ( will require clock conversion)
					EngineScriptHelper helper = new EngineScriptHelper(clk, Configuration.ProblemPath);
					if (helper.IsScriptPending(scriptFiles[i]))
					{
						bool pendingFilePresent = true;
						//check if script is not busy (engine did not crash leaving orphan script tasks) 
						if (clk.Status == ClockStatus.CONNECTED)
						{
							try
							{
								//remove the pending file from the script folder
								string pendingFile = helper.GetScriptPendingFileName(scriptFiles[i]);
								System.IO.File.Delete(pendingFile);
								WriteLog(AELogLevel.INFO, "Orphaned script file removed - " + pendingFile);
								pendingFilePresent = false;
							}
							catch (Exception)
							{
							}
						}
						if (pendingFilePresent)
						{
							continue;
						}
					}
					//load the new script file from disk
					ClockTaskSequence sequence = helper.LoadTargetScript(scriptFiles[i]);
					if (sequence != null)
					{
						sequence.Name = System.IO.Path.GetFileName(scriptFiles[i]);
						sequence.MaxRetry = Configuration.ScriptMaxRetry;
						sequence.RetryInterval = Configuration.ScriptRetryInterval;
						WriteLog(AELogLevel.INFO, "Terminal " + clk.ClockName + " loaded scriptfile " + scriptFiles[i]);
						// The status handler is attached only after the script moves to pending,
						// so it can act on the pending file when the work ends.
						if (helper.MoveScripttoPending(null))
						{
							clk.ClockStatusEvent += new EventHandler<ClockStatusEventArgs>(helper.OnClockEvent);
							//hand off the work to the clock work thread
							clk.AppendWork(sequence);
						}
						else
						{
							WriteLog(AELogLevel.WARNING, String.Format( "Unable to move script file {0} to pending state", scriptFiles[i]));
						}

					}
					else
					{
						//report an event that can be read by monitors and delete offending file
						if (!string.IsNullOrEmpty(clk.LastErrorMessage))
						{
							errorMsg = clk.LastErrorMessage;
						}
						else
						{
							errorMsg = string.Format("Error loading script: {0}", System.IO.Path.GetFileName(scriptFiles[i]));
						}



						clkEvent = new IxnoNorClockEventArg(this, EngineEventType.ClockUpdate, clk);
						clkEvent.ClockStatusInfo.ClockErrorMessage = errorMsg;
						FireEngineClockEvent(clkEvent);

						WriteLog(AELogLevel.WARNING, errorMsg);
						// Scripts that fail to load are moved out so they are not read again on
						// every loop.
						helper.MoveScriptToProblemDir(scriptFiles[i],true);
					}
				}
			}
			return true;
		}
		#endregion

		/// <summary>
		/// Add jsut step is to insert the Clock details into the engine database
		/// </summary>
		/// <param name="details"></param>
		/// <returns></returns>
		public override bool AddUserClock(ClockDetails details)
		{
			try
			{
				AEClock clk;
				AESerialClock sclk;
				bool retVal = false;
				bool bExistingOnMemory = false;
				if (details == null)
				{
					return false;
				}
				if (string.IsNullOrEmpty(details.Name))
				{
					return false;
				}
				// Names are stored in upper case so later lookups by name match the upper-case
				// names made from the MAC.
				details.Name = details.Name.ToUpperInvariant();
				clk = FindClockByName(details.Name);
				//check database
				if (clk == null)
				{
					clk = AESQLiteClockDB.GetEngineClock(Configuration.ApplicationDBFile, this.EngineName, details.Name);
				}
				else
				{
					//clock already in memory list
					bExistingOnMemory = true;
				}
				if (clk != null)
				{
					//clock already exists - update details
					sclk = (AESerialClock)clk;
					sclk.SetClockDetails(details,true);
				}
				else
				{
					details.ClockID = Guid.NewGuid().ToString();
					sclk = new AESerialClock(this, details);
				}
				retVal = AESQLiteClockDB.UpdateClock(Configuration.ApplicationDBFile, sclk);

				// A clock already in memory was updated in place, so only a new clock or one
				// loaded from the database is added to the list.
				if (!bExistingOnMemory)
				{
					//clock added to database but still needs to be found on the port
					AddClock(sclk);
				}

                return retVal;
			}
			catch (Exception ex)
			{
				WriteLog(AELogLevel.WARNING, ex.Message);
				return false;
			}
		}

		/// <summary>
		/// Probes a terminal on the clock's channel and fills in name, MAC, serial number, OS
		/// version, time zone, product ID and AUX device. Returns 1 when identified and connected,
		/// and -1 on connect failure, timeout, cancel or exception.
		/// </summary>
		protected int IdentifyClock(AESerialClock clock, System.Threading.WaitHandle hCancel, int timeout, out string tempDataFileName)
		{
			int retVal;
			bool foundIt;
			bool gotSerialNum, timeZoneRequested, gotMac, gotOSVersion, gotProductID, gotAuxDevice,cmdAcked, repollAcked;
			int maxResponseWaitMS = 60000;
			int origReadTimeout, origWriteTimeout;
			IAEClockCommChan commPort = clock.GetClockCommChannel();
			foundIt = false;
			ClockUCSSerialDataRecord record;
			string responseString;
			System.DateTime now, tstart;
			System.TimeSpan elapsed, identifyTimeout;


			//create a temp file for connection writing
			tempDataFileName = GetTempClockStorageName(clock);
			retVal = -1;
			try
			{
				if (clock.Connect(hCancel,timeout) < 0)
				{
					//can't connect to clock nothing to do...
					return retVal;
				}
				now = System.DateTime.Now;
				tstart = now;
				identifyTimeout = new System.TimeSpan(0, 0, timeout);

				elapsed = new TimeSpan(0, 0, 0, 0);

				System.TimeSpan DT_maxtime_allowed = new System.TimeSpan(0, 1, 0);
				gotSerialNum = gotMac = timeZoneRequested = gotOSVersion = gotProductID = gotAuxDevice= false;
				cmdAcked = repollAcked = false;


				origReadTimeout = commPort.ReadTimeOut;
				origWriteTimeout = commPort.WriteTimeOut;

                // Loops until the timeout in seconds passes or every field is found. Each
                // successful reply resets tstart, so a terminal that keeps answering extends the
                // window, and the one-minute check below caps that.
                while (((now = DateTime.Now) - tstart) < identifyTimeout && !foundIt)
				{
					elapsed = now - tstart;
					//max time spent on this comport - go to next port
					if (elapsed > DT_maxtime_allowed)
					{
						foundIt = true;
						break;
					}
					commPort.ClearBuffer();

					// Short 5 second timeouts are used while probing. The original values are
					// restored only on success, so a failed probe leaves the port with the short
					// timeouts.
					commPort.ReadTimeOut = 5000;
					commPort.WriteTimeOut = 5000;
					record = null;
					//determine this is terminal 
					if (!gotMac && !IxnoNor.IsCanceled(hCancel))
					{
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("DISPCFG", "ENETCFG", hCancel, maxResponseWaitMS, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);
						if (record != null && record.CommRecordType == ClockUCSDataRecord.RecordType.INCOMING_DATA)
						{
							byte[] data = record.DataBytes;
							if (data != null)
							{
								tstart = System.DateTime.Now;
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								int macIdx = responseString.IndexOf("mac:", 0, StringComparison.InvariantCultureIgnoreCase);
								if (macIdx >= 0)
								{
									string macString;
									string clockName;
									// MAC text after "mac:" is read as 12 characters with no
									// separators; the last 6 become the clock name suffix, e.g.
									// "0011223344AB" gives "GALVEFEN3344AB" and MAC
									// "00:11:22:33:44:AB". A response shorter than 16 characters
									// after the tag throws and ends identification with -1.
									macString = responseString.Substring(macIdx + 4, 12); // MAC is 12 bytes xx:xx:xx:xx:xx:xx
                                    clockName = macString.Substring(6, 6);
									clock.ClockName = "GALVEFEN" + clockName.ToUpper();
									clock.MAC = macString.Substring(0, 2) + ":" + macString.Substring(2, 2) + ":" + macString.Substring(4, 2) + ":" + macString.Substring(6, 2) + ":" + macString.Substring(8, 2) + ":" + macString.Substring(10, 2);
									Console.WriteLine("Clock: " + clock.ClockName + " Found.");
									gotMac = true;
								}
							}
						}
					}

					//get CPU SN
					if (!gotSerialNum && !IxnoNor.IsCanceled(hCancel))
					{
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("SR11", "SR11", hCancel, maxResponseWaitMS, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);

						// The SR11 reply may arrive late or behind other records, so more records
						// are read on the same port until the serial number tag is seen. Without an
						// SR11 ack (cmdAcked) no further read is issued and the loop ends; otherwise it ends
						// when record becomes null or the data changes type.
						while (record != null && !gotSerialNum && record.CommRecordType == ClockUCSDataRecord.RecordType.INCOMING_DATA)
						{
							byte[] data = record.GetRecordData(2);
							if (data != null)
							{
								tstart = System.DateTime.Now;
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								int snx;
								snx = responseString.IndexOf("Serial#", 0, StringComparison.InvariantCultureIgnoreCase);
								if (snx >= 0)
								{
									data = record.GetRecordData(3);
									if (data != null)
									{
										responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
										clock.SerialNumber = responseString.Trim();
										Console.WriteLine("Clock Serial Number: " + responseString + " Found.");
										gotSerialNum = true;
									}
								}
							}
							//we didn't get the serial number - wait to see if the sr11 is delayed - wait for another record on this comm port
							if (!gotSerialNum)
							{
								if (cmdAcked)
								{
									record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand(null, "SR11", hCancel, maxResponseWaitMS, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref repollAcked);
								}
								else
								{
									record = null;
								}
							}
						}
					}

					//get timezone
					if (!timeZoneRequested && !IxnoNor.IsCanceled(hCancel))
					{
						// Set before sending, so the time zone is asked for only once per
						// identification, whether or not it answers.
						timeZoneRequested = true;
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("TZR00", "TZR00", hCancel, 5000, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);
						if (record != null)
						{
							byte[] data = record.GetRecordData(2);
							if (data != null)
							{
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								clock.TimeZone = responseString;
							
							}
						}
					}

					//get OS version
					if (!gotOSVersion && !IxnoNor.IsCanceled(hCancel))
					{
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("SR1K", "SR1K", hCancel, maxResponseWaitMS, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);
						if (record != null)
						{
							byte[] data = record.GetRecordData(3);
							if (data != null)
							{
								tstart = System.DateTime.Now;
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								// The version starts at the first digit and runs to the next
								// space. If the text has no digit, the whole response from
								// position 0 is used.
								int i = responseString.IndexOfAny("0123456789".ToCharArray());
								if (i < 0)
								{
									i = 0;
								}
								int j = responseString.IndexOf(' ', i);
								if (j < 0)
								{
									clock.OSVersion = responseString.Substring(i);
								}
								else
								{
									clock.OSVersion = responseString.Substring(i, j - i);
								}
								gotOSVersion = true;
							}
						}
					}

					//get Clock identifier
					if (!gotProductID && !IxnoNor.IsCanceled(hCancel))
					{
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("SR00", "SR00", hCancel, 30000, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);
						if (record != null)
						{
							byte[] data = record.GetRecordData(3);
							if (data != null)
							{
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								gotProductID = true;
								clock.ClockProductID = responseString;

							}
						}
					}
					//get AUX device
					if (!gotAuxDevice && !IxnoNor.IsCanceled(hCancel))
					{
						record = (ClockUCSSerialDataRecord)clock.SendRcvClockCommand("SR1A", "SR1A", hCancel, maxResponseWaitMS, new WriteClockDataDelegate(WriteConnectData), tempDataFileName, ref cmdAcked);
						if (record != null)
						{
							tstart = System.DateTime.Now;
							byte[] data = record.GetRecordData(2);
							if (data != null)
							{
								responseString = ASCIIEncoding.ASCII.GetString(data, 0, data.Length);
								gotAuxDevice = true;
								clock.AuxDevice = responseString;

							}
						}
					}

					//check for complete set
					if (gotSerialNum)
					{
						if (gotMac)
						{
							if (gotOSVersion)
							{
								if (gotAuxDevice)
								{
									retVal = 1;
									foundIt = true;
								}
							}
						}
					}
					//keep on trying until we get all the information or timeout
					if (!foundIt)
					{
						//check for cancel
						if (IxnoNor.IsCanceled(hCancel))
						{
							clock.Disconnect();
							clock.SetClockStatus(ClockStatus.DISCONNECTED, "Connect cancelled");
							return -1;
						}
						//We did not get the full hand shake during this call - try again..
						Thread.Sleep(1000);
						

					}
				}
				//if we timed out then dis connect
				if (retVal != 1)
				{
					clock.Disconnect();
				}
				else
				{
					//identified clock now connected
					clock.SetClockStatus(ClockStatus.CONNECTED);

					commPort.ReadTimeOut = origReadTimeout;
					commPort.WriteTimeOut = origWriteTimeout;
				}
				return retVal;
			}
			catch (Exception )
			{
				if (commPort != null)
				{
					commPort.Disconnect();
				}
				return -1;
			}
		}
		

		/// <summary>
		/// Engine application logic processor
		/// </summary>
		protected override void EngineExec()
		{
			string outputString=null;
			TimeSpan opInterval = new TimeSpan(0, 1, 0);
			TimeSpan connectCheckInterval = new TimeSpan(0, 1, 0);
			// MinValue makes the first scan start at once. The connection check waits one full
			// interval.
			DateTime lastOpTime = DateTime.MinValue;
			DateTime lastConnectCheckTime = System.DateTime.Now;
			bool enableclockscan = false;

			EngineTaskDelegate scanTask = new EngineTaskDelegate(ScanForClocks);
			EngineTaskDelegate monitorTask = new EngineTaskDelegate(CheckClockConnections);

			try
			{
				DeletePendingScripts();
				m_clockScanRunning = m_connectionCheckRunning = 0;

				//change active state
				EngineStartTime = System.DateTime.Now;
				EngineState = EngineStateType.RUNNING;

				//signal an engine running event
				m_hRunEvent.Set();

				outputString = EngineName + " engine task started at " + EngineStartTime.ToString();
				Console.WriteLine(outputString);


				IxnoNorSerialConfig cg = Configuration as IxnoNorSerialConfig;
				if (cg != null)
				{
					enableclockscan = cg.EnableClockScan;
				}

				while (RunEnabled)
				{
					if (IsPaused)
					{
						Thread.Sleep(1000);
					}
					else
					{
						if (enableclockscan)
						{
							if (DateTime.Now - lastOpTime > opInterval)
							{
								// The scan and the connection check run asynchronously and are
								// skipped while a previous run still has its flag set.
								if (m_clockScanRunning == 0)
								{
									lastOpTime = System.DateTime.Now;
									scanTask.BeginInvoke(null, null, null);
								}
							}
						}

						CheckForScripts();

						if (DateTime.Now - lastConnectCheckTime > connectCheckInterval)
						{
							if (m_connectionCheckRunning == 0)
							{
								lastConnectCheckTime = System.DateTime.Now;
								monitorTask.BeginInvoke(null, null, null);
							}
						}
					}
					Thread.Sleep(1000);

				}
			}
			catch (Exception ex)
			{
				WriteLog(AELogLevel.WARNING, ex.Message);
			}
			finally
			{
				int waitedMS = 0;
				int maxWaitMS = 30000;
				// Waits up to 30 s, in 5 s steps, for a running scan to finish before the end is
				// signalled. A connection check in progress is not waited for.
				while (this.m_clockScanRunning == 1)
				{
					Thread.Sleep(5000);
					waitedMS = waitedMS + 5000;
					if (waitedMS >= maxWaitMS)
					{
						break;
					}
				}
				//signa engine has ended the run loop
				m_hEndEvent.Set();
				this.EngineState = EngineStateType.STOPPED;
				this.EngineStartTime = System.DateTime.MinValue;
				outputString = EngineName + " engine stopped at " + System.DateTime.Now.ToString();
				WriteLog(AELogLevel.INFO, outputString);
				Console.WriteLine(outputString);
			}
		}
		#endregion
	}
}
