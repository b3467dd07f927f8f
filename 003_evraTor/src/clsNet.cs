/*
 * Drives communication with one bus of controllers through the native clsModBusDll connection. It
 * connects over TCP or a COM port, polls the controllers in turn, sends queued commands, and
 * reconnects while the bus is in error. Three System.Timers timers take turns: polling,
 * send-command and error. currentTimerMode names the only one whose ticks may act. A polling or
 * send tick disables its own timer and starts one request; callBackFunc runs when the library has
 * the answer and re-arms the next timer through switchTimers or checkNet. Commands wait in a main
 * queue and a retry queue, both ordered by priority and guarded by netLock.
 */
using System;
using System.Data;
using System.Net;
using System.Diagnostics;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Timers;
using System.Threading;

namespace evraTor {
	/// <summary>
	/// One instance serves one row of the Network table. init must run first, then
	/// startCommunication, which sets communicationIsOn; every Enable method checks that flag, so
	/// no timer can start before it.
	/// </summary>
	public class clsNet {
		public enum CtlStatus { NotActive = 0, Active = 1 };
		private string portType = string.Empty;
		private string ipAddress = string.Empty;
		private int id ;
		/// <summary>
		/// The Network row of this bus, or a new blank row when init finds no row for the id.
		/// </summary>
		private DataRow drNetCurrent ;
		private DataSet dsNetDataSet ;
		private int ipPort ;
		private int comPort;
		private short netProtocol ;
		private clsModBusDll.PasswordParams netPassword ;
		/// <summary>
		/// Handle returned by ConnectWELDAVIK and passed to every library call. It is positive
		/// while connected, and 0 before a connect and after a successful CloseConnection.
		/// </summary>
		private int idConnect;
		/// <summary>
		/// Timeout given to each poll and query request. commandTimeOut goes to commands and to
		/// ConnectWELDAVIK.
		/// </summary>
		private int pollingTimeOut;
		private int commandTimeOut;
		/// <summary>
		/// Period of the polling timer, taken from the Waiting column. sendCommandInterval is the
		/// send timer's period, read with a lower bound of 1.
		/// </summary>
		private int pollingInterval;
		private int sendCommandInterval;
		private int netGroupID ;
		private System.Timers.Timer netPollingTimer;
		/// <summary>
		/// Error timer: fixed 1000 ms period. tryFixNet limits how often a tick actually
		/// reconnects.
		/// </summary>
		private System.Timers.Timer netErrTimer;
		private System.Timers.Timer netSendCommandTimer;
		/// <summary>
		/// Result field shared by polOneCtl and the permanent baud-rate change. connect, disConnect
		/// and addNetColWaitingCommands use locals of the same name instead.
		/// </summary>
		private int res;
		/// <summary>
		/// Controller targeted by the request now in flight. callBackFunc applies the answer to it,
		/// so it must be set before each request goes out.
		/// </summary>
		private clsController ctlInCommunication;
		private clsController lastQueryCtl;
		/// <summary>
		/// netTimerLock serializes switchTimers. netLock guards the two command queues and the
		/// choice of the next command. netLogLock keeps netlog writes from interleaving.
		/// </summary>
		private object netTimerLock = new object();
		private object netLock = new object();
		private object netLogLock = new object();
		/// <summary>
		/// Same controller objects as ctlColSorted, keyed by controller Id for lookups by command
		/// CtlID. init fills both together.
		/// </summary>
		private Dictionary<int, clsController> ctlColLookUp ;
		/// <summary>
		/// Controllers in pollOrder. pol walks this list round-robin, and a command with CtlID 0
		/// goes to its first entry.
		/// </summary>
		private List<clsController> ctlColSorted ;
		/// <summary>
		/// Position in ctlColSorted of the next controller to poll. lastPolCount keeps the one
		/// polled last, and pol returns to it while its poll retries are pending.
		/// </summary>
		private int polCount;
		private int lastPolCount ;
		/// <summary>
		/// Commands waiting to be sent, in ascending Priority with ties in arrival order; position
		/// 0 is sent first. waitingCommandsColRetry follows the same order rule and holds failed
		/// commands.
		/// </summary>
		private KeyedCol waitingCommandsCol;
		private KeyedCol waitingCommandsColRetry;
		/// <summary>
		/// The delegate handed to SetCallback is kept in this field so it stays reachable while the
		/// native library holds it. A delegate passed only to native code can be collected by the
		/// garbage collector.
		/// </summary>
		clsModBusDll.netDelegate netCallBack;
		private DateTime lastNetComDate = DateTime.MinValue;
		private string prevlogfileName = string.Empty;
		/// <summary>
		/// pollingMsgDs receives polling answers and pollingMsgDsEvt receives listen-mode event
		/// frames. Both are built by clsPolMsgReceived and passed to updatePolEvents.
		/// </summary>
		private DataSet pollingMsgDs;
		private DataSet pollingMsgDsEvt;
		public enum TimerType { noTimer=0, ErrTimer = 1, SendCommandTimer = 2, PollingTimer = 3 };
		private bool isConnected ;
		/// <summary>
		/// Set by afterPolCheck once a controller's errors outlast
		/// tryFixNetworkInErrorEveryInSeconds. While it is true, callBackFunc routes through
		/// checkNet, which can choose the error timer.
		/// </summary>
		private bool checkNetForError ;
		/// <summary>
		/// Start of the current wait before the next reconnect. afterPolCheck stamps it at a first
		/// failure and a good answer resets it to MinValue.
		/// </summary>
		private DateTime lastTryFixNetDate ;
		/// <summary>
		/// Filled by MODBUSResponse in callBackFunc. Its Address tells a polling answer from a
		/// command answer.
		/// </summary>
		private clsModBusDll.ModbusMsg msgSent ;
		/// <summary>
		/// Answer buffer of 220 words. callBackFunc sets msgSent.Length to the same 220 before
		/// reading into it, and the buffer is cleared before each request and each read.
		/// </summary>
		private ushort[] dataReceived = new ushort[220];
		public ushort[] lastBus2DataReceived = new ushort[8];
		private short dataReceivedLength ;
		public System.Threading.EventWaitHandle waitHandle = new System.Threading.AutoResetEvent(false);
		/// <summary>
		/// The one timer whose ticks may act; handlers of the other timers return at once. noTimer
		/// means no cycle is running, and manageTimers, checkTimer and startPolling test for it.
		/// </summary>
		private TimerType currentTimerMode ;
		/// <summary>
		/// inTimerSwitch is true while an Enable method or disableTimers flips timers. Each
		/// in...Event flag is true while its handler runs. System.Timers raises Elapsed on pool
		/// threads, so ticks can overlap, and a tick arriving during either state is dropped.
		/// </summary>
		private bool inNetTimerEvent;
		private bool inTimerSwitch;
		private bool inNetErrTimerEvent;
		private bool inNetSendCommandTimerEvent;
		/// <summary>
		/// Extra tries of a failing poll of one controller before it counts as in error. init reads
		/// it from app config with bounds 0 and 10.
		/// </summary>
		private int pollingRetryNumber = 3;
		private int sendCommandRetryNumber = 2;
		/// <summary>
		/// Seconds a controller's errors must last before one TPLErrorLoop maintenance message is
		/// written for that error spell.
		/// </summary>
		private int commErrEventAfterInSeconds = 45;
		/// <summary>
		/// While a controller is in error, a poll or command to it is let through only once per
		/// this many seconds. The others are skipped with result -2.
		/// </summary>
		private int onCommErrCheckPollingEveryInSeconds = 5;
		/// <summary>
		/// Cycle split. After this many polls, a polling tick hands over to sending if a command
		/// waits. After sendCommandsCountBeforePolling sends, a send tick hands back. init sets
		/// both to at least 1.
		/// </summary>
		private int pollingCountBeforeSendCommand = 2;
		private int sendCommandsCountBeforePolling = 1;
		/// <summary>
		/// Seconds between reconnects by tryFixNet. afterPolCheck also uses it as the error
		/// duration after which it sets checkNetForError.
		/// </summary>
		private int tryFixNetworkInErrorEveryInSeconds = 20;
		private int countCmdSent ;
		private int countPollingSent ;
		/// <summary>
		/// Passed to SetShortTimeout and SetOpenConnectionTimeout before each connect. init reads
		/// both from the Network row with a lower bound of 50.
		/// </summary>
		private int commShortTimeOutInMili = 350;
		private int commOpenConnectionTimeout = 500;
		/// <summary>
		/// pollingIsOn and sendCommandIsOn say whether each cycle is running. doPolling and
		/// doSendCommand come from the Network row and say whether each may run at all.
		/// </summary>
		private bool pollingIsOn;
		private bool sendCommandIsOn;
		private bool communicationIsOn;
		private bool doPolling;
		private bool doSendCommand;
		/// <summary>
		/// Cap on the main queue for ordinary adds. A forced add, with oMustAdd true, ignores it.
		/// </summary>
		private int waitingCommandsCountBuffer = 1000;
		/// <summary>
		/// polOneCtl sets this to -1 before each poll and to -2 when it skips the controller.
		/// netTimerEvent reads it after pol and picks the next timer from it.
		/// </summary>
		public int LastPolRes { get { return lastPolRes; } set { lastPolRes = value; } }
		private int lastPolRes = -1;
		public int LastSendRes { get { return lastSendRes; } set { lastSendRes = value; } }
		private int lastSendRes = -1;
		// The timeout last set on the connection, which all its controllers share; 0 after connect.
		public int SentTimeOut { get { return sentTimeOut; } set { sentTimeOut = value; } }
		private int sentTimeOut;
		private clsWaitingCommands lastSentCwaitCmd ;
		/// <summary>
		/// Number of sends after which sendOneCommand gives the retry queue's head a turn even
		/// though the main queue still has commands. countCmdSentForRetryCommands counts the sends
		/// since the last retry.
		/// </summary>
		private int tryRetrySendCommandsAfterSendCmdCount = 3;
		private int countCmdSentForRetryCommands ;
		private int comToTcpType ;
		public int ComToTcpType { get { return comToTcpType; } }
		/// <summary>
		/// Passed to SetCleanBuffBeforeWriting as 0 or 1.
		/// </summary>
		private int doCleanBuffBeforeWriting ;
		private int debugLevel = 0;
		public clsController LastQueryCtl { get { return lastQueryCtl; } set { lastQueryCtl = value; } }
		private bool doSaveTrnOnInverseCode = false;
		/// <summary>
		/// Value 0 or 1. A bus with 1 loads its controllers from the bus whose Bus2ID points to it,
		/// and with AlarmBus also 1 it listens for events instead of polling.
		/// </summary>
		private int busNumber ;
		int Redundant ;
		int AlarmBus ;
		int NetworkReflex ;
		/// <summary>
		/// CurrentInListenMode follows the library state: set when StartEventMode returns 0,
		/// cleared when StopEventMode does. ListenModeActive says the bus should be listening, so
		/// callBackFunc restarts listening after each command.
		/// </summary>
		bool CurrentInListenMode ;
		bool ListenModeActive ;
		int Bus2ID ;
		int Bus1ID ;
		/// <summary>
		/// Stays 0 unless the partner bus named by Bus2ID has BusNumber 1; only then is it copied
		/// from that partner's redundant column.
		/// </summary>
		int hasRedundant ;
		public string IpAddress { get { return ipAddress; } }
		public string PortType { get { return portType; } }
		public bool DoPolling { get { return doPolling; } }
		public int Id { get { return id; } }
		public bool IsConnected { get { return isConnected; } }
		public int IdConnect { get { return idConnect; } }
		public DateTime LastNetComDate { get { return lastNetComDate; } }
		public int PollingInterval { get { return pollingInterval; } }
		public bool PollingIsOn { get { return pollingIsOn; } }
		public clsController CtlInCommunication { get { return ctlInCommunication; } }
		public int bus2ID { get { return Bus2ID; } }

