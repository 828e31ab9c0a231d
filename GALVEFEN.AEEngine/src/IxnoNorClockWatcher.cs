/*
 * Runs one background thread that, about once a second, visits each registered clock that is not
 * already running, lets it get its communication channel and calls DoWork when it reports work.
 * m_runEvent decides whether the loop keeps going, and m_hasClocksEvent lets the thread idle in
 * one-second waits while the list is empty. Start and Stop are serialised on m_lock, while the
 * clock list is guarded by locking the list itself.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using GALVEFEN.AEClocks;
using GALVEFEN.AEWork;

namespace GALVEFEN.AEEngine {
	class IxnoNorClockWatcher {
		List<AEClock> m_clocks;
		Thread m_watchThread;
		Object m_lock;
		bool m_stopping;
		ManualResetEvent m_runEvent;
		ManualResetEvent m_hasClocksEvent;

		public IxnoNorClockWatcher() {
			m_clocks = new List<AEClock>();
			m_runEvent = new ManualResetEvent(true);
			m_hasClocksEvent = new ManualResetEvent(false);
			m_lock = new Object();
		}
		~IxnoNorClockWatcher() {
			if(this.IsRunning) {
				m_runEvent.Reset();
				while(m_watchThread.IsAlive) { /* busy wait */ }
			}
			m_clocks.Clear();
		}

		public int Count {
			get { return m_clocks.Count; }
		}

		public bool Start() {
			lock(m_lock) {
				if(IsRunning) return true;
				m_runEvent.Set();
				m_watchThread = new Thread(ClockWatcher);
				m_watchThread.Name = "IxnoNor ClockWatcher";
				m_watchThread.Start();
				return true;
			}
		}

		/// <summary>
		/// Resets the run event, then polls once per second and aborts the thread after more than
		/// ten polls. Holding m_lock while polling works because IsRunning and IsStopping take the
		/// same lock again on the same thread.
		/// </summary>
		public bool Stop() {
			lock(m_lock) {
				int n = 0;

				if(IsRunning) {
					IsStopping = true;
					m_runEvent.Reset();
					while(IsRunning) {
						Thread.Sleep(1000);
						if((++n) > 10) {
							m_watchThread.Abort();
							break;
						}
					}
					IsStopping = false;
				}
				m_watchThread = null;
				return true;
			}
		}
		bool IsStopping {
			get {
				lock(m_lock) {
					return m_stopping;
				}
			}
			set {
				lock(m_lock) {
					m_stopping = value;
				}
			}
		}
		public bool IsRunning {
			get {
				lock(m_lock) {
					if(m_watchThread != null && m_watchThread.IsAlive) {
						return true;
					}
					return false;
				}
			}
		}

		/// <summary>
		/// A clock already in the list is not added twice. The event is set when the count reaches
		/// one, waking the watcher from its empty-list wait.
		/// </summary>
		public void AddClock(AEClock c) {
			lock(m_clocks) {
				if(m_clocks.IndexOf(c) < 0) {
					m_clocks.Add(c);
				}
				if(this.m_clocks.Count == 1) {
					m_hasClocksEvent.Set();
				}
			}
		}
		public void RemoveAllClocks() {
			lock(m_clocks) {
				m_clocks.Clear();
				this.m_hasClocksEvent.Reset();
			}
		}
		public void RemoveClock(AEClock c) {
			lock(m_clocks) {
				m_clocks.Remove(c);
				if(this.m_clocks.Count == 0) {
					m_hasClocksEvent.Reset();
				}
			}
		}
		/// <summary>
		/// Services each idle clock, then sleeps out the rest of the second. For example, a pass of
		/// 300 ms is followed by 700 ms of sleep. The list lock is held for the pass but not the sleep,
		/// so AddClock and RemoveClock wait only for the pass.
		/// </summary>
		void ClockWatcher() {
			try {
				// WaitOne(0) only polls the run event, so after Stop resets it the loop ends
				// within the current pass. An exception outside the per-clock handler ends the
				// thread without a trace.
				while(m_runEvent.WaitOne(0)) {
					if(this.m_hasClocksEvent.WaitOne(1000)) {
						DateTime t0 = DateTime.Now;
						lock(m_clocks) {
							if(m_clocks.Count > 0) {
								foreach(AEClock clock in m_clocks) {
									if(!m_runEvent.WaitOne(0)) { break; }
									if(!clock.IsRunning) {
										try {
											clock.GetClockCommChannel();
											if(clock.HaveWork) {
												clock.DoWork();
											}
										}
										catch(Exception ex) {
											System.Diagnostics.Trace.TraceError("IxnoNor ClockWatcher: clock service failed: " + ex);
										}
									}
								}
							}
						}
						DateTime t1 = DateTime.Now;
						TimeSpan dt = t1 - t0;
						// No sleep when the pass took a second or more, or when the system clock
						// moved back and dt is negative.
						if(dt.TotalMilliseconds >= 0.0 && dt.TotalMilliseconds < 1000.0) {
							System.Threading.Thread.Sleep(1000 - (int)dt.TotalMilliseconds);
						}
					}
				}
			}
			catch(Exception) {
				return;
			}
		}
	}
}
