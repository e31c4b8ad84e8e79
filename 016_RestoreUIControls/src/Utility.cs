namespace RestoreGenWindows
{
    public static class Utility
    {
        /// <summary>The catalog's engine, as the registry value DBType holds it.</summary>
        public enum DatabaseType
        {
            Access = 0,
            MSSQLServer = 1
        }
    }
}
