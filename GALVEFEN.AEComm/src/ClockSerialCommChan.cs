using System;
using System.Text;
using System.Threading;
using System.IO.Ports;

namespace GALVEFEN.AEComm
{
   /// <summary>
   /// Summary description for ClockSerialCommChan.
   /// </summary>
   public class ClockSerialCommChan: ClockCommChan, IAEClockSerialComm
   {
      // parms
      private CAECommChanSerialArgs m_chanParams;

      // Serial port object
      private SerialPort m_serialPort;    

      /// <summary>
      /// Class Constructor
      /// </summary>
      public ClockSerialCommChan()
      {
         // Without arguments the channel starts from a default set of parameters; nothing is
         // opened until Connect is called.
         m_chanParams = new CAECommChanSerialArgs();
         m_serialPort = new SerialPort();
      }

      /// <summary>
      /// Class Constructor
      /// </summary>
      /// <param name="chArgs"></param> Channel parms
      public ClockSerialCommChan(CAECommChanSerialArgs chArgs)
      {
         // The passed object is kept by reference, so later changes by the caller alter the
         // settings used on the next Connect.
         m_chanParams = chArgs;

         m_serialPort = new SerialPort();

      }

      /// <summary>
      /// Class destructor
      /// </summary>
      ~ClockSerialCommChan()
      {
         // The port is closed and disposed only when it is still open; any exception is swallowed
         // because a finalizer must not throw.
         try
         {
            if (m_serialPort != null && m_serialPort.IsOpen)
            {
               m_serialPort.Close();
               m_serialPort.Dispose();
            }
         }

         catch (Exception /*e*/)
         {
         }
      }


      /// <summary>
      /// Get Channel parms
      /// </summary>
      /// <returns></returns>
      public override CAECommChanBaseArgs GetCommChanParms()
      {
         return m_chanParams;
      }

      /// <summary>
      /// Returns ClockCommSettings Class Object as a string
      /// </summary>
      /// <returns></returns>
      public override string ToString()
      {
         try
         {
            // The port name is shown only while the port is open, so a configured but closed
            // channel reports "Not Connected".
            if (IsConnected)
              return m_serialPort.PortName;
            else
              return "Not Connected";
         }
         catch (Exception /*e*/)
         {
            return "Not Connected";
         }
      }

      /// <summary>
      /// Applies Settings Specified in passed structure to the 
      /// communcation object
      /// 
      /// NOTE: Does not make a copy of structure settings
      /// so be careful not to modfiy the passed structure if
      /// you don't want to affect the values used by communication
      /// object
      /// </summary>
      /// <param name="parms"></param>
      /// <returns></returns>
      protected bool ApplySettings(CAECommChanSerialArgs parms)
      {
         try
         {
            // Set Port Name
            m_serialPort.PortName = parms.DeviceName;

            // Set Baud Rate
            m_serialPort.BaudRate = (Int32)parms.BaudRate;

            // Set Data Length
            m_serialPort.DataBits = parms.DataBits;


            // Send/Receive Timeouts
            m_serialPort.ReadTimeout = parms.ReadTimeOut;
            m_serialPort.WriteTimeout = parms.WriteTimeOut;

            // Set DTR flag ?
            m_serialPort.DtrEnable = parms.DTREnable;

            // Set RTS flag ?
            m_serialPort.RtsEnable = parms.RTSEnable;

            // Stop Bits
            switch ((UInt32)parms.StopBits)
            {
               // Stop bits use the code 1 = One, 2 = Two, 3 = OnePointFive; any other value leaves
               // the port's current setting unchanged.
               case (UInt32)1:
                  m_serialPort.StopBits = StopBits.One;
                  break;
               case (UInt32)2:
                  m_serialPort.StopBits = StopBits.Two;
                  break;
               case (UInt32)3:
                  m_serialPort.StopBits = StopBits.OnePointFive;
                  break;
            }

            // Parity
            switch ((UInt32)parms.Parity)
            {
               // Parity uses the code 0 = None, 1 = Odd, 2 = Even; other values leave the port's
               // parity as it was.
               case (UInt32)0:
                  m_serialPort.Parity = Parity.None;
                  break;
               case (UInt32)1:
                  m_serialPort.Parity = Parity.Odd;
                  break;
               case (UInt32)2:
                  m_serialPort.Parity = Parity.Even;
                  break;
            }

            // Handshake enumeration
            if (Enum.IsDefined(typeof(Handshake), parms.HandShake))
               m_serialPort.Handshake = (Handshake)Enum.Parse(typeof(Handshake), parms.HandShake, true);

            // Reaching here means every assignment was accepted; an out-of-range value or a change
            // the port refuses throws and ends in false.
            return true;  // Success
         }

         catch (Exception /*e*/)
         {
            return false;  // Failure
         }
      }


