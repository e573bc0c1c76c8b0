using System;
using System.IO;
using System.Linq;
using System.Reflection;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;
using Xunit;

namespace VELTEFENRunner.Tests
{
    /// <summary>
    /// Tickets, in-yard, permissions and image viewer pages. Their commands' Execute and the image
    /// decoding name WPF types, so what those run is done here as they do it.
    /// </summary>
    [Collection("DataService")]
    public class ScreensTests
    {
        public ScreensTests(DataServiceFixture service) { }

        private static readonly string CameraFile = Path.Combine(Path.GetDirectoryName(typeof(VELTEFENRunner.Config.AppConfig).Assembly.Location),
            "..", "..", "..", "..", "stubs", "WRQDataService", "bin", "Debug", "images", "camera1.png");

        /// <summary>
        /// The truck weighs in on Scale1, whose camera takes a picture. The scale is set without
        /// starting 004's live weight, which needs the scale API.
        /// </summary>
        private static WeighScreenViewModel WeighIn(UserStore user, string truckNumber)
        {
            // No scale weight is read live, so weights are set with OnScaleWeight below.
            var ws = new WeighScreenViewModel(new NavigationStore(), null, user);
            // _selectedScale is private and set directly, so no setter logic runs.
            typeof(WeighScreenViewModel).GetField("_selectedScale", BindingFlags.NonPublic | BindingFlags.Instance)
                .SetValue(ws, ws.Scales.Single(s => s.scaleName == "Scale1"));
            ChooseTruck(ws, truckNumber);
            // Before the truck weighs in, the ticket has no pictures.
            Assert.Empty(ImageViewerViewModel.loadImageData(ws.cli, ws.TicketID, true, ws.weighInfo));
            ws.SelectedJob = ws.Jobs.Single();
            // The first weight of an inbound truck becomes its tare: 15000.
            ws.OnScaleWeight(15000);
            // Sends the inbound ticket; the service keeps it open until the truck weighs out.
            ws.sendWeighInfo();
            return ws;
        }

        private static void ChooseTruck(WeighScreenViewModel ws, string truckNumber)
        {
            ws.SelectedHauler = ws.Haulers.Single();
            // Choosing a truck that has an open ticket switches the screen to that ticket's
            // outbound side.
            ws.SelectedTruck = ws.Trucks.Single(t => t._truckNumber == truckNumber);
        }

        [Fact]
        public void InYardList_HoldsATruckUntilItWeighsOut_AndTheWeighScreenShowsItsPicturesFromTheWayIn()
        {
            // PIN 1234 at the first location gives a user with admin permission.
            UserStore user = WeighScreenTests.LoggedIn("1234");
            var nav = new NavigationStore();
            // The last argument true makes this the in-yard list.
            var inYard = new TicketsViewModel(nav, null, user, true);
            WeighScreenViewModel ws = WeighIn(user, "101");
            // The ticket number is the second space-separated word of LastTicket.
            string number = ws.LastTicket.Split(' ')[1];

            // As SwitchToInYardCommand shows it.
            nav.CurrentViewModel = inYard;
            // The open ticket lists truck 101 with the 15000 weighed in as tare.
            Ticket open = inYard.Tickets.Single(t => t.Ticket_Number == number);
            Assert.Equal("101", open.Truck._truckNumber);
            Assert.Equal(15000, open.Tare);

            // Choosing the truck again picks up its open ticket, so TicketID now names it.
            ChooseTruck(ws, "101");
            // The pictures taken on the way in are returned for the open ticket.
            var images = ImageViewerViewModel.loadImageData(ws.cli, ws.TicketID, true, ws.weighInfo);
            ImageData image = images.Single();
            Assert.True(image.isInbound);
            Assert.Equal("Cam1", image.CameraId);
            Assert.Equal(number, image.TicketNumber);
            Assert.Equal(File.ReadAllBytes(CameraFile), Convert.FromBase64String(image.Base64));

            // Gross 55000 closes the ticket, so the in-yard list no longer shows it.
            ws.OnScaleWeight(55000);
            ws.sendWeighInfo();
            nav.CurrentViewModel = inYard;
            Assert.DoesNotContain(inYard.Tickets, t => t.Ticket_Number == number);
        }

