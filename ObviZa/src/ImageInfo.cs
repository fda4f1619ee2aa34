/*
 * Describes an image either by its bytes or by a URI, with HasImageData choosing which of the two
 * stands for the image when hashed.
 */
namespace ObviZa.SynchronizationService
{
    public class ImageInfo
    {
        private string imageName;
        private string imageUri;
        private byte[] imageData;
        private bool hasImageData;

        public string ImageName
        {
            get { return imageName; }
            set { imageName = value; }
        }

        public string ImageUri
        {
            get { return imageUri; }
            set { imageUri = value; }
        }

        public byte[] ImageData
        {
            get { return imageData; }
            set { imageData = value; }
        }

        public bool HasImageData
        {
            get { return hasImageData; }
            set { hasImageData = value; }
        }

        public override int GetHashCode()
        {
            // With HasImageData true only ImageData is hashed, otherwise only ImageUri, so
            // ImageName never affects the result and the unused field can change without changing
            // the hash.
            return HasImageData ? HashHelper.ComputeHash(ImageData) : HashHelper.ComputeHash(ImageUri);
        }
    }
}
