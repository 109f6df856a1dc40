// Stand-in for the Redemption (Outlook MAPI) COM library: the stand-in's own settings. They live in the
// namespace Interop.Redemption, named after the library's interop assembly, which one program file imports.
namespace Interop.Redemption
{
    public static class StandInSettings
    {
        /// <summary>
        /// The environment variable that lists, separated by ';', the PST files of the default profile.
        /// </summary>
        public const string ProfileVariable = "REDEMPTION_STUB_PSTS";
    }
}
