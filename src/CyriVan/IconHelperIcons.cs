using System.Drawing;

namespace CyriVan
{
    /// <summary>
    /// The sensor icon art is not part of the sources: both return blank (transparent) bitmaps of
    /// the requested size.
    /// </summary>
    public partial class IconHelper
    {
        public Bitmap GetSensorIcon(Sensor.SensorIcons IconID, int IconSize)
        {
            return new Bitmap(IconSize, IconSize);
        }

        public Bitmap GetSensorBackgroundIcon(GenericSensorBackgrounds BackIconID, int IconSize)
        {
            return new Bitmap(IconSize, IconSize);
        }
    }
}
