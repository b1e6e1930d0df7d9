namespace GartaZo
{
    using System;

    /// <summary>
    /// Enum representing format for email. Used when sharing files.
    /// </summary>
    public enum EmailFormat
    {
        /// <summary>
        /// Plain text format.
        /// </summary>
        Text = 1,

        /// <summary>
        /// HTML format.
        /// </summary>
        HTML = 2,
    }
}
