using System.Drawing;
using System.IO;
using System.Xml.Serialization;

namespace AuditData.DatastoreItems.Adaptions
{
    /// <summary>Picture adaption.</summary>
    public sealed class PictureAdaption : BaseDocumentAdaption
    {
        private string _PictureName = null;
        private byte[] _PictureBytes = null;
        /// <summary>
        /// A new picture is shown at 100 percent width unless this is changed.
        /// </summary>
        private int _WidthPercentage = 100;

        /// <summary>Gets or sets widthpercentage.</summary>
        /// <value>The widthpercentage.</value>
        public int WidthPercentage { get { return _WidthPercentage; }set { _WidthPercentage = value; } }

        /// <summary>Gets or sets the picture name.</summary>
        /// <value>Name of the picture.</value>
        public string PictureName { get { return _PictureName; } set { _PictureName = value; } }

        /// <summary>Gets or sets the picture bytes.</summary>
        /// <value>The picture bytes.</value>
        public byte[] PictureBytes { get { return _PictureBytes; } set { _PictureBytes = value; } }

        /// <summary>Sets a picture file bytes.</summary>
        /// <param name="psFilename">Filename of the file.</param>
        public void SetPictureFileBytes(string psFilename)
        {
            // Reads the whole file and replaces any previous bytes. PictureName is left unchanged.
            PictureBytes = File.ReadAllBytes(psFilename);
        }

        /// <summary>Gets the picture.</summary>
        /// <value>The picture.</value>
        [XmlIgnore]
        public Image Picture
        {
            // Each read decodes a new Image from PictureBytes, so the caller owns the result and
            // should dispose it. The Image itself is not serialized; the bytes carry the picture.
            get
            {
                Image laReturn;

                // With no bytes set, the result is null rather than an empty image.
                if (PictureBytes != null)
                {
                    // The stream stays open, since the Image reads from it for its whole lifetime.
                    MemoryStream laInputStream = new MemoryStream(PictureBytes);
                    laReturn = Image.FromStream(laInputStream);
                }
                else
                    return null;

                return laReturn;
            }
        }
    }
}
