/*
 * Checks NsisMethods' two calls end to end. A catalog that was never patched answers -1 and an
 * EXCEPTION text. PatchSoshDb answers 0, leaves one backup, and the version then reads back. A
 * version holding quotes comes back unchanged. A port with nothing behind it answers -1 from both
 * calls.
 */
using System;
using System.IO;
using NsDbCa;
using Xunit;

// Runs against the SQL Server stand-in that the test command starts on 127.0.0.1 over SQL_DATA_FOLDER.
public class NsisMethodsTests {
    private static object[] Version(string catalog, string server = "127.0.0.1") {
        return NsisMethods.GetSoshDbVersion(0, server, catalog, "sa", "pw");
    }

    [Fact]
    public void FreshCatalogAnswersErrorThenPatchBacksUpAndSetsVersion() {
        // A new catalog name on each run keeps tests apart, both in their data and in the backup
        // files matched below.
        string catalog = "T" + Guid.NewGuid().ToString("N");

        object[] fresh = Version(catalog);
        Assert.Equal(-1, fresh[0]);
        Assert.StartsWith("EXCEPTION: ", (string)fresh[1]);

        Assert.Equal(new object[] { 0 }, NsisMethods.PatchSoshDb(0, "127.0.0.1", catalog, "sa", "pw", "3.0.9"));
        // Exactly one backup file named after the catalog must be in the data folder after the
        // patch.
        Assert.Single(Directory.GetFiles(Environment.GetEnvironmentVariable("SQL_DATA_FOLDER"), catalog + "_*.bak"));
        Assert.Equal(new object[] { 0, "3.0.9" }, Version(catalog));
    }

    [Fact]
    public void VersionHoldingQuoteReadsBackUnchanged() {
        string catalog = "T" + Guid.NewGuid().ToString("N");

        Assert.Equal(new object[] { 0 }, NsisMethods.PatchSoshDb(0, "127.0.0.1", catalog, "sa", "pw", "3.1 'beta'"));
        Assert.Equal(new object[] { 0, "3.1 'beta'" }, Version(catalog));
    }

    [Fact]
    public void UnreachableServerAnswersError() {
        // The text after the comma is the port. Nothing listens on port 1, so the connection fails
        // before any SQL is sent.
        Assert.Equal(-1, Version("SOS", "127.0.0.1,1")[0]);
        object[] patch = NsisMethods.PatchSoshDb(0, "127.0.0.1,1", "SOS", "sa", "pw", "1.0");
        Assert.Equal(-1, patch[0]);
        Assert.StartsWith("EXCEPTION: ", (string)patch[1]);
    }
}
