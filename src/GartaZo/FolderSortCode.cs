namespace GartaZo
{
    /// <summary>
    /// An enum representing the possible sort codes for sorting a folder.
    /// Used with the DoQuery function.
    /// </summary>
    public enum FolderSortCode
    {        
        /// <summary>
        /// Sort by filename.
        /// </summary>       
        Name,

        /// <summary>
        /// Sort by creation date.
        /// </summary>
        CreatedDate,

        /// <summary>
        /// Sort by file size.
        /// </summary>
        SizeBytes,

        /// <summary>
        /// Sort by file type (using the FileType enum).
        /// </summary>
        FileType,
    }
}
