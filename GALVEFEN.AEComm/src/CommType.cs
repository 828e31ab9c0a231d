/*
 * Numbers each channel transport; the file channel's arguments set File (4).
 */
using System.IO;


namespace GALVEFEN.AEComm
{
   public enum CommType
   {
      Undefined = 0,
      Ethernet = 1,
      RS232 = 2,
      Modem = 3,
      File = 4,
      /// <summary>
      /// Aliases reuse existing values, so CT_INVALID equals Undefined, both 0.
      /// </summary>
      CT_INVALID = Undefined,
      CT_NETWORK = Ethernet,
      MODEM = Modem
   }
}
