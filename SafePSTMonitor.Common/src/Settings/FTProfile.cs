using System.Runtime.CompilerServices;
using SafePSTMonitor.Common.SpbClient.Data;

namespace JaldaRel.Settings
{
    /// <summary>
    /// One backup profile of the settings. What it doesn't set is read from the general settings
    /// (Default). Two FTProfile objects over the same stored profile are equal.
    /// </summary>
    public class FTProfile : FTSettingsBase
    {
        private FTSettings general;

        /// <summary>
        /// Adds a new profile at the end of the settings' profiles. With copyDefaults it starts
        /// with a copy of the general values instead of following them.
        /// </summary>
        public FTProfile(SpbSettings root, bool copyDefaults, string name)
            : this(root, copyDefaults ? FTSettings.Copy(root.General) : new Profile())
        {
            Profile.Name = name;
            Profile.Disabled = false;
            root.Profiles.Add(Profile);
        }

        internal FTProfile(SpbSettings root, Profile profile)
            : base(root)
        {
            Profile = profile;
        }

        public Profile Profile { get; }

        internal override Profile Data => Profile;

        public override FTSettings Default => general ?? (general = new FTSettings(Root));

        public string Name { get => Profile.Name; set => Profile.Name = value; }

        public bool Disabled { get => Profile.Disabled; set => Profile.Disabled = value; }

        /// <summary>
        /// A profile without a name is a template: it is not shown, and the first one gives its
        /// values to the next profile the user adds.
        /// </summary>
        public bool IsProfileUndefined => string.IsNullOrEmpty(Profile.Name);

        public override bool Equals(object obj)
        {
            FTProfile other = obj as FTProfile;
            return other != null && ReferenceEquals(other.Profile, Profile);
        }

        public override int GetHashCode()
        {
            return RuntimeHelpers.GetHashCode(Profile);
        }
    }
}
