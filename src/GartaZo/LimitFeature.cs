namespace GartaZo
{
    /// <summary>
    /// An enum representing the possible features for an account that limits can be set on.
    /// </summary>
    public enum LimitFeature
    {
        /// <summary>
        /// The amount of storage.
        /// </summary>
        StorageAmount,

        /// <summary>
        /// The amount of bandwidth that has been downloaded.
        /// </summary>
        DownloadBandwidthAmount,

        /// <summary>
        /// The download file size limit.
        /// </summary>
        FileSizeDownloadLimit,

        /// <summary>
        /// The amount of bandwidth that has been uploaded.
        /// </summary>
        UploadBandwidthAmount
    }
}
