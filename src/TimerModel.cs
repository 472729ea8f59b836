using System;

namespace PosSync
{
    /// <summary>
    /// One scheduled entry: an event of the XML config with one of its TimerInfo values. Both
    /// grids bind these properties by name.
    /// </summary>
    public class TimerModel
    {
        public string TmType { get; set; }
        public string Url { get; set; }
        public string ClassName { get; set; }
        public string TableName { get; set; }
        public string FunctionName { get; set; }
        public string DownType { get; set; }
        public string TimerInfo { get; set; }
        public string SyncHisDay { get; set; }
        public bool IsExcuted { get; set; }
        public DateTime PreExcTime { get; set; }
        public bool Flag { get; set; }
    }
}
