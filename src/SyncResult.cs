using System.Data;

namespace PosSync
{
    /// <summary>
    /// The JSON answer of a download: the changed rows by service table, and the service's clock.
    /// </summary>
    public class SyncResult
    {
        public DataSet data { get; set; }
        public string syncTime { get; set; }
    }
}
