namespace TalleVik.Properties
{
    internal static class Resources
    {
        /// <summary>
        /// Lowest firmware version whose user records carry PIN2; chosen.
        /// </summary>
        internal static string Version { get { return CZKEUEMNetClass.VER660; } }
    }
}
