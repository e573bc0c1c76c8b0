using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;
using Xunit;

namespace VELTEFENRunner.Tests
{
    /// <summary>
    /// Joins the collection whose fixture is started once for all its classes; xUnit runs classes
    /// of one collection one after another.
    /// </summary>
    [Collection("DataService")]
    public class LoginTests
    {
        private readonly DataServiceFixture _service;

        /// <summary>
        /// xUnit passes in the shared fixture.
        /// </summary>
        public LoginTests(DataServiceFixture service)
        {
            _service = service;
        }

        [Fact]
        public void ValidateUser_AcceptsPinAtItsLocationsOnly()
        {
            var cli = new VELTEFENDataServiceClient();
            var locations = cli.GetLocations();
            // The order of the locations is part of the check: index 0 and 1 are used below.
            Assert.Equal(new[] { "Local Quarry", "South Pit" }, locations.Select(l => l.name));

            // PIN 1234 at the second location is accepted and returns a user with admin
            // permission.
            LoginInfo ok = cli.ValidateUser(locations[1], "1234");
            Assert.True(ok.isValidUser);
            Assert.Equal("Ada Admin", ok.user.Name);
            Assert.True(ok.user.userPermissions.isAdmin);

            // A PIN known to the service but not valid at this location is refused, and the
            // message names the location.
            LoginInfo wrongPlace = cli.ValidateUser(locations[1], "5678");
            Assert.False(wrongPlace.isValidUser);
            Assert.Contains("South Pit", wrongPlace.Message);

            // An unknown PIN gives no user and a fixed message.
            LoginInfo unknown = cli.ValidateUser(locations[0], "0000");
            Assert.False(unknown.isValidUser);
            Assert.Null(unknown.user);
            Assert.Equal("Unknown login ID.", unknown.Message);
        }

        [Fact]
        public void WriteErrorLog_IsWrittenByTheService()
        {
            new VELTEFENDataServiceClient().WriteErrorLog("boom", "Failed to login");
            Assert.Contains("ERROR boom | Failed to login", File.ReadAllText(_service.LogFile));
        }

        /// <summary>
        /// LoginCommand's own start-up timer cannot run here (its error path shows a WPF message box),
        /// so it is stopped and its work (GetLocations, then selLocation) is done as it does it.
        /// </summary>
        private static (LoginViewModel vm, object model) NewLoginViewModel()
        {
            // Built with a null first argument; the tests here do not use it.
            var vm = new LoginViewModel(null, new NavigationStore(), new UserStore());
            // viewTimer is private; Change(Infinite, Infinite) stops the timer from firing at all.
            var flags = BindingFlags.NonPublic | BindingFlags.Instance;
            ((Timer)vm.LoginCommand.GetType().GetField("viewTimer", flags).GetValue(vm.LoginCommand)).Change(Timeout.Infinite, Timeout.Infinite);
            // Then the timer's work is done by hand: load locations, then let selLocation choose
            // one.
            vm.Locations = new VELTEFENDataServiceClient().GetLocations();
            vm.selLocation();
            // The model is returned as object because its type is only reached by reflection here.
            return (vm, vm.LoginCommand.GetType().GetField("_LoginInfoModel", flags).GetValue(vm.LoginCommand));
        }

        [Fact]
        public void LoginViewModel_HandsTheTypedIdAndLocationToLoginCommand()
        {
            var (vm, model) = NewLoginViewModel();
            // With nothing chosen before, selLocation picks the first location.
            Assert.Equal("Local Quarry", vm.SelectedLocation.name);
            vm.LoginID = "1234";
            // Setting these on the view model must reach the command's model, read below by
            // reflection.
            vm.SelectedLocation = vm.Locations[1];

            // What LoginCommand.Execute sends to ValidateUser.
            var location = (Location)model.GetType().GetProperty("SelectedLocation").GetValue(model);
            // LoginID is the same value that the command would send.
            var id = (string)model.GetType().GetProperty("LoginID").GetValue(model);
            LoginInfo info = new VELTEFENDataServiceClient().ValidateUser(location, id);
            Assert.True(info.isValidUser);
            // The service echoes the ID that was checked.
            Assert.Equal("1234", info._LoginID);
        }

        [Fact]
        public void LoginViewModel_ReloadKeepsTheChosenLocation_AndAlertUserShowsTheMessage()
        {
            var (vm, _) = NewLoginViewModel();
            // Choose the second location, then reload the list as the timer would.
            vm.SelectedLocation = vm.Locations[1];
            vm.Locations = new VELTEFENDataServiceClient().GetLocations();
            // selLocation keeps the earlier choice instead of falling back to the first location.
            vm.selLocation();
            Assert.Equal("South Pit", vm.SelectedLocation.name);

            string changed = null;
            // Records the name of the last property raised.
            vm.PropertyChanged += (s, e) => changed = e.PropertyName;
            vm.AlertUser("Unknown login ID.");
            Assert.Equal("Unknown login ID.", vm.Message);
            // AlertUser must raise PropertyChanged for Message so a bound view updates.
            Assert.Equal(nameof(LoginViewModel.Message), changed);
        }
    }
}
