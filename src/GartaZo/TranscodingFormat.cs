namespace GartaZo
{
    /// <summary>
    /// The format a file is transcoded into, named by its file extension without the dot.
    /// </summary>
    public class TranscodingFormat
    {
        private string extension;

        public string Extension
        {
            get
            {
                return extension;
            }
        }

        public TranscodingFormat(string extension)
        {
            this.extension = extension;
        }
    }
}
