using System;

namespace GALVEFEN.AEComm
{
   /// <summary>
   /// Summary
   /// Defines Clock Communcation Channel Serial Interface -- this interface expects
   /// asynchronous serial data channels with hardware handshaking (ctrl/rts)
   /// 
   /// Modems are also taken care of here
   /// 
   /// All Read Methods Refere to recieving data; all Write Methods refer to sending data;
   /// </summary>
   public interface IAEClockSerialComm : IAEClockCommChan
   {
      /// <summary>
      /// IsModem -- true if connection is via modem
      /// </summary>
      bool IsModem
      {
         // For the serial channel this is true exactly when a phone number is configured.
         get;
      }

      //
      // Functions
      //


      /// <summary>
      /// Open -- Attempts to Connect to clock serial device
      /// </summary>
      /// <param name="chanArgs"></param> Parameters to use
      /// <returns></returns>
      bool Open(CAECommChanBaseArgs chanArgs);

      /// <summary>
      /// Close connection specified object
      /// </summary>
      /// <returns></returns>
      bool Close();

      /// <summary>
      /// Dial -- Dial Modem attached to clock
      /// </summary>
      /// <returns></returns>
      bool Dial();

      /// <summary>
      /// HangUp
      /// </summary>
      /// <returns></returns>
      bool HangUp();

      //
      // Object methods
      //

      /// <summary>
      /// GetParms -- gets parms specific for the object
      /// </summary>
      /// <returns></returns> object specific args
      CAECommChanSerialArgs GetCommParams();

      /// <summary>
      /// SetParms -- sets parms if connection is closed or optionally makes them default
      /// ready for next connection 
      /// </summary>
      /// <param name="chanArgs"></param> new parms
      /// <param name="bDefault"></param> make the passed parms the default parms
      /// <returns></returns> true if successfull, false otherwise
      bool SetCommParams(CAECommChanBaseArgs chanArgs, Boolean bDefault);
   }
}
