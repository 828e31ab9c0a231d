/*
 * Exercises the UCS SQL writer factory and its writers the way an engine drives them, against a
 * SQLite file in a fresh temporary directory. Each test instance creates its own directory, copies
 * the example configuration into it and creates the two tables. The Sql helper opens a new
 * connection per call and returns the first column of the first row. Writer builds a new factory
 * on every call, so edits made to the copied configuration take effect on the next call.
 */
using System;
using System.Data.SQLite;
using System.IO;
using System.Text;
using GALVEFEN.AEClocks;
using GALVEFEN.AEUCSSqlWriter;
using Xunit;

// 007 as the engine uses it, with the shipped Example_SqlWriter.config, against a SQLite file
// (stubs/SqlClient stands in for SQL Server).
public class SqlWriterTests : IDisposable
{
    // The engine's own clock class; SetStatus does what the clock's connection handling does.
    class Clock : AEEthernetClock
    {
        public void SetStatus(ClockStatus s) { Status = s; }
    }

    /// <summary>
    /// A GUID suffix gives every test instance its own directory and database file, so no two tests
    /// share rows.
    /// </summary>
    readonly string m_dir = Path.Combine(Path.GetTempPath(), "SqlWriterTests-" + Guid.NewGuid().ToString("N"));
    readonly string m_cfg;
    // Held as the engine holds it: once the factory goes, its configuration's finalizer empties the
    // transaction lists its writers share.
    CClockUCSSqlWriterFactory m_factory;

    public SqlWriterTests()
    {
        Directory.CreateDirectory(m_dir);
        // The example config's connection string is Data Source=|DataDirectory|/SqlWriter.db.
        AppDomain.CurrentDomain.SetData("DataDirectory", m_dir);
        m_cfg = Path.Combine(m_dir, "SQLT_SqlWriter.config");
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Example_SqlWriter.config"), m_cfg);
        // Running this through Sql also creates SqlWriter.db. The database must exist before
        // Initialize runs, because its connection test does not create the file, as the last test
        // shows.
        Sql("CREATE TABLE Punches (ID INTEGER PRIMARY KEY AUTOINCREMENT, ClockID TEXT, PunchTime DATETIME, Prompt TEXT, Media TEXT, BadgeID TEXT, RecordData TEXT);" +
            "CREATE TABLE ClockStatus (ClockID TEXT PRIMARY KEY, Status TEXT, EngineName TEXT, LastCommTime DATETIME)");
    }

    public void Dispose()
    {
        // Recursive delete removes the config copy and the database together.
        Directory.Delete(m_dir, true);
    }

    object Sql(string sql)
    {
        using (var conn = new SQLiteConnection("Data Source=" + Path.Combine(m_dir, "SqlWriter.db")))
        {
            conn.Open();
            // ExecuteScalar returns the first column of the first row, which is how the
            // group_concat and COUNT checks below read a single value.
            return new SQLiteCommand(sql, conn).ExecuteScalar();
        }
    }

    // As IxnoNor.Start does: initialise the factory from the engine's config, then take a writer.
    IAEClockDataWriter Writer(string clockName)
    {
        // Replacing m_factory drops the earlier factory, so the next Initialize re-reads the
        // configuration file as it is now.
        m_factory = new CClockUCSSqlWriterFactory();
        Assert.Equal(0, m_factory.Initialize("SQLT", m_cfg));
        Assert.True(m_factory.IsReady());
        return m_factory.GetClockDataWriter(clockName);
    }

    static ClockUCSEnetDataRecord Record(string data)
    {
        var rec = new ClockUCSEnetDataRecord();
        // The record has to parse before Write is called; a failed Extract stops the test here
        // rather than in the writer.
        Assert.True(rec.Extract(Encoding.ASCII.GetBytes("\\A!\x1D" + data)));
        return rec;
    }

