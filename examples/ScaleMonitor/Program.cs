using NORLANIA.VELTEFEN.ScaleControl;
using NORLANIA.VELTEFEN.ScaleControl.API;

namespace ScaleMonitor
{
    /// <summary>
    /// Usage: ScaleMonitor SCALENAME [SECONDS]. Looks the scale up through the API named in
    /// Config\config.json, activates it on a ScaleController for its company and prints each event
    /// until Enter is pressed or SECONDS have passed.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("Usage: ScaleMonitor SCALENAME [SECONDS]");
                return 2;
            }
            var scale = APIManager.GetScales(null).Find(s => s.scaleName == args[0]);
            if (scale == null)
            {
                Console.WriteLine("No scale named " + args[0]);
                return 1;
            }
            using (var controller = new ScaleController(scale.companyId))
            {
                controller.ProcessInfoUpdated += (s, e) => Console.WriteLine("{0}: {1} [{2}]", e.isError ? "error" : "info", e.Message, e.AddiMessage);
                controller.ScaleDataUpdated += (s, e) => Console.WriteLine("weight: {0} motion={1} overload={2} underload={3} at {4:HH:mm:ss}", e.Weight, e.Motion, e.OverLoad, e.UnderLoad, e.dataDateTime);
                controller.ScaleStateUpdated += (s, e) => Console.WriteLine("state: {0} ({1})", e.scaleState, e.scale?.scaleName);
                controller.ActivateScale(scale.oid);
                if (args.Length > 1)
                    Thread.Sleep(int.Parse(args[1]) * 1000);
                else
                    Console.ReadLine();
                controller.DeActivateScale();
            }
            return 0;
        }
    }
}
