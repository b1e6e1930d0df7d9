namespace GartaZo
{
    using System;

    /// <summary>
    /// Enum representing various file types.
    /// This enum is used both as a parameter and a return value when calling GetFileIndex.
    /// </summary>
    public enum FileType
    {
        /// <summary>
        /// This file type doesn't exist.
        /// </summary>
        Nill = 0,
        
        /// <summary>
        /// This file type is not set.
        /// </summary>
        Unassigned,

        /// <summary>
        /// An image type.
        /// </summary>
        Image,

        /// <summary>
        /// A video type.
        /// </summary>
        Video,

        /// <summary>
        /// An audio type.
        /// </summary>
        Audio,

        /// <summary>
        /// A document type.
        /// </summary>
        Document,

        /// <summary>
        /// An executable type.
        /// </summary>
        Executable,

        /// <summary>
        /// An archive type.
        /// </summary>
        Archive,

        /// <summary>
        /// A video playlist type.
        /// </summary>
        VideoPlaylist,

        /// <summary>
        /// An audio playlist type.
        /// </summary>
        AudioPlaylist,
    }
}
