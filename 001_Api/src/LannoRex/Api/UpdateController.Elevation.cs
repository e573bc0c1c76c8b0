/*
 * Reports whether the current Windows identity, wrapped in a WindowsPrincipal, is in the built-in
 * Administrators role; the identity is disposed after the check.
 */
namespace LannoRex.Api {
    using System.Security.Principal;

    public partial class UpdateController {
        private static bool isProcessElevated() {
            using (WindowsIdentity identity = WindowsIdentity.GetCurrent()) {
                return new WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator);
            }
        }
    }
}
