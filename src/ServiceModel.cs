using System.Collections.Generic;

namespace PosSync
{
    /// <summary>
    /// A service node of the XML config: its WebUrl and the events it holds.
    /// </summary>
    public class ServiceModel
    {
        public string Url { get; set; }
        public List<EventModel> EventList { get; set; }
    }
}
