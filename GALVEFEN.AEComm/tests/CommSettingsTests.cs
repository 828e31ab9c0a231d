/*
 * Tests the ring buffer that holds received channel bytes and the setters of the serial and
 * Ethernet channel settings. The buffer tests trace a write that wraps past the end of the ring
 * and a block too large for the free space. The settings tests show that a value out of range or
 * not parsable is not stored, and the setting reads back as a valid value.
 */
using System.IO.Ports;
using System.Text;
using GALVEFEN.AEComm;
using Xunit;

public class ClockCommBufferTests
{
    [Fact]
    public void WritesWrapAroundTheRingAndReadBackInOrder()
    {
        var buf = new ClockCommBuffer(8);
        byte[] got = new byte[8];
        // The ring is 8 bytes: 6 are written, 4 are read, leaving "ef" at offsets 4 and 5, so the
        // 5 bytes "ghijk" run past the end and wrap to the start.
        Assert.Equal(6, buf.Write(Encoding.ASCII.GetBytes("abcdef")));
        Assert.Equal(4, buf.Read(ref got, 4));
        Assert.Equal(5, buf.Write(Encoding.ASCII.GetBytes("ghijk")));   // wraps past the end
        Assert.Equal(7, buf.DataCount);
        // Find counts from the oldest buffered byte, not from the array index: e=0, f=1, g=2, h=3,
        // i=4.
        Assert.Equal(4, buf.Find('i', 0));
        // Asking for 8 bytes returns the 7 that are buffered, in the order they were written.
        Assert.Equal(7, buf.Read(ref got, 8));
        Assert.Equal("efghijk", Encoding.ASCII.GetString(got, 0, 7));
    }

    [Fact]
    public void BlockLargerThanFreeSpaceIsRefusedWhole()
    {
        var buf = new ClockCommBuffer(4);
        Assert.Equal(3, buf.Write(new byte[] { 1, 2, 3 }));
        // Only 1 byte of space is left, so the 2-byte block is refused whole and 0 is returned,
        // not a partial write of 1.
        Assert.Equal(0, buf.Write(new byte[] { 4, 5 }));
        Assert.Equal(3, buf.DataCount);
        // -1 means the byte is not found, confirming that no part of the refused block was stored.
        Assert.Equal(-1, buf.Find((byte)4, 0));
    }
}

public class CommChanArgsTests
{
    [Fact]
    public void SerialSettingsOutsideTheirRangeAreRefused()
    {
        var args = new CAECommChanSerialArgs();
        // These are the defaults of a new settings object.
        Assert.Equal("COM1", args.DeviceName);
        Assert.Equal(57600, (int)args.BaudRate);

        // Each of these writes is out of range or unknown, and the assert below lists what each
        // property reads back afterwards.
        args.DataBits = 9;
        args.StopBits = 0;
        args.Parity = (int)Parity.Mark;
        args.HandShake = "Sometimes";
        args.DeviceName = "NOSUCHPORT9";
        args.ReadTimeOut = -1;
        Assert.Equal(new object[] { 7, 2, (int)Parity.Odd, "None", "COM1", 10000 },
            new object[] { args.DataBits, args.StopBits, args.Parity, args.HandShake, args.DeviceName, args.ReadTimeOut });

        // Values in range are stored exactly as given.
        args.DataBits = 8;
        args.StopBits = (int)StopBits.One;
        args.Parity = (int)Parity.Even;
        args.HandShake = "RequestToSend";
        Assert.Equal(new object[] { 8, 1, (int)Parity.Even, "RequestToSend" },
            new object[] { args.DataBits, args.StopBits, args.Parity, args.HandShake });
    }

    [Fact]
    public void EthernetClientAddressMustParse()
    {
        var args = new CAECommChanEnetArgs();
        args.ClientIPAddress = "127.0.0.1";
        // An address that does not parse leaves the previously set one in place.
        args.ClientIPAddress = "not an address";
        Assert.Equal("127.0.0.1", args.ClientIPAddress);
    }
}