      /// <summary>
      /// Extracts settings from passed Port Object 
      /// </summary>
      /// <param name="port"></param>
      /// <returns></returns>
      protected CAECommChanSerialArgs ExtractSettings(SerialPort port)
      {
         try
         {
            if (port == null)
               return null;

            // Returns a fresh object, so the result does not share state with m_chanParams. Stop
            // bits and parity are mapped with the same codes ApplySettings reads.
            CAECommChanSerialArgs parms = new CAECommChanSerialArgs();

            // Device name
            parms.DeviceName = port.PortName;

            // Baud
            parms.BaudRate = (SerialBaud)port.BaudRate;

            // Data Bits
            parms.DataBits = port.DataBits;

            // DTR Flag
            parms.DTREnable = port.DtrEnable;

            // RTS flag
            parms.RTSEnable = port.RtsEnable;

            // HandShake
            parms.HandShake = port.Handshake.ToString();

            // Stop bits
            switch (port.StopBits)
            {
               case StopBits.One:
                  parms.StopBits = 1;
                  break;
               case StopBits.Two:
                  parms.StopBits = 2;
                  break;
               case StopBits.OnePointFive:
                  parms.StopBits = 3;
                  break;
            }

            // Parity
            switch (port.Parity)
            {
               case Parity.None:
                  parms.Parity = 0;
                  break;
               case Parity.Odd:
                  parms.Parity = 1;
                  break;
               case Parity.Even:
                  parms.Parity = 2;
                  break;
            }

            return parms;
         }

         catch (Exception /*e*/)
         {
            return null;
         }
      }

      /// <summary>
      /// Event Handler for serial data received event
      /// </summary>
      /// <param name="?"></param> ?
      /// <param name="?"></param> ?
      public void OnSerialDataReceivedEvent(object sender, SerialDataReceivedEventArgs e)
      {
           
      }

      /// <summary>
      /// Event Handler for serial error received event
      /// </summary>
      /// <param name="?"></param> ?
      /// <param name="?"></param> ?
      public void OnSerialErrorReceivedEvent(object sender, SerialErrorReceivedEventArgs e)
      {
         
      }


      /// <summary>
      /// OnCommEvent
      /// Event handler for Pin Changed events.  Generated by Windows whever a pin changes.
      /// Which pin actually changes is checked by testing vent.EventType
      /// </summary>
      /// <param name="?"></param>
      /// <param name="?"></param>
      public void OnSerialPinChangedEvent(object sender, SerialPinChangedEventArgs e)
      {
         // The pin change type is read but nothing acts on it yet.
         SerialPinChange eType = e.EventType;
      }


      /// <summary>
      /// Opens Serial Port
      /// </summary>
      /// <returns></returns>
      public bool Connect()
      {
         try
         {
            // An already open port is reported as success without reapplying m_chanParams, so new
            // settings take effect only after Close.
            if (m_serialPort.IsOpen)
               return true;   // already open, nothing to do

            // Apply Settings
            if (ApplySettings(this.m_chanParams))
            {
               // Open 
               m_serialPort.Open();
            }
            else
            {
               return false;  // Applications of settings failed
            }
           
            // Success is judged by the port's own open state rather than by the absence of an
            // exception.
            return m_serialPort.IsOpen;
         }

         catch (Exception /*e*/)
         {
            return false;
         }
      }


