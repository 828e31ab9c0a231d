/*
 * Event payload for CommChanDataEvent: a private copy of the bytes and whether they were sent
 * (true) or received (false). The DataContract attributes let both fields be serialized.
 */
using System;
using System.Runtime.Serialization;


namespace GALVEFEN.AEComm
{
    
    [DataContract]
    public class CommChanDataEventArgs : EventArgs
    {
        [DataMember]
        public byte[] DataBytes;
        [DataMember]
        public bool IsOutput;
        public CommChanDataEventArgs()
            : base()
        {
        }

        public CommChanDataEventArgs(CommChanDataEventArgs src)
            : base()
        {
            IsOutput = src.IsOutput;
            if ( src.DataBytes != null && src.DataBytes.Length > 0 )
            {
                DataBytes = new byte[src.DataBytes.Length];
                IsOutput = src.IsOutput;
                src.DataBytes.CopyTo( DataBytes, 0 );
            }
        }

        public CommChanDataEventArgs(byte[] data, int start, int length, bool bOut)
            : base()
        {
            if (data != null)
            {
                // Copies the slice from start to start + length - 1. Unlike the constructor below,
                // a length of 0 gives an empty array rather than null.
                DataBytes = new byte[length];
                Array.Copy(data, start, DataBytes, 0, length );
            }
            IsOutput = bOut;
        }

        public CommChanDataEventArgs(byte[] data, bool bOut)
            : base()
        {
            // A null or empty array leaves DataBytes null, as the copy constructor does for an
            // empty source.
            if( data != null && data.Length > 0 )
            {
                DataBytes = new byte[data.Length];
                data.CopyTo( DataBytes, 0 );
            }
            IsOutput = bOut;
        }
    }
}
