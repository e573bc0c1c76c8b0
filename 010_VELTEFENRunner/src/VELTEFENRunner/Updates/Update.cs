using System;
using System.Windows;
using LannoRex.Api;

namespace VELTEFENRunner.Updates
{
    internal class Update
    {
        /// <summary>
        /// Checks for a newer build and, if one is found, hands control to the interactive updater.
        /// The reported version is fixed here rather than taken from the assembly.
        /// </summary>
        public static void RequestUpdates()
        {
            using (UpdateController update = new UpdateController())
            {
                update.ApplicationId = new Guid("00000000-0000-0000-0000-000000000000");
                update.PublicKeyToken = "<RSAKeyValue><Modulus>YOUR_PUBLIC_KEY_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
                update.UpdateLocation = "http://updates.example/SolleNia/VELTEFEN"; 
                update.UseHostAssemblyVersion = false;
                update.Version = new Version(1, 0, 2, 0);
                // ForceReactivate makes the updater restart the application after it applies an
                // update.
                update.ElevationType = UpdateElevationType.ForceReactivate;
                
                if (update.CheckForUpdate())
                    update.UpdateInteractive();
            }
        }
    }
}
