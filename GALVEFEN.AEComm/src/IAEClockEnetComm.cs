namespace GALVEFEN.AEComm
{
   /// <summary>
   /// Summary
   /// Defines Clock Communcation Channel Ethernet Interface
   /// 
   /// All Read Methods Refere to recieving data; all Write Methods refer to sending data;
   /// </summary>
   public interface IAEClockEnetComm : IAEClockCommChan
   {
      //
      // Functions
      //

      /// <summary>
      /// Connect -- attempts to connect channel using specified parms
      /// </summary>
      /// <param name="chanArgs"></param> New connection parms to use
      /// <returns></returns>
      bool Connect(CAECommChanBaseArgs chanArgs);
   }
}
