namespace NsDbCa.Properties {
    using System.IO;

    /// <summary>
    /// The embedded resources: PatchDb is the database script in PatchDb.sql.
    /// </summary>
    internal static class Resources {
        internal static string PatchDb {
            get {
                using (StreamReader sr = new StreamReader(typeof(Resources).Assembly.GetManifestResourceStream("NsDbCa.Properties.PatchDb.sql"))) {
                    return (sr.ReadToEnd());
                }
            }
        }
    }
}
