/*
 * Makes greyed copies of images and icons: a colour-matrix conversion to grey, an icon built from
 * that grey bitmap, and a per-pixel swap of pure black for grey.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Garvavia.GUI.ComponentServices
{
    public class GreyImageMethods
    {
        public static Bitmap CreateGreyImage(Bitmap baseImage)
        {
            var bm = new Bitmap(baseImage.Width, baseImage.Height);
            using (var gr = Graphics.FromImage(bm))
            {
                // Each output R, G and B becomes 0.3R + 0.59G + 0.11B, and alpha is copied; pure
                // red (255, 0, 0) becomes a grey of about 77.
                var colorMatrix = new ColorMatrix(new[]
                {
                    new[] {.3f, .3f, .3f, 0, 0},
                    new[] {.59f, .59f, .59f, 0, 0},
                    new[] {.11f, .11f, .11f, 0, 0},
                    new float[] {0, 0, 0, 1, 0},
                    new float[] {0, 0, 0, 0, 1}
                });
                using (var ia = new ImageAttributes())
                {
                    ia.SetColorMatrix(colorMatrix);
                    gr.DrawImage(baseImage, new Rectangle(0, 0, baseImage.Width, baseImage.Height),
                        0, 0, baseImage.Width, baseImage.Height,
                        GraphicsUnit.Pixel, ia);
                }
            }
            return bm;
        }


        public static Icon CreateDisabledIcon(Icon baseIcon)
        {
            // Both bitmaps are disposed on return; the icon is built from the HICON that GetHicon
            // creates.
            using (Bitmap baseImage = baseIcon.ToBitmap())
            using (Bitmap greyImage = CreateGreyImage(baseImage))
                return Icon.FromHandle(greyImage.GetHicon());
        }
        

        public static Image BlackToGray(Image image)
        {
            // Works on a copy, so the passed image is left unchanged.
            Bitmap greyBitmap = new Bitmap(image);
            for (int i = 0; i < greyBitmap.Width; i++)
            {
                for (int j = 0; j < greyBitmap.Height; j++)
                {
                    // Only opaque pure black matches; near-black and transparent black pixels stay
                    // as they are.
                    if (greyBitmap.GetPixel(i,j) == Color.FromArgb(0,0,0))
                    {
                        greyBitmap.SetPixel(i,j,Color.Gray);
                    }
                }
            }
            return greyBitmap;
        }
    }
}
