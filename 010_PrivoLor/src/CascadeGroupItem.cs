/*
 * Carries one template entry: an image path, a label that can be changed later, and a tag.
 * UpdateTemplatesGroupUponTranslationChange finds each entry's button by comparing Tag references
 * and copies Text onto the button's label.
 */
namespace PrivoLor
{
    public sealed class CascadeGroupItem
    {
        private string imagePath = string.Empty;
        private string text = string.Empty;
        private object tag = null;

        public string ImagePath
        {
            get
            {
                return this.imagePath;
            }
        }

        public string Text
        {
            get
            {
                return this.text;
            }
            set
            {
                this.text = value;
            }
        }

        public object Tag
        {
            get
            {
                return this.tag;
            }
        }

        public CascadeGroupItem(string imagePath, string text, object tag)
        {
            this.imagePath = imagePath;
            this.text = text;
            this.tag = tag;
        }
    }
}
