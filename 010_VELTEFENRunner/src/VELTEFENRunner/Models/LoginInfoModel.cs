/*
 * Holds the login form's entered ID, the available locations and the chosen location.
 */
using System.Collections.Generic;
using wcfDataService;

namespace VELTEFENRunner.Models
{
    class LoginInfoModel
    {
        public string LoginID { get; set; }
        public List<Location> Locations { get; set; }
        public Location SelectedLocation{ get; set; }
    }
}
