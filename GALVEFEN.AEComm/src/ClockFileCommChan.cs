using System;
using System.Text;
using System.Threading;
using System.IO;

namespace GALVEFEN.AEComm
{
   /// <summary>
   /// Parameters for a file channel; the comm type is fixed to File in both constructors.
   /// </summary>
   public class CAECommChanFileArgs : CAECommChanBaseArgs
   {
      // FileName
      protected string m_fileName;

      /// <summary>
      /// Class Constructor
      /// </summary>
      public CAECommChanFileArgs()
      {
         m_commType = CommType.File;
      }

      public CAECommChanFileArgs(string filename)
      {
         m_commType = CommType.File;

         m_fileName = filename;
      }

      public string FileName
      {
         get
         {
            return m_fileName;
         }
         set
         {
            m_fileName = value;
         }
      }
   }

   /// <summary>
   /// Clock File Handler
   /// Reads Clock Data From A File
   /// </summary>
   public class ClockFileCommChan : ClockCommChan, IAEClockCommChan
   {
      // File stream
      protected FileStream m_fStream;

      // Timeouts
      protected int m_writeTimeOut;
      protected int m_readTimeOut;

      // parms
      private CAECommChanFileArgs m_chanParams;

      /// <summary>
      /// Class Constructor
      /// </summary>
      /// <param name="fileName"></param>
      public ClockFileCommChan(string fileName)
      {
         m_chanParams = new CAECommChanFileArgs(fileName);
      }

      /// <summary>
      /// Overridden GetChanParms
      /// </summary>
      /// <returns></returns> Channel parms
      public override CAECommChanBaseArgs GetCommChanParms()
      {
         return m_chanParams;
      }

      /// <summary>
      /// Returns number of bytes available to read from file
      /// </summary>
      public override int BytesReceived
      {
         get
         {
            try
            {
               if (m_fStream != null)
                  return (int)(m_fStream.Length - m_fStream.Position);
               return 0;
            }
            catch (Exception /*e*/)
            {
               return 0;
            }
         }
      }

      /// <summary>
      /// Open Specified File -- will open existing file but will not overwrite an existing file 
      /// </summary>
      /// <returns></returns>
      public bool Connect()
      {
         try
         {
            if (m_chanParams == null)
               return false;

            // The file must already exist. OpenOrCreate below therefore never creates one, and the
            // read/write access means a file that cannot be written is rejected.
            if (String.IsNullOrEmpty(m_chanParams.FileName))
               return false;

            // File must exist
            if (!File.Exists(m_chanParams.FileName))
               return false;

            // Cleanup any prior open files
            if (m_fStream != null)
            {
               // A previous stream is closed and the buffer is reset, so reconnecting starts again
               // at the start of the file with no stale data.
               m_fStream.Close();
               m_fStream = null;
            }

            // Reset buffer
            Buffer.Reset();

            m_fStream = File.Open(m_chanParams.FileName, FileMode.OpenOrCreate,
               FileAccess.ReadWrite);
            
            return true;
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }

      /// <summary>
      /// Disconnect
      /// </summary>
      /// <returns></returns> returns true if sucessful
      public bool Disconnect()
      {
         try
         {
            if (m_fStream != null)
            {
               if (m_fStream != null)
                  m_fStream.Close();

               m_fStream = null;
            }
            return true;
         }
         catch (Exception /*e*/)
         {
            return false;
         }
      }

      /// <summary>
      /// IsConnected
      /// </summary>
      /// <returns></returns> true if file open
      public bool IsConnected
      {
         get
         {
            return m_fStream != null ? true : false;
         }
      }

      /// <summary>
      /// WriteTimeOut
      /// </summary>
      public int WriteTimeOut
      {
         get
         {
            return m_writeTimeOut;
         }

         set
         {
            m_writeTimeOut = value;
         }
      }

      /// <summary>
      /// ReadTimeOut
      /// </summary>
      public int ReadTimeOut
      {
         get
         {
            return m_readTimeOut;
         }

         set
         {
            m_readTimeOut = value;
         }
      }

      /// <summary>
      /// Gets data from file.  Does not block; reads whatever is
      /// available up to the free space in the buffer
      /// </summary>
      /// <param name="bWait"></param>
      /// <returns> Number of bytes read or -1 on error.  May return 0 
      /// if data not available </returns>
      protected int GetData(bool bWait)
      {
         try
         {
            int needed, freeSpace, size;
            int received = 0;

            if (m_fStream != null)
            {
               freeSpace = m_dataBuffer.FreeSpace();
               size = BytesReceived;

               // bWait is ignored: a file read never blocks and takes at most the free space in
               // the buffer. At end of file, needed is 0 and nothing is read.
               if (size < freeSpace)
                  needed = size;
               else
                  needed = freeSpace;   // not enough room so read only what we can store

               byte[] tmpdataBuf = new byte[needed];

               received = m_fStream.Read(tmpdataBuf, 0, needed);

               if (received > 0)
               {
                  // Raise data event
                  if (HaveDataListeners)
                  {
                     // Unlike the serial path, the whole array is passed to listeners; this
                     // matches the bytes read only when Read filled it completely.
                     FireCommDataEvent(new CommChanDataEventArgs(tmpdataBuf, false));
                  }

                  Console.WriteLine("Received: {0}", System.Text.Encoding.ASCII.GetString(tmpdataBuf));

                  int bytesWritten = m_dataBuffer.Write(tmpdataBuf, received);
                  if (received != bytesWritten)
                  {
                     throw new System.Exception("Error occured attempting to buffer clock data");
                  }

               }
            }

            return received;
         }
         catch (Exception /*e*/)
         {
            return -1;
         }
      }

      /// <summary>
      /// ReadData
      /// </summary>
      /// <param name="hCancel"></param> wait handle 
      /// <param name="bWait"></param> flag length more channels can be received
      /// <returns></returns> 

      public int ReadData(WaitHandle hCancel, bool bWait)
      {
         GetData(bWait);
         return Buffer.DataCount;
      }

      /// <summary>
      /// ReadData
      /// </summary>
      /// <param name="?"></param>
      /// <param name="?"></param>
      /// <param name="bWait"></param>
      /// <returns></returns>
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

      /// <summary>
      /// Mimic a write
      /// </summary>
      /// <param name="?"></param>
      /// <param name="?"></param>
      /// <returns></returns> Returns number of bytes written, -1 on error
      public int WriteData(byte[] dataBuf, WaitHandle hCancel)
      {
         try
         {
            if (m_fStream == null)
               return -1;

            // Writing goes to the end of the same stream; the read position is kept, so unread
            // data is neither overwritten nor skipped.
            long readPos = m_fStream.Position;
            try
            {
               m_fStream.Seek(0, SeekOrigin.End);
               m_fStream.Write(dataBuf, 0, dataBuf.Length);
            }
            finally
            {
               m_fStream.Position = readPos;
            }

            if(HaveDataListeners)
            {
               FireCommDataEvent(new CommChanDataEventArgs(dataBuf, true));
            }

            Console.WriteLine("Sent: {0}", System.Text.Encoding.ASCII.GetString(dataBuf));

            return dataBuf.Length;
         }
         catch (Exception /*e*/)
         {
         }
         return -1;  // Failure
      }
   }
}
