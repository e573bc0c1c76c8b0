/*
 * Holds the logged-in user and the chosen location. LoginCommand fills both on a valid login, and
 * SetupUserCommand and PutInYardCommand read the user.
 */
using wcfDataService;

namespace VELTEFENRunner.Stores
{
    public class UserStore
    {
        private User _storedUser;
        private Location _storedLocation;

        public Location StoredLocation
        {
            get { return _storedLocation; }
            set { _storedLocation = value; }
        }

        public User StoredUser
        {
            get { return _storedUser; }
            set { _storedUser = value; }
        }

        public UserStore()
        {
        }
    }
}
