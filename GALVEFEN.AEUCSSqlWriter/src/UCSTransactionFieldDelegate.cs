/*
 * Signature for a function that computes one transaction field's value.
 */
using GALVEFEN.AEClocks;

namespace GALVEFEN.AEUCSSqlWriter
{
    public delegate object UCSTransactionFieldDelegate(CUCSSqlBaseTransaction t, CUCSSqlTransactionField f, IAEClock iClock, IAEClockUCSDataRecord iDataRec);
}