		/// <summary>
		/// The timer is created disabled and starts only through EnablePollingTimer. Its period is
		/// read once here, so a later change to pollingInterval does not reach it.
		/// </summary>
		private void initTimerForPolling() {
			try {
				netPollingTimer = new System.Timers.Timer();
				netPollingTimer.Elapsed += new ElapsedEventHandler(this.netTimerEvent);
				netPollingTimer.Interval = pollingInterval;
				netPollingTimer.Enabled = false;
			} catch (Exception e) { clsGlobal.logErr("ERROR clsNet initTimerForPolling netID=" + id, e.Message); }
		}

		/// <summary>
		/// The error timer ticks every second; tryFixNet decides whether a given tick reconnects.
		/// </summary>
		private void initTimerForNetError() {
			try {
				netErrTimer = new System.Timers.Timer();
				netErrTimer.Elapsed += new ElapsedEventHandler(this.netTimerEventForError);
				netErrTimer.Interval = 1000;
				netErrTimer.Enabled = false;
			} catch (Exception e) { clsGlobal.logErr("ERROR clsNet initTimerForNetError netID=" + id, e.Message); }
		}

		private void initTimerForSendCommand() {
			try {
				netSendCommandTimer = new System.Timers.Timer();
				netSendCommandTimer.Elapsed += new ElapsedEventHandler(this.netTimerEventForSendCommand);
				netSendCommandTimer.Interval = sendCommandInterval;
				netSendCommandTimer.Enabled = false;
			} catch (Exception e) { clsGlobal.logErr("ERROR clsNet initTimerForSendCommand netID=" + id, e.Message); }
		}

		/// <summary>
		/// Stops the timer when it exists; an unset timer is skipped.
		/// </summary>
		private void stopPollingTimer() {
			try {
				if (null != netPollingTimer) {
					netPollingTimer.Stop();
				}
			} catch (Exception e) { clsGlobal.logErr("ERROR clsNet stopTimer netID=" + id, e.Message); }
		}

		private void stopSendMessageTimer() {
			try {
				if (null != netSendCommandTimer) {
					netSendCommandTimer.Stop();
				}
			}
			catch (Exception e) { clsGlobal.logErr("ERROR clsNet stopSendMessageTimer netID=" + id, e.Message); }
		}
		

		/// <summary>
		/// Polling tick: either hands the cycle to sending or polls one controller. On a request
		/// that went out, it leaves all timers off for callBackFunc to re-arm.
		/// </summary>
		public void netTimerEvent(Object source, ElapsedEventArgs e) {
			try {
				// Drops ticks that arrive mid-switch, overlap a running handler, or come from a
				// timer that is no longer current. Elapsed can still fire just after a timer is
				// disabled.
				if (inTimerSwitch || inNetTimerEvent || currentTimerMode != TimerType.PollingTimer) {
					if (clsGlobal.sendCommandsToDebugMonitor) {
						clsGlobal.debugPrint("****inNetTimerEvent**** mode=" + currentTimerMode.ToString() + " inPollingTimer=" + inNetTimerEvent.ToString() + " inTimerSwitch=" + inTimerSwitch.ToString(), this);
					}
					return;
				}

				this.inNetTimerEvent = true;
				// Disabled before any work so that no further tick comes while the request is out.
				netPollingTimer.Enabled = false;

				// Example with pollingCountBeforeSendCommand 2: two ticks poll, and the third
				// switches to sending if either queue holds a command. If both queues are empty,
				// polling simply continues.
				if (countPollingSent >= pollingCountBeforeSendCommand) {
					if (waitingCommandsCol.Count > 0 | waitingCommandsColRetry.Count > 0) {
						countPollingSent = 0;
						this.inNetTimerEvent = false;
						switchTimers(TimerType.SendCommandTimer);
						return;
					}
				}

				if (pollingIsOn) {
					countPollingSent = countPollingSent + 1;
					lastPolRes = -1;
					int netLastPolRes = -1;
					bool polLastComOk = this.pol(out netLastPolRes);

					// -1 means a failed or unsent poll, so the error timer follows. -2 means the
					// controllers were skipped and nothing was sent, so the polling timer simply
					// runs again. Any other mismatch also goes to the error timer. A result of 0
					// with a true return leaves the timers off for callBackFunc.
					if (netLastPolRes != 0 | !polLastComOk) {
						if (netLastPolRes == -1) {
							this.inNetTimerEvent = false;
							switchTimers(TimerType.ErrTimer);
						}
						else if (netLastPolRes == -2) {
							this.inNetTimerEvent = false;
							this.switchTimers(TimerType.PollingTimer);
						} else {
							if (clsGlobal.sendCommandsToDebugMonitor & clsGlobal.sendCommandsOfPollingToEachNetFile) { clsGlobal.debugPrint("netTimerEvent  " + ipAddress + ":" + ipPort.ToString() + " ctllD=" + ctlInCommunication.Id.ToString() + " netlastPolRes=" + netLastPolRes.ToString(), this); }
							this.inNetTimerEvent = false;
							switchTimers(TimerType.ErrTimer);
						}
					}
				} else { currentTimerMode = TimerType.noTimer; } // polling stopped: no cycle runs now

				this.inNetTimerEvent = false;

			} catch(Exception err) {
				// Re-enables this timer so the polling cycle keeps running after an unexpected
				// error.
				this.inNetTimerEvent = false;
				this.netPollingTimer.Enabled = true;
				clsGlobal.logErr("ERROR clsNet netTimerEvent netID=" + id, err.Message);
				clsGlobal.logErr("clsNet StackTrace" , err.StackTrace);
			}
		}

		/// <summary>
		/// Error tick, once a second: either hands a redundant bus over for switching, or tries to
		/// restore the connection and resumes polling.
		/// </summary>
		public void netTimerEventForError(Object source, ElapsedEventArgs e) {
			try {
				if (inTimerSwitch || inNetErrTimerEvent || currentTimerMode != TimerType.ErrTimer) {
					if (clsGlobal.sendCommandsToDebugMonitor) {
						clsGlobal.debugPrint("****inNetErrTimerEvent**** mode=" + currentTimerMode.ToString() + " inErrTimer=" + inNetErrTimerEvent.ToString() + " inTimerSwitch=" + inTimerSwitch.ToString(), this);
					}
					return;
				}

				this.inNetErrTimerEvent = true;
				netErrTimer.Enabled = false;

				// A bus with a redundant partner is passed to the net group's bus-2 switch list.
				// No timer is re-armed here.
				if (this.Bus2ID > 0  &&  this.hasRedundant == 1) {
					clsGlobal.myNetGroup.addToColSwitchBus2(this.id, this.Bus2ID);			
				} else {
					tryFixNet();

					// A live handle resumes the cycle; switchTimers falls back to sending when
					// polling is off. Without a handle, the error timer ticks again in a second.
					if (this.idConnect > 0) {
						this.inNetErrTimerEvent = false;
						switchTimers(TimerType.PollingTimer);
					} else {
						this.inNetErrTimerEvent = false;
						switchTimers(TimerType.ErrTimer);
					}
				}

				this.inNetErrTimerEvent = false; 

			} catch(Exception err) {
				this.inNetErrTimerEvent = false;
				this.netErrTimer.Enabled = true;
				clsGlobal.logErr("ERROR clsNet netTimerEventForError netID=" + id, err.Message);
				clsGlobal.logErr("clsNet StackTrace" , err.StackTrace);
			}
		}

		/// <summary>
		/// Send-command tick: hands back to polling when due, otherwise sends one queued command.
		/// As on the polling side, a request that went out leaves re-arming to callBackFunc.
		/// </summary>
		public void netTimerEventForSendCommand(Object source, ElapsedEventArgs e) {
			try {
				if (inTimerSwitch || inNetSendCommandTimerEvent || currentTimerMode != TimerType.SendCommandTimer) {
					if (clsGlobal.sendCommandsToDebugMonitor) {
						clsGlobal.debugPrint("****inNetSendCommandTimerEvent**** mode=" + currentTimerMode.ToString() + " inSendCmndTimer=" + inNetSendCommandTimerEvent.ToString() + " inTimerSwitch=" + inTimerSwitch.ToString(), this);
					}
					return;
				}

				inNetSendCommandTimerEvent = true;
				netSendCommandTimer.Enabled = false;
				
				//--------- switch to polling
				if (countCmdSent >= sendCommandsCountBeforePolling | (waitingCommandsCol.Count < 1 && waitingCommandsColRetry.Count < 1)) {
					if (pollingIsOn) {
						countCmdSent = 0;
						inNetSendCommandTimerEvent = false;
						switchTimers(TimerType.PollingTimer);
						return;
					}
				}

				if (waitingCommandsCol.Count > 0 || waitingCommandsColRetry.Count > 0) {
					lastSendRes = -1;
					countCmdSent = countCmdSent + 1;				

					this.sendOneCommand();
					// -1 covers a failed send and the case where no command was chosen. -2 means
					// the chosen controller is inside its error wait and nothing was sent, so the
					// cycle moves on.
					if (lastSendRes != 0) {
						if (lastSendRes == -1) {
							inNetSendCommandTimerEvent = false;
							switchTimers(TimerType.ErrTimer);
						} else if (lastSendRes == -2) {
							inNetSendCommandTimerEvent = false;
							if (pollingIsOn) {
								switchTimers(TimerType.PollingTimer);
							} else {
								switchTimers(TimerType.SendCommandTimer);
							}
						} else {
							if (clsGlobal.sendCommandsToDebugMonitor & clsGlobal.sendCommandsOfPollingToEachNetFile) { clsGlobal.debugPrint("netTimerEventForSendCommand  " + ipAddress + ":" + ipPort.ToString() + " ctllD=" + ctlInCommunication.Id.ToString() + " lastSendRes=" + lastSendRes.ToString(), this); }
							inNetSendCommandTimerEvent = false;
							switchTimers(TimerType.ErrTimer);
						}
					}
				} else {
					// Reached only with polling off, because the empty-queue case with polling on
					// already returned above. The cycle stops in noTimer until checkTimer or
					// manageTimers starts it again.
					countCmdSent = 0;
					this.currentTimerMode = TimerType.noTimer;
					this.inNetSendCommandTimerEvent = false;
					if (pollingIsOn) {
						this.switchTimers(TimerType.PollingTimer);
					}  
				}

				this.inNetSendCommandTimerEvent = false; 

			} catch (Exception err) {
				inNetSendCommandTimerEvent = false;
				// Re-enables this timer so sending keeps going after an unexpected error.
				this.netSendCommandTimer.Enabled = true;
				clsGlobal.logErr("ERROR clsNet netTimerEventForSendCommand netID=" + id, err.Message);
				clsGlobal.logErr("clsNet StackTrace" , err.StackTrace);
			} 
		}

