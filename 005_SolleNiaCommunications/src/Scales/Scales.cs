/*
 * Holds a Camera record of flag, URL and name, plus ScaleState values.
 */
namespace SolleNia.Communications.Scales
{
    public struct Camera
    {
        public bool Enabled;
        public string URL;
        public string Name;
    }
    public enum ScaleState { Valid, Over, Under, OutOfRange, Invalid };
}