      /// <summary>
      /// Disconnect -- same as close
      /// </summary>
      /// <returns></returns>
      public bool Disconnect()
      {
         return Close();
      }

      /// <summary>
      /// Returns true if serial port currently open
      /// </summary>
      public bool IsConnected
      {
         get
         {
            return m_serialPort.IsOpen;
         }
      }

      /// <summary>
      /// Read Timeout in Milliseconds
      /// </summary>
      public int ReadTimeOut
      {
         get
         {
            if(m_serialPort != null)
               return m_serialPort.ReadTimeout;

            return m_chanParams.ReadTimeOut;
         }
         set
         {
            // Negative values are ignored, so the setter cannot install an infinite timeout even
            // though the framework uses -1 for that.
            if (value >= 0)  // -1 indicates never timeout
            {
               if(m_serialPort != null)
                  m_serialPort.ReadTimeout = value;

               m_chanParams.ReadTimeOut = value;
            }

         }
      }

      /// <summary>
      /// Write Timeout in Millisec
      /// </summary>
      public int WriteTimeOut
      {
         get
         {
            if(m_serialPort != null)
               return m_serialPort.WriteTimeout;

            return m_chanParams.WriteTimeOut;
         }

         set
         {
            if (value >= 0)  // -1 indicates never timeout
            {
               if (m_serialPort != null)
                  m_serialPort.WriteTimeout = value;

               m_chanParams.WriteTimeOut = value;
            }
         }
      }


