/*
 * Checks how the clock record classes parse bytes as the engine meets them in recorded connect
 * data. Most cases first write the bytes to a temporary file and read them back through a
 * ClockFileCommChan, so the parsers see what the file channel delivers. Ethernet records are split
 * into fields at each RS byte and typed as DATA, RS or NACK. An encoded serial frame is accepted,
 * but the same frame with one flipped bit is refused. Read on either record kind skips stray
 * leading bytes and takes back-to-back records one at a time from the same channel.
 */
using System.IO;
using System.Linq;
using System.Text;
using GALVEFEN.AEClocks;
using GALVEFEN.AEComm;
using Xunit;

public class RecordedDataTests
{
    // Reads a recorded file through the file channel, as the engine's replay of connect data does.
    static byte[] ReadThroughFileChannel(byte[] recorded)
    {
        // Channel has already connected the channel, and Disconnect afterwards releases the file
        // before the bytes are handed back.
        ClockFileCommChan chan = Channel(recorded);
        byte[] buf = new byte[recorded.Length];
        // With a count of -1, the whole recording must come back in a single call, so a short read
        // fails the test instead of silently truncating the record.
        Assert.Equal(recorded.Length, chan.ReadData(ref buf, -1, false));
        chan.Disconnect();
        return buf;
    }

    static byte[] Ascii(string s) => Encoding.ASCII.GetBytes(s);

    [Fact]
    public void EthernetRecordsSplitIntoFieldsAtRS()
    {
        var rec = new ClockUCSEnetDataRecord();
        // The header is followed by GS and then three fields, each ended by RS, which gives
        // NumDataRecords 3 with fields numbered from 1.
        Assert.True(rec.Extract(ReadThroughFileChannel(Ascii("\\A!\x1DPN00\x1E" + "0042\x1E" + "1215083000\x1E"))));
        Assert.Equal(ClockUCSDataRecord.RecordType.DATA, rec.CommRecordType);
        Assert.Equal(3, rec.NumDataRecords);
        Assert.Equal(new[] { "PN00", "0042", "1215083000" },
            new[] { rec.GetRecordDataString(1), rec.GetRecordDataString(2), rec.GetRecordDataString(3) });

        // The record a clock sends unasked names it and carries its MAC: the handshake's RS record.
        Assert.True(rec.Extract(Ascii("\\A!\x1D 00123456\x1E" + "5.1\x1E" + "001122AABBCC\x1E")));
        // Here the text after GS starts with a space, and this record is typed RS, not DATA; its
        // third field holds the MAC as sent, without separators.
        Assert.Equal(ClockUCSDataRecord.RecordType.RS, rec.CommRecordType);
        Assert.Equal("001122AABBCC", rec.GetRecordDataString(3));
        // The same object is reused for each Extract, so each call must reset its type and fields
        // from the new bytes.
        Assert.True(rec.Extract(Ascii("\\A!\x1D GALVEFEN NAK\x1E")));
        Assert.Equal(ClockUCSDataRecord.RecordType.NACK, rec.CommRecordType);

        Assert.False(rec.Extract(Ascii("\\Z!\x1DPN00\x1E")));      // app id outside A..H
        Assert.False(rec.Extract(Ascii("\\A!\x1D\x1E")));          // no data before RS
    }

    [Fact]
    public void SerialRecordsPassOnlyWithTheirLRC()
    {
        // '!' is 33, RA_BASE_FIRST, the form in which terminal address 1 travels.
        var sent = new ClockUCSSerialDataRecord('A', '!', '!');
        sent.SetData("PN00\x1E" + "0042");
        // Encode builds RecordData from the set data, and that frame is then passed through the
        // file channel like a recording.
        sent.Encode();
        byte[] frame = ReadThroughFileChannel(sent.RecordData);

        var rec = new ClockUCSSerialDataRecord();
        Assert.True(rec.Extract(frame));
        // A decoded serial frame is typed INCOMING_DATA, not the DATA of the Ethernet records.
        Assert.Equal(ClockUCSDataRecord.RecordType.INCOMING_DATA, rec.CommRecordType);
        Assert.Equal("0042", rec.GetRecordDataString(2));

        frame[9] ^= 0x01;                                           // one data bit flipped in transit
        // The record that parsed a moment ago now yields false for the altered frame.
        Assert.False(rec.Extract(frame));
        Assert.True(rec.Extract(new byte[] { 0x04 }));              // a lone EOT
        Assert.Equal(ClockUCSDataRecord.RecordType.EOT, rec.CommRecordType);
    }

    [Fact]
    public void RecordsAreReadPastStrayBytesInTheStream()
    {
        // As the engine's replay of connect data reads them: record by record from the file channel.
        var sent = new ClockUCSSerialDataRecord('A', '!', '!');
        sent.SetData("PN00\x1E" + "0042");
        sent.Encode();
        var serial = new ClockUCSSerialDataRecord();
        // Two stray bytes, 0x7F and 0x00, come before the frame, and a positive result shows a
        // record was found past them; null is passed for the cancel handle.
        Assert.True(serial.Read(Channel(new byte[] { 0x7F, 0x00 }.Concat(sent.RecordData).ToArray()), null, false) > 0);
        Assert.Equal("0042", serial.GetRecordDataString(2));

        // Two Ethernet records lie back to back after the two '~' bytes, differing only in their
        // second field.
        ClockFileCommChan chan = Channel(Ascii("~~\\A!\x1DPN00\x1E" + "0042\x1E\\A!\x1DPN00\x1E" + "0043\x1E"));
        var enet = new ClockUCSEnetDataRecord();
        Assert.True(enet.Read(chan, null, false) > 0);
        Assert.Equal("0042", enet.GetRecordDataString(2));
        // The second Read on the same channel yields the next record, so the first Read consumed
        // the stream only up to the end of its own record.
        Assert.True(enet.Read(chan, null, false) > 0);
        Assert.Equal("0043", enet.GetRecordDataString(2));
    }

    static ClockFileCommChan Channel(byte[] recorded)
    {
        // Each call writes the bytes to a new temporary file, which the tests do not delete.
        string path = Path.GetTempFileName();
        File.WriteAllBytes(path, recorded);
        var chan = new ClockFileCommChan(path);
        Assert.True(chan.Connect());
        return chan;
    }
}
