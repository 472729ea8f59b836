using System.Collections.Generic;
using System.Linq;

namespace PosSync
{
    public class CopyMapping
    {
        public string SourceColumn { get; set; }
        public string DestinationColumn { get; set; }
        public bool IsPk { get; set; }

        /// <summary>
        /// The key columns of a mapping, in the order the file lists them.
        /// </summary>
        public static List<CopyMapping> GetPk(List<CopyMapping> cmList)
        {
            return cmList.Where(p => p.IsPk).ToList();
        }
    }
}
