/*
 * Holds one camera image as a BitmapImage, together with its date, name, truck, camera and ticket
 * number.
 */
using System;

namespace VELTEFENRunner.Models
{
    public class ImageInfoModel
    {
        public System.Windows.Media.Imaging.BitmapImage imageData { get; set; }
        public DateTime imageDate { get; set; }
        public String imageName { get; set; }
        public String truckID { get; set; }
        public String cameraID { get; set; }
        public String ticketNumber { get; set; }
    }
}
