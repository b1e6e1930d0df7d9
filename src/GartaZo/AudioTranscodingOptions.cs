namespace GartaZo
{
    /// <summary>
    /// The audio transcoding options available when transcoding.
    /// </summary>
    public enum AudioTranscodingOptionList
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
        /// The number of channels.
        /// </summary>
        NumberOfChannels
    }

    /// <summary>
    /// A class representing audio transcoding options.
    /// </summary>
    public class AudioTranscodingOptions
    {
        /// <summary>
        /// Both fields are set only in the constructor and have no setters, so an instance never
        /// changes after creation.
        /// </summary>
        private AudioTranscodingOptionList option;
        private string value;

        /// <summary>
        /// The transcoding option.
        /// </summary>
        public AudioTranscodingOptionList AudioTranscodingOptionList
        {
            get
            {
                return option;
            }
        }

        /// <summary>
        /// The value of the transcoding option.
        /// </summary>
        public string Value
        {
            get
            {
                return this.value;
            }
        }

        /// <summary>
        /// Constructor for AudioTranscodingOptions class.
        /// </summary>
        /// <param name="audioTranscodingOptionList">The option this value is for.</param>
        /// <param name="value">The desired value for the option.</param>
        public AudioTranscodingOptions(AudioTranscodingOptionList audioTranscodingOptionList, string value)
        {
            // The value is stored as given, without checks; null or text that the option cannot
            // accept is kept unchanged.
            this.option = audioTranscodingOptionList;
            this.value = value; 
        }
    }
}
