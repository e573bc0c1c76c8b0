/*
 * Checks for a newer application version at the update location taken from the config file, and
 * runs the interactive update if one is found.
 */
using System;
using System.Windows;
using LannoRex.Api;

namespace VELTEFENRunner.Updates
{
    internal class Update
    {
        public static void RequestUpdates()
        {
            // The using block disposes the controller after the check and any update.
            using (UpdateController update = new UpdateController())
            {
                update.ApplicationId = new Guid("00000000-0000-0000-0000-000000000000");
                update.PublicKeyToken = "<RSAKeyValue><Modulus>YOUR_PUBLIC_KEY_MODULUS</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
                update.UpdateLocation = Config.AppConfig.getConfigData().updateLocation;
                update.UseHostAssemblyVersion = false;
                // With UseHostAssemblyVersion off, this hard-coded version is the one the update
                // check uses, not the assembly's own version.
                update.Version = new Version(1, 0, 2, 0);
                // No elevation; UpdateInteractive's default options (no NoRestart) make the updater
                // restart the application after it applies an update.
                update.ElevationType = UpdateElevationType.None;
                
                if (update.CheckForUpdate())
                    update.UpdateInteractive();
            }
        }
    }
}
