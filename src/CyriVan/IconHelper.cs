using System.Drawing;
using System.Resources;
using System.Reflection;

namespace CyriVan
{
    public partial class IconHelper
    {
        public enum GenericSensorBackgrounds : int
        {
            SensorBackRadiography = 0, 
            SensorBackFluoroscopy = 1, 
            SensorBackMammography = 2,
            SensorBackDental = 3,
            SensorBackCT = 4,
            // Generic User Icons
            SensorBackUser1 = 5,
            SensorBackUser2 = 6,
            SensorBackUser3 = 7
        }

        static IconHelper() { }

        // No dispose as background bitmap is created
        // and returned as the composite
        public Bitmap GetSensorCombinedIcon(Sensor.SensorIcons IconID,  
                                                  GenericSensorBackgrounds BackIconID, 
                                                  int IconSize)
        {
            // get meter icon
            Bitmap Img1 = GetSensorIcon(IconID, IconSize);
            // Create background of desired size
            Bitmap Img2 = GetSensorBackgroundIcon(BackIconID, IconSize);

            // Bail if error
            if (Img1 == null)
                return Img2;

            // Draws the sensor icon at the top-left over the background at its own size, so it
            // should not be larger than IconSize.
            Graphics g = Graphics.FromImage(Img2);
            g.DrawImage(Img1, 0, 0);
            // Only the Graphics is released; Img1 is left for the garbage collector and Img2 is
            // returned to the caller.
            g.Dispose();
            return Img2;
        }

        /// <summary>
        /// Creates the shared ResourceManager once for the whole class, from whichever assembly
        /// defines the runtime type.
        /// </summary>
        private void InitResourceManager()
        {
            if (ResMan == null)
            {
                // Get current assembly
                Assembly CurrentAssembly = Assembly.GetAssembly(this.GetType());
                // Base name must match the embedded resource name exactly, or later lookups fail
                // at run time.
                ResMan = new ResourceManager("CyriVan.CyriVan", CurrentAssembly);
            }
        }

        // Resource manager to get resource strings
        private static ResourceManager ResMan;
    }
}
