using System;
using System.IO;
using System.Diagnostics;
using System.Text;

namespace IXVINOR.AEDnld
{
    /// <summary>
    /// Builds ZZ Download and ZZ Done input files for a given input
    /// file. NOTE this implementation writes the password as given.
    /// The format of the end product will look somewhat like the following
    /// <ZZDLOAD(0x1D)E(0x1E)PASSWORD(0x1E)C:/Radics/Dnlders/ElementX/RDLConfig1.csv(0x1E)XXXXXXX(0x1E)XXXXX(0x03)>'\n'
    /// ================================
    /// There are 100 bytes per line if possible (it will be smaller at EOF) written in hex characters
    /// =================================
    /// <ZZDONE(0x1D)(0x03)>
    /// </summary>
    public class ZZDownloadBuilder
    {
        /// <summary>
        /// Control characters that separate the header fields.
        /// </summary>
        private const byte ETX = 3;         //ETX
        private const byte GS = 29;         //GS
        private const byte RS = 30;         //RS
        private const int D_SIZE = 200;
        private const string zzDload = "ZZDLOAD";
        private const string zzDone = "ZZDONE";

        public int CreateZZDownload(string infile, string outfile, string passwd, string clockDestPath)
        {
            try
            {
                using (FileStream inStream = new FileStream(infile, FileMode.Open),
                                outStream = new FileStream(outfile, FileMode.Create))
                {
                    // Both streams are disposed when this returns, after the inner method has
                    // flushed.
                    return CreateZZDownload(inStream, outStream, passwd, clockDestPath);
                }
            }
            catch (Exception e)
            {
                System.Diagnostics.Debug.WriteLine(e.Message);
                Console.WriteLine(e.Message);
                return -1;
            }
        }

        public int CreateZZDownload(Stream inStream, Stream outStream, string passwd, string destPath)
        {
            try
            {
                StreamWriter output = new StreamWriter(outStream);
                byte[] hexbytes = new byte[100];
                char charE = 'E';
                // The byte count in the header comes from the stream length, so the input stream
                // must support seeking.
                int bytes = (int)inStream.Length;
                int numread = 0;
                int linenum = 0;
                StringBuilder sb = new StringBuilder(hexbytes.Length * 2);
                int csumtotal = 0;
                UInt16 csum = 0;

                //Buffer is filled with the actual values of the programmed alarm and event
                //commands -- we need to sum them, hence the values, rather than bcd
                while (inStream.Position < inStream.Length)
                {
                    //ReadByte will give us an int representing the end of the file
                    int current = inStream.ReadByte();
                    if (current == -1) 
                    { 
                        return current; 
                    }
                    else
                    {
                        // An int sum overflows only after about 8 MB of 0xFF bytes; the header
                        // keeps just the low 16 bits.
                        csumtotal += current;
                    }
                }

                //checksum is the byte sum modulo 65536, written as 5 digits
                csum = (UInt16)(csumtotal % 65536);

                //Write the first line
                output.Write(string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8:D7}{9}{10:D5}{11}{12}{13}",
                    zzDload, (char)GS, charE, (char)RS, passwd, (char)RS,destPath,(char)RS,bytes,(char)RS, csum,(char)ETX,(char)32,(char)10));

                //rewind the file to the beginning and read in and generate our data lines
                inStream.Seek(0, SeekOrigin.Begin);

                // Always runs at least once, so an empty input still gets one data line with a
                // zero count and no hex; a file whose length is an exact multiple of 100 ends with
                // that same empty line.
                do
                {
                    numread = inStream.Read(hexbytes, 0, 100);
                    // Each data line starts with a five-digit line number that wraps after 99999,
                    // then a three-digit byte count, e.g. "!E00001100" for a full first line.
                    output.Write(string.Format("!E{0:D5}{1:D3}", (++linenum) % 100000, numread));

                    for (int i = 0; i < numread; i++)
                    {
                        // Each byte becomes two uppercase hex digits, so a full line carries 200
                        // hex characters.
                        sb.AppendFormat("{0:X2}", hexbytes[i]);
                    }

                    output.Write(string.Format("{0}\n", sb.ToString()));
                    // The builder is reused for every line, so it must be emptied here or the next
                    // line would repeat the earlier hex.
                    sb.Clear();

                } while (numread == 100);  //read shorter than expected on last block

                //Write the last line of the ZZ file
                output.Write(string.Format("{0}{1}{2}\n", zzDone, (char)GS, (char)ETX));
                // The writer is never disposed, so without this flush buffered text would not
                // reach the output stream.
                output.Flush();

                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Debug.WriteLine(e.Message);
                return -1;
            }
        }
    }
}
