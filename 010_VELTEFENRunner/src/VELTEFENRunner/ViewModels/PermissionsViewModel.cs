using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using VELTEFENRunner.Commands;
using VELTEFENRunner.Stores;
using wcfDataService;

namespace VELTEFENRunner.ViewModels
{
    /// <summary>
    /// An administrator's page for the users' permissions: choose a user, tick what they may set,
    /// save (SaveUserPermissionCommand sends SentUser).
    /// </summary>
    public class PermissionsViewModel : ViewModelBase
    {
        public VELTEFENDataServiceClient cli;
        private readonly UserStore _userStore;
        private List<User> _users;
        private User _selectedUser;
        private bool _allPermissions, _canSetGross, _canSetTare, _canSetNet, _canSetTotal;

        /// <summary>
        /// The chosen user as the service last gave it; its permissions are what Save sends.
        /// </summary>
        public User SentUser { get; set; }
        public ICommand SaveUserPermissionCommand { get; }
        public ICommand RefreshPermissionsCommand { get; }

        public PermissionsViewModel(UserStore userStore)
        {
            _userStore = userStore;
            cli = new VELTEFENDataServiceClient();
            SaveUserPermissionCommand = new SaveUserPermissionCommand(cli, this, setSentUser);
            RefreshPermissionsCommand = new RefreshPermissionsCommand(refresh);
            refresh();
        }

        public List<User> Users { get => _users; private set { _users = value; OnPropertyChanged(); } }

        /// <summary>
        /// Choosing a user reads it again from the service (GetUser) and shows its permissions.
        /// </summary>
        public User SelectedUser
        {
            get => _selectedUser;
            set { _selectedUser = value; OnPropertyChanged(); showPermissions(value == null ? null : cli.GetUser(value.ID)); }
        }

        public bool AllPermissions { get => _allPermissions; set { _allPermissions = value; OnPropertyChanged(); } }
        public bool CanSetGross { get => _canSetGross; set { _canSetGross = value; OnPropertyChanged(); } }
        public bool CanSetTare { get => _canSetTare; set { _canSetTare = value; OnPropertyChanged(); } }
        public bool CanSetNet { get => _canSetNet; set { _canSetNet = value; OnPropertyChanged(); } }
        public bool CanSetTotal { get => _canSetTotal; set { _canSetTotal = value; OnPropertyChanged(); } }

        /// <summary>
        /// Reloads the users and chooses again the one chosen before, else the logged-in user.
        /// </summary>
        public void refresh()
        {
            Guid? chosen = SelectedUser?.UserOid ?? _userStore.StoredUser?.UserOid;
            Users = cli.GetAllUsers();
            SelectedUser = Users?.FirstOrDefault(u => u.UserOid == chosen) ?? Users?.FirstOrDefault();
        }

        private void showPermissions(User user)
        {
            SentUser = user;
            Permissions p = user?.userPermissions ?? new Permissions();
            CanSetGross = p.CanSetGross;
            CanSetTare = p.CanSetTare;
            CanSetNet = p.CanSetNet;
            CanSetTotal = p.CanSetTotal;
            AllPermissions = p.IsHasAllPermissions;
        }

        /// <summary>
        /// What Save runs before sending: the ticked boxes become SentUser's permissions (its admin
        /// flag is kept).
        /// </summary>
        public void setSentUser()
        {
            SentUser.userPermissions = new Permissions
            {
                isAdmin = SentUser.userPermissions?.isAdmin ?? false, IsHasAllPermissions = AllPermissions,
                CanSetGross = CanSetGross, CanSetTare = CanSetTare, CanSetNet = CanSetNet, CanSetTotal = CanSetTotal,
            };
        }
    }
}
