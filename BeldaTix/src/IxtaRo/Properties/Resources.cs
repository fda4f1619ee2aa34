namespace IxtaRo.Properties
{
    /// <summary>
    /// The plug-in's resources. winscp is the WinSCP executable that BeldaTix unpacks beside the
    /// program; it is kept here as a blank placeholder (the WinSCP stand-in runs no executable).
    /// </summary>
    internal static class Resources
    {
        internal static byte[] winscp
        {
            get
            {
                using (var s = typeof(Resources).Assembly.GetManifestResourceStream("IxtaRo.Properties.winscp.exe"))
                {
                    var bytes = new byte[s.Length];
                    s.Read(bytes, 0, bytes.Length);
                    return bytes;
                }
            }
        }
    }
}
