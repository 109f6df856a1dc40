/*
 * Supplies a property display name that is looked up by resource key from
 * SettingsEditorListTypeEditor's resources once, when the attribute is constructed.
 */
using System.ComponentModel;
using static JaldaRel.Helpers.Texts;

namespace JaldaRel.Configurator
{
	public class LocalizedDisplayNameAttribute : DisplayNameAttribute
	{
		public LocalizedDisplayNameAttribute(string resourceKey)
			: base(GetMessageFromResource(resourceKey))
		{
		}

		private static string GetMessageFromResource(string resourceKey)
		{
			return SettingsEditorListTypeEditor.ResourceManager.GetString(resourceKey);
		}
	}
}
