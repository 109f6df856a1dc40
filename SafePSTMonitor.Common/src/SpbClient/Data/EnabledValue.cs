/*
 * Holds a limit as an on/off flag with a number, copied by the second constructor and compared by
 * both fields.
 */
namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// A limit that can be switched off without losing its value.
    /// </summary>
    public class EnabledValue
    {
        public EnabledValue()
        {
        }

        public EnabledValue(EnabledValue other)
        {
            Enabled = other.Enabled;
            Value = other.Value;
        }

        public bool Enabled { get; set; }

        public int Value { get; set; }

        public override bool Equals(object obj)
        {
            EnabledValue other = obj as EnabledValue;
            return other != null && other.Enabled == Enabled && other.Value == Value;
        }

        public override int GetHashCode()
        {
            // Equal values hash alike. Enabled sets bit 30, so Value 5 enabled gives 5 ^
            // 1073741824 = 1073741829.
            return Value ^ (Enabled ? 1 << 30 : 0);
        }
    }
}
