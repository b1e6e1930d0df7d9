namespace GartaZo
{
    /// <summary>
    /// The video transcoding options available when transcoding.
    /// </summary>
    public enum VideoTranscodingOptionList
    {
        /// <summary>
        /// Number of frames.
        /// </summary>
        NumberOfFrames,

        /// <summary>
        /// The frame rate.
        /// </summary>
        FrameRate,

        /// <summary>
        /// The width.
        /// </summary>
        Width,

        /// <summary>
        /// The height.
        /// </summary>
        Height,

        /// <summary>
        /// The aspect ratio.
        /// </summary>
        AspectRatio
    }
}
