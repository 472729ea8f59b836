namespace PosSync
{
    /// <summary>
    /// The JSON answer of an upload; result is "success" when the service kept the rows.
    /// </summary>
    public class UploadResult
    {
        public string result { get; set; }
        public string tableName { get; set; }
        public string errMsg { get; set; }
    }
}