		/// <summary>
		/// Picks one command, finds its controller, removes the command from its queue, then sends
		/// it as a query or a command. callBackFunc later handles the answer.
		/// </summary>
		private void sendOneCommand() {
			clsModBusDll.ModbusMsg cmdMsg = default(clsModBusDll.ModbusMsg);
			try {
				lastSentCwaitCmd = null;
				bool isRetryCmd = false;
				// Counts sends since the retry queue's last turn.
				countCmdSentForRetryCommands = countCmdSentForRetryCommands + 1;

				lock (netLock) {
					// With no controllers, both queues are cleared and lastSendRes stays -1, so
					// the send tick moves to the error timer.
					if (ctlColLookUp.Count == 0) { clearNetCollections(); return; }
					Collection<clsWaitingCommands> waitingCommandsColRetryTemp = waitingCommandsColRetry;

					if (waitingCommandsColRetry.Count > 0) {
						// The retry head is taken when the main queue is empty, or when the
						// counter passes the limit (with 3, on the fourth send since the last
						// retry), or when its CmdValue is 9.
						if (waitingCommandsCol.Count == 0  |  countCmdSentForRetryCommands > tryRetrySendCommandsAfterSendCmdCount  | waitingCommandsColRetryTemp[0].CmdValue == 9) {
							int cmdID = waitingCommandsColRetryTemp[0].Id;
							// When the main queue holds the same Id, the retry copy is dropped and
							// the main copy is sent in its turn.
							if (waitingCommandsCol.Contains(cmdID)) {
								waitingCommandsColRetry.Remove(cmdID);
							} else {
								countCmdSentForRetryCommands = 0;
								lastSentCwaitCmd = waitingCommandsColRetryTemp[0];
								isRetryCmd = true;
							}
						}
					}

					if (!isRetryCmd  &&  waitingCommandsCol.Count > 0) {
						Collection<clsWaitingCommands> waitingCommandsColTemp = waitingCommandsCol;
						lastSentCwaitCmd = waitingCommandsColTemp[0];
						// StopThePolling and StartThePolling mark the first and last entries of
						// the sequence built by changeBaudRate.
						if (lastSentCwaitCmd.StopThePolling) {
							stopPolling();
						} else {
							if (lastSentCwaitCmd.StartThePolling) {
								startPolling();
							}
						}
					}

					// No command was chosen; lastSendRes keeps the -1 the caller set.
					if (lastSentCwaitCmd == null) { return; }

					//---get the ctl in communication
					int ctlID = 0;
					// CtlID 0 sends to the first controller in poll order.
					if (lastSentCwaitCmd.CtlID == 0) {
						ctlID = ctlColSorted[0].Id;
					} else {
						ctlID = lastSentCwaitCmd.CtlID;
					}
					// An Id that is not on this bus throws here. The catch logs it, and the
					// command stays queued because it is removed only below.
					ctlInCommunication = ctlColLookUp[ctlID];

					// A controller in error gets one attempt per
					// onCommErrCheckPollingEveryInSeconds; that attempt restamps LastErrStarted.
					// Other attempts in the window are skipped with -2.
					if (ctlInCommunication.LastErrStarted != DateTime.MinValue) {
						if (clsGlobal.DateDiff(ctlInCommunication.LastErrStarted, DateTime.Now) >= this.onCommErrCheckPollingEveryInSeconds) {
							ctlInCommunication.LastErrStarted = DateTime.Now;
						} else {
							if (clsGlobal.sendCommandsToDebugMonitor & clsGlobal.sendCommandsOfPollingToEachNetFile) { clsGlobal.debugPrint("On error now, skip sendCommand " + ipAddress + ":" + ipPort.ToString() + " ctllD=" + ctlInCommunication.Id.ToString(), this); }
							lastSendRes = -2;
							return;
						}
					}

					// Removed before sending. A failed command comes back only through
					// addCommandToRetryQueue in updateCommandResult.
					this.removeFromSendingCollection(isRetryCmd, lastSentCwaitCmd.Id);
				}

				System.Array.Clear(dataReceived, 0, dataReceived.Length);
				cmdMsg.Address = 0;
				// Sending needs listen mode off; callBackFunc turns it back on when
				// ListenModeActive is set.
				if (this.CurrentInListenMode) {
					stopListenMode(idConnect);
				}

				int res = 0;
				// Queries use the polling timeout and commands use the command timeout.
				if (lastSentCwaitCmd.CmdType == (int)clsWaitingCommands.CommandTypes.Query) {
					res = ctlInCommunication.queryCtlRequest(idConnect, lastSentCwaitCmd, pollingTimeOut, out cmdMsg, isRetryCmd);
				} else {
					res = ctlInCommunication.sendCtlCommand(idConnect, commandTimeOut , lastSentCwaitCmd, out cmdMsg, isRetryCmd);
				}

				if (res == 0) {
					lastNetComDate = DateTime.Now;
				} else {
					// A failure stamps the controller's error time. LastCommErrEventStarted is
					// kept from the first failure so that the maintenance-message delay counts
					// from there.
					ctlInCommunication.LastErrStarted = DateTime.Now;
					if (ctlInCommunication.LastCommErrEventStarted == DateTime.MinValue) {
						ctlInCommunication.LastCommErrEventStarted = DateTime.Now;
					}
					return;
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet sendOneCommand netID=" + id, err.Message); }
		}

		/// <summary>
		/// Callers hold netLock.
		/// </summary>
		private void clearNetCollections() {
			waitingCommandsCol.Clear();
			waitingCommandsColRetry.Clear();
		}

		/// <param name="oAddress"> get it from msgSent.address </param>
		private void updateCommandResult(short oAddress) {
			try {
				clsLog log = new clsLog();
				// These message types are logged as query answers, together with the controller's
				// LastCommResult.
				switch (oAddress) {
					case ((short)clsQueryResultMsg.MsgTypes.IOstatus0D):
					case ((short)clsQueryResultMsg.MsgTypes.RequestSensorStatus0E):
					case ((short)clsQueryResultMsg.MsgTypes.SENSINPUTCONFIG):
					case ((short)clsQueryResultMsg.MsgTypes.LightsAndRelaysConfig):
					case ((short)clsQueryResultMsg.MsgTypes.FeatureConfiguration):
					case ((short)clsQueryResultMsg.MsgTypes.AlarmThresholdsConfig):
					case ((short)clsQueryResultMsg.MsgTypes.Query):
						log.updateQueryAnswerEvents(dataReceived, ctlInCommunication, (clsQueryResultMsg.MsgTypes)oAddress, ctlInCommunication.LastCommResult, lastSentCwaitCmd);
						// A failed query counts one more retry and joins the retry queue, where
						// priority and RetryCounter decide its place.
						if (ctlInCommunication.LastCommResult != 0) {
							lastSentCwaitCmd.RetryCounter = lastSentCwaitCmd.RetryCounter + 1;
							this.addCommandToRetryQueue(lastSentCwaitCmd, ctlInCommunication.LastCommResult);
							break;
						}
						// ObjDBType -1 marks an IO status query whose IO check result is also
						// written as a maintenance message.
						if (lastSentCwaitCmd.ObjDBType == -1  &&  oAddress == (short)clsQueryResultMsg.MsgTypes.IOstatus0D) {
							string IOok = log.Analyse0B(dataReceived);
							log.updateMaintenanceMessage(ctlInCommunication.Id, ctlInCommunication.NetID, dataReceived, clsMaintMsg.MsgTypes.IOstatus0B, 0, IOok, string.Empty, 0);
						}
						break;
					default:
						// The CmdId 16 path acts only on FromDB commands. A permanent baud change
						// goes to the converter for a TCP bus with a tibbo converter, and to the
						// serial settings otherwise. Failures are retried like queries.
						if (msgSent.CmdId == 16) {
							if (lastSentCwaitCmd.FromDB) {
								if (lastSentCwaitCmd.ChangeBaudRatePermanently) {
									if (portType == clsGlobal.NetTypeTCP) {
										if (comToTcpType == (int)clsGlobal.ComToTcpType.tibbo) {
											clsTibbo tb = new clsTibbo();
											tb.init(this.ipAddress, lastSentCwaitCmd.NewBaudRate, this);
											this.res = tb.setPermanentBaudRate();
											if (this.res != 0) {
												clsGlobal.logErr("ERROR clsNet tb.setPermanentBaudRate() netID=" + this.id , "");
											}
										}
									} else {
										this.setSerialCfg(lastSentCwaitCmd.NewBaudRate);
									}
								}
								log.updateCommandAnswer(dataReceived, ctlInCommunication, ctlInCommunication.LastCommResult, lastSentCwaitCmd);
								if (ctlInCommunication.LastCommResult != 0) {
									lastSentCwaitCmd.RetryCounter = lastSentCwaitCmd.RetryCounter + 1;
									this.addCommandToRetryQueue(lastSentCwaitCmd, ctlInCommunication.LastCommResult);
								}
							}
						} else {
							// Any other command only has its answer logged; it is not retried.
							log.updateCommandAnswer(dataReceived, ctlInCommunication , ctlInCommunication.LastCommResult, lastSentCwaitCmd);
						}
						break;
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet updateCommandResult netID=" + id, err.Message); }
		}


		/// <summary>
		/// Removes by Id from the queue the command came from. Afterwards a null head of the main
		/// queue is logged.
		/// </summary>
		private void removeFromSendingCollection(bool oIsRetryCmd, int oKeyID) {
			try {
				if (oIsRetryCmd) {
					waitingCommandsColRetry.Remove(oKeyID);
				} else {
					waitingCommandsCol.Remove(oKeyID);
				}
				// cC is the same queue viewed as a Collection, used here and elsewhere to read
				// items by position; the KeyedCol itself is read by command Id.
				Collection<clsWaitingCommands> cC = waitingCommandsCol;
				if (waitingCommandsCol.Count > 0 && cC[0] == null) { clsGlobal.logErr("ERROR clsNet waitingCommandsCol=null", ""); }
			} catch(Exception err){clsGlobal.logErr("ERROR clsNet removeFromSendingCollection netID=" + id, err.Message);}
		}


		/// <summary>
		/// Called from the error tick. It writes the delayed error message for each controller in a
		/// long error, then reconnects at most once per tryFixNetworkInErrorEveryInSeconds.
		/// </summary>
		private void tryFixNet() {
			try {
				foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
					// Only controllers in error whose error spell has lasted
					// commErrEventAfterInSeconds qualify. CommErrEventInserted allows one message
					// per spell; afterPolCheck clears it when the controller answers again.
					if ((kvp.Value.LastErrStarted != DateTime.MinValue) && (clsGlobal.DateDiff(kvp.Value.LastCommErrEventStarted, DateTime.Now) >= commErrEventAfterInSeconds) && !kvp.Value.CommErrEventInserted) {
						clsLog log = new clsLog();
						log.updateMaintenanceMessage(kvp.Value.Id, kvp.Value.NetID, dataReceived, clsMaintMsg.MsgTypes.TPLErrorLoop, kvp.Value.LastCommResult, string.Empty, string.Empty, 0);
						kvp.Value.CommErrEventInserted = true;
					}
				}

				//-------------- fix network error - disconnect & connect
				if (clsGlobal.DateDiff(lastTryFixNetDate, DateTime.Now) > this.tryFixNetworkInErrorEveryInSeconds) {
					// Stamped before the reconnect, so a failing connect still waits out the full
					// interval before the next try.
					lastTryFixNetDate = DateTime.Now;
					if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("FixNet: " + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " netID=" + id, this); } 
					disConnect();
					connect(true);
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet fixNet netID=" + id, err.Message); }
		}

		/// <summary>
		/// Called by the native library when an answer or event is ready. It reads the answer,
		/// updates the controller state, and re-arms the next timer. Every path, a failed one
		/// included, ends in a switchTimers or checkNet call.
		/// </summary>
		public void callBackFunc() {
			// The listen-mode branch answers event frames and keeps listening. Otherwise
			// msgSent.Address picks the polling or the command branch, each ending in switchTimers
			// or checkNet.
			try {
				clsLog log = new clsLog();
				// The length tells MODBUSResponse how many words dataReceived can hold, and it
				// matches the buffer's 220.
				this.msgSent.Length = 220;
				System.Array.Clear(dataReceived, 0, dataReceived.Length);
				this.dataReceivedLength = 0;

				// ref dataReceived[0] hands the array's first element, and so its storage, to the
				// native call. callBackRes 0 is treated as success below.
				int callBackRes = clsModBusDll.MODBUSResponse(this.IdConnect, ref msgSent, ref dataReceived[0], ref dataReceivedLength);

				if (this.CurrentInListenMode) {
					// Only a frame whose first word is 0x56 is handled as an event. Any other
					// frame just restarts listening and polling.
					if (dataReceived[0] == 0x56) {
						if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("RXevt IdCon=" + this.idConnect + " ctlAddress=" + (dataReceived[1] + 1) + " res=" + callBackRes.ToString() + " data=" + clsGlobal.arrayToHexString(dataReceived, this.dataReceivedLength), this); }
						// The controller address is the second word plus one; for example, a
						// second word of 4 finds the controller with Address 5. With no match,
						// getCtlByAddress returns a new clsController, and the Id check sends the
						// code back to listening.
						clsController evtCtl = getCtlByAddress(dataReceived[1] + 1);
						if (evtCtl.Id > 0) {
							ctlInCommunication = evtCtl;
							ctlInCommunication.LastCommResult = callBackRes;
							ctlInCommunication.LastPolErrStarted = DateTime.MinValue;
							ctlInCommunication.LastPollOk = true;
							
							// Drops the two leading words so the payload starts at index 0. For
							// example, [0x56, 4, a, b, ...] becomes [a, b, ...]; the last two
							// words keep their old values.
							for (int i = 0; i < dataReceived.Length - 2; i = i + 1) {
								dataReceived[i] = dataReceived[i + 2];
							}
							log.updatePolEvents(pollingMsgDsEvt, dataReceived, ctlInCommunication, true);
							// The acknowledgement value is 0xFF00 plus the second payload word, as
							// four hex digits. Its priority of -1000000 puts it ahead of every
							// queued command with a higher priority value, and the send timer then
							// delivers it.
							ushort sendRes = System.Convert.ToUInt16(0xFF00 + dataReceived[1]);
							this.returnImmediatelyCtlAnswer(ctlInCommunication.Id, clsGlobal.zero(clsGlobal.hex(sendRes), 4), 87, (int)clsWaitingCommands.CommandTypes.Command, "SendAlarmBusAck", -1000000);
							switchTimers(TimerType.SendCommandTimer);
						} else {
							this.startListenMode(idConnect);
							switchTimers(TimerType.PollingTimer);
						}
						return;
					} else {
						this.startListenMode(idConnect);
						switchTimers(TimerType.PollingTimer);
						return;
					}
				}

				// sendOneCommand leaves listen mode to send, so a bus that should listen starts
				// again here.
				if (ListenModeActive && !CurrentInListenMode) { this.startListenMode(idConnect); }

				
				ctlInCommunication.LastCommResult = callBackRes;

				// The request type in msgSent.Address decides whether this answers a poll or a
				// command.
				switch (msgSent.Address) {
					case ((short)clsQueryResultMsg.MsgTypes.requestIOstatus0C):
					case ((short)clsQueryResultMsg.MsgTypes.requestSensorStatus0E):
					case ((short)clsQueryResultMsg.MsgTypes.requestSensorConfig):
						if (callBackRes == 0) {
							ctlInCommunication.LastPolRetryCount = 0;
							ctlInCommunication.LastPolErrStarted = DateTime.MinValue;
							ctlInCommunication.LastPollOk = true;
							log.updatePolEvents(pollingMsgDs, dataReceived, ctlInCommunication, false);
						} else {
							// Example with pollingRetryNumber 3: the first three failures leave
							// the count at 1, 2 and 3, and the same controller is polled again.
							// The fourth makes it 4, which is more than 3, so the count resets to
							// 0 and LastPolErrStarted is stamped.
							ctlInCommunication.LastPolRetryCount = ctlInCommunication.LastPolRetryCount + 1;
							if (ctlInCommunication.LastPolRetryCount > pollingRetryNumber) {
								ctlInCommunication.LastPolRetryCount = 0;
								ctlInCommunication.LastPolErrStarted = DateTime.Now;
							}
							ctlInCommunication.LastPollOk = false;
						}

						if (clsGlobal.sendCommandsToDebugMonitor & clsGlobal.sendCommandsOfPollingToEachNetFile) { clsGlobal.debugPrint("RXp IdCon=" + this.idConnect + " cID=" + ctlInCommunication.Id + " res=" + callBackRes.ToString() + " Retry=" + ctlInCommunication.LastPolRetryCount.ToString() + " data=" + clsGlobal.arrayToHexString(dataReceived, dataReceivedLength) + " dataLen=" + dataReceivedLength.ToString(), this); }

						// A count of 0 means success or spent retries, so afterPolCheck judges the
						// result. Otherwise the polling timer re-polls at once, because pol
						// returns to lastPolCount while its count is above 0.
						if (ctlInCommunication.LastPolRetryCount == 0) {
							this.afterPolCheck(ctlInCommunication, ctlInCommunication.LastPollOk, msgSent.SlaveId);
							if (checkNetForError) {
								checkNet();
							} else {
								this.switchTimers(TimerType.PollingTimer);
							}
						} else {
							switchTimers(TimerType.PollingTimer);
						}
						break;
					default:
						// Command answers: the result is recorded, updateCommandResult logs it and
						// may queue a retry, and the cycle returns to sending unless the net is
						// flagged for error.
						if (callBackRes == 0) {
							ctlInCommunication.LastSendCommandOk = true;
						} else {
							ctlInCommunication.LastSendCommandOk = false;
						}

						if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("RXc IdCon=" + this.idConnect + " cID=" + ctlInCommunication.Id + " res=" + callBackRes.ToString() + " cmdID=" + lastSentCwaitCmd.Id.ToString() + " data=" + clsGlobal.arrayToHexString(dataReceived, dataReceivedLength), this); }

						this.updateCommandResult(msgSent.Address);
						this.afterPolCheck(ctlInCommunication, ctlInCommunication.LastSendCommandOk, msgSent.SlaveId);
						if (checkNetForError) {
							checkNet();
						} else {
							switchTimers(TimerType.SendCommandTimer);
						}
						break;
				}
			} catch (Exception err) {
				ctlInCommunication.LastPollOk = false;
				ctlInCommunication.LastSendCommandOk = false;
				clsGlobal.logErr("ERROR clsNet callBackFunc netID=" + id, err.Message); 
				// The answer paths re-arm the next timer; a failed one must too, or the net halts.
				checkNet();
			} finally {
				// Every callback, failed ones included, counts as communication time.
				lastNetComDate = DateTime.Now;
			}
		}

		/// <summary>
		/// Linear search by bus address. With no match it returns a new clsController, which
		/// callers tell apart by its Id.
		/// </summary>
		private clsController getCtlByAddress(int oCtlAddress) {
			 try {
				foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
					if (kvp.Value.Address == oCtlAddress) {
						return ctlColLookUp[kvp.Value.Id];
					}
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet getCtlByAddress ctlID=" + oCtlAddress.ToString(), err.Message); }
			return new clsController();
		}

		/// <summary>
		/// Queues an answer to a controller with a forced add, bypassing the buffer cap and the
		/// sendCommandIsOn check. Id -3000000 - value - controller Id is negative and fixed per
		/// controller and value; for example, value 87 and controller 12 give -3000099.
		/// </summary>
		private void returnImmediatelyCtlAnswer(int oCtlID, string oCmdText, short oCmdValue, int oCmdType, string oPendingKey, int oPriority) {
			try {
				clsWaitingCommands cWaitCmd = new clsWaitingCommands();
				cWaitCmd.Id = -3000000 - oCmdValue - oCtlID;
				cWaitCmd.FromDB = false;
				cWaitCmd.CmdText = oCmdText;
				cWaitCmd.CmdValue = oCmdValue;
				cWaitCmd.CmdType = oCmdType;
				cWaitCmd.PendingKey = oPendingKey;
				cWaitCmd.Priority = oPriority;
				cWaitCmd.CtlID = oCtlID;
				cWaitCmd.NetID = id;
				this.addNetColWaitingCommands(cWaitCmd,true);
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet returnImmediatelyCtlAnswer netID=" + Id.ToString(), err.Message); }
		}

		/// <summary>
		/// Adds a failed command to the retry queue in priority order. A command marked Deleted is
		/// ignored. A result that wrongCommandAnswer accepts keeps the command out of the retry
		/// queue.
		/// </summary>
		public void addCommandToRetryQueue(clsWaitingCommands oLastSentCwaitCmd, int oLastCommResult) {
			try {
				lock (netLock) {
					if (oLastSentCwaitCmd.Deleted) { return; }
					// A command already waiting with the same LastUpdateDate is left where it is.
					// One with a different date is taken out and placed again.
					if (waitingCommandsColRetry.Contains(oLastSentCwaitCmd.Id)) {
						if (waitingCommandsColRetry[oLastSentCwaitCmd.Id].LastUpdateDate.CompareTo(oLastSentCwaitCmd.LastUpdateDate) != 0) {
							//item updated after last query, remove it and add it again
							waitingCommandsColRetry.Remove(oLastSentCwaitCmd.Id);
							if (!clsGlobal.wrongCommandAnswer(oLastCommResult)) {
								Collection<clsWaitingCommands> cC = waitingCommandsColRetry;
								// Every 10th retry goes to the end whatever its priority. Example:
								// RetryCounter 10, 20 or 30 appends it, so a failing urgent
								// command cannot keep the head for ever. An emptied queue takes it as is.
								if (waitingCommandsColRetry.Count == 0 || cC[waitingCommandsColRetry.Count - 1].Priority <= oLastSentCwaitCmd.Priority | ((oLastSentCwaitCmd.RetryCounter != 0) && (oLastSentCwaitCmd.RetryCounter % 10 == 0))) {
									waitingCommandsColRetry.Add(oLastSentCwaitCmd);
								} else {
									for (int i = 0; i < waitingCommandsColRetry.Count; i = i + 1) {
										if (cC[i].Priority > oLastSentCwaitCmd.Priority) {
											waitingCommandsColRetry.Insert(i, oLastSentCwaitCmd);
											break ;
										}
									}
								}
							}
						}
					} else {
						if (!clsGlobal.wrongCommandAnswer(oLastCommResult)) {
							if (waitingCommandsColRetry.Count > 0) {
								Collection<clsWaitingCommands> cC = waitingCommandsColRetry;
								// Same placement rule as above: append when the last item's
								// Priority is not greater, or on every tenth retry; otherwise
								// insert before the first item with a greater Priority.
								if (cC[waitingCommandsColRetry.Count - 1].Priority <= oLastSentCwaitCmd.Priority | ((oLastSentCwaitCmd.RetryCounter != 0) && (oLastSentCwaitCmd.RetryCounter % 10 == 0))) {
									waitingCommandsColRetry.Add(oLastSentCwaitCmd);
								} else {
									for (int i = 0; i < waitingCommandsColRetry.Count; i = i + 1) {
										if (cC[i].Priority > oLastSentCwaitCmd.Priority) {
											waitingCommandsColRetry.Insert(i, oLastSentCwaitCmd);
											break ;
										}
									}
								}
							} else {
								waitingCommandsColRetry.Add(oLastSentCwaitCmd);
							}
						}
					}
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet addCommandToRetryQueue netID=" + Id.ToString(), err.Message); }
		}

		/// <summary>
		/// Adds a command to the main queue in priority order, then claims its database row when it
		/// came from the database. An Id already queued is replaced only when its LastUpdateDate or
		/// Dirty differs.
		/// </summary>
		public void addNetColWaitingCommands(clsWaitingCommands cWaitCmd, bool oMustAdd) {
			try {
				bool mustUpdateDB = false;
				lock (netLock) {
					// Ordinary adds need sending on and fewer than waitingCommandsCountBuffer
					// items. Forced adds always pass.
					if ((sendCommandIsOn && waitingCommandsCol.Count < waitingCommandsCountBuffer) || oMustAdd) {
						if (waitingCommandsCol.Contains(cWaitCmd.Id)) {
							// A changed command is removed and appended at the end, not placed by
							// priority.
							if (waitingCommandsCol[cWaitCmd.Id].LastUpdateDate.CompareTo(cWaitCmd.LastUpdateDate) != 0 || waitingCommandsCol[cWaitCmd.Id].Dirty != cWaitCmd.Dirty) {
								waitingCommandsCol.Remove(cWaitCmd.Id);
								waitingCommandsCol.Add(cWaitCmd);
								if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("addNetColWaitingCommands1 ip" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString() + " CtlID=" + cWaitCmd.CtlID.ToString() + " cmdId=" + cWaitCmd.Id + " Value=" + cWaitCmd.CmdValue.ToString() + " Cmd=" + cWaitCmd.PendingKey, this); }
								if (cWaitCmd.FromDB) { mustUpdateDB = true; }
							}
						} else {
							if (waitingCommandsCol.Count > 0) {
								Collection<clsWaitingCommands> cC = waitingCommandsCol;
								// Example: priorities [1, 3, 5] and a new 3. The last item, 5, is
								// greater, so the loop inserts before it, giving [1, 3, 3 new, 5].
								// Equal priorities keep arrival order.
								if (cC[waitingCommandsCol.Count - 1].Priority <= cWaitCmd.Priority) {
									waitingCommandsCol.Add(cWaitCmd);
								} else {
									for (int i = 0; i < waitingCommandsCol.Count; i = i + 1) {
										if (cC[i].Priority > cWaitCmd.Priority) {
											waitingCommandsCol.Insert(i, cWaitCmd);
											break ;
										}
									}
								}
							} else {
								waitingCommandsCol.Add(cWaitCmd);
							}
							if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("addNetColWaitingCommands2 ip" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString() + " CtlID=" + cWaitCmd.CtlID.ToString() + " CmdId=" + cWaitCmd.Id + " Value=" + cWaitCmd.CmdValue.ToString() + " Cmd=" + cWaitCmd.PendingKey, this); }
							if (cWaitCmd.FromDB) { mustUpdateDB = true; }
						}
					}

					if (mustUpdateDB) {
						// Marks the row InJob only while it is still Pending with the same Dirty
						// value, so a row changed after it was read is not claimed.
						string sql = string.Format("update comSync{0} set ObjStatus  =  {1} where id = {2} and ObjStatus  =  {3} and Dirty = {4}", netGroupID, (int)clsWaitingCommands.ObjStatus.InJob, cWaitCmd.Id, clsGlobal.objStatus_Pending, cWaitCmd.Dirty);

						bool res = clsGlobal.cDB.executeBySql(sql);
						if (!res) { clsGlobal.logErr("ERROR clsNet addNetColWaitingCommands executeBySql comSync.ID=" + cWaitCmd.Id.ToString(), ""); }
					}
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet addNetColWaitingCommands netID=" + Id.ToString(), err.Message); }
		}

		public void DebugNetPrint(string oStr) {
			try {
				if (clsGlobal.sendCommandsToDebugMonitor) {
					clsGlobal.debugPrint(oStr + " " + ipAddress + ":" + ipPort.ToString() + " NetId=" + id.ToString(), this);
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet DebugNetPrint netID=" + Id.ToString(), err.Message); }
		}

		/// <summary>
		/// Loads settings from app config and from this bus's Network row, builds the controller
		/// lists and creates the three timers. It returns true when the Network query yields a
		/// table, even if it has no row.
		/// </summary>
		public bool init(int oId) {
			lastPolRes = -1;
			lastSendRes = -1 ;
			lastNetComDate = DateTime.Now;
			checkNetForError = false;
			bool retVal = false;
			id = oId ;
			if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("INIT network ip:" + ipAddress + ":" + ipPort.ToString(), this); }
			
			try {
				// Each setting is read through betweenValues with the bounds shown. Missing keys
				// use the default string given.
				pollingRetryNumber = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("pollingRetryNumber", "3")), 0, 10);
				sendCommandRetryNumber = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("sendCommandRetryNumber", "2")), 0, 10);
				commErrEventAfterInSeconds = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("commErrEventAfterInSeconds", "45")), 1, 3600);
				onCommErrCheckPollingEveryInSeconds = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("onCommErrCheckPollingEveryInSeconds", "5")), 1, 3600);
				tryFixNetworkInErrorEveryInSeconds = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("tryFixNetworkInErrorEveryInSeconds", "20")), 1, 3600);
				waitingCommandsCountBuffer = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("waitingCommandsCountBuffer", "1000")), 1, 10000);
				tryRetrySendCommandsAfterSendCmdCount = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("tryRetrySendCommandsAfterSendCmdCount", "3")), 1, 10000);
				debugLevel = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("modBusDebugLevel", "0")), 0, 3);
				doSaveTrnOnInverseCode = clsGlobal.betweenValues(clsGlobal.oTi(clsGlobal.getFromAppConfig("doSaveTrnOnInverseCode", "0")), 0, 1) == 1;
				
				// Defaults that the Network row overrides below when a row is found.
				pollingCountBeforeSendCommand = 1 ;
				sendCommandsCountBeforePolling = 1 ;
				commShortTimeOutInMili = 350 ;
				commOpenConnectionTimeout = 500 ;
				doCleanBuffBeforeWriting = 0 ;
				comToTcpType = (int)clsGlobal.ComToTcpType.tibbo ;
				countCmdSentForRetryCommands = 0;
				ctlColLookUp = new Dictionary<int,clsController>();
				ctlColSorted = new List<clsController>();
				waitingCommandsCol = new KeyedCol();
				waitingCommandsColRetry = new KeyedCol();

				inNetTimerEvent = false ;
				inNetErrTimerEvent = false ;
				inNetSendCommandTimerEvent = false ;
				polCount = 0 ;
				lastPolCount = 0;
				lastSentCwaitCmd = new clsWaitingCommands();
				doPolling = false ;
				doSendCommand = false ;
				
				countCmdSent = 0 ;
				countPollingSent = 0 ;
				pollingIsOn = false ;
				sendCommandIsOn = false ;
				lastTryFixNetDate = DateTime.MinValue;

				clsGlobal.checkDirs() ;
				clsPolMsgReceived polMess = new clsPolMsgReceived() ;
				pollingMsgDs = polMess.getDataSet(false);
				pollingMsgDsEvt = polMess.getDataSet(true);

				clsDB db = new clsDB() ;
				// The left join reads the partner bus named by Bus2ID, giving its redundant column
				// and its BusNumber.
				string strSql = "select top 1 Network.*,n.redundant hasRedundant, n.BusNumber bus2IsRedundant from Network left join Network n on Network.bus2ID = n.iD where Network.ID=" + id.ToString();
				dsNetDataSet = db.getDataSetBySql(strSql);
				if (dsNetDataSet.Tables.Count > 0) {
					if (dsNetDataSet.Tables[0].Rows.Count > 0) {
						drNetCurrent = dsNetDataSet.Tables[0].Rows[0];
						portType = clsGlobal.oTs(drNetCurrent["Port_Type"]);
						ipAddress = clsGlobal.oTs(drNetCurrent["Phone"]);
						// Phone holds "host:port": the part after the first colon is the port, the
						// part before it the host. Text without a colon makes the port conversion
						// throw, and the catch logs it.
						ipPort = ipAddress.Length > 0 ? Convert.ToInt32(ipAddress.Substring(ipAddress.IndexOf(":") + 1).Trim()) : 0 ;
						ipAddress = ipAddress.Length > 0 ? ipAddress.Substring(0, ipAddress.IndexOf(":")).Trim() : string.Empty;
						comPort = clsGlobal.oTi(drNetCurrent["Port"]);
						netProtocol = clsGlobal.oTsh(drNetCurrent["Protocol"]);
						pollingTimeOut = clsGlobal.oTi(drNetCurrent["TimeoutPol"]);
						commandTimeOut = clsGlobal.oTi(drNetCurrent["Timeout"]);
						pollingInterval = clsGlobal.oTi(drNetCurrent["Waiting"]);
						netGroupID = clsGlobal.oTi(drNetCurrent["netGroupID"]);
						this.Redundant = clsGlobal.oTi(drNetCurrent["Redundant"]);
						this.AlarmBus = clsGlobal.oTi(drNetCurrent["AlarmBus"]);
						this.NetworkReflex = clsGlobal.oTi(drNetCurrent["NetworkReflex"]);
						this.Bus2ID = clsGlobal.oTi(drNetCurrent["Bus2ID"]);
						if (clsGlobal.oTi(drNetCurrent["bus2IsRedundant"]) == 1) { hasRedundant = clsGlobal.oTi(drNetCurrent["hasRedundant"]); }

						sendCommandInterval = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["sendCommandInterval"]), 1, 10000000);
						pollingCountBeforeSendCommand = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["pollCountBeforeSendCommand"]), 1, 10000000);
						sendCommandsCountBeforePolling = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["sendCommandCountBeforePoll"]), 1, 10000000);
						commShortTimeOutInMili = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["commShortTimeOut"]), 50, 1000000);
						commOpenConnectionTimeout = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["commOpenConnTimeout"]), 50, 1000000);
						doCleanBuffBeforeWriting = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["doCleanBuffBeforeWriting"]), 0, 1);
						comToTcpType = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["comToTcpType"]), 1, 2);
						this.doSendCommand = clsGlobal.oTi(drNetCurrent["doSendCommand"]) == 1;
						this.busNumber = clsGlobal.betweenValues(clsGlobal.oTi(drNetCurrent["busNumber"]), 0, 1);

						
						// Protocol 0 takes the system-wide protocol.
						if (netProtocol == 0) { netProtocol = clsGlobal.systemProtocol; }
						netPassword.Activated = 0;
						netPassword.Byte1 = 0;
						netPassword.Byte2 = 0;
						netPassword.Byte3 = 0;
						netPassword.Byte4 = 0;

						// A bus with busNumber 1 finds the bus whose Bus2ID points to it and
						// shares that bus's controllers. Any other bus uses its own Id.
						if (this.busNumber == 1) {
							strSql = "select top 1 Network.* from Network where bus2ID=" + id.ToString();
							DataSet dsBus = db.getDataSetBySql(strSql);
							if (dsBus.Tables.Count > 0 && dsBus.Tables[0].Rows.Count > 0) {
								foreach (DataRow dr in dsBus.Tables[0].Rows) {
									this.Bus1ID = clsGlobal.oTi(dr["ID"]);
								}
							} 
						} else {
							this.Bus1ID = this.id;
						}

						// Only active controllers are loaded, in pollOrder, which becomes the
						// polling order.
						strSql = "select * from Controller where ID_NET = " + (this.Bus1ID > 0 ? this.Bus1ID : this.id) + " And Active =  " + (int)CtlStatus.Active + " order by pollOrder";					
						DataSet cSet = db.getDataSetBySql(strSql);
						if (cSet.Tables.Count > 0) {
							if (cSet.Tables[0].Rows.Count > 0) {
								foreach (DataRow cDr in cSet.Tables[0].Rows) {
									int ctlID = clsGlobal.oTi(cDr["ID"]);
									clsController cCtl = new clsController();
									retVal = cCtl.init(ctlID,  this);
									// A controller whose init fails is logged and left out of both
									// lists.
									if (retVal) {
										ctlColLookUp.Add(ctlID, cCtl);
										ctlColSorted.Add(cCtl);
									} else {
										clsGlobal.logErr("ERROR clsNet cCtl.init ctlID=" + ctlID.ToString(), "");
										retVal = false;
									}
								}
							}
							// Polling is allowed only when at least one controller loaded and the
							// row's doPolling is 1.
							if (ctlColLookUp.Count > 0) {								
								doPolling = clsGlobal.oTi(drNetCurrent["doPolling"]) == 1;
							} else {
								doPolling = false;
							}
						}
					} else {
						// Without a row, a blank one is added so later reads of drNetCurrent find
						// a row. Timers are still created and init returns true.
						drNetCurrent = dsNetDataSet.Tables[0].NewRow();
						dsNetDataSet.Tables[0].Rows.Add(drNetCurrent);
					}

					this.initTimerForPolling();
					this.initTimerForNetError();
					this.initTimerForSendCommand();
					retVal = true;
				} else {
					retVal = false;
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet init netID=" + oId.ToString(), err.Message); }

			return retVal;
		}

		/// <summary>
		/// Returns this bus's InJob and FailedWaitingForRetry rows with Dirty above 0 to Pending,
		/// so they can be read and queued again.
		/// </summary>
		public void markNetCommandsToDo() {
			try {
				string sql = string.Format("update comSync{0} set ObjStatus  =  {1} where NetID = {2} and (ObjStatus  =  {3} or  ObjStatus = {4}) and Dirty > 0", clsGlobal.mainGroupID, clsGlobal.objStatus_Pending, this.id, (int)clsWaitingCommands.ObjStatus.InJob, clsGlobal.objStatus_FailedWaitingForRetry );

				bool res = clsGlobal.cDB.executeBySql(sql);
				if (!res) { clsGlobal.logErr("ERROR clsNet markCommandsToDo executeBySql sql=" + sql, "") ;}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet markCommandsToDo netID=" + id.ToString(), err.Message); }
		}

		/// <summary>
		/// Applies the rate to the open connection, then saves it to app config when it differs
		/// from the rate in use, so later connects use it.
		/// </summary>
		public void setSerialCfg(int oBaudRate) {
			try {
				clsModBusDll.SerialConfig cfg = default(clsModBusDll.SerialConfig);
				cfg.dwBaudRate = oBaudRate ;
				cfg.bParity = 0;
				cfg.bDataBits = 8;
				cfg.bStopBits = 2;
				clsModBusDll.SetSerialCfg(this.IdConnect, ref cfg);
				
				if (clsGlobal.commBaudRate != oBaudRate) {
					clsGlobal.commBaudRate = oBaudRate;
					clsGlobal.saveToAppConfig("commBaudRate", oBaudRate.ToString());
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet setSerialCfg com netID=" + id.ToString(), err.Message); }
		}

		/// <summary>
		/// Opens the connection after applying converter resets, baud settings and library
		/// timeouts. On success it registers callBackFunc and enters listen mode for an alarm bus.
		/// With no active controller it does nothing.
		/// </summary>
		private void connect(bool oOnError) {
			if (!oneActive()) {
				if (clsGlobal.sendCommandsToDebugMonitor) {clsGlobal.debugPrint("All the controllers of the net are Not Active - will not connect ip:" + ipAddress + ":" + ipPort.ToString(), this);}
				return;
			}

			try {
				bool setBaudRate = false;
				if (portType == clsGlobal.NetTypeTCP) {
					if (comToTcpType == (int)clsGlobal.ComToTcpType.tibbo) {
						// A tibbo converter is reset on every connect, or only on reconnects after
						// errors, depending on the global flags.
						if (clsGlobal.resetComToTcpConverterOnConnect || (oOnError && clsGlobal.resetComToTcpConverterOnError)) {
							clsTibbo tmpTibbo = new clsTibbo() ;
							tmpTibbo.init(ipAddress, 0, this);
							tmpTibbo.resetTibbo();
						}
						if (clsGlobal.setBaudRateOnConnect || (oOnError && clsGlobal.setBaudRateOnError)){setBaudRate = true;}
					}
				} else {
					// A COM bus applies the saved baud rate through setSerialCfg when the flags
					// ask for it.
					if (clsGlobal.setBaudRateOnConnect || (oOnError && clsGlobal.setBaudRateOnError)) {
						setSerialCfg(clsGlobal.commBaudRate);
						setBaudRate = true;
					}
				}
				
				//--------Set modbus dll comm parameters
				clsModBusDll.SetShortTimeout(commShortTimeOutInMili);
				// These library settings are set again before each connect from this bus's values.
				clsModBusDll.SetOpenConnectionTimeout(commOpenConnectionTimeout);
				clsModBusDll.SetCleanBuffBeforeWriting(doCleanBuffBeforeWriting);
				clsModBusDll.SetDoSaveTrnInverseCode(doSaveTrnOnInverseCode ? 1 : 0);
				clsModBusDll.setDebugLevel(debugLevel);

				//--------connect
				isConnected = false;
				// Cleared first, so a failed connect leaves the bus marked disconnected with no
				// handle.
				idConnect = 0 ;
				sentTimeOut = 0;
				// A single lock shared by all buses, so only one connect or close runs at a time.
				lock (clsGlobal.thisConnectLock) {
					if (portType == clsGlobal.NetTypeTCP) {
						string ip = string.Empty ;
						// Each dotted part is parsed as a number and rejoined, which strips
						// leading zeros: "010" becomes "10". A part that is not numeric becomes
						// ".0" and is logged.
						string[] ipArr = this.ipAddress.Trim().Split('.');
						bool first = true;
						foreach (string ipBite in ipArr) {
							if (clsGlobal.isNumeric(ipBite)) {
								if (first) {
									first = false;
									ip = System.Convert.ToUInt32(ipBite).ToString() ;
								} else {
									ip = ip + '.' + System.Convert.ToUInt32(ipBite).ToString() ;
								}
							} else {
								ip = ip + ".0";
								clsGlobal.logErr("ERROR clsNet wrong IP address=" + ipAddress + ":" + ipPort.ToString(), "");
							}
						}
						IPAddress ipAddr = System.Net.IPAddress.Parse(ip);
						// The four address bytes are packed into one int by BitConverter in the
						// machine's byte order.
						idConnect = clsModBusDll.ConnectWELDAVIK(BitConverter.ToInt32(ipAddr.GetAddressBytes(), 0), ipPort, commandTimeOut, 0, netProtocol, ref netPassword);
					} else if (portType == clsGlobal.NetTypeCOM) {
						clsModBusDll.SerialConfig sCfg = default(clsModBusDll.SerialConfig);
						sCfg.dwBaudRate = clsGlobal.commBaudRate ;
						sCfg.bParity = 0;
						sCfg.bDataBits = 8;
						sCfg.bStopBits = 2;
						idConnect = clsModBusDll.ConnectWELDAVIK(0, comPort, commandTimeOut, ref  sCfg, netProtocol, ref netPassword);
					}
				}

				if (idConnect > 0) {
					// The field keeps the delegate alive for as long as the library may call it.
					netCallBack = new clsModBusDll.netDelegate(callBackFunc);
					clsModBusDll.SetCallback(this.idConnect, netCallBack);
					isConnected = true;
					checkNetForError = false;
					if (setBaudRate) { this.updateBaudRateRow(); }
					// With only sending running, the ActiveExternal column of this bus's
					// controllers is reset to null.
					if (!pollingIsOn  &&  sendCommandIsOn) {
						string sql = string.Format("update controller set ActiveExternal  =  {0} where id_net = {1} and ActiveExternal is not null", "null", this.id.ToString());
						bool res = clsGlobal.cDB.executeBySql(sql);
						if (!res) { clsGlobal.logErr("ERROR clsNet connect executeBySql" + (this.ipAddress.Length > 0 ? " IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()), "sql=" + sql); }
					}
					// An alarm bus marks itself as listening and enters listen mode, so
					// startPolling will not start polling on it.
					if (this.busNumber == 1 && this.AlarmBus == 1) {
						this.ListenModeActive = true;
						this.startListenMode(this.idConnect);
					}
					if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint((this.ipAddress.Length > 0 ? "IP Connected OK " : " Com port opened OK ") + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " netID=" + id.ToString() + " idConnect=" + this.idConnect, this); }
				} else {
					if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("Connect Error " + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " netID=" + id.ToString(), this); }
				}	 
			}	catch (Exception err) { clsGlobal.logErr("ERROR clsNet connect IP=" + (this.ipAddress.Length > 0 ? " IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()), err.Message); }	 
		}

		/// <summary>
		/// Enters the library's event mode; the flag follows only a 0 result. Returns -1 when the
		/// call throws.
		/// </summary>
		private int startListenMode(int oIdConnect) {
			int retVal = -1;
			try {
				retVal = clsModBusDll.StartEventMode(oIdConnect);
				if (retVal == 0) { this.CurrentInListenMode = true; }
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet startListen IP=" + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " Baud=" + clsGlobal.commBaudRate.ToString(), err.Message); }
			return retVal;
		}

		/// <summary>
		/// Leaves event mode; the flag clears only on a 0 result.
		/// </summary>
		private int stopListenMode(int oIdConnect) {
			int retVal = -1;
			try {
				retVal = clsModBusDll.StopEventMode(oIdConnect);
				if (retVal == 0) { this.CurrentInListenMode = false; }
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet stopListen IP=" + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " Baud=" + clsGlobal.commBaudRate.ToString(), err.Message); }
			return retVal;
		}


		/// <summary>
		/// Records the current baud rate as a baud-rate command row for this bus: updates an
		/// existing row, or inserts a pending one with priority 6 and Dirty 1.
		/// </summary>
		private void updateBaudRateRow() {
			try {
				clsWaitingCommands cWaitCmd = new clsWaitingCommands();
				bool exist = cWaitCmd.init((int)clsWaitingCommands.CommandValues.BaudRate, (int)clsWaitingCommands.CommandTypes.Command, this.id);
					if (exist) {
						cWaitCmd.UserRequestID = -1;
						cWaitCmd.WsRequestID = -1;
						cWaitCmd.Priority = 6;
						cWaitCmd.CmdText = cWaitCmd.getBaudRateCommandText(clsGlobal.commBaudRate);
						cWaitCmd.updateCommand();
					} else {
						cWaitCmd.UserRequestID = -1;
						cWaitCmd.WsRequestID = -1;
						cWaitCmd.ObjectStatus = clsGlobal.objStatus_Pending;
						cWaitCmd.PendingKey = "SetBaudrate";
						cWaitCmd.CmdText = cWaitCmd.getBaudRateCommandText(clsGlobal.commBaudRate);
						cWaitCmd.CmdValue = (short)clsWaitingCommands.CommandValues.BaudRate;
						cWaitCmd.CmdType = (int)clsWaitingCommands.CommandTypes.Command;
						cWaitCmd.NetID = this.id;
						cWaitCmd.NetGroupID = this.netGroupID;
						cWaitCmd.LastUpdateDate = DateTime.Now;
						cWaitCmd.CreateDate = DateTime.Now;
						cWaitCmd.Priority = 6;
						cWaitCmd.Dirty = 1;
						cWaitCmd.insert();
					}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet updateBaudRateRow IP=" + (this.ipAddress.Length > 0 ? "IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " Baud=" + clsGlobal.commBaudRate.ToString(), err.Message); }
		}

		/// <summary>
		/// True when at least one loaded controller is Active. connect refuses to open without one.
		/// </summary>
		private bool oneActive() {
			foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
				if (kvp.Value.Active) { return true; }
			}
			return false;
		}

		/// <summary>
		/// Enables exactly one timer under netTimerLock. A request for sending falls back to
		/// polling and then to stopping everything; a request for polling falls back to sending.
		/// </summary>
		private void switchTimers(TimerType oSwitchToTimerMode) {
			try {
				lock (netTimerLock) {
					switch (oSwitchToTimerMode) {
						case TimerType.ErrTimer:
							EnableErrTimer(true);
							break;
						case TimerType.SendCommandTimer:
							if (sendCommandIsOn) {
								EnableSendCommandTimer(true);
							} else if (pollingIsOn) {
								EnablePollingTimer(true);
							} else {
								disableTimers();
							}
							break;
						case TimerType.PollingTimer:
							if (pollingIsOn) {
								EnablePollingTimer(true);
							} else if (sendCommandIsOn) {
								EnableSendCommandTimer(true);
							} else {
								disableTimers();
							}
							break;
						// noTimer lands here. With communicationIsOn false, as in
						// stopCommunication, EnablePollingTimer returns without touching any
						// timer.
						default:
							EnablePollingTimer(true);
							break;
					}
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet switchTimers=" + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		/// <summary>
		/// Turns all three timers off and also clears pollingIsOn and sendCommandIsOn, so a later
		/// start must switch both on again.
		/// </summary>
		private void disableTimers() {
			try {
				if (inTimerSwitch) {return;}
				inTimerSwitch = true;
				currentTimerMode = TimerType.noTimer;
				sendCommandIsOn = false;
				pollingIsOn = false;
				netErrTimer.Enabled = false;
				netSendCommandTimer.Enabled = false;
				netPollingTimer.Enabled = false;
				inTimerSwitch = false;

				if (clsGlobal.sendCommandsToDebugMonitor) {
					clsGlobal.debugPrint("Timers all disabled ip=" + ipAddress + ":" + ipPort.ToString(), this);
				}
			} catch (Exception err) { inTimerSwitch = false; clsGlobal.logErr("ERROR clsNet disableTimers ip=" + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		/// <summary>
		/// Only on bus 0: queues the baud-rate command once for each of six rates,
		/// broadcastCountToSend times each, with AtBaudRate set, so the controllers receive it at
		/// whatever rate they run.
		/// </summary>
		public void changeBaudRate(clsWaitingCommands oCWaitCmd) {
			if (this.busNumber != clsGlobal.busNumber0) { return; }
			try {
				// Copies get Ids -2000001 downwards. The first copy stops polling, and the last
				// slot sends the original command, which restarts polling and makes the change
				// permanent.
				int id = -2000000;
				int baud = 19200;
				for (int j = 0; j < 6; j = j + 1) {
					switch (j) {
						case 0:
							baud = 4800;
							break;
						case 1:
							baud = 9600;
							break;
						case 2:
							baud = 19200;
							break;
						case 3:
							baud = 38400;
							break;
						case 4:
							baud = 57600;
							break;
						case 5:
							baud = 115200;
							break;
					}
					// Example with broadcastCountToSend 2: twelve slots give eleven copies plus
					// the original. With 0, nothing is queued.
					for (int i = 0; i < clsGlobal.broadcastCountToSend; i = i + 1) {
						if (clsGlobal.netCol.ContainsKey(oCWaitCmd.NetID)) {
							clsWaitingCommands newCWaitCmd = new clsWaitingCommands();
							id = id - 1;
							newCWaitCmd.Id = id ;	
							newCWaitCmd.FromDB = false ;
							newCWaitCmd.CmdText = oCWaitCmd.CmdText ;
							newCWaitCmd.CmdValue = oCWaitCmd.CmdValue;
							newCWaitCmd.CmdType = oCWaitCmd.CmdType ;
							newCWaitCmd.PendingKey = oCWaitCmd.PendingKey ;
							newCWaitCmd.Priority = oCWaitCmd.Priority ;
							newCWaitCmd.AtBaudRate = baud ;
							if (j == 0 & i == 0) {
								newCWaitCmd.StopThePolling = true;
							} else if (j == 5 & i == clsGlobal.broadcastCountToSend - 1) {
								oCWaitCmd.StartThePolling = true;
								oCWaitCmd.ChangeBaudRatePermanently = true;
								oCWaitCmd.AtBaudRate = baud;
								clsGlobal.netCol[oCWaitCmd.NetID].addNetColWaitingCommands(oCWaitCmd, true);
								return;
							}
							clsGlobal.netCol[oCWaitCmd.NetID].addNetColWaitingCommands(newCWaitCmd, true);
						}
					}
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet changeBaudRate=" + ipAddress + ":" + ipPort.ToString() + " To baudRate=" + oCWaitCmd.CmdText.ToString() , err.Message); }
		}

		/// <summary>
		/// Starts the cycle only when no timer mode is set. It never interferes while the error
		/// timer owns the cycle.
		/// </summary>
		public void manageTimers(TimerType oSwitchToTimerMode) {
			try {
				switch(currentTimerMode) {
					case TimerType.ErrTimer:
						return;
					default:
						if (!oneOfTheTimersIsOn()) {
							switchTimers(oSwitchToTimerMode);
						}
						break;
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet manageTimers=" + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		private bool oneOfTheTimersIsOn() {
			if (currentTimerMode == TimerType.SendCommandTimer || currentTimerMode == TimerType.PollingTimer || currentTimerMode == TimerType.ErrTimer) {return true;}
			return false;
		}

		/// <summary>
		/// Sets the mode first, turns the other two timers off, then enables this one.
		/// inTimerSwitch drops ticks during the flip. This method, EnablePollingTimer and
		/// EnableSendCommandTimer do nothing before startCommunication.
		/// </summary>
		private void EnableErrTimer(bool oBool) {
			try {
				if (!communicationIsOn) { return; }
				inTimerSwitch = true;
				currentTimerMode = TimerType.ErrTimer;
				netSendCommandTimer.Enabled = !oBool;
				netPollingTimer.Enabled = !oBool;
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("EnableErrTimer ip=" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString(), this); }
				netErrTimer.Enabled = oBool;
				inTimerSwitch = false;
			} catch (Exception err) { inTimerSwitch = false; clsGlobal.logErr("ERROR clsNet EnableErrTimer " + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		private void EnablePollingTimer(bool oBool) {
			try {
				if (!communicationIsOn) { return; }
				inTimerSwitch = true;
				currentTimerMode = TimerType.PollingTimer;
				netErrTimer.Enabled = !oBool;
				netSendCommandTimer.Enabled = !oBool;
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("EnablePollingTimer ip=" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString(), this); }
				netPollingTimer.Enabled = oBool;
				inTimerSwitch = false;
			} catch (Exception err) { inTimerSwitch = false; clsGlobal.logErr("ERROR clsNet EnablePollingTimer " + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		private void EnableSendCommandTimer(bool oBool) {
			try {
				if (!communicationIsOn) { return; }
				inTimerSwitch = true;
				currentTimerMode = TimerType.SendCommandTimer;
				netErrTimer.Enabled = !oBool;
				netPollingTimer.Enabled = !oBool;
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("EnableSendCommandTimer ip=" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString(), this); }
				netSendCommandTimer.Enabled = oBool;
				inTimerSwitch = false;
			} catch (Exception err) { inTimerSwitch = false; clsGlobal.logErr("ERROR clsNet EnableSendCommandTimer " + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		/// <summary>
		/// Starts polling unless the bus listens for events, polling is already on, or
		/// communication is off. Polling needs doPolling.
		/// </summary>
		public void startPolling() {
			try {
				if (this.ListenModeActive) {
					if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("In event mode -  Polling is not started  ip=" + ipAddress + ":" + ipPort.ToString(), this); }
					return;
				}
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("StartPolling ip=" + ipAddress + ":" + ipPort.ToString(), this); }
				if (pollingIsOn) { return; }
				if (!communicationIsOn) { return; }

				// When sending is not running, this is a fresh start, so error state and error
				// stamps of the net and its controllers are cleared.
				if (!sendCommandIsOn) {
					checkNetForError = false;
					lastTryFixNetDate = DateTime.MinValue;
					foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
						kvp.Value.LastErrStarted = DateTime.MinValue;
						kvp.Value.LastPolErrStarted = DateTime.MinValue;
						kvp.Value.LastCommErrEventStarted = DateTime.MinValue;
					}
				}

				if (doPolling) {
					pollingIsOn = true;
					// When sending is already running, polling joins the running cycle instead of
					// restarting the timers; with no cycle running (noTimer) it starts one.
					if ((!sendCommandIsOn || currentTimerMode == TimerType.noTimer)  &&  currentTimerMode != TimerType.ErrTimer) {
						this.switchTimers(TimerType.PollingTimer);
					}
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet startPolling IP=" + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		/// <summary>
		/// Same rules as startPolling for sending. Its own timer starts only when polling is off;
		/// otherwise the polling tick hands over when commands wait.
		/// </summary>
		private void startSendMessages() {	
			if (sendCommandIsOn) { return; }
			if (!pollingIsOn) {
				checkNetForError = false;
				lastTryFixNetDate = DateTime.MinValue;
				foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
					kvp.Value.LastErrStarted = DateTime.MinValue;
					kvp.Value.LastPolErrStarted = DateTime.MinValue;
					kvp.Value.LastCommErrEventStarted = DateTime.MinValue;
				}
			}
			
			if (doSendCommand) {
				sendCommandIsOn = true;
				if (!pollingIsOn  &&  currentTimerMode != TimerType.ErrTimer) {
					switchTimers(TimerType.SendCommandTimer);
				}
			}
		}

		/// <summary>
		/// Clears the flag only. The next polling tick sees it, and sendOneCommand calls this when
		/// a command asks polling to stop.
		/// </summary>
		public void stopPolling() {
			if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("StopPolling ip=" + ipAddress + ":" + ipPort.ToString(), this); }
			pollingIsOn = false;
		}

		private void stopSendMessage() {
			sendCommandIsOn = false;
		}

		/// <summary>
		/// The flag is cleared first, so the switchTimers call below enables nothing, and then the
		/// connection is closed.
		/// </summary>
		public void stopCommunication() {
			communicationIsOn = false ;
			if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("STOP net communication ip=" + ipAddress + ":" + ipPort.ToString(), this); }
			switchTimers(TimerType.noTimer);
			disConnect();
			if (this.busNumber == 1 && this.AlarmBus == 1) { return; } // an alarm bus never polls: the positions are bus 1's
			foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
 				kvp.Value.savePollingPosition();
			}
		}

		/// <summary>
		/// communicationIsOn must be set before the start calls, because the Enable methods check
		/// it. Connecting comes first so the first tick has a handle.
		/// </summary>
		public void startCommunication() {
			communicationIsOn = true;
			if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("START net communication ip=" + ipAddress + ":" + ipPort.ToString(), this); }
			connect(false);
			startPolling();
			startSendMessages();
		}
		
		/// <summary>
		/// Chooses and polls the next controller round-robin. If that fails, it tries the others
		/// once each until one succeeds, and reports a combined result through oNetLastPolRes.
		/// </summary>
		private bool pol(out int oNetLastPolRes) {
			oNetLastPolRes = -1;
			bool retVal = false;
			try {
				// A controller with poll retries pending is polled again instead of advancing.
				if (ctlColSorted[lastPolCount].LastPolRetryCount > 0) {
					ctlInCommunication = ctlColSorted[lastPolCount];
				} else {
					// Wraps past the end: with three controllers, polCount 3 becomes 0. An empty
					// list throws on the first index, and the catch logs it and returns false with
					// -1.
					if (polCount > ctlColSorted.Count-1) { polCount = 0; }
					lastPolCount = polCount;
					ctlInCommunication = ctlColSorted[polCount++]; 
				}
				int curctl = ctlInCommunication.Id;
				retVal = this.polOneCtl(ctlInCommunication);
				oNetLastPolRes = lastPolRes;
				if (!retVal) {
					// Fallback pass over the other controllers, skipping the one just tried. It
					// stops at the first successful poll.
					for (int i = 0; i < ctlColSorted.Count; i++) {
						if (polCount > ctlColSorted.Count-1) { polCount = 0; }
						if (curctl != ctlColSorted[polCount].Id) {
							ctlInCommunication = ctlColSorted[polCount];
							retVal = polOneCtl(ctlInCommunication);
							// A 0 from any controller wins. Otherwise the larger value is kept, so
							// -1 beats -2: a skipped controller followed by a failed one yields -1
							// and the error timer.
							if (lastPolRes == 0) { oNetLastPolRes = 0; }
							else if (oNetLastPolRes < lastPolRes) { oNetLastPolRes = lastPolRes; }
						} 
						polCount++;							
						if (retVal) { break; }
					}
				}
				
            } catch (Exception err) { clsGlobal.logErr("ERROR clsNet pol IP=" + ipAddress + ":" + ipPort.ToString() + " polCount=" + polCount.ToString() + " lastPolCount=" + lastPolCount.ToString()  , err.Message); }

			return retVal;
		}

		/// <summary>
		/// Clears checkNetForError when polling is on and some controller is neither in error nor
		/// paused, then picks the error timer or the normal cycle.
		/// </summary>
		private void checkNet() {
			try {
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("checkNet ip=" + ipAddress + ":" + ipPort.ToString() + " NetID=" + id.ToString(), this); }

				if (pollingIsOn) {
					foreach (KeyValuePair<int, clsController> kvp in ctlColLookUp) {
						if (kvp.Value.LastErrStarted == DateTime.MinValue && !kvp.Value.PausePolling) {
							this.checkNetForError = false ;
							break;
						}
					}
				}

				if (checkNetForError) {
					switchTimers(TimerType.ErrTimer);
				} else {
					switchTimers(TimerType.PollingTimer);
				}
			} catch (Exception err) { clsGlobal.logErr("ERROR clsNet checkNet IP=" + ipAddress + ":" + ipPort.ToString(), err.Message); }
		}

		/// <summary>
		/// Sends one poll unless the controller is paused, or in error and still inside its wait,
		/// both of which give -2. A sent poll returns true when oCtl.pol returns 0.
		/// </summary>
		private bool polOneCtl(clsController oCtl) {
			try {
				lastPolRes = -1;
				if (oCtl.PausePolling) {
					lastPolRes = -2;
					return false;
				}

				// The wait is timed from LastErrStarted, which each allowed attempt restamps, so a
				// controller in error is polled once per onCommErrCheckPollingEveryInSeconds.
				if (oCtl.LastPolErrStarted != DateTime.MinValue) {
					if (clsGlobal.DateDiff(oCtl.LastErrStarted, DateTime.Now) >= onCommErrCheckPollingEveryInSeconds) {
						oCtl.LastErrStarted = DateTime.Now;
					} else {
						if (clsGlobal.sendCommandsToDebugMonitor & clsGlobal.sendCommandsOfPollingToEachNetFile) { clsGlobal.debugPrint("On error now, skip the polling " + ipAddress + ":" + ipPort.ToString() + " ctllD=" + oCtl.Id.ToString(), this); }
						lastPolRes = -2;
						return false;
					}
				}
				
				res = oCtl.pol(idConnect, pollingTimeOut);
				if (res == 0) {
					lastNetComDate = DateTime.Now;
				} else {
					// Each error stamp is set only if unset, so the durations count from the first
					// failure.
					if (oCtl.LastErrStarted == DateTime.MinValue) {
						oCtl.LastErrStarted = DateTime.Now;
					}
					if (oCtl.LastCommErrEventStarted == DateTime.MinValue) {
						oCtl.LastCommErrEventStarted = DateTime.Now;
					}
					if (oCtl.LastPolErrStarted == DateTime.MinValue) {
						oCtl.LastPolErrStarted = DateTime.Now;
					}
					return false;
				}
				
				return true;
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet polOneCtl ctlID=" + oCtl.Id.ToString() , err.Message); return false; }
		}

		/// <summary>
		/// Updates error state after an answer. A first failure stamps the times. Later failures
		/// may set checkNetForError and write the delayed error message. Success clears all error
		/// state and logs recovery.
		/// </summary>
		private void afterPolCheck(clsController oCtl, bool oLastComOK, byte oSlaveID) {
			try {
				if (!oLastComOK) {
					if (oCtl.LastErrStarted == DateTime.MinValue) {
						if (oCtl.LastCommErrEventStarted == DateTime.MinValue) { oCtl.LastCommErrEventStarted = DateTime.Now; }
						if (lastTryFixNetDate == DateTime.MinValue) {lastTryFixNetDate = DateTime.Now;}
						oCtl.LastErrStarted = DateTime.Now;
						if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("Comm ERROR afterPolCheck tryFixNet ip" + ipAddress + ":" + ipPort.ToString() + " ctllD=" + oCtl.Id.ToString() + " Will try pol every seconds=" + this.onCommErrCheckPollingEveryInSeconds.ToString() + " Will try netFix every seconds=" + this.tryFixNetworkInErrorEveryInSeconds.ToString() , this); } 
					} else {
						if (lastTryFixNetDate == DateTime.MinValue) {lastTryFixNetDate = DateTime.Now;}
						// Example with the defaults: failures starting at time 0 set
						// checkNetForError after 20 seconds and write TPLErrorLoop once after 45.
						if (clsGlobal.DateDiff(lastTryFixNetDate, DateTime.Now) > this.tryFixNetworkInErrorEveryInSeconds) {
							checkNetForError = true;
						}
						if (clsGlobal.DateDiff(oCtl.LastCommErrEventStarted, DateTime.Now) >= commErrEventAfterInSeconds &&  !oCtl.CommErrEventInserted) { 
							clsLog log = new clsLog();
							log.updateMaintenanceMessage(oCtl.Id, oCtl.NetID, dataReceived, clsMaintMsg.MsgTypes.TPLErrorLoop, oCtl.LastCommResult, string.Empty, string.Empty, 0);
							oCtl.CommErrEventInserted = true ;
							if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("Comm ERROR event pol ip" + ipAddress + ":" + ipPort.ToString(), this); }
						}
					}
				} else {
					checkNetForError = false;
					oCtl.LastErrStarted = DateTime.MinValue;
					oCtl.LastCommErrEventStarted = DateTime.MinValue;
					lastTryFixNetDate = DateTime.MinValue;
					// Recovery is logged only for a nonzero slave id and only when an error
					// message was written during this spell.
					if (oSlaveID != 0 && oCtl.CommErrEventInserted) { 
						clsLog log = new clsLog();
						log.updateMaintenanceMessage(oCtl.Id, oCtl.NetID, dataReceived, clsMaintMsg.MsgTypes.TPLLoopOK, 0, string.Empty, string.Empty, 0);
						oCtl.CommErrEventInserted = false;
						if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("Comm OK ip" + ipAddress + ":" + ipPort.ToString() +" ctllD=" + oCtl.Id.ToString(), this) ;}
					}
				}
			}	catch (Exception err) { clsGlobal.logErr("ERROR clsNet afterPolCheck ctlID=" + oCtl.Id.ToString(), err.Message); }	 
		}

		/// <summary>
		/// Closes the connection under the shared connect lock. An alarm bus leaves listen mode
		/// first. The handle is cleared only when CloseConnection returns 0.
		/// </summary>
		private void disConnect() {
			try {
				if (idConnect > 0) {
					int res = -1;
					lock (clsGlobal.thisConnectLock) {
						if (this.busNumber == 1 & this.AlarmBus == 1) {
							this.stopListenMode(this.idConnect);
							this.ListenModeActive = false;
						}

						res = clsModBusDll.CloseConnection(idConnect);
						if (res == 0) { idConnect = 0; isConnected = false; }
					}
					if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("DisConnected " + ((res == 0) ? " OK " : " Error  res=" + res.ToString() ) + (this.ipAddress.Length > 0 ? " IP:" + this.ipAddress + ":" + this.ipPort.ToString() : " Com:" + this.comPort.ToString()) + " netID=" + id.ToString(), this); }
				}
			}	 catch (Exception err) { clsGlobal.logErr("ERROR clsNet disConnect ip=" + ipAddress + ":" + ipPort.ToString(), err.Message); }	
		}

		/// <summary>
		/// Appends a timestamped line to an hourly file in its own folder under Log; name parts
		/// such as month and hour are not zero-padded. Failures go to the event log instead.
		/// </summary>
		public void netlog(string strMain) {
			try {
				lock (netLogLock) {
					string drive = clsGlobal.appPath;
					string fileName = "evraTor" + clsGlobal.myNetGroupID.ToString() + "_" + System.DateTime.Now.Year.ToString() + "-" + System.DateTime.Now.Month.ToString() + "-" + System.DateTime.Now.Day.ToString() + "_" + System.DateTime.Now.Hour.ToString();
					string logfileName = string.Empty;

					string netLogFolder = drive + "\\Log\\evraTor" + clsGlobal.myNetGroupID.ToString();
					if (!System.IO.Directory.Exists(drive + "\\Log")) {
						System.IO.Directory.CreateDirectory(drive + "\\Log");
					}
					if (!System.IO.Directory.Exists(netLogFolder)) {
						System.IO.Directory.CreateDirectory(netLogFolder);
					}
					if (!System.IO.Directory.Exists(netLogFolder + "\\" + fileName)) {
						System.IO.Directory.CreateDirectory(netLogFolder + "\\" + fileName);
					}
	    
					logfileName = netLogFolder + "\\" + fileName;

					logfileName = logfileName + "\\netID" + this.id.ToString() + "_" + fileName + ".txt";
					if (prevlogfileName != logfileName) {
						prevlogfileName = logfileName;
					}
	    
					// An existing file gets the line with a timestamp. A new file is created
					// through createFileAndAppend.
					if (System.IO.File.Exists(logfileName)) {
						using (System.IO.StreamWriter tw = new System.IO.StreamWriter(logfileName, true)) {
							string logLine = System.DateTime.Now.ToShortDateString() + " " + System.DateTime.Now.Hour.ToString() + ":" + System.DateTime.Now.Minute.ToString() + ":" + System.DateTime.Now.Second.ToString() + ":" + System.DateTime.Now.Millisecond.ToString() + " " + strMain;
							tw.WriteLine(logLine);
							tw.Close();
						}
					} else {
						clsGlobal.createFileAndAppend(strMain, "", logfileName);
					}
				}
			} catch (Exception err) {
				clsGlobal.evLog.write("Error in Netlog function - was about to write: Str = " + strMain + "  myError=" + err.Message);
			}
		}

		/// <summary>
		/// Restarts the send timer when sending is on, polling is off, and neither the send nor the
		/// error timer owns the cycle, for example after the send tick left the cycle in noTimer.
		/// </summary>
		public void checkTimer() {
			if (!pollingIsOn && sendCommandIsOn && currentTimerMode != TimerType.SendCommandTimer && currentTimerMode != TimerType.ErrTimer) {
				if (clsGlobal.sendCommandsToDebugMonitor) { clsGlobal.debugPrint("Force start sendCommand Timer IdCon=" + this.idConnect + " cID=" + ctlInCommunication.Id, this); }
				this.switchTimers(TimerType.SendCommandTimer);
			}
		}

		/// <summary>
		/// Empties both queues under netLock.
		/// </summary>
		public void ClearCollections() {
			try {
				lock (netLock) {
					this.clearNetCollections();
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet ClearCollections" , err.Message); }
		}

		/// <summary>
		/// Removes a controller's commands from both queues. Iterating from the end keeps unvisited
		/// positions stable. Deleted is set so addCommandToRetryQueue will not requeue one of these
		/// commands if its answer arrives later.
		/// </summary>
		public void RemoveItemsFromWaitingCol(int oCtlID) {
			try {
				lock (netLock) {
					Collection<clsWaitingCommands> cC = waitingCommandsCol;
					int count = cC.Count ;
					for (int i = count - 1; i > -1; i = i - 1) {
						if (cC[i].CtlID == oCtlID) {
							cC[i].Deleted = true;
							waitingCommandsCol.Remove(cC[i].Id);
						}
					}
					Collection<clsWaitingCommands> cCr = waitingCommandsColRetry;
					count = cCr.Count;
					for (int i = count - 1; i > -1; i = i - 1) {
						if (cCr[i].CtlID == oCtlID) {
							cCr[i].Deleted = true;
							waitingCommandsColRetry.Remove(cCr[i].Id);
						}
					}
				}
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet RemoveItemsFromWaitingCol" , err.Message); }
		}

		/// <summary>
		/// Writes Active 0 for this bus in the Network table; failures are only logged.
		/// </summary>
		internal void setNotActive() {
			try {
				string sql = string.Format("update Network set Active  =  0 where id = {0}", this.id);
				bool res = clsGlobal.cDB.executeBySql(sql);
				if (!res) { clsGlobal.logErr("ERROR clsNetGroup setNotActive executeBySql sql=" + sql, ""); }
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet setNotActive" , err.Message); }
		}

		internal void setActive() {
			try {
				string sql = string.Format("update Network set Active  =  1 where id = {0}", this.id);
				bool res = clsGlobal.cDB.executeBySql(sql);
				if (!res) { clsGlobal.logErr("ERROR clsNetGroup setActive executeBySql sql=" + sql, ""); }
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet setActive" , err.Message); }
		}

		/// <summary>
		/// Logs a switch to bus 2 as a maintenance message that names bus 1's Id and this bus's Id.
		/// </summary>
		public void logSwapToBus2() {
			try {
				clsLog log = new clsLog();
				log.updateMaintenanceMessage(0, this.id, dataReceived, clsMaintMsg.MsgTypes.SwitchToBus2, 0, this.Bus1ID.ToString(), this.id.ToString(), 0);
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet logSwapToBus2" , err.Message); }
		}

		/// <summary>
		/// Logs a switch back to bus 1 as a maintenance message that names bus 1's Id and Bus2ID.
		/// </summary>
		public void logSwapToBus1() {
			try {
				clsLog log = new clsLog();
				log.updateMaintenanceMessage(0, this.id, dataReceived, clsMaintMsg.MsgTypes.SwitchToBus1, 0, this.Bus1ID.ToString(), this.Bus2ID.ToString(), 0);
			} catch(Exception err) { clsGlobal.logErr("ERROR clsNet logSwapToBus2" , err.Message); }
		}

	}
}