      /// <summary>
      /// Opens ClockSerialSocket
      /// </summary>
      /// <param name="chanArgs"></param>
      /// <returns></returns>
      public bool Open(CAECommChanBaseArgs chanArgs)
      {
         try
         {
            if (chanArgs == null)
               return Connect();

            CAECommChanSerialArgs args;

            // Only serial arguments are accepted; any other argument type fails without touching
            // the port.
            if (chanArgs is CAECommChanSerialArgs)
               args = (CAECommChanSerialArgs)chanArgs;
            else
               return false;

            // Reopening with new arguments is refused while open; the caller must Close first.
            if (m_serialPort.IsOpen)
               return false;

            // Try to apply settings
            if (ApplySettings(args))
            {
               // Connect applies m_chanParams again, so the passed parameters are stored first.
               m_chanParams = args;
               return Connect();
            }
            else
               return false;
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }

      /// <summary>
      /// Returns Currently Applied Settings of Communication
      /// Chanel
      /// </summary>
      /// <returns></returns>
      public CAECommChanSerialArgs GetCommParams()
      {
         return m_chanParams;
      }

      /// <summary>
      /// SetCommParams
      /// </summary>
      /// <returns> true if successfull, false otherwise </returns>
      /// <param name="chanArgs"></param> parms
      /// <param name="?"></param> Set to true to make settings default settings
      public bool SetCommParams(CAECommChanBaseArgs chanArgs, bool bDefault)
      {
         try
         {
            // Parameters can only change while the port is closed.
            if (IsConnected)
               return false;

            if (chanArgs is CAECommChanSerialArgs)
            {
               // m_chanParams is replaced before the settings are applied, so it holds the new
               // object even when ApplySettings fails and false is returned.
               m_chanParams = (CAECommChanSerialArgs)chanArgs;

               if (ApplySettings((CAECommChanSerialArgs)chanArgs))
               {
                  if (bDefault)
                     m_chanParams = (CAECommChanSerialArgs)chanArgs;

                  return true;
               }
            }

            return false;
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }

      /// <summary>
      /// Close Connection 
      /// </summary>
      /// <returns> true if successfull, false otherwise </returns>
      public bool Close()
      {
         try
         {
            if (!m_serialPort.IsOpen)
               return false;

            m_serialPort.Close();

            return true;
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }


      /// <summary>
      /// IsModem
      /// </summary>
      /// <returns></returns>
      public bool IsModem
      {
         get
         {
            // A channel counts as a modem only when a phone number is set; an empty or null number
            // means a direct serial line.
            return ( !String.IsNullOrEmpty(m_chanParams.PhoneNumber) );
         }
      }

      /// <summary>
      /// Dial Modem
      /// 
      /// If the channel is not set to connect via modem this function always returns true
      /// </summary>
      /// <returns> true if dial was sucessfull; false otherwise </returns>
      public bool Dial()
      {
         try
         {
            if (!String.IsNullOrEmpty(m_chanParams.PhoneNumber))
            {
               // The dial command is "ATDT" plus the number plus a carriage return. For example,
               // 5551234 becomes "ATDT5551234\r".
               string cmd = "ATDT" + m_chanParams.PhoneNumber + "\r";
               string responseStr = null;
               // Success needs both a non-echo response line and the Carrier Detect line held high
               // after dialling.
               if (WriteModem(cmd, true, ref responseStr) > 0)
                  return m_serialPort.CDHolding;  // should be true
               else
                  return false;
            }
            else
            {
               return true; // nothing to dial
            }
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }


      /// <summary>
      /// Hang Up
      /// 
      /// If modem is not in use does nothing (returns true)
      /// </summary>
      /// <returns> true if successfull, false otherwise </returns>
      public bool HangUp()
      {
         if (!IsModem)
            return true; // nothing to hang up

         // Pending input is drained and the modem is switched to command mode before "ATH0" can be
         // understood as a command.
         SendModemAtt();
         string responseStr = null;
         return WriteModem("ATH0\r", true, ref responseStr) > 0;
      }


      /// <summary>
      /// Sends Modem Attention
      /// </summary>
      /// <returns> 0 if successfull, -1 otherwise </returns>
      protected int SendModemAtt()
      {
         try
         {
            // Read back all pending data before sending the escape sequence
            int received = 1;
            // Keeps reading until two reads in a row, separated by a pause, return nothing. A -1
            // error also ends the loop.
            while (received > 0)
            {
               received = GetData(false);
               // The buffer size constant doubles as the pause length in milliseconds here.
               Thread.Sleep(TMP_RDBUFF_SIZE);

               if (received == 0)
                  received = GetData(false);
            }

            // Put modem into command mode
            string responseStr = null;
            // The escape sequence needs a quiet interval around it, hence the pauses before and
            // after.
            WriteModem("+++", true, ref responseStr);
            Thread.Sleep(TMP_RDBUFF_SIZE);

            return 0;
         }
         catch (Exception /*e*/)
         {
            return -1; // Failure
         }
      }


      /// <summary>
      /// Write Modem Command/Response
      /// </summary>
      /// <param name="cmd"></param>
      /// <param name="bResponse"></param>
      /// <param name="responseStr"></param>
      /// <returns></returns>
      protected int WriteModem(string cmd, bool bResponse, ref string responseStr)
      {
         // Save current READ Timeout
         int saveTimeOut = m_serialPort.ReadTimeout;

         try
         {
            byte[] tmpdataBuf = System.Text.Encoding.ASCII.GetBytes(cmd);

            // Write Command
            if (WriteData(tmpdataBuf, null) > 0)
            {
               // See if need response to command
               if (bResponse)
               {
                  // Up to 100 bytes are taken from the channel buffer for each pass when looking
                  // for the response.
                  byte[] dataBuf = new byte[100];
                  bool bDone = false;
                  char[] splitChars = { '\n', '\r' };

                  // Set larger timeout for modem command responses
                  m_serialPort.ReadTimeout = 60000;  // 60 seconds

                  // The read timeout is raised to 60 s for the wait. Lines that appear inside cmd
                  // are skipped as the modem echo, and the first other non-empty line becomes the
                  // response.
                  while(!bDone && ReadData(ref dataBuf, -1, true) > 0)
                  {
                     string[] dataStrArr = System.Text.Encoding.ASCII.GetString(dataBuf).Split(splitChars);

                     foreach(string str in dataStrArr)
                     {
                        string tmpStr = str.Trim(new char[]{'\r','\0','\n'});
                        if (!String.IsNullOrEmpty(tmpStr) && !cmd.Contains(tmpStr))
                        {
                           responseStr = tmpStr;
                           bDone = true;
                           break;
                        }
                     }
                  }

                  // Restore Original Read Timeout
                  m_serialPort.ReadTimeout = saveTimeOut;

                  // Returns 1 when a response was found, 0 when none was wanted, and -1 on
                  // failure. Callers test for a result greater than zero.
                  if(bDone)
                     return 1;
                  else
                     return -1; // failure
               }

               return 0;  // don't need response
            }

            return -1; // couldn't write command
         }

         catch (Exception /*e*/)
         {
            // The saved timeout is restored on the exception path as well, so a failed command
            // does not leave the 60 s timeout in place.
            m_serialPort.ReadTimeout = saveTimeOut;
            return -1;
         }
      }

      /// <summary>
      /// Blocking Write -- Writes data to serial port and returns 
      /// number of characters written
      /// </summary>
      /// <param name="dataBuf"></param> data to write 
      /// <param name="hCancel"></param> Wait handle is cancled -- write is aborted 
      /// <returns></returns> Returns number of charcters written or -1 if error
      public int WriteData(byte[] dataBuf, WaitHandle hCancel)
      {
         System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();

         try
         {
            if (!m_serialPort.IsOpen)
               return -1;

            m_serialPort.Write(dataBuf,0,dataBuf.Length);

            // Listeners are told about outgoing data only after Write returns, so they never see
            // data that failed to send.
            if (HaveDataListeners)
            {
               FireCommDataEvent(new CommChanDataEventArgs(dataBuf,true));
            }

            Console.WriteLine("Sent: {0}", System.Text.Encoding.ASCII.GetString(dataBuf));

            return dataBuf.Length;
         }

         catch (System.TimeoutException /*e*/)
         {
            return -1;
         }

         catch (Exception /*e*/)
         {
            return -1;
         }
      }


      /// <summary>
      /// Returns number of bytes waiting to be read from Communcation
      /// Channel
      /// </summary>
      public override int BytesReceived
      {
         get
         {
            try
            {
               if (!m_serialPort.IsOpen)
                  return 0;

               return m_serialPort.BytesToRead;
            }
            catch (Exception /*e*/)
            {
               
            }
            return 0; 
         }
      }


      /// <summary>
      /// Gets data from Serial port.  Blocks for 'ReadTimeOut' mSec  
      /// if bWait true for data to become available.  Does not block 
      /// if bWait is false
      /// </summary>
      /// <param name="bWait"></param>
      /// <returns> Number of bytes read or -1 on error.  May return 0 
      /// if data not available and bWait flag false </returns>
      protected int GetData(bool bWait)
      {
         System.Runtime.CompilerServices.RuntimeHelpers.PrepareConstrainedRegions();
         try
         {

            // Serial port must be open
            int freeSpace, Need;
            int received = 0;

            if (m_serialPort.IsOpen)
            {
               // Get # of bytes waiting to be read
               int bytesWaiting = m_serialPort.BytesToRead;
               int tmpRead;

               if (bytesWaiting > 0)
               {
                  // Make sure there's room
                  freeSpace = m_dataBuffer.FreeSpace();

                  // Reading is capped at the free space in the channel buffer. The rest stays in
                  // the driver for a later call; nothing is discarded.
                  if (bytesWaiting < freeSpace)
                     Need = bytesWaiting;
                  else
                     Need = freeSpace;   // not enough room so read only what we can store

                  byte[] tmpdataBuf = new byte[Need];

                  // Read about it
                  received = m_serialPort.Read(tmpdataBuf, 0, Need);

                  if (received > 0)
                  {
                     // Raise data event
                     if (HaveDataListeners)
                     {
                        FireCommDataEvent(new CommChanDataEventArgs(tmpdataBuf, 0, received, false));
                     }

                     Console.WriteLine("Received: {0}", System.Text.Encoding.ASCII.GetString(tmpdataBuf));

                     int bytesWritten = m_dataBuffer.Write(tmpdataBuf, received);
                     if (received != bytesWritten)
                     {
                        throw new System.Exception("Error occured attempting to buffer clock data");
                     }
                  }
               }
               else if (bWait)
               {
                  // Calculate bytestoread based on amount we have free in buffer
                  freeSpace = m_dataBuffer.FreeSpace();
                  // With no bytes waiting, a one-byte read blocks for up to ReadTimeout. A timeout
                  // ends in TimeoutException, which returns 0.
                  Need = 1;  // receive at least one character
                  received = 0;

                  tmpRead = m_serialPort.Read(m_tmpRdBuff, 0, Need);

                  // if we read at least one character
                  if (tmpRead > 0)
                  {
                     received = tmpRead;
                     freeSpace -= tmpRead;

                     // See if there are any more chars and if so and we have room for them try to read them
                     bytesWaiting = m_serialPort.BytesToRead;
                     // After the first byte, whatever else has arrived is appended at offset
                     // received, while the buffer still has room.
                     while (bytesWaiting > 0 && freeSpace > 0)
                     {
                        if (bytesWaiting < freeSpace)
                           Need = bytesWaiting;
                        else
                           Need = freeSpace;   // not enough room so read only what we can store

                        if (bytesWaiting > 0)
                        {
                           tmpRead = m_serialPort.Read(m_tmpRdBuff, received, Need);
                           received += tmpRead;
                           freeSpace -= tmpRead;
                           bytesWaiting = m_serialPort.BytesToRead;
                        }

                     }

                  }


                  if (received > 0)
                  {
                     // Raise data event
                     if (HaveDataListeners)
                     {
                        FireCommDataEvent(new CommChanDataEventArgs(m_tmpRdBuff, 0, received, false));
                     }

                     Console.WriteLine("Received: {0}", System.Text.Encoding.ASCII.GetString(m_tmpRdBuff, 0, received));

                     // A short write into the channel buffer is treated as an error, so GetData
                     // returns -1 instead of silently losing bytes.
                     int bytesWritten = m_dataBuffer.Write(m_tmpRdBuff, received);
                     if (received != bytesWritten)
                     {
                        throw new System.Exception("Error occured attempting to buffer clock data");
                     }
                  }
               }
            }

            return received;
         }
         catch (System.TimeoutException /*e*/)
         {
            // A read timeout means no data rather than a failure.
            return 0;
         }
         catch (Exception /*e*/)
         {
            return -1;
         }
      }


      /// <summary>
      /// ReadData
      /// Reads all data in Clock Buffer
      /// </summary>
      /// <param name="hCancel"></param> wait handle 
      /// <param name="bWait"></param> flag length more channels can be receieved
      /// <returns></returns> 

      public int ReadData(WaitHandle hCancel, bool bWait)
      {
         // The return value of GetData is ignored here, so an error still returns the current
         // buffer count instead of -1.
         GetData(bWait);
         return Buffer.DataCount;

      }


      /// <summary>
      /// ReadData
      ///  Reads specified number of bytes 
      /// </summary>
      /// <param name="?"></param>
      /// <param name="?"></param>
      /// <param name="bWait"></param> If true funciton waits for more data if nBytes not available
      /// <returns></returns> Returns number of bytes in dataBuf after function call; -1 on error
      public int ReadData(ref byte[] dataBuf, int nBytes, bool bWait)
      {
         try
         {
            if (GetData(bWait) < 0)
               return -1;

            // Nothing to do
            if (dataBuf.Length == 0 || nBytes == 0)
               return Buffer.DataCount;

            int needed;

            // A negative nBytes means everything in the buffer. The amount is always limited to
            // the length of dataBuf.
            if (nBytes < 0)
               needed = this.BufferCount;
            else
               needed = nBytes;

            if (needed > dataBuf.Length)
               needed = dataBuf.Length;

            return Buffer.Read(ref dataBuf, needed);
         }

         catch (Exception /*e*/)
         {
            return -1;
         }
      }



   }
}
