namespace PosSync
{
    /// <summary>
    /// One result element of a SOAP answer; Value is its text.
    /// </summary>
    public class PosMsg
    {
        public string Value { get; set; }
    }
}
