using System.Collections.Generic;

namespace PosSync
{
    /// <summary>
    /// An event of a service node. TimerInfo holds every TimerInfo value of the event;
    /// MainForm.GetTimerInfo makes one TimerModel per value.
    /// </summary>
    public class EventModel
    {
        public string TmType { get; set; }
        public string ClassName { get; set; }
        public string TableName { get; set; }
        public string FunctionName { get; set; }
        public string DownType { get; set; }
        public string SyncHisDay { get; set; }
        public List<string> TimerInfo { get; set; }
    }
}
