using System;
using System.Threading;

namespace GALVEFEN.AEComm
{
   /// <summary>
   /// Summary
   /// Defines Clock Communcation Channel Interface
   /// 
   /// All Read Methods Refere to receiving data; all Write Methods refer to sending data;
   /// </summary>
   public interface IAEClockCommChan
   {
      //
      // Properties
      //

      /// <summary>
      /// InUse True if comm object is currently in use; read/write not 
      /// threadsafe -- use AcquireLock/ReleaseLock to gain exclusive access
      /// </summary>
      bool InUse
      {
         // Read and write are not thread-safe; callers are expected to serialize access through
         // AcquireLock and ReleaseLock.
         get;
         set;
      }

      /// <summary>
      /// IsConnected
      /// </summary>
      bool IsConnected
      {
         get;
      }

      //
      // Functions
      //


      /// <summary>
      /// Connect -- attempts to connect a clock communications channel
      /// </summary>
      /// <returns> true if successfull; false otherwise </returns>
      bool Connect();

      /// <summary>
      /// Disconnect -- closes clock communcation channel
      /// </summary>
      /// <returns></returns> true if successfull; false otherwise
      bool Disconnect();
      
      /// <summary>
      /// AcquireLock -- attempt to gain mutually exclusive access to
      /// communcations lock
      /// </summary>
      /// <returns></returns> true if successfull; false otherwise
      /// <param name="timeOut"></param> timeout in mSec
      bool AcquireLock(Int32 timeOut);

      /// <summary>
      /// ReleaseLock -- releases control of communication object locked
      /// with AcquireLock
      /// </summary>
      void ReleaseLock();

      /// <summary>
      /// GetChanParms -- Returns current communication channel parms
      /// </summary>
      /// <returns></returns> CAEClockComParms base class (clock Comm parms derived from this 
      /// class)
      CAECommChanBaseArgs GetCommChanParms();

      //
      // For Blocking calls
      //

      /// <summary>
      /// ReadTimeOut --  Read Timeout in Mill sec; -1 means block forever
      /// </summary>
      Int32 ReadTimeOut
      {
         // -1 means block forever. The serial channel does not accept negative values through its
         // setter.
         get;
         set;
      }

      /// <summary>
      /// WriteTimeOut -- Write Timeout in Millisec; -1 Ignored for some interfaces 
      /// </summary>
      Int32 WriteTimeOut
      {
         get;
         set;
      }


      //
      // Data transfer functions
      //

      /// <summary>
      /// ReadData -- reads data from Clock Object
      /// </summary>
      /// <param name="dataBuf"></param> Buffer for data
      /// <param name="nBytes"></param> Number of bytes to read
      /// <param name="bWait"></param> Specifies Whether function waits for specified amount of data
      /// (-1 means all avaialble)
      /// <returns></returns> if successfull number of bytes in receieved in dataBuf -- otherwise -1
      Int32 ReadData(ref byte[] dataBuf, Int32 nBytes, bool bWait);

      /// <summary>
      /// ReadData Overlaod -- waits for and reads all available data up to limits of contained system
      /// </summary>
      /// <param name="?"></param> wait handle 
      /// <param name="?"></param> Wait for more data
      /// <returns></returns> number of bytes available in clock buffer or -1 on error
      Int32 ReadData(WaitHandle hCancel, bool bWait);

      /// <summary>
      /// WriteData -- writes data to clock Object
      /// </summary>
      /// <param name="dataBuf"></param> Data to Write
      /// <param name="hCancel"></param> Wait handle (when specified function is cancled on signal)
      /// <returns></returns> number of bytes written or -1 on error.  If wait handle signalled
      /// if may return success with number of bytes between 0 (none co) and number of bytes specfied
      /// to write (all written)
      Int32 WriteData(byte[] dataBuf, WaitHandle hCancel);

      //
      // Fuctions to permit reading data received data
      //
      // Data received must be read out of buffer
      //


      /// <summary>
      /// BytesReceived
      /// </summary>
      Int32 BytesReceived
      {
         // Bytes waiting at the source, such as the port driver or the rest of the file, not yet
         // moved into the channel buffer.
         get;
      }


      /// <summary>
      /// BytesAvailable
      /// </summary>
      Int32 BytesAvailable
      {
         get;
      }

      /// <summary>
      /// BufferCount
      /// </summary>
      Int32 BufferCount
      {
         // Bytes already held in the channel buffer and ready to be read out.
         get;
      }

      /// <summary>
      /// ClearBuffer
      /// </summary>
      void ClearBuffer();

      /// <summary>
      /// Find
      /// </summary>
      /// <param name="c"></param> Character to find in buffer
      /// <param name="start"></param> -1 Means both -- continue looking where last seached left off
      /// if not found;  0 means look only at begining of buffer; > 0 specifies start index so that
      /// search for char can be restarted after start index;
      /// <returns></returns> Index where found or -1 if not found
      Int32 Find(char c, Int32 start);
      /// <summary>
      /// Byte form of Find, with the same meaning for start and the same -1 result when nothing is
      /// found.
      /// </summary>
      Int32 Find(byte b, Int32 start);

      /// <summary>
      /// Peek -- Peek a single byte -- useful when searching for specific Okay
      /// response
      /// </summary>
      /// <param name="pos"></param>
      /// <returns></returns> value at the specified location
      byte Peek(Int32 pos);

      /// <summary>
      /// DisplayBuff -- Test Function
      /// </summary>
      void DisplayBuff();

      //
      // Event -- If clock i/p is buffered, event is fired whenever a newline is deteced.  Unbuffered inputs
      // fire events whenever data is received
      //
      event EventHandler<CommChanDataEventArgs> CommChanDataEvent;
   }
}
