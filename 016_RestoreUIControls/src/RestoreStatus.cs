namespace Restore.UIControls
{
    /// <summary>The steps of a file's restore, as cRestore.Status holds them.</summary>
    public static class RestoreStatus
    {
        public const int Idle = 0;
        public const int DownloadPatch = 1;
        public const int DownloadPatchFinish = 2;
        public const int ExtractPatch = 3;
        public const int ExtractPatchFinish = 4;
        public const int Error = 5;
        public const int ClientError = 7;
    }
}