    [Fact]
    public void PunchRecordLandsInItsMappedTable()
    {
        var clock = new Clock { ClockName = "CLK1" };
        IAEClockDataWriter writer = Writer("CLK1");
        // A result of 1 means one row was written. The 12-digit timestamp is split into a
        // DATETIME, the rest of the record into prompt, media and badge, and the whole raw record
        // goes to RecordData.
        Assert.Equal(1, writer.Write(clock, Record("PN00 250115083000\x1EIN001B12345\x1E")));
        Assert.Equal("CLK1|2025-01-15 08:30:00|IN001|B|12345|\\A!\x1DPN00 250115083000\x1EIN001B12345\x1E",
            Sql("SELECT group_concat(ClockID||'|'||PunchTime||'|'||Prompt||'|'||Media||'|'||BadgeID||'|'||RecordData) FROM Punches"));

        Assert.Equal(0, writer.Write(clock, Record("SL00 0042\x1E")));        // no transaction maps it
        // A timestamp of only four digits returns -1 with the format message, and the count check
        // after it shows that no row was added.
        Assert.Equal(-1, writer.Write(clock, Record("PN00 2501\x1EIN001B12345\x1E")));
        Assert.Equal("SQL writer error: Clock date and time is not in the form YYMMDDhhmmss.", writer.LastErrorMessage);
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM Punches"));

        // units="UTC" stores the clock's wall time converted from its time zone.
        File.WriteAllText(m_cfg, File.ReadAllText(m_cfg).Replace("column=\"PunchTime\"", "column=\"PunchTime\" units=\"UTC\""));
        // With units="UTC", the assertion below expects the stored hour to be one lower than the
        // clock's wall time in this zone.
        clock.TimeZone = "Europe/Warsaw";
        Assert.Equal(1, Writer("CLK1").Write(clock, Record("PN00 250115083000\x1EIN001B12345\x1E")));
        Assert.Equal(new DateTime(2025, 1, 15, 7, 30, 0), Sql("SELECT PunchTime FROM Punches ORDER BY ID DESC LIMIT 1"));

        // ucsappended: only a record whose last field ends with the value is written.
        File.WriteAllText(m_cfg, File.ReadAllText(m_cfg).Replace("sqltable=\"Punches\"", "sqltable=\"Punches\" ucsappended=\"12345\""));
        writer = Writer("CLK1");
        // With ucsappended="12345", a record whose badge ends differently returns 0 and is not
        // written.
        Assert.Equal(0, writer.Write(clock, Record("PN00 250115083000\x1EIN001B54321\x1E")));
        Assert.Equal(1, writer.Write(clock, Record("PN00 250115083000\x1EIN001B12345\x1E")));
    }

    [Fact]
    public void ClockStatusIsInsertedUpdatedAndDeletedWithTheClock()
    {
        // LastDataReceived is the value expected in the LastCommTime column.
        var clock = new Clock { ClockName = "CLK1", LastDataReceived = new DateTime(2025, 1, 15, 8, 30, 0) };
        // Once the writer is attached, each status change on the clock is written through it;
        // EngineName is expected to be empty.
        clock.AddDataWriter(Writer("CLK1"));
        clock.SetStatus(ClockStatus.STATUS_READY);
        Assert.Equal("CLK1|Connected||2025-01-15 08:30:00",
            Sql("SELECT group_concat(ClockID||'|'||Status||'|'||EngineName||'|'||LastCommTime) FROM ClockStatus"));

        clock.SetStatus(ClockStatus.NOT_OPERATIONAL);
        // The Status column holds the enum value's text, so the expected string is built from
        // ClockStatus.NOT_OPERATIONAL itself.
        Assert.Equal("CLK1|" + ClockStatus.NOT_OPERATIONAL, Sql("SELECT group_concat(ClockID||'|'||Status) FROM ClockStatus"));

        clock.Dispose();                                                      // writes its last status with delete
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM ClockStatus"));
    }

    [Fact]
    public void EngineStartClearsAllClockStatusOnly()
    {
        Sql("INSERT INTO ClockStatus (ClockID, Status) VALUES ('CLK1', 'Connected'), ('CLK2', 'Connected');" +
            "INSERT INTO Punches (ClockID) VALUES ('CLK1')");
        // The writer for "Temp" clears the status rows of every clock, and the result of 1 is the
        // success value; the Punches row stays.
        Assert.Equal(1, Writer("Temp").ClearAllClockStatus());
        Assert.Equal("0 1", Sql("SELECT (SELECT COUNT(*) FROM ClockStatus)||' '||(SELECT COUNT(*) FROM Punches)"));
    }

    [Fact]
    public void MissingOrBadConfigurationOrDatabaseIsRefused()
    {
        var factory = new CClockUCSSqlWriterFactory();
        string missing = Path.Combine(m_dir, "NONE_SqlWriter.config");
        Assert.Equal(-1, factory.Initialize("SQLT", missing));
        Assert.False(factory.IsReady());
        Assert.Equal("SQL writer error: SQL writer configuration file " + missing + " not found.", factory.LastErrorMessage);
        Assert.Null(factory.GetClockDataWriter("CLK1"));

        string bad = Path.Combine(m_dir, "BAD_SqlWriter.config");
        File.WriteAllText(bad, "<UCSSqlConfiguration><connectionStrings>");
        Assert.Equal(-1, factory.Initialize("SQLT", bad));
        Assert.StartsWith("SQL writer error: Invalid SQL writer configuration file " + bad + ": ", factory.LastErrorMessage);

        File.Delete(Path.Combine(m_dir, "SqlWriter.db"));
        // With the database file deleted, the connection test for the connection named TA fails
        // and Initialize returns -1.
        Assert.Equal(-1, factory.Initialize("SQLT", m_cfg));
        Assert.Equal("SQL writer error: Cannot open database connection TA.", factory.LastErrorMessage);
        Assert.False(File.Exists(Path.Combine(m_dir, "SqlWriter.db")));
    }
}
