using Microsoft.Win32;
using SerialToEthernetConfigurator.Model;
using SerialToEthernetConfigurator.ViewModel;
using Xunit;

// Log is static and every view model reconfigures it, so no two tests run at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SerialToEthernetConfigurator.Tests
{
    /// <summary>
    /// Runs the view model as the window binds it. The SEC service is not here, so the COM port
    /// check fails and the shown COM port is cleared; the registry is Mono's own.
    /// </summary>
    public class MainWindowViewModelTests : System.IDisposable
    {
        public MainWindowViewModelTests()
        {
            Dispose();
        }

        public void Dispose()
        {
            Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\ZENSATIA\SerialToEthernetConnector", false);
        }

        // Stores the settings as Apply does.
        private static void Store(string ipAddress, int port, string comPort)
        {
            var appLogic = new AppLogic();
            Assert.True(appLogic.SetServerAddressKey(ipAddress) && appLogic.SetPortKey(port) && appLogic.SetCOMPortKey(comPort));
        }

        // What the bound text boxes do after each edit.
        private static void Validate(MainWindowViewModel model)
        {
            var unused = model["ServerAddress"] + model["Port"] + model["VirtualPort"];
        }

        [Fact]
        public void OpensWithDefaultsOrStoredSettings()
        {
            var model = new MainWindowViewModel();
            Assert.Equal(new[] { "", "9999", "" }, new[] { model.ServerAddress, model.Port, model.VirtualPort });

            Store("127.0.0.1", 2000, "COM7");
            model = new MainWindowViewModel();
            Assert.Equal(new[] { "127.0.0.1", "2000", "" }, new[] { model.ServerAddress, model.Port, model.VirtualPort });
            Assert.Equal("COM7", model.CurrentVirtualPort);
        }

        [Fact]
        public void EachFieldGivesItsMessageForABadValue()
        {
            var model = new MainWindowViewModel();
            foreach (var bad in new[] { "10.1", "", "::1" })
            {
                model.ServerAddress = bad;
                Assert.Equal("Please enter a valid IP address.", model["ServerAddress"]);
            }
            foreach (var bad in new[] { "1024", "65536", "", "port" })
            {
                model.Port = bad;
                Assert.Equal("Please enter a number between 1025 and 65535.", model["Port"]);
            }
            foreach (var bad in new[] { "com3", "COM", "" })
            {
                model.VirtualPort = bad;
                Assert.Equal("Please select a COM port.", model["VirtualPort"]);
            }

            model.ServerAddress = "127.0.0.1";
            model.Port = "1025";
            model.VirtualPort = "COM3";
            Assert.Equal(new string[] { null, null, null }, new[] { model["ServerAddress"], model["Port"], model["VirtualPort"] });
        }

        [Fact]
        public void ApplyIsEnabledOnlyWhenAFieldIsEditedAndAllAreValid()
        {
            Store("127.0.0.1", 2000, "COM7");
            var model = new MainWindowViewModel();
            Validate(model);
            Assert.False(model.IsApplyButtonEnabled);

            model.VirtualPort = "COM7";
            Validate(model);
            Assert.False(model.IsApplyButtonEnabled);

            model.Port = "65535";
            Validate(model);
            Assert.True(model.IsApplyButtonEnabled);

            model.ServerAddress = "127.0.0";
            Validate(model);
            Assert.False(model.IsApplyButtonEnabled);
        }
    }
}
