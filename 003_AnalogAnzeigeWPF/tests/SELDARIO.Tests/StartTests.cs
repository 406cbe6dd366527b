using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// The jobs that need no device stand-in: the offline host, a start page behind basic
    /// authentication and the missing arguments.
    /// </summary>
    public class StartTests
    {
        [Fact]
        public void DebugWithNothingListeningWritesOffline()
        {
            // The shipped SELDARIO.ini sets UseOnlyCanonPorts=1: the ports probed are 8000 and 8443.
            Seldario.WaitUntilNothingListens(8000, 8443);

            Assert.Equal(0, Seldario.Run("01;0;Debug;127.0.0.1"));

            Assert.Equal("Error. Offline.", Seldario.Result("127.0.0.1", "Debug"));
            string log = Seldario.Log("01");
            Assert.Contains("No connect at Port 8000.", log);
            Assert.Contains("No connect at Port 8443.", log);
        }

        [Fact]
        public void BasicAuthenticationGoesOnlyToTheDevice()
        {
            using (var device = new BasicAuthDevice())
            {
                Assert.Equal(0, Seldario.Run("01;0;Debug;127.0.0.1"));

                device.AssertOnlyTheDeviceGotTheCredentials();
            }
        }

        [Fact]
        public void DebugWithoutHostLogsMissingArguments()
        {
            Assert.Equal(0, Seldario.Run("01;0;Debug"));

            Assert.Contains("Error. Missing arguments.", Seldario.Log("01"));
            Assert.Null(Seldario.Result("127.0.0.1", "Debug"));
        }
    }
}
