namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// A string as a row of a list editor.
    /// </summary>
    public class StringValue
    {
        public StringValue()
        {
        }

        public StringValue(string value)
        {
            Value = value;
        }

        public string Value { get; set; }
    }
}
