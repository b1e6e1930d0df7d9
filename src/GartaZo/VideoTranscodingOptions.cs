/*
 * Pairs one VideoTranscodingOptionList entry with its value as a string. The value is stored as
 * given, with no check against the option.
 */
namespace GartaZo
{
    public class VideoTranscodingOptions
    {
        private VideoTranscodingOptionList option;
        private string value;

        public VideoTranscodingOptionList VideoTranscodingOptionList { get { return option; } }
        public string Value { get { return value; } }

        public VideoTranscodingOptions(VideoTranscodingOptionList videoTranscodingOptionList, string value)
        {
           option = videoTranscodingOptionList;
           this.value = value;
        }
    }
}
