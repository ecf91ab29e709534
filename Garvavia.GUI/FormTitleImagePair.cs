using System.Drawing;

namespace Garvavia.GUI
{
    /// <summary>
    /// A captured window image and the title of the window it was taken from.
    /// </summary>
    public class FormTitleImagePair
    {
        public Image FormImage { get; set; }

        public string Title { get; set; }
    }
}
