using Xunit;

namespace SELDARIO.Tests
{
    /// <summary>
    /// The jobs that log in and read or install certificates, each started as the LCM service
    /// starts SELDARIO, against the device stand-in.
    /// </summary>
    public class DeviceJobsTests
    {
        [Fact]
        public void DebugLogsInAndTellsTheDevice()
        {
            using (new Device())
            {
                Assert.Equal(0, Seldario.Run("01;0;Debug;127.0.0.1"));
                string log = Seldario.Log("01");
                Assert.Contains("Login successful.", log);
                Assert.Contains("DeviceType: LBP712Cdn", log);
                Assert.Contains("serial number: WDF12345, login method: 1", log);
            }
        }
    }
}
