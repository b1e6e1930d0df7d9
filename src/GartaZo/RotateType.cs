namespace GartaZo
{
    /// <summary>
    /// An enum representing the different rotation types for images.
    /// </summary>
    public enum RotateType
    {
        /// <summary>
        /// No rotation.
        /// </summary>
        RotateNone = 0,

        /// <summary>
        /// About 90 degrees.
        /// </summary>
        Rotate90 = 1,

        /// <summary>
        /// Flip about 180 degrees.
        /// </summary>
        Rotate180 = 2,

        /// <summary>
        /// Flip about 270 degrees.
        /// </summary>
        Rotate270 = 3
    }
}
