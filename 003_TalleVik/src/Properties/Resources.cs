namespace TalleVik.Properties
{
    internal static class Resources
    {
        /// <summary>
        /// Lowest firmware version whose user records carry PIN2; chosen, in the format of VER660.
        /// </summary>
        internal static string Version { get { return "Ver 6.60"; } }
    }
}
