using System;
using System.Linq;
using VELTEFENRunner.Stores;
using VELTEFENRunner.ViewModels;
using wcfDataService;
using Xunit;

namespace VELTEFENRunner.Tests
{
    [Collection("DataService")]
    public class WeighScreenTests
    {
        public WeighScreenTests(DataServiceFixture service) { }

        /// <summary>
        /// The stores as LoginCommand leaves them for the main window.
        /// </summary>
        internal static UserStore LoggedIn(string pin)
        {
            // Always uses the first location; user is null when the service refuses the PIN.
            var cli = new VELTEFENDataServiceClient();
            Location location = cli.GetLocations()[0];
            return new UserStore { StoredLocation = location, StoredUser = cli.ValidateUser(location, pin).user };
        }

        private static void ChooseTruck(WeighScreenViewModel vm, string truckNumber)
        {
            vm.SelectedHauler = vm.Haulers.Single();
            vm.SelectedTruck = vm.Trucks.Single(t => t._truckNumber == truckNumber);
        }

        [Fact]
        public void TruckWeighsIn_ThenOutAgainstItsInboundTicket()
        {
            var vm = new WeighScreenViewModel(new NavigationStore(), null, LoggedIn("1234"));
            // Scale names come from the service in this order.
            Assert.Equal(new[] { "Scale1", "Scale2" }, vm.Scales.Select(s => s.scaleName));

            ChooseTruck(vm, "101");
            // With no open ticket the truck weighs in, and there are no pictures to show yet.
            Assert.True(vm.IsInbound);
            Assert.False(vm.ImageBtnEnabled);
            vm.SelectedJob = vm.Jobs.Single();
            // Choosing the job sets its product.
            Assert.Equal("AB3", vm.SelectedProduct.productCode);
            vm.OnScaleWeight(15000);
            // While inbound, the scale weight goes to tare.
            Assert.Equal(15000, vm.TareWeight);
            vm.sendWeighInfo();
            Assert.EndsWith(" in.", vm.LastTicket);
            // Sending clears the truck, ready for the next one.
            Assert.Null(vm.SelectedTruck);

            ChooseTruck(vm, "101");
            // The open ticket is found, so the screen turns outbound, shows pictures, and restores
            // the tare and job from weighing in.
            Assert.False(vm.IsInbound);
            Assert.True(vm.ImageBtnEnabled);
            Assert.Equal(15000, vm.TareWeight);
            Assert.Equal("J100", vm.SelectedJob.jobCode);
            vm.OnScaleWeight(55000);
            // With stopWeigh set, a later scale weight is ignored: gross stays 55000 and net is
            // 55000 - 15000 = 40000.
            vm.stopWeigh = true;
            vm.OnScaleWeight(99999);
            Assert.Equal(55000, vm.GrossWeight);
            Assert.Equal(40000, vm.NetWeight);
            vm.sendWeighInfo();
            Assert.EndsWith(" out.", vm.LastTicket);

            // After weighing out there is no open ticket, so the truck weighs in again.
            ChooseTruck(vm, "101");
            Assert.True(vm.IsInbound);
            vm.SelectedJob = vm.Jobs.Single();
            // Today's tons for the job include the ticket just closed.
            Assert.True(vm.TodaysTons >= 20);
        }

        [Fact]
        public void WeighOutOfATicketClosedElsewhere_IsRefusedByTheService()
        {
            var user = LoggedIn("1234");
            var first = new WeighScreenViewModel(new NavigationStore(), null, user);
            ChooseTruck(first, "102");
            // Opens an inbound ticket for truck 102 on the first screen.
            first.sendWeighInfo();

            var second = new WeighScreenViewModel(new NavigationStore(), null, user);
            // Both screens now show the same open ticket.
            ChooseTruck(first, "102");
            ChooseTruck(second, "102");
            // The first screen voids the ticket, closing it at the service.
            first.IsVoided = true;
            first.sendWeighInfo();
            Assert.EndsWith(" voided.", first.LastTicket);

            second.OnScaleWeight(30000);
            // The second screen still holds the voided ticket; the service refuses its weigh-out
            // and sendWeighInfo throws.
            var ex = Assert.Throws<InvalidOperationException>(() => second.sendWeighInfo());
            Assert.StartsWith("No open ticket", ex.Message);
            // On failure the truck stays selected.
            Assert.Equal("102", second.SelectedTruck._truckNumber);
        }

        [Fact]
        public void FieldsOpenForTyping_FollowPermissionsAndDirection()
        {
            // Logged in as user 5678, who holds only the tare permission.
            var vm = new WeighScreenViewModel(new NavigationStore(), null, LoggedIn("5678"));
            vm.TareAllowed = true;
            vm.GrossAllowed = true;
            Assert.True(vm.TareEnabled);
            // Even with both allowed, only tare opens on an inbound screen; gross stays closed.
            Assert.False(vm.GrossEnabled);
        }
    }
}
