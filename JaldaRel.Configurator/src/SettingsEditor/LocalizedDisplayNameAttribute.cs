/*
 * Supplies a property's display name from a resource lookup by key, so editor labels come from
 * localized resources.
 */
namespace JaldaRel.SettingsEditor
{
    using System.ComponentModel;
    using static Helpers.Texts;

    public class LocalizedDisplayNameAttribute : DisplayNameAttribute
    {
        public LocalizedDisplayNameAttribute(string resourceKey)
            : base(GetMessageFromResource(resourceKey))
        {
        }

        private static string GetMessageFromResource(string resourceKey)
        {
            // ResourceManager.GetString returns null when the key is absent.
            return SettingsEditorListTypeEditor.ResourceManager.GetString(resourceKey);
        }
    }
}
