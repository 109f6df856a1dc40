/*
 * Wraps one editable setting: its name, declared type, default, global and current values, and a
 * callback that receives each new value. Setting Value converts the input against the declared
 * type and stores it, then hands the converted result to the callback. The type helpers unwrap
 * Nullable<T> or List<T> to get the element type that the conversion checks.
 */
using System;
using JaldaRel.SettingsEditor;

namespace JaldaRel.Configurator
{
	public class ParameterInfo
	{
		private readonly Action<object> setAction;
		private object value = null;

		public ParameterInfo(string name, Type valueType, object defaultValue, object value, object globalValue, Action<object> setAction,
			bool isDefault = false, bool isGlobal = false)
		{
			ValueType = valueType;
			Name = name;
			DefaultValue = defaultValue;
			this.value = value;
			GlobalValue = globalValue;
			this.setAction = setAction;
			IsDefault = isDefault;
			IsGlobal = isGlobal;
		}

		public bool NullableType => ValueType.IsGenericType && (ValueType.GetGenericTypeDefinition() == typeof (Nullable<>));

		public bool ListType => ValueType.IsGenericType && (ValueType.GetGenericTypeDefinition() == typeof (System.Collections.Generic.List<>));

		/// <summary>
		/// For int? and List&lt;int&gt; this yields int, and for other types the type itself;
		/// List&lt;int?&gt; yields int?, so only one layer is stripped.
		/// </summary>
		public Type GetUnderlyingType => NullableType
			? Nullable.GetUnderlyingType(ValueType)
			: ListType ? ValueType.GetGenericArguments()[0] : ValueType;

		public Type ValueType { get; private set; }

		public string Name { get; private set; }

		public object DefaultValue { get; private set; }
		public object GlobalValue { get; private set; }

		public object Value
		{
			get { return value; }
			set
			{
				this.value = ConvertValue(value);
				// The callback gets the converted value, not the assigned one, and it runs even
				// when conversion returned null.
				setAction(this.value);
			}
		}

		public string Description => Descriptions.ResourceManager.GetString(Name);

		public bool IsDefault { get; set; }
		public bool IsGlobal { get; set; }

		private object ConvertValue(object value)
		{
			if (value == null)
			{
				return null;
			}
			// Strings are parsed; list values are kept as they are; other values must already be boxed int or the cast throws.
			// Unparsable text gives null for int? but 0 for int, because TryParse zeroes x.
			if (GetUnderlyingType == typeof(Int32))
			{
				int x;
				if (value.GetType() == typeof(string))
				{
					if (!Int32.TryParse((string)value, out x) && NullableType)
					{
						return null;
					}
				}
				else
				{
					if (ListType && ValueType.IsInstanceOfType(value))
					{
						return value;
					}
					x = (int) value;
				}
				return x;
			}
			// Names match case-insensitively, so "red" parses to a member named Red; an unknown
			// name makes Enum.Parse throw.
			if (GetUnderlyingType.BaseType == typeof(Enum) && value.GetType() == typeof(string))
			{
				return Enum.Parse(GetUnderlyingType, (string)value, true);
			}
			return value;
		}
	}
}
