/*
 * Camera.GetImage returns null whatever its arguments, and SaveImage leaves an empty file at
 * Filename, first removing any file already there.
 */
using System.IO;

namespace SolleNia.Communications.Cameras
{
    public class Camera
    {
        public Stream GetImage(string Url, string UserName, string Password) 
        {
            return null;
        }
       
        public void SaveImage(string Filename, string Url, string UserName, string Password) 
        {            
            if (File.Exists(Filename))
                File.Delete(Filename);
            // The stream is disposed at once, so the file is created with zero length.
            using (new FileStream(Filename, FileMode.Create))
            {            
            }
        }
    }
}
