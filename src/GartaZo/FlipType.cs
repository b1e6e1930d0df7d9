namespace GartaZo
{
    using System;

    /// <summary>
    /// Enum representing the different flip types for images.
    /// </summary>
    public enum FlipType
    {
        /// <summary>
        /// No flip.
        /// </summary>
        FlipNone = 0,

        /// <summary>
        /// Flip horizontal.
        /// </summary>
        FlipHorizontal = 1,

        /// <summary>
        /// Flip vertical.
        /// </summary>
        FlipVertical = 2,

        /// <summary>
        /// Flip horizontal and vertical.
        /// </summary>
        FlipHorizontalVertical = 3,
    }
}