        [Fact]
        public void TicketsList_ShowsTheLocationsTicketsOfThePeriod_WithEachTicketsPictures()
        {
            UserStore user = WeighScreenTests.LoggedIn("1234");
            // Weighs 102 in at 15000 and then out at 45000, so the net is 45000 - 15000 = 30000.
            WeighScreenViewModel ws = WeighIn(user, "102");
            ChooseTruck(ws, "102");
            ws.OnScaleWeight(45000);
            ws.sendWeighInfo();
            string number = ws.LastTicket.Split(' ')[1];

            var nav = new NavigationStore();
            // The last argument false makes this the tickets page rather than the in-yard list.
            var tickets = new TicketsViewModel(nav, null, user, false);
            nav.CurrentViewModel = tickets;
            tickets.SelectedItem = tickets.Tickets.Single(t => t.Ticket_Number == number);
            Assert.Equal(30000, tickets.SelectedItem.Net);
            Assert.Equal("OUT", tickets.SelectedItem.TransType);
            // What ShowImagesCommand asks for on a tickets page.
            var images = ImageViewerViewModel.loadImageData(tickets.cli, tickets.SelectedItem.TicketOid, false, null);
            // A closed ticket has two pictures: the inbound first, then the outbound.
            Assert.Equal(new[] { true, false }, images.Select(i => i.isInbound));

            // A period from a week ago up to yesterday leaves out today's tickets, and the
            // selection is cleared with them.
            tickets.StartDate = DateTime.Today.AddDays(-7);
            tickets.EndDate = DateTime.Today.AddDays(-1);
            Assert.Empty(tickets.Tickets);
            Assert.Null(tickets.SelectedItem);

            var cli = new VELTEFENDataServiceClient();
            // The same user at the second location sees none of the first location's tickets.
            var elsewhere = new UserStore { StoredLocation = cli.GetLocations()[1], StoredUser = user.StoredUser };
            var other = new TicketsViewModel(nav, null, elsewhere, false);
            nav.CurrentViewModel = other;
            Assert.Empty(other.Tickets);
        }

        [Fact]
        public void Permissions_EditedAndSaved_AreReadBackForTheUser()
        {
            // The admin user is selected first, and the admin has every permission.
            var vm = new PermissionsViewModel(WeighScreenTests.LoggedIn("1234"));
            Assert.Equal("Ada Admin", vm.SelectedUser.Name);
            Assert.True(vm.AllPermissions);

            // User 5678 starts with only the tare permission.
            vm.SelectedUser = vm.Users.Single(u => u.ID == "5678");
            Assert.True(vm.CanSetTare);
            Assert.False(vm.CanSetGross || vm.CanSetNet || vm.CanSetTotal || vm.AllPermissions);
            vm.CanSetGross = true;
            // SaveUserPermissionCommand: its action, then SetUserPermissions(SentUser).
            vm.setSentUser();
            RequestResult result = vm.cli.SetUserPermissions(vm.SentUser);
            Assert.False(result.isError);

            // A new view model reads from the service, so it shows the saved gross permission
            // together with tare.
            var again = new PermissionsViewModel(WeighScreenTests.LoggedIn("5678"));
            Assert.Equal("Sam Scale", again.SelectedUser.Name);
            Assert.True(again.CanSetGross && again.CanSetTare);
            Assert.False(again.SentUser.userPermissions.isAdmin);
            again.CanSetNet = true;
            // RefreshPermissionsCommand's action keeps the chosen user and reads it anew.
            again.refresh();
            Assert.Equal("Sam Scale", again.SelectedUser.Name);
            Assert.False(again.CanSetNet);
        }

        [Fact]
        public void SavingPermissionsOfAUserTheServiceDoesNotHold_IsAnError()
        {
            var vm = new PermissionsViewModel(WeighScreenTests.LoggedIn("1234"));
            // A new OID that the service does not hold, so saving must fail.
            vm.SentUser = new User { UserOid = Guid.NewGuid(), ID = "0000", Name = "Gone" };
            vm.setSentUser();
            RequestResult result = vm.cli.SetUserPermissions(vm.SentUser);
            Assert.True(result.isError);
            // The service's message names the user by Name.
            Assert.Equal("Unknown user Gone.", result.Message);
        }
    }
}
