/*
 * Takes screenshots of top-level windows. GetDesktopWindowImagesWhichMatchTitles lists each window
 * on the current desktop with its title. It then passes each window whose title is in the given
 * list to CaptureWindow, which has the window paint itself into a new bitmap. Windows that fail to
 * capture are left out.
 */
using System;
using System.Drawing;
using System.Collections.Generic;

namespace Garvavia.GUI {
	public class ScreenCapture {
        
		public static Image CaptureWindow(IntPtr handle) {
			Rectangle r = new Rectangle();
			NativeMethods.GetWindowRect(handle, ref r);
			// GetWindowRect stores the right and bottom edges in Width and Height, so subtracting
			// X and Y gives the size: left 100 and right 500 make a width of 400.
			r.Width = r.Width - r.X;
			r.Height = r.Height - r.Y;

			try {
				// A zero-size window makes the Bitmap constructor throw, which ends in the null
				// return.
				System.Drawing.Bitmap bmp = new System.Drawing.Bitmap(r.Width, r.Height);
				Graphics hostGraphics = Graphics.FromImage(bmp);
				IntPtr hdcBitmap = hostGraphics.GetHdc();
				NativeMethods.PrintWindow(handle, hdcBitmap, 0);
				hostGraphics.ReleaseHdc(hdcBitmap);
				hostGraphics.Dispose();
                return bmp;
			} catch (Exception) {
				return null;
			}
		}
		public static List<FormTitleImagePair> GetDesktopWindowImagesWhichMatchTitles(List<string> componentsToGet) {
            List<HandleTextPair> handleAndTextPairCollection = new List<HandleTextPair>();
            NativeMethods.CallBackPtr windowIterator;
			List<FormTitleImagePair> retCollection = new List<FormTitleImagePair>();

			windowIterator = (hWnd, lParam) => {
				// One extra character leaves room for the terminating null.
				System.Text.StringBuilder buff = new System.Text.StringBuilder(NativeMethods.GetWindowTextLength(hWnd) + 1);
				NativeMethods.GetWindowText(hWnd, buff, buff.Capacity);
				HandleTextPair newPair = new HandleTextPair();
				newPair.Handle = hWnd;
				newPair.Text = buff.ToString();
				handleAndTextPairCollection.Add(newPair);
				return true;
			};
			NativeMethods.EnumDesktopWindows(IntPtr.Zero, windowIterator, 0);
			// Check if the window titles in the HandleTextPair object 
			// match values in componentsToGet, if so, take a 
			// screenshot of that window and put the image in retCollection.
			foreach (HandleTextPair handleAndTextPair in handleAndTextPairCollection) {
                // Titles must match exactly and case-sensitively; several windows with the same
                // title each give an entry.
                if (componentsToGet.Contains(handleAndTextPair.Text)) {
                    Image tempImage = CaptureWindow(handleAndTextPair.Handle);
					if (tempImage != null) {
						FormTitleImagePair newPair = new FormTitleImagePair();
						newPair.FormImage = tempImage;
						newPair.Title = handleAndTextPair.Text;
						retCollection.Add(newPair);
					}
                }
			}
			return retCollection;
		}

        private class HandleTextPair
        {
            public IntPtr Handle;
            public string Text;
        }
	}
}
