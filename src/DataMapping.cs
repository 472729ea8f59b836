using System.Collections.Generic;

namespace PosSync
{
    /// <summary>
    /// A mapping file as XmlSerializer reads it: the rows of SourceTable go to DestinationTable,
    /// column by column as cmList says.
    /// </summary>
    public class DataMapping
    {
        public string SourceTable { get; set; }
        public string DestinationTable { get; set; }
        public List<CopyMapping> cmList { get; set; }
    }
}
