/*
 * Exposes five named bitmaps from the assembly's "Remote.Properties.Resources" resource set
 * through one shared static ResourceManager. Each property calls GetObject again on every read and
 * casts the result to Bitmap, so a missing name yields null.
 */
using System.Drawing;
using System.Resources;

namespace Remote.Properties
{
    //按钮和等待框的图片
    internal class Resources
    {
        private static readonly ResourceManager mResourceManager =
            new ResourceManager("Remote.Properties.Resources", typeof(Resources).Assembly);

        internal static Bitmap help { get { return (Bitmap)mResourceManager.GetObject("help"); } }
        internal static Bitmap refresh { get { return (Bitmap)mResourceManager.GetObject("refresh"); } }
        internal static Bitmap setting { get { return (Bitmap)mResourceManager.GetObject("setting"); } }
        internal static Bitmap exit { get { return (Bitmap)mResourceManager.GetObject("exit"); } }
        internal static Bitmap waiting { get { return (Bitmap)mResourceManager.GetObject("waiting"); } }
    }
}
