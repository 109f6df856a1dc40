namespace SafePSTMonitor.Common.Enums
{
    /// <summary>
    /// The kind of service member a client asks IClientProvider.IsSupported about.
    /// </summary>
    public enum MemberType
    {
    }
}
