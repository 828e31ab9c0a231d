/*
 * Checks that ZZDownloadBuilder.CreateZZDownload turns an input file into a text file made of a
 * header line, hex data lines and a trailer, returning 0. It returns -1 when the input file is
 * missing.
 */
using System.IO;
using System.Linq;
using System.Text;
using IXVINOR.AEDnld;
using Xunit;

public class ZZDownloadBuilderTests
{
    [Fact]
    public void InputFileBecomesHeaderHexLinesAndTrailer()
    {
        string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zzdl")).FullName;
        string input = Path.Combine(dir, "in.csv"), output = Path.Combine(dir, "out.dld");
        // 150 bytes split into a line of 100 and a line of 50. The header carries 0000150, and
        // each data line carries its number and byte count: 00001/100, then 00002/050.
        byte[] data = Enumerable.Range(0, 150).Select(i => (byte)i).ToArray();
        File.WriteAllBytes(input, data);

        Assert.Equal(0, new ZZDownloadBuilder().CreateZZDownload(input, output, "1234", "C:/cfg/a.csv"));

        // Splitting on '\n' means a final newline would leave an empty fifth element, which is not
        // checked.
        string[] lines = File.ReadAllText(output).Split('\n');
        Assert.Equal("ZZDLOAD\x1D" + "E\x1E" + "1234\x1E" + "C:/cfg/a.csv\x1E" + "0000150\x1E" + "11175\x03 ", lines[0]);
        Assert.Equal("!E00001100" + Hex(data.Take(100)), lines[1]);
        Assert.Equal("!E00002050" + Hex(data.Skip(100)), lines[2]);
        Assert.Equal("ZZDONE\x1D\x03", lines[3]);
    }

    [Fact]
    public void MissingInputFileReturnsMinusOne()
    {
        Assert.Equal(-1, new ZZDownloadBuilder().CreateZZDownload("/nonexistent/in.csv", Path.GetTempFileName(), "1", "x"));
    }

    /// <summary>
    /// Two upper-case hex digits per byte.
    /// </summary>
    static string Hex(System.Collections.Generic.IEnumerable<byte> b) => string.Concat(b.Select(x => x.ToString("X2")));
}
