// ReSharper disable CheckNamespace
namespace JaldaRel.SettingsEditor
// ReSharper restore CheckNamespace
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Holds one editable setting: its name, declared type, default, current value and a callback
    /// that receives every value assigned through Value.
    /// </summary>
    public class ParameterInfo
    {
        private object value;

        /// <summary>
        /// Invoked after conversion on each Value assignment, passing the converted value.
        /// </summary>
        private readonly Action<object> setAction;

        public ParameterInfo(string name, Type valueType, object defaultValue, object value, Action<object> setAction)
        {
            this.ValueType = valueType;
            this.Name = name;
            this.DefaultValue = defaultValue;
            this.value = value;
            this.setAction = setAction;
        }

        public bool NullableType
        {
            get
            {
                return this.ValueType.IsGenericType && this.ValueType.GetGenericTypeDefinition() == typeof(Nullable<>);
            }
        }

        public bool ListType
        {
            get
            {
                return this.ValueType.IsGenericType && this.ValueType.GetGenericTypeDefinition() == typeof(List<>);
            }
        }

        /// <summary>
        /// Strips one wrapper level: int? gives int, List&lt;string&gt; gives string, and any other
        /// type comes back unchanged.
        /// </summary>
        public Type GetUnderlyingType
        {
            get
            {
                if (this.NullableType)
                {
                    return Nullable.GetUnderlyingType(this.ValueType);
                }

                if (this.ListType)
                {
                    return this.ValueType.GetGenericArguments()[0];
                }

                return this.ValueType;
            }
        }

        public Type ValueType { get; private set; }

        public string Name { get; private set; }

        public object DefaultValue { get; private set; }

        public object Value
        {
            get
            {
                return this.value;
            }

            set
            {
                // Conversion runs first, so the callback gets the converted value; if conversion
                // throws, neither the field nor the callback is updated.
                this.value = this.ConvertValue(value);
                this.setAction(this.value);
            }
        }

        public string Description
        {
            get
            {
                // Looked up by Name in the Descriptions resources; null when there is no entry.
                return Descriptions.ResourceManager.GetString(this.Name);
            }
        }

        private object ConvertValue(object value)
        {
            if (this.GetUnderlyingType == typeof(int))
            {
                int intValue;
                // Incoming values are cast to string, so a non-string throws here; "42" gives 42,
                // while "abc" gives null for int? and 0 for int, since TryParse zeroes its output.
                var success = int.TryParse((string)value, out intValue);

                if (!success && this.NullableType)
                {
                    return null;
                }

                return intValue;
            }

            if (this.GetUnderlyingType.BaseType == typeof(Enum))
            {
                // The match ignores case, so "red" matches Red; unknown names throw.
                return Enum.Parse(this.GetUnderlyingType, (string)value, true);
            }

            // Other types are stored exactly as given.
            return value;
        }
    }
}
